Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices


<Assembly: AssemblyTitle("WelveZa")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("Microsoft")> 
<Assembly: AssemblyProduct("WelveZa")> 
<Assembly: AssemblyCopyright("Copyright ©  2010")> 
<Assembly: AssemblyTrademark("")> 
<Assembly: CLSCompliant(False)> 


'The following GUID is for the ID of the typelib if this project is exposed to COM

<Assembly: Guid("81DD95E1-1551-4975-B6DF-1EA1461681D9")> 
<Assembly: AssemblyVersion("1.1.75")> 
<Assembly: AssemblyFileVersion("1.1.75")> 
