' Serves as a base for local wrappers around host services. A subclass must itself implement T.
' GetWrappedService stores the host proxy in RealService and returns the wrapper as T, so wrapper
' members can call through to RealService.
Imports System
Imports System.Diagnostics

Namespace Interop
Public MustInherit Class ServiceWrapperBase(Of T)
    Implements IServiceWrapper(Of T)

    Private _realService As T
    Protected Property RealService As T
        Get
            Return Me._realService
        End Get
        Private Set(value As T)
            Me._realService = value
        End Set
    End Property

    Public Function GetWrappedService(realService As T) As T Implements IServiceWrapper(Of T).GetWrappedService
        Me.RealService = realService
        Return CType(CObj(Me), T)
    End Function
    Public Sub New()
        ' For example, a class deriving from ServiceWrapperBase(Of IFoo) that does not implement
        ' IFoo asserts and then throws here.
        If Not GetType(T).IsAssignableFrom(Me.GetType) Then
            Debug.Assert(False, String.Format("{0} must implement {1}", Me.GetType(), GetType(T)))
            Throw New InvalidOperationException(String.Format("{0} must implement {1}", Me.GetType(), GetType(T)))
        End If
    End Sub
End Class
End Namespace
