
'''<summary>
'''MessageBox
'''</summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class MessageBox
    Inherits System.Windows.Controls.ChildWindow
    
    '''<summary>
    '''LayoutRoot 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MessageBox.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MessageBox.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''SelfBinder 컨트롤입니다.
    '''</summary>
    '''<remarks>
    '''자동으로 생성된 필드입니다.
    '''경우에 따라 이 필드의 형식 또는 이름을 수정해야 하는 경우 MessageBox.xaml.Designer.vb의 해당 필드 정의를 수정하고
    '''해당 필드에 할당된 모든 코드를 MessageBox.xaml.vb로 이동합니다.
    '''</remarks>
    Friend WithEvents SelfBinder As Global.System.Windows.Controls.Grid
    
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
        Global.System.Windows.Application.LoadComponent(Me, New System.Uri("/I264Player.SilverlightGui;component/MessageBox.xaml", System.UriKind.Relative))
        Me.LayoutRoot = CType(Me.FindName("LayoutRoot"),Global.System.Windows.Controls.Grid)
        Me.SelfBinder = CType(Me.FindName("SelfBinder"),Global.System.Windows.Controls.Grid)
    End Sub
End Class
