'''<summary>
'''PlayListViewer 部分类。
'''</summary>
Partial Public Class PlayListViewer
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''LayoutRoot 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
End Class
