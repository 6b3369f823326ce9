
'''<summary>
'''MainPage_3
'''</summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainPage_3
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''LayoutRoot 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''WindowStates 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents WindowStates As Global.System.Windows.VisualStateGroup
    
    '''<summary>
    '''Normal 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents Normal As Global.System.Windows.VisualState
    
    '''<summary>
    '''Compact 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents Compact As Global.System.Windows.VisualState
    
    '''<summary>
    '''FullScreen 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents FullScreen As Global.System.Windows.VisualState
    
    '''<summary>
    '''FullScreenWithControlPanel 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents FullScreenWithControlPanel As Global.System.Windows.VisualState
    
    '''<summary>
    '''SelfBinder 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents SelfBinder As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''PageContainer 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents PageContainer As Global.System.Windows.Controls.ContentControl
    
    '''<summary>
    '''BottomPanelContainer 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents BottomPanelContainer As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''PlayerControlPanel 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents PlayerControlPanel As Global.TalvoMex.I264Player.SilverlightGui.PlayerControlPanel3
    
    '''<summary>
    '''MainMenuButton 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents MainMenuButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''MenuContainer 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents MenuContainer As Global.TalvoMex.I264Player.SilverlightGui.Menu3
    
    '''<summary>
    '''WindowResizeHandle 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_3.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_3.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents WindowResizeHandle As Global.System.Windows.Controls.Grid
    
    Private _contentLoaded As Boolean
    
    '''<summary>
    '''InitializeComponent()를 호출할 때 자동으로 생성됩니다. 
    '''XAML에 정의된 모든 개체에 대한 참조
    '''</summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>
    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = true
        Global.System.Windows.Application.LoadComponent(Me, New System.Uri("/I264Player.SilverlightGui;component/MainPage_3.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"),Global.System.Windows.Controls.Grid)
        Me.WindowStates = CType(Me.FindName("WindowStates"),Global.System.Windows.VisualStateGroup)
        Me.Normal = CType(Me.FindName("Normal"),Global.System.Windows.VisualState)
        Me.Compact = CType(Me.FindName("Compact"),Global.System.Windows.VisualState)
        Me.FullScreen = CType(Me.FindName("FullScreen"),Global.System.Windows.VisualState)
        Me.FullScreenWithControlPanel = CType(Me.FindName("FullScreenWithControlPanel"),Global.System.Windows.VisualState)
        Me.SelfBinder = CType(Me.FindName("SelfBinder"),Global.System.Windows.Controls.Grid)
        Me.PageContainer = CType(Me.FindName("PageContainer"),Global.System.Windows.Controls.ContentControl)
        Me.BottomPanelContainer = CType(Me.FindName("BottomPanelContainer"),Global.System.Windows.Controls.Grid)
        Me.PlayerControlPanel = CType(Me.FindName("PlayerControlPanel"),Global.TalvoMex.I264Player.SilverlightGui.PlayerControlPanel3)
        Me.MainMenuButton = CType(Me.FindName("MainMenuButton"),Global.System.Windows.Controls.Button)
        Me.MenuContainer = CType(Me.FindName("MenuContainer"),Global.TalvoMex.I264Player.SilverlightGui.Menu3)
        Me.WindowResizeHandle = CType(Me.FindName("WindowResizeHandle"),Global.System.Windows.Controls.Grid)
    End Sub
End Class
