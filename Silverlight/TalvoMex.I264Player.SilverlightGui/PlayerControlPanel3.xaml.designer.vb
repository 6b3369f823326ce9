Option Strict On
Option Explicit On


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PlayerControlPanel3
    Inherits System.Windows.Controls.UserControl

    '''<summary>
    '''LayoutRoot name specification.
    '''</summary>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid

    '''<summary>
    '''ActiveStates name specification.
    '''</summary>
    Friend WithEvents ActiveStates As Global.System.Windows.VisualStateGroup

    '''<summary>
    '''Active name specification.
    '''</summary>
    Friend WithEvents Active As Global.System.Windows.VisualState

    '''<summary>
    '''Inactive name specification.
    '''</summary>
    Friend WithEvents Inactive As Global.System.Windows.VisualState

    '''<summary>
    '''SelfBinder name specification.
    '''</summary>
    Friend WithEvents SelfBinder As Global.System.Windows.Controls.Grid

    '''<summary>
    '''PlayerControlPanel name specification.
    '''</summary>
    Friend WithEvents PlayerControlPanel As Global.System.Windows.Controls.Grid

    '''<summary>
    '''FastModeToggleButton name specification.
    '''</summary>
    Friend WithEvents FastModeToggleButton As Global.System.Windows.Controls.Primitives.ToggleButton

    '''<summary>
    '''InactiveMask name specification.
    '''</summary>
    Friend WithEvents InactiveMask As Global.System.Windows.Shapes.Rectangle

    Private _contentLoaded As Boolean

    '''<summary>
    ''' InitializeComponent
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Global.System.Windows.Application.LoadComponent(Me, New Global.System.Uri("/I264Player.SilverlightGui;component/Pages/PlayerControlPanel3.xaml", Global.System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"), Global.System.Windows.Controls.Grid)
        Me.ActiveStates = CType(Me.FindName("ActiveStates"), Global.System.Windows.VisualStateGroup)
        Me.Active = CType(Me.FindName("Active"), Global.System.Windows.VisualState)
        Me.Inactive = CType(Me.FindName("Inactive"), Global.System.Windows.VisualState)
        Me.SelfBinder = CType(Me.FindName("SelfBinder"), Global.System.Windows.Controls.Grid)
        Me.PlayerControlPanel = CType(Me.FindName("PlayerControlPanel"), Global.System.Windows.Controls.Grid)
        Me.FastModeToggleButton = CType(Me.FindName("FastModeToggleButton"), Global.System.Windows.Controls.Primitives.ToggleButton)
        Me.InactiveMask = CType(Me.FindName("InactiveMask"), Global.System.Windows.Shapes.Rectangle)
    End Sub
End Class
