Imports System.Reflection

<Assembly: AssemblyTitle("RalsaVia Live Content")>
<Assembly: AssemblyCompany("RalsaVia Ltd")>
<Assembly: AssemblyProduct("Global Help On Demand")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
