Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("AdvantageSystemManager")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("Contoso Ltd")> 
<Assembly: AssemblyProduct("AdvantageSystemManager")> 
<Assembly: AssemblyCopyright("Copyright ©  2012")> 
<Assembly: AssemblyTrademark("AcrComponents")> 

<Assembly: CLSCompliant(True)> 

<Assembly: ComVisible(False)> 

<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("HubManager.Tests")>

'The following GUID is for the ID of the typelib if this project is exposed to COM

<Assembly: Guid("0a8d26d6-6202-49f0-9a61-56aed0ccc2ea")> 

<Assembly: AssemblyVersion("1.1.37.0")> 
