
'''<summary>
'''MainPage_2
'''</summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MainPage_2
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''LayoutRoot 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''FullScreenStates 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents FullScreenStates As Global.System.Windows.VisualStateGroup
    
    '''<summary>
    '''Normal 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents Normal As Global.System.Windows.VisualState
    
    '''<summary>
    '''FullScreen 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents FullScreen As Global.System.Windows.VisualState
    
    '''<summary>
    '''ContentGrid 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents ContentGrid As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''Menubar 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents Menubar As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''MenubarSeparatorButton 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents MenubarSeparatorButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''BackgroundMask 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents BackgroundMask As Global.System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''Panel_Sidebar 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents Panel_Sidebar As Global.System.Windows.Controls.ContentControl
    
    '''<summary>
    '''SidebarSeparatorButton 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents SidebarSeparatorButton As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''PageContainerBorder 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents PageContainerBorder As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''PageContainer 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents PageContainer As Global.System.Windows.Controls.TransitioningContentControl
    
    '''<summary>
    '''PlayerTitleImage 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MainPage_2.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MainPage_2.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents PlayerTitleImage As Global.System.Windows.Controls.Image
    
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
        Global.System.Windows.Application.LoadComponent(Me, New System.Uri("/I264Player.SilverlightGui;component/MainPage_2.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"),Global.System.Windows.Controls.Grid)
        Me.FullScreenStates = CType(Me.FindName("FullScreenStates"),Global.System.Windows.VisualStateGroup)
        Me.Normal = CType(Me.FindName("Normal"),Global.System.Windows.VisualState)
        Me.FullScreen = CType(Me.FindName("FullScreen"),Global.System.Windows.VisualState)
        Me.ContentGrid = CType(Me.FindName("ContentGrid"),Global.System.Windows.Controls.Grid)
        Me.Menubar = CType(Me.FindName("Menubar"),Global.System.Windows.Controls.Border)
        Me.MenubarSeparatorButton = CType(Me.FindName("MenubarSeparatorButton"),Global.System.Windows.Controls.Button)
        Me.BackgroundMask = CType(Me.FindName("BackgroundMask"),Global.System.Windows.Shapes.Rectangle)
        Me.Panel_Sidebar = CType(Me.FindName("Panel_Sidebar"),Global.System.Windows.Controls.ContentControl)
        Me.SidebarSeparatorButton = CType(Me.FindName("SidebarSeparatorButton"),Global.System.Windows.Controls.Button)
        Me.PageContainerBorder = CType(Me.FindName("PageContainerBorder"),Global.System.Windows.Controls.Border)
        Me.PageContainer = CType(Me.FindName("PageContainer"),Global.System.Windows.Controls.TransitioningContentControl)
        Me.PlayerTitleImage = CType(Me.FindName("PlayerTitleImage"),Global.System.Windows.Controls.Image)
    End Sub
End Class
