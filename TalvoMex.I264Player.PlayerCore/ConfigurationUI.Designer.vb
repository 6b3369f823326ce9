<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConfigurationUI
    Inherits Common.Configuration.ConfigurationUIBase

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ConfigurationUI))
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.tbPosition = New XComponent.SliderBar.MACTrackBar()
        Me.SubtitleSettingsElementBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.tbShadowAlpha = New XComponent.SliderBar.MACTrackBar()
        Me.ConfigurationBindingsBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cbtnShadowColor = New TalvoMex.I264Player.PlayerCore.ColorButton()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.tbShadow = New XComponent.SliderBar.MACTrackBar()
        Me.cbtnOutlineColor = New TalvoMex.I264Player.PlayerCore.ColorButton()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cbtnPrimaryColor = New TalvoMex.I264Player.PlayerCore.ColorButton()
        Me.cboAlignment = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cboFont = New System.Windows.Forms.ComboBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.tbSize = New XComponent.SliderBar.MACTrackBar()
        Me.tbBorderThickness = New XComponent.SliderBar.MACTrackBar()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.Label22 = New System.Windows.Forms.Label()
        Me.Label23 = New System.Windows.Forms.Label()
        Me.Label24 = New System.Windows.Forms.Label()
        Me.Label25 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.cboAO = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.cboVO = New System.Windows.Forms.ComboBox()
        Me.nudBufferSize = New System.Windows.Forms.NumericUpDown()
        Me.MPlayerConfigurationBindingSource = New System.Windows.Forms.BindingSource(Me.components)
        Me.Label16 = New System.Windows.Forms.Label()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        CType(Me.SubtitleSettingsElementBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ConfigurationBindingsBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        CType(Me.nudBufferSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MPlayerConfigurationBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TabControl1
        '
        Me.TabControl1.AccessibleDescription = Nothing
        Me.TabControl1.AccessibleName = Nothing
        resources.ApplyResources(Me.TabControl1, "TabControl1")
        Me.TabControl1.BackgroundImage = Nothing
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Font = Nothing
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.AccessibleDescription = Nothing
        Me.TabPage1.AccessibleName = Nothing
        resources.ApplyResources(Me.TabPage1, "TabPage1")
        Me.TabPage1.BackgroundImage = Nothing
        Me.TabPage1.Controls.Add(Me.TableLayoutPanel1)
        Me.TabPage1.Font = Nothing
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AccessibleDescription = Nothing
        Me.TableLayoutPanel1.AccessibleName = Nothing
        resources.ApplyResources(Me.TableLayoutPanel1, "TableLayoutPanel1")
        Me.TableLayoutPanel1.BackgroundImage = Nothing
        Me.TableLayoutPanel1.Controls.Add(Me.Label12, 0, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.tbPosition, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tbShadowAlpha, 1, 9)
        Me.TableLayoutPanel1.Controls.Add(Me.Label11, 0, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.Label10, 0, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.cbtnShadowColor, 1, 8)
        Me.TableLayoutPanel1.Controls.Add(Me.Label9, 0, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.tbShadow, 1, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.cbtnOutlineColor, 1, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.Label3, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label8, 0, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.Label6, 0, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.cbtnPrimaryColor, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.cboAlignment, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label4, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cboFont, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Label19, 0, 10)
        Me.TableLayoutPanel1.Controls.Add(Me.Label20, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.tbSize, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tbBorderThickness, 2, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label21, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Label22, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label23, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label24, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.Label25, 3, 2)
        Me.TableLayoutPanel1.Font = Nothing
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        '
        'Label12
        '
        Me.Label12.AccessibleDescription = Nothing
        Me.Label12.AccessibleName = Nothing
        resources.ApplyResources(Me.Label12, "Label12")
        Me.Label12.Font = Nothing
        Me.Label12.Name = "Label12"
        '
        'tbPosition
        '
        Me.tbPosition.AccessibleDescription = Nothing
        Me.tbPosition.AccessibleName = Nothing
        resources.ApplyResources(Me.tbPosition, "tbPosition")
        Me.tbPosition.BackColor = System.Drawing.Color.Transparent
        Me.tbPosition.BorderColor = System.Drawing.SystemColors.ActiveBorder
        Me.tbPosition.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.SubtitleSettingsElementBindingSource, "Position", True))
        Me.tbPosition.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.tbPosition.IndentHeight = 6
        Me.tbPosition.IndentWidth = 0
        Me.tbPosition.Maximum = 100
        Me.tbPosition.Minimum = 0
        Me.tbPosition.Name = "tbPosition"
        Me.tbPosition.TextTickStyle = System.Windows.Forms.TickStyle.None
        Me.tbPosition.TickColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.tbPosition.TickFrequency = 100
        Me.tbPosition.TickHeight = 4
        Me.tbPosition.TickStyle = System.Windows.Forms.TickStyle.None
        Me.tbPosition.TrackerColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer))
        Me.tbPosition.TrackerSize = New System.Drawing.Size(12, 12)
        Me.tbPosition.TrackLineColor = System.Drawing.Color.FromArgb(CType(CType(90, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(90, Byte), Integer))
        Me.tbPosition.TrackLineHeight = 3
        Me.tbPosition.Value = 0
        '
        'SubtitleSettingsElementBindingSource
        '
        Me.SubtitleSettingsElementBindingSource.DataSource = GetType(SubtitleSettings)
        '
        'tbShadowAlpha
        '
        Me.tbShadowAlpha.AccessibleDescription = Nothing
        Me.tbShadowAlpha.AccessibleName = Nothing
        resources.ApplyResources(Me.tbShadowAlpha, "tbShadowAlpha")
        Me.tbShadowAlpha.BackColor = System.Drawing.Color.Transparent
        Me.tbShadowAlpha.BorderColor = System.Drawing.SystemColors.ActiveBorder
        Me.TableLayoutPanel1.SetColumnSpan(Me.tbShadowAlpha, 3)
        Me.tbShadowAlpha.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.ConfigurationBindingsBindingSource, "ShadowAlpha", True))
        Me.tbShadowAlpha.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.tbShadowAlpha.IndentHeight = 6
        Me.tbShadowAlpha.IndentWidth = 0
        Me.tbShadowAlpha.Maximum = 255
        Me.tbShadowAlpha.Minimum = 0
        Me.tbShadowAlpha.MinimumSize = New System.Drawing.Size(0, 24)
        Me.tbShadowAlpha.Name = "tbShadowAlpha"
        Me.tbShadowAlpha.TextTickStyle = System.Windows.Forms.TickStyle.None
        Me.tbShadowAlpha.TickColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.tbShadowAlpha.TickHeight = 4
        Me.tbShadowAlpha.TickStyle = System.Windows.Forms.TickStyle.None
        Me.tbShadowAlpha.TrackerColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer))
        Me.tbShadowAlpha.TrackerSize = New System.Drawing.Size(12, 12)
        Me.tbShadowAlpha.TrackLineColor = System.Drawing.Color.FromArgb(CType(CType(90, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(90, Byte), Integer))
        Me.tbShadowAlpha.TrackLineHeight = 3
        Me.tbShadowAlpha.Value = 0
        '
        'ConfigurationBindingsBindingSource
        '
        Me.ConfigurationBindingsBindingSource.DataSource = GetType(ConfigurationUI.ConfigurationBindings)
        '
        'Label11
        '
        Me.Label11.AccessibleDescription = Nothing
        Me.Label11.AccessibleName = Nothing
        resources.ApplyResources(Me.Label11, "Label11")
        Me.Label11.Font = Nothing
        Me.Label11.Name = "Label11"
        '
        'Label10
        '
        Me.Label10.AccessibleDescription = Nothing
        Me.Label10.AccessibleName = Nothing
        resources.ApplyResources(Me.Label10, "Label10")
        Me.Label10.Font = Nothing
        Me.Label10.Name = "Label10"
        '
        'cbtnShadowColor
        '
        Me.cbtnShadowColor.AccessibleDescription = Nothing
        Me.cbtnShadowColor.AccessibleName = Nothing
        resources.ApplyResources(Me.cbtnShadowColor, "cbtnShadowColor")
        Me.cbtnShadowColor.BackgroundImage = Nothing
        Me.cbtnShadowColor.Color = System.Drawing.Color.Black
        Me.TableLayoutPanel1.SetColumnSpan(Me.cbtnShadowColor, 3)
        Me.cbtnShadowColor.DataBindings.Add(New System.Windows.Forms.Binding("Color", Me.ConfigurationBindingsBindingSource, "ShadowColor", True))
        Me.cbtnShadowColor.Font = Nothing
        Me.cbtnShadowColor.MinimumSize = New System.Drawing.Size(0, 21)
        Me.cbtnShadowColor.Name = "cbtnShadowColor"
        Me.cbtnShadowColor.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AccessibleDescription = Nothing
        Me.Label9.AccessibleName = Nothing
        resources.ApplyResources(Me.Label9, "Label9")
        Me.Label9.Font = Nothing
        Me.Label9.Name = "Label9"
        '
        'tbShadow
        '
        Me.tbShadow.AccessibleDescription = Nothing
        Me.tbShadow.AccessibleName = Nothing
        resources.ApplyResources(Me.tbShadow, "tbShadow")
        Me.tbShadow.BackColor = System.Drawing.Color.Transparent
        Me.tbShadow.BorderColor = System.Drawing.SystemColors.ActiveBorder
        Me.TableLayoutPanel1.SetColumnSpan(Me.tbShadow, 3)
        Me.tbShadow.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.SubtitleSettingsElementBindingSource, "Shadow", True))
        Me.tbShadow.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.tbShadow.IndentHeight = 6
        Me.tbShadow.IndentWidth = 0
        Me.tbShadow.Maximum = 8
        Me.tbShadow.Minimum = 0
        Me.tbShadow.MinimumSize = New System.Drawing.Size(0, 24)
        Me.tbShadow.Name = "tbShadow"
        Me.tbShadow.TextTickStyle = System.Windows.Forms.TickStyle.None
        Me.tbShadow.TickColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.tbShadow.TickHeight = 4
        Me.tbShadow.TickStyle = System.Windows.Forms.TickStyle.None
        Me.tbShadow.TrackerColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer))
        Me.tbShadow.TrackerSize = New System.Drawing.Size(12, 12)
        Me.tbShadow.TrackLineColor = System.Drawing.Color.FromArgb(CType(CType(90, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(90, Byte), Integer))
        Me.tbShadow.TrackLineHeight = 3
        Me.tbShadow.Value = 0
        '
        'cbtnOutlineColor
        '
        Me.cbtnOutlineColor.AccessibleDescription = Nothing
        Me.cbtnOutlineColor.AccessibleName = Nothing
        resources.ApplyResources(Me.cbtnOutlineColor, "cbtnOutlineColor")
        Me.cbtnOutlineColor.BackgroundImage = Nothing
        Me.cbtnOutlineColor.Color = System.Drawing.Color.Black
        Me.TableLayoutPanel1.SetColumnSpan(Me.cbtnOutlineColor, 3)
        Me.cbtnOutlineColor.DataBindings.Add(New System.Windows.Forms.Binding("Color", Me.SubtitleSettingsElementBindingSource, "BorderColor", True))
        Me.cbtnOutlineColor.Font = Nothing
        Me.cbtnOutlineColor.MinimumSize = New System.Drawing.Size(0, 21)
        Me.cbtnOutlineColor.Name = "cbtnOutlineColor"
        Me.cbtnOutlineColor.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.AccessibleDescription = Nothing
        Me.Label3.AccessibleName = Nothing
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Font = Nothing
        Me.Label3.Name = "Label3"
        '
        'Label1
        '
        Me.Label1.AccessibleDescription = Nothing
        Me.Label1.AccessibleName = Nothing
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Font = Nothing
        Me.Label1.Name = "Label1"
        '
        'Label8
        '
        Me.Label8.AccessibleDescription = Nothing
        Me.Label8.AccessibleName = Nothing
        resources.ApplyResources(Me.Label8, "Label8")
        Me.Label8.Font = Nothing
        Me.Label8.Name = "Label8"
        '
        'Label6
        '
        Me.Label6.AccessibleDescription = Nothing
        Me.Label6.AccessibleName = Nothing
        resources.ApplyResources(Me.Label6, "Label6")
        Me.Label6.Font = Nothing
        Me.Label6.Name = "Label6"
        '
        'cbtnPrimaryColor
        '
        Me.cbtnPrimaryColor.AccessibleDescription = Nothing
        Me.cbtnPrimaryColor.AccessibleName = Nothing
        resources.ApplyResources(Me.cbtnPrimaryColor, "cbtnPrimaryColor")
        Me.cbtnPrimaryColor.BackgroundImage = Nothing
        Me.cbtnPrimaryColor.Color = System.Drawing.Color.Black
        Me.TableLayoutPanel1.SetColumnSpan(Me.cbtnPrimaryColor, 3)
        Me.cbtnPrimaryColor.DataBindings.Add(New System.Windows.Forms.Binding("Color", Me.SubtitleSettingsElementBindingSource, "Color", True))
        Me.cbtnPrimaryColor.Font = Nothing
        Me.cbtnPrimaryColor.MinimumSize = New System.Drawing.Size(0, 21)
        Me.cbtnPrimaryColor.Name = "cbtnPrimaryColor"
        Me.cbtnPrimaryColor.UseVisualStyleBackColor = True
        '
        'cboAlignment
        '
        Me.cboAlignment.AccessibleDescription = Nothing
        Me.cboAlignment.AccessibleName = Nothing
        resources.ApplyResources(Me.cboAlignment, "cboAlignment")
        Me.cboAlignment.BackgroundImage = Nothing
        Me.TableLayoutPanel1.SetColumnSpan(Me.cboAlignment, 3)
        Me.cboAlignment.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConfigurationBindingsBindingSource, "Alignment", True))
        Me.cboAlignment.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAlignment.Font = Nothing
        Me.cboAlignment.FormattingEnabled = True
        Me.cboAlignment.Items.AddRange(New Object() {resources.GetString("cboAlignment.Items"), resources.GetString("cboAlignment.Items1"), resources.GetString("cboAlignment.Items2")})
        Me.cboAlignment.Name = "cboAlignment"
        '
        'Label2
        '
        Me.Label2.AccessibleDescription = Nothing
        Me.Label2.AccessibleName = Nothing
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Font = Nothing
        Me.Label2.Name = "Label2"
        '
        'Label4
        '
        Me.Label4.AccessibleDescription = Nothing
        Me.Label4.AccessibleName = Nothing
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Font = Nothing
        Me.Label4.Name = "Label4"
        '
        'cboFont
        '
        Me.cboFont.AccessibleDescription = Nothing
        Me.cboFont.AccessibleName = Nothing
        resources.ApplyResources(Me.cboFont, "cboFont")
        Me.cboFont.BackgroundImage = Nothing
        Me.TableLayoutPanel1.SetColumnSpan(Me.cboFont, 3)
        Me.cboFont.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConfigurationBindingsBindingSource, "FontName", True))
        Me.cboFont.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboFont.Font = Nothing
        Me.cboFont.FormattingEnabled = True
        Me.cboFont.Name = "cboFont"
        '
        'Label19
        '
        Me.Label19.AccessibleDescription = Nothing
        Me.Label19.AccessibleName = Nothing
        resources.ApplyResources(Me.Label19, "Label19")
        Me.TableLayoutPanel1.SetColumnSpan(Me.Label19, 4)
        Me.Label19.Font = Nothing
        Me.Label19.MinimumSize = New System.Drawing.Size(0, 36)
        Me.Label19.Name = "Label19"
        '
        'Label20
        '
        Me.Label20.AccessibleDescription = Nothing
        Me.Label20.AccessibleName = Nothing
        resources.ApplyResources(Me.Label20, "Label20")
        Me.Label20.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.Label20.Name = "Label20"
        '
        'tbSize
        '
        Me.tbSize.AccessibleDescription = Nothing
        Me.tbSize.AccessibleName = Nothing
        resources.ApplyResources(Me.tbSize, "tbSize")
        Me.tbSize.BackColor = System.Drawing.Color.Transparent
        Me.tbSize.BorderColor = System.Drawing.SystemColors.ActiveBorder
        Me.tbSize.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.ConfigurationBindingsBindingSource, "SubtitleSize", True))
        Me.tbSize.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.tbSize.IndentHeight = 6
        Me.tbSize.IndentWidth = 0
        Me.tbSize.Maximum = 100
        Me.tbSize.Minimum = 0
        Me.tbSize.Name = "tbSize"
        Me.tbSize.TextTickStyle = System.Windows.Forms.TickStyle.None
        Me.tbSize.TickColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.tbSize.TickFrequency = 100
        Me.tbSize.TickHeight = 4
        Me.tbSize.TickStyle = System.Windows.Forms.TickStyle.None
        Me.tbSize.TrackerColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer))
        Me.tbSize.TrackerSize = New System.Drawing.Size(12, 12)
        Me.tbSize.TrackLineColor = System.Drawing.Color.FromArgb(CType(CType(90, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(90, Byte), Integer))
        Me.tbSize.TrackLineHeight = 3
        Me.tbSize.Value = 0
        '
        'tbBorderThickness
        '
        Me.tbBorderThickness.AccessibleDescription = Nothing
        Me.tbBorderThickness.AccessibleName = Nothing
        resources.ApplyResources(Me.tbBorderThickness, "tbBorderThickness")
        Me.tbBorderThickness.BackColor = System.Drawing.Color.Transparent
        Me.tbBorderThickness.BorderColor = System.Drawing.SystemColors.ActiveBorder
        Me.tbBorderThickness.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.SubtitleSettingsElementBindingSource, "BorderThickness", True))
        Me.tbBorderThickness.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(125, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.tbBorderThickness.IndentHeight = 6
        Me.tbBorderThickness.IndentWidth = 0
        Me.tbBorderThickness.Maximum = 8
        Me.tbBorderThickness.Minimum = 0
        Me.tbBorderThickness.Name = "tbBorderThickness"
        Me.tbBorderThickness.TextTickStyle = System.Windows.Forms.TickStyle.None
        Me.tbBorderThickness.TickColor = System.Drawing.Color.FromArgb(CType(CType(148, Byte), Integer), CType(CType(146, Byte), Integer), CType(CType(148, Byte), Integer))
        Me.tbBorderThickness.TickFrequency = 8
        Me.tbBorderThickness.TickHeight = 4
        Me.tbBorderThickness.TickStyle = System.Windows.Forms.TickStyle.None
        Me.tbBorderThickness.TrackerColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(130, Byte), Integer), CType(CType(198, Byte), Integer))
        Me.tbBorderThickness.TrackerSize = New System.Drawing.Size(12, 12)
        Me.tbBorderThickness.TrackLineColor = System.Drawing.Color.FromArgb(CType(CType(90, Byte), Integer), CType(CType(93, Byte), Integer), CType(CType(90, Byte), Integer))
        Me.tbBorderThickness.TrackLineHeight = 3
        Me.tbBorderThickness.Value = 0
        '
        'Label21
        '
        Me.Label21.AccessibleDescription = Nothing
        Me.Label21.AccessibleName = Nothing
        resources.ApplyResources(Me.Label21, "Label21")
        Me.Label21.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.Label21.Name = "Label21"
        '
        'Label22
        '
        Me.Label22.AccessibleDescription = Nothing
        Me.Label22.AccessibleName = Nothing
        resources.ApplyResources(Me.Label22, "Label22")
        Me.Label22.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.Label22.Name = "Label22"
        '
        'Label23
        '
        Me.Label23.AccessibleDescription = Nothing
        Me.Label23.AccessibleName = Nothing
        resources.ApplyResources(Me.Label23, "Label23")
        Me.Label23.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.Label23.Name = "Label23"
        '
        'Label24
        '
        Me.Label24.AccessibleDescription = Nothing
        Me.Label24.AccessibleName = Nothing
        resources.ApplyResources(Me.Label24, "Label24")
        Me.Label24.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.Label24.Name = "Label24"
        '
        'Label25
        '
        Me.Label25.AccessibleDescription = Nothing
        Me.Label25.AccessibleName = Nothing
        resources.ApplyResources(Me.Label25, "Label25")
        Me.Label25.ForeColor = System.Drawing.Color.FromArgb(CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer), CType(CType(123, Byte), Integer))
        Me.Label25.Name = "Label25"
        '
        'TabPage2
        '
        Me.TabPage2.AccessibleDescription = Nothing
        Me.TabPage2.AccessibleName = Nothing
        resources.ApplyResources(Me.TabPage2, "TabPage2")
        Me.TabPage2.BackgroundImage = Nothing
        Me.TabPage2.Controls.Add(Me.TableLayoutPanel3)
        Me.TabPage2.Font = Nothing
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AccessibleDescription = Nothing
        Me.TableLayoutPanel3.AccessibleName = Nothing
        resources.ApplyResources(Me.TableLayoutPanel3, "TableLayoutPanel3")
        Me.TableLayoutPanel3.BackgroundImage = Nothing
        Me.TableLayoutPanel3.Controls.Add(Me.Label18, 0, 4)
        Me.TableLayoutPanel3.Controls.Add(Me.Label15, 0, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.cboAO, 1, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label14, 0, 2)
        Me.TableLayoutPanel3.Controls.Add(Me.Label13, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.cboVO, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.nudBufferSize, 1, 3)
        Me.TableLayoutPanel3.Controls.Add(Me.Label16, 0, 1)
        Me.TableLayoutPanel3.Font = Nothing
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        '
        'Label18
        '
        Me.Label18.AccessibleDescription = Nothing
        Me.Label18.AccessibleName = Nothing
        resources.ApplyResources(Me.Label18, "Label18")
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label18, 2)
        Me.Label18.Font = Nothing
        Me.Label18.Name = "Label18"
        '
        'Label15
        '
        Me.Label15.AccessibleDescription = Nothing
        Me.Label15.AccessibleName = Nothing
        resources.ApplyResources(Me.Label15, "Label15")
        Me.Label15.Font = Nothing
        Me.Label15.Name = "Label15"
        '
        'cboAO
        '
        Me.cboAO.AccessibleDescription = Nothing
        Me.cboAO.AccessibleName = Nothing
        resources.ApplyResources(Me.cboAO, "cboAO")
        Me.cboAO.BackgroundImage = Nothing
        Me.cboAO.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConfigurationBindingsBindingSource, "AudioOutputDevice", True))
        Me.cboAO.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboAO.Font = Nothing
        Me.cboAO.FormattingEnabled = True
        Me.cboAO.Name = "cboAO"
        '
        'Label14
        '
        Me.Label14.AccessibleDescription = Nothing
        Me.Label14.AccessibleName = Nothing
        resources.ApplyResources(Me.Label14, "Label14")
        Me.Label14.Font = Nothing
        Me.Label14.Name = "Label14"
        '
        'Label13
        '
        Me.Label13.AccessibleDescription = Nothing
        Me.Label13.AccessibleName = Nothing
        resources.ApplyResources(Me.Label13, "Label13")
        Me.Label13.Font = Nothing
        Me.Label13.Name = "Label13"
        '
        'cboVO
        '
        Me.cboVO.AccessibleDescription = Nothing
        Me.cboVO.AccessibleName = Nothing
        resources.ApplyResources(Me.cboVO, "cboVO")
        Me.cboVO.BackgroundImage = Nothing
        Me.cboVO.DataBindings.Add(New System.Windows.Forms.Binding("Text", Me.ConfigurationBindingsBindingSource, "VideoOutputDevice", True))
        Me.cboVO.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboVO.Font = Nothing
        Me.cboVO.FormattingEnabled = True
        Me.cboVO.Name = "cboVO"
        '
        'nudBufferSize
        '
        Me.nudBufferSize.AccessibleDescription = Nothing
        Me.nudBufferSize.AccessibleName = Nothing
        resources.ApplyResources(Me.nudBufferSize, "nudBufferSize")
        Me.nudBufferSize.DataBindings.Add(New System.Windows.Forms.Binding("Value", Me.MPlayerConfigurationBindingSource, "CacheSize", True))
        Me.nudBufferSize.Font = Nothing
        Me.nudBufferSize.Increment = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudBufferSize.Maximum = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.nudBufferSize.Name = "nudBufferSize"
        Me.nudBufferSize.Value = New Decimal(New Integer() {200, 0, 0, 0})
        '
        'MPlayerConfigurationBindingSource
        '
        Me.MPlayerConfigurationBindingSource.DataSource = GetType(MPlayerConfiguration)
        '
        'Label16
        '
        Me.Label16.AccessibleDescription = Nothing
        Me.Label16.AccessibleName = Nothing
        resources.ApplyResources(Me.Label16, "Label16")
        Me.TableLayoutPanel3.SetColumnSpan(Me.Label16, 2)
        Me.Label16.Font = Nothing
        Me.Label16.Name = "Label16"
        '
        'ConfigurationUI
        '
        Me.AccessibleDescription = Nothing
        Me.AccessibleName = Nothing
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = Nothing
        Me.Controls.Add(Me.TabControl1)
        Me.Font = Nothing
        Me.Name = "ConfigurationUI"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        CType(Me.SubtitleSettingsElementBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ConfigurationBindingsBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage2.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        CType(Me.nudBufferSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MPlayerConfigurationBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tbPosition As XComponent.SliderBar.MACTrackBar
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tbSize As XComponent.SliderBar.MACTrackBar
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents tbBorderThickness As XComponent.SliderBar.MACTrackBar
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cboFont As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboAlignment As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents cbtnOutlineColor As ColorButton
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cbtnPrimaryColor As ColorButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents tbShadow As XComponent.SliderBar.MACTrackBar
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents cbtnShadowColor As ColorButton
    Friend WithEvents tbShadowAlpha As XComponent.SliderBar.MACTrackBar
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents cboVO As System.Windows.Forms.ComboBox
    Friend WithEvents cboAO As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents nudBufferSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents SubtitleSettingsElementBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents ConfigurationBindingsBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents MPlayerConfigurationBindingSource As System.Windows.Forms.BindingSource
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
End Class
