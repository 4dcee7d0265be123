Imports System.Reflection

<Assembly: AssemblyTitle("Demo")>
<Assembly: AssemblyVersion("1.0.0.0")>
