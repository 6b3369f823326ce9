' Carries the data for a menu change notification: the element that triggered it, the presenter
' and content container involved, and the stack of menu levels. The values are set once in the
' constructor and exposed read-only.
Imports System.Windows
Imports System.Windows.Controls
Imports TalvoMex.I264Player.SilverlightGui.Controls

Public Class MenuChangedEventArgs
    Inherits EventArgs

    Private _sourceObject As DependencyObject
    Private _menuPresenter As MenuPresenter
    Private _container As ContentControl
    Private _menuStack As Stack(Of Object)

    Public ReadOnly Property SourceObject As DependencyObject
        Get
            Return _sourceObject
        End Get
    End Property

    Public ReadOnly Property MenuPresenter As MenuPresenter
        Get
            Return _menuPresenter
        End Get
    End Property

    Public ReadOnly Property Container As ContentControl
        Get
            Return _container
        End Get
    End Property

    Public ReadOnly Property MenuStack As Stack(Of Object)
        Get
            Return _menuStack
        End Get
    End Property

    Public Sub New(sourceObject As DependencyObject, menuPresenter As MenuPresenter, container As ContentControl, menuStack As Stack(Of Object))
        _sourceObject = sourceObject
        _menuPresenter = menuPresenter
        _container = container
        ' The stack is kept by reference, so a handler that pushes or pops through MenuStack
        ' changes the same stack the raiser passed in.
        _menuStack = menuStack
    End Sub
End Class
