'''<summary>
'''PlayerPage 部分类。
'''</summary>
Partial Public Class PlayerPage
    Inherits System.Windows.Controls.UserControl
    
    '''<summary>
    '''ControlRoot 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents ControlRoot As Global.System.Windows.Controls.UserControl
    
    '''<summary>
    '''LayoutRoot 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents LayoutRoot As Global.System.Windows.Controls.Grid
    
    '''<summary>
    '''FullScreenStates 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents FullScreenStates As Global.System.Windows.VisualStateGroup
    
    '''<summary>
    '''Normal 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Normal As Global.System.Windows.VisualState
    
    '''<summary>
    '''FullScreen 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents FullScreen As Global.System.Windows.VisualState
    
    '''<summary>
    '''FullScreenWithControlPanel 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents FullScreenWithControlPanel As Global.System.Windows.VisualState
    
    '''<summary>
    '''VideoAreaBorder 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents VideoAreaBorder As Global.System.Windows.Controls.Border
    
    '''<summary>
    '''VideoArea 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents VideoArea As Global.System.Windows.Shapes.Rectangle
    
    '''<summary>
    '''customizableSlider 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents customizableSlider As Global.TalvoMex.I264Player.SilverlightGui.CustomizableSlider
    
    '''<summary>
    '''canvas 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents canvas As Global.System.Windows.Controls.Canvas
    
    '''<summary>
    '''Button_Settings 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_Settings As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Button_FullScreen 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_FullScreen As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Button_VideoSettings 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_VideoSettings As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Button_Prev 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_Prev As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Button_PlayPause 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_PlayPause As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Button_Next 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_Next As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''Button_Mute 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents Button_Mute As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''VolumeBar 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents VolumeBar As Global.TalvoMex.I264Player.SilverlightGui.CustomizableSlider
    
    '''<summary>
    '''StatusMessageTextBlock 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents StatusMessageTextBlock As Global.System.Windows.Controls.TextBlock
    
    '''<summary>
    '''SpeedTextBlock 控件。
    '''</summary>
    '''<remarks>
    '''自动生成的字段。
    '''若要修改，请将字段声明从设计器文件移到代码隐藏文件。
    '''</remarks>
    Friend WithEvents SpeedTextBlock As Global.System.Windows.Controls.TextBlock
End Class
