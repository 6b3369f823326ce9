<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NewMovieNotificationWindow
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意:  以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.panMovieListContainer = New System.Windows.Forms.FlowLayoutPanel()
        Me.lblLaunch = New System.Windows.Forms.Label()
        Me.tmrFadeIn = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("SimHei", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(134, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(50, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(155, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "完美高清电影更新"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'panMovieListContainer
        '
        Me.panMovieListContainer.BackColor = System.Drawing.Color.Transparent
        Me.panMovieListContainer.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.panMovieListContainer.Location = New System.Drawing.Point(0, 62)
        Me.panMovieListContainer.Name = "panMovieListContainer"
        Me.panMovieListContainer.Padding = New System.Windows.Forms.Padding(5)
        Me.panMovieListContainer.Size = New System.Drawing.Size(205, 143)
        Me.panMovieListContainer.TabIndex = 1
        Me.panMovieListContainer.WrapContents = False
        '
        'lblLaunch
        '
        Me.lblLaunch.BackColor = System.Drawing.Color.Transparent
        Me.lblLaunch.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblLaunch.Font = New System.Drawing.Font("Microsoft YaHei", 9.75!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLaunch.ForeColor = System.Drawing.Color.White
        Me.lblLaunch.Location = New System.Drawing.Point(0, 221)
        Me.lblLaunch.Name = "lblLaunch"
        Me.lblLaunch.Size = New System.Drawing.Size(205, 23)
        Me.lblLaunch.TabIndex = 1
        Me.lblLaunch.Text = "立刻查看"
        Me.lblLaunch.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tmrFadeIn
        '
        Me.tmrFadeIn.Interval = 25
        '
        'NewMovieNotificationWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.AnnouncementBackground
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(205, 250)
        Me.Controls.Add(Me.panMovieListContainer)
        Me.Controls.Add(Me.lblLaunch)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "NewMovieNotificationWindow"
        Me.Opacity = 0R
        Me.ShowInTaskbar = False
        Me.Text = "NewMovieNotificationWindows"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents panMovieListContainer As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents lblLaunch As System.Windows.Forms.Label
    Friend WithEvents tmrFadeIn As System.Windows.Forms.Timer
End Class
