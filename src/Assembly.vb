Imports SolbeLia.Library

Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Setting ComVisible to false makes the types in this assembly not visible 
' to COM components.  If you need to access a type in this assembly from 
' COM, set the ComVisible attribute to true on that type.

<Assembly: ComVisible(False)> 

<Assembly: ApplicationId("{5E337C1C-C75D-4E20-9AE9-97E4429B65B4}")> 
