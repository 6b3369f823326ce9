<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SilverlightFrontEndWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
            ' The services the GUI was given end with the window, so their storage reaches the disk.
            If disposing AndAlso _serviceProvider IsNot Nothing Then
                _serviceProvider.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.silverlightControl = New SilverlightPlugin.SilverlightPlugin()
        Me.SuspendLayout()
        '
        'silverlightControl
        '
        Me.silverlightControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.silverlightControl.Location = New System.Drawing.Point(0, 0)
        Me.silverlightControl.Name = "silverlightControl"
        Me.silverlightControl.Size = New System.Drawing.Size(800, 600)
        Me.silverlightControl.TabIndex = 0
        '
        'SilverlightFrontEndWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(4, Byte), Integer), CType(CType(4, Byte), Integer), CType(CType(4, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.silverlightControl)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "SilverlightFrontEndWindow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "I264Player"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents silverlightControl As SilverlightPlugin.SilverlightPlugin
End Class
