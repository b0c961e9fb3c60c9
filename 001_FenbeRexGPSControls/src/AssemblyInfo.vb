Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports System.Resources
Imports System.Windows.Forms

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("FenbeRex GPS Controls for Windows Forms")> 
<Assembly: AssemblyDescription("An open-source set of robust drop-in GPS controls")> 
<Assembly: AssemblyCompany("FenbeRex Technologies, Inc.")> 
<Assembly: AssemblyProduct("FenbeRex GPS Libraries")> 
<Assembly: AssemblyCopyright("Copyright (c) 2009-2012 FenbeRex Technologies, Inc.")> 
<Assembly: AssemblyTrademark("")> 

<Assembly: CLSCompliant(True)> 

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("4ba21255-d62f-4272-bbd6-2a079eaa8a7e")> 
<Assembly: AssemblyVersion("1.3.3300.0")> 
