#!/usr/bin/env bash
# Builds everything and runs every test under Mono, on freshly seeded run data.
set -eo pipefail
cd "$(dirname "$0")"
dotnet build Backend.slnx -nologo -v q -clp:ErrorsOnly
PKGS=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
RUNNER=$PKGS/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
TESTS=$(ls bin/*.Tests.dll)
set +e
scripts/run --reset xvfb-run -a mono "$RUNNER" $TESTS -noshadow -parallel none -xml run/tests.xml
RC=$?
set -e
python3 - <<'PY' || true
import xml.etree.ElementTree as E
a = E.parse('run/tests.xml').getroot().findall('assembly')
p = sum(int(x.get('passed')) for x in a); f = sum(int(x.get('failed')) + int(x.get('errors', 0)) for x in a)
s = sum(int(x.get('skipped')) for x in a)
print(f"{p} passed, {f} failed, {s} skipped")
PY
exit $RC
