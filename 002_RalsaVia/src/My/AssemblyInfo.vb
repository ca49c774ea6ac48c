Imports System.Reflection

<Assembly: AssemblyCompany("RalsaVia Ltd")>
<Assembly: AssemblyProduct("Global Help On Demand")>
<Assembly: AssemblyVersion("1.0.0.0")>
