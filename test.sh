#!/usr/bin/env bash
# Builds everything and runs every test assembly under Mono, each in its own runner on freshly seeded run data.
set -eo pipefail
cd "$(dirname "$0")"
dotnet build Backend.slnx -nologo -v q -clp:ErrorsOnly
PKGS=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER=$PKGS/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
OUT=$(mktemp -d)
RC=0
for t in bin/*.Tests.dll; do
  scripts/run --reset xvfb-run -a mono "$RUNNER" "$t" -noshadow -parallel none -xml "$OUT/$(basename "$t").xml" || RC=1
done
python3 - "$OUT" <<'PY' || true
import sys, glob, xml.etree.ElementTree as E
a = [x for f in glob.glob(sys.argv[1] + '/*.xml') for x in E.parse(f).getroot().findall('assembly')]
p = sum(int(x.get('passed')) for x in a); f = sum(int(x.get('failed')) + int(x.get('errors', 0)) for x in a)
s = sum(int(x.get('skipped')) for x in a)
print(f"{p} passed, {f} failed, {s} skipped")
PY
rm -rf "$OUT"
exit $RC
