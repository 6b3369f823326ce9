' Exposes the shared SessionManager singleton through an instance property, for code that needs an
' object rather than a shared member.
Imports System.ComponentModel.Composition

Namespace Profile
    Public Class SessionManagerProvider
        Public ReadOnly Property SessionManager As SessionManager
            Get
                Return SessionManager.Instance
            End Get
        End Property
    End Class
End Namespace
