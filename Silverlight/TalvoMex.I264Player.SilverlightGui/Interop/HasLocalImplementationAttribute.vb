Imports System

Namespace Interop
''' <summary>
''' Indicates that a service has local implementation
''' </summary>
<AttributeUsage(AttributeTargets.Interface, AllowMultiple:=False, Inherited:=False)>
Public Class HasLocalImplementationAttribute
    Inherits Attribute
End Class
End Namespace
