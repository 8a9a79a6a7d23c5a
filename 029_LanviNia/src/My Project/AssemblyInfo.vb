Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: AssemblyTitle("LanviNia")>
<Assembly: AssemblyProduct("LanviNia")>
<Assembly: ComVisible(False)>

' 019 ArcGISPro_MeldeRio checks this version when its module starts.
<Assembly: AssemblyVersion("2.3.0.0")>
<Assembly: AssemblyFileVersion("2.3.0.0")>
