Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: AssemblyTitle("VELLENO")>
<Assembly: AssemblyProduct("VELLENO Instrument Management Software")>
<Assembly: AssemblyCopyright("")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: InternalsVisibleTo("VELLENO.Tests")>
