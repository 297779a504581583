Imports System.Resources
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

' Assembly information
<Assembly: AssemblyTitle("EiaBulk-file-reader")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyCompany("Example Analytics Software")> 
<Assembly: AssemblyProduct("EiaBulk-file-reader")> 
<Assembly: AssemblyCopyright("Example Analytics Software")> 
<Assembly: AssemblyTrademark("")> 

' The following GUID is for the ID of the typelib if this project is exposed to COM. 
<Assembly: Guid("c412fb6b-50e3-4565-a40c-2f0fce61f4cc")>

<Assembly: AssemblyVersion("1.0.6471.14816")> 
