Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes
<Assembly: AssemblyTitle("BraveRia")> 
<Assembly: AssemblyDescription("Geometry Input/Output Library with Advanced Partial Geometric & Logical Data Addressing (IBF Algorithms)")> 
<Assembly: AssemblyCompany("ZENLEREX Communications S.A.")> 
<Assembly: AssemblyProduct("BraveRia Fx")> 
<Assembly: AssemblyCopyright("Copyright © 2015 ZENLEREX Communications. Free Usage w/o Modifications.")> 
<Assembly: AssemblyTrademark("")> 

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("ddbccfbe-c13a-4a51-b277-f8f37ec0c244")> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Build and Revision Numbers
' by using the '*' as shown below:
' <Assembly: AssemblyVersion("1.0.*")> 

<Assembly: AssemblyVersion("1.0.5924.28611")> 
