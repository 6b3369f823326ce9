' Switches the main page between the "Normal" and "Compact" states of its "WindowStates" visual
' state group, keeping the native window's resize-handle flag and
' CompactModeState.IsEnabledInternal in step with the chosen state. Execute reads the group's
' current state to decide which way to go. A full-screen change disables the command and clears
' both flags without touching the visual state. A player state of None sends the page back to
' Normal.
Imports System.Windows.Input
Imports System.ComponentModel.Composition
Imports System.Windows
Imports System.Windows.Controls
Imports System.Linq
Imports TalvoMex.I264Player.SilverlightGui.Interop
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Host

''' <summary>
''' Command that toggles compact mode
''' </summary>
Public Class ToggleCompactModeCommand : Implements ICommand

#Region " ViewModel & Events "

    ''' <summary>
    ''' WithEvents attaches _viewModel_StateChanged to whichever view model is assigned, and moves
    ''' the handler when the value is replaced.
    ''' </summary>
    Private WithEvents _viewModel As PlayerCoreViewModelBehavior

    <Import()> _
    Public Property ViewModel() As PlayerCoreViewModelBehavior
        Get
            Return _viewModel
        End Get
        Set(ByVal Value As PlayerCoreViewModelBehavior)
            _viewModel = Value
        End Set
    End Property

#End Region

#Region "Implements ICommand "

    ''' <summary>
    ''' The constructor raises CanExecuteChanged on every full-screen change, so bound controls
    ''' query this again.
    ''' </summary>
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' not available in full screen mode
        If FullScreenService.Instance.IsActive Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

    ''' <summary>
    ''' A group with no current state counts as Normal, so the first Execute goes to Compact. Any
    ''' state name other than "Normal" counts as not normal. Reading this forces the lazy group
    ''' lookup.
    ''' </summary>
    Private ReadOnly Property IsNormalState() As Boolean
        Get
            If _stateGroup.Value.CurrentState IsNot Nothing AndAlso _
                _stateGroup.Value.CurrentState.Name <> "Normal" Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        If IsNormalState Then
            ToCompactMode()
        Else
            ToNormalMode()
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Resolved on first use and then cached. MainPage.Content must be a FrameworkElement with a
    ''' group named "WindowStates", or First throws.
    ''' </summary>
    Private _stateGroup As New Lazy(Of VisualStateGroup)(
        Function()
            If MainPage Is Nothing Then
                CompositionManager.SatisfyImports(Me)
            End If

            Return VisualStateManager.GetVisualStateGroups(CType(MainPage.Content, FrameworkElement)).Cast(Of VisualStateGroup)() _
                .Where(Function(g) g.Name = "WindowStates") _
                .First()
        End Function)

    ''' <summary>
    ''' Looked up on the first access to the resize-handle property or SetWindowSize, then reused.
    ''' </summary>
    Private _service As New Lazy(Of IApplicationWindow)(
       Function()
           Return ServiceManager.GetService(Of IApplicationWindow)()
       End Function)

    Public Property NativeShowResizeHandle() As Boolean
        Get
            Return _service.Value.ShowResizeHandle
        End Get
        Set(ByVal value As Boolean)
            _service.Value.ShowResizeHandle = value
        End Set
    End Property

    Public Sub New()
        ' Every full-screen change notifies bound controls, hides the native handle and clears the
        ' compact flag, so compact flags never carry across a full-screen switch.
        AddHandler FullScreenService.Instance.IsActiveChanged, _
            Sub()
                ' Disable compact mode
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
                NativeShowResizeHandle = False
                CompactModeState.IsEnabledInternal = False
            End Sub
    End Sub

    ''' <summary>
    ''' Go to compact mode
    ''' </summary>
    Private Sub ToCompactMode()
        ' The visual state changes first; the native handle and the shared flag follow.
        VisualStateManager.GoToState(Me.MainPage, "Compact", True)
        Me.NativeShowResizeHandle = True
        CompactModeState.IsEnabledInternal = True
    End Sub

    ''' <summary>
    ''' Go to normal mode
    ''' </summary>
    Private Sub ToNormalMode()
        ' 逆にする: native側でリサイズハンドル描画して Normal Mode 側でリサイズに利用している場合(Chrome等)、ここでリサイズ操作
        Dim newSize As Size = CType(Application.Current.RootVisual.RenderSize, Size)
        Dim isResized = False
        ' Enforces a minimum of 670 by 360. Example: a render size of 500x400 raises only the
        ' width, so SetWindowSize(670, 400) runs. A size of 800x400 needs no change, and the
        ' window is not resized.
        If (newSize.Width < 670) Then
            newSize.Width = 670
            isResized = True
        End If
        If (newSize.Height < 360) Then
            newSize.Height = 360
            isResized = True
        End If
        If (isResized) Then
            _service.Value.SetWindowSize(CInt(newSize.Width), CInt(newSize.Height))
        End If

        ' Normal Modeに設定
        Me.NativeShowResizeHandle = False
        VisualStateManager.GoToState(Me.MainPage, "Normal", True)
        CompactModeState.IsEnabledInternal = False
    End Sub

    ' when PlayerState comes to 'None', change Normal mode
    Private Sub _viewModel_StateChanged(ByVal sender As System.Object, ByVal e As PlayerCoreStateChangedEventArgs) Handles _viewModel.StateChanged
        ' Only the change to None acts, and only when the page is not already Normal, so repeated
        ' None events do not resize again.
        If (e.NewState = PlayerState.None) Then
            If Not Me.IsNormalState Then
                Me.ToNormalMode()
            End If
        End If
    End Sub

#Region " MainPage "

    Private _MainPage As MainPage_3

    <Import()> _
    Public Property MainPage() As MainPage_3
        Get
            Return _MainPage
        End Get
        Set(ByVal value As MainPage_3)
            _MainPage = value
        End Set
    End Property


#End Region

End Class
