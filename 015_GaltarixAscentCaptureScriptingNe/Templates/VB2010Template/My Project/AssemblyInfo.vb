Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("%SCRIPT_NAME%")>
<Assembly: AssemblyDescription("")>
<Assembly: AssemblyCopyright("Copyright %YEAR%")>
<Assembly: ComVisible(False)>
<Assembly: Guid("%ASSEMBLY_GUID%")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
