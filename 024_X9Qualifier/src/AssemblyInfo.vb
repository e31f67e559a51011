#Region "Using directives"
Imports System.Reflection
Imports System.Runtime.InteropServices

#End Region

' General information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

' Review the values of the assembly attributes

<Assembly: AssemblyTitle("X9Qualifier")>
<Assembly: AssemblyDescription("X9Qualifier")>
<Assembly: AssemblyConfiguration("")>
<Assembly: AssemblyCompany("Example Software, Inc.")>
<Assembly: AssemblyProduct("X9Qualifier")>
<Assembly: AssemblyCopyright("Copyright Example Software, Inc. 2012")>
<Assembly: AssemblyTrademark("X9Qualifier")>
<Assembly: AssemblyCulture("")>
<Assembly: CLSCompliant(True)>

'The following GUID is for the ID of the typelib if this project is exposed to COM
<Assembly: Guid("8E11C583-A7A8-4974-8E51-A310ED105CF4")>

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version
'      Build Number
'      Revision
'
<Assembly: AssemblyVersion("4.0.1.87")>
<Assembly: AssemblyFileVersion("4.0.1.10")>
