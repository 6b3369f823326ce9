' The dialog hosts a list of ConfigurationUIBase panels that callers fill through ConfigList. The
' ListChanged handler docks each added panel, hidden, into the right pane of the split container,
' and it removes panels that have left the list. The list box is bound to the same list and shows
' each item's Title. Selecting an item makes only that item's panel visible. OK and Cancel set
' DialogResult and close the dialog, while the reset button calls
' ConfigurationManager.ResetToDefault.
Imports System.ComponentModel

Namespace Configuration
Partial Public Class ConfigurationDialog

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OK_Button.Click
        Me.DialogResult = Global.System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Global.System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private WithEvents _configList As BindingList(Of ConfigurationUIBase) = New BindingList(Of ConfigurationUIBase)

    ''' <summary>
    ''' Handles Load event.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ConfigurationDialog_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        lstConfigList.DataSource = _configList
        lstConfigList.DisplayMember = "Title"
    End Sub

    Public ReadOnly Property ConfigList() As BindingList(Of ConfigurationUIBase)
        Get
            Return _configList
        End Get
    End Property

    ''' <summary>
    ''' Handles ListChanged event of bind list. Adds/removes new ConfigurationUIBase objects to/from SplitContainer.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub _configList_ListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs) Handles _configList.ListChanged
        Select Case e.ListChangedType

            Case ListChangedType.ItemAdded
                Dim c As ConfigurationUIBase = _configList(e.NewIndex)
                ' Each new panel starts hidden so that it cannot cover the selected one; only the
                ' selection handler makes a panel visible.
                c.Visible = False
                SplitContainer1.Panel2.Controls.Add(c)
                c.Dock = DockStyle.Fill

            Case ListChangedType.ItemDeleted
                ' ItemDeleted reports only the old index, not the removed object, so every hosted
                ' panel that is no longer in the list gets removed. Walking backward keeps the
                ' remaining indexes valid while controls are removed.
                For i As Integer = SplitContainer1.Panel2.Controls.Count - 1 To 0 Step -1
                    Dim ctl As ConfigurationUIBase = TryCast(SplitContainer1.Panel2.Controls(i), ConfigurationUIBase)
                    If ctl IsNot Nothing AndAlso Not _configList.Contains(ctl) Then
                        SplitContainer1.Panel2.Controls.Remove(ctl)
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Shows the configuration of the selected component.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub lstConfigList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstConfigList.SelectedIndexChanged
        For Each c In _configList
            ' When an item is selected, exactly that panel shows; when nothing is selected,
            ' SelectedItem is Nothing and every panel is hidden.
            c.Visible = c Is lstConfigList.SelectedItem
        Next
    End Sub

    Public Sub New()
        If Utils.IsRunningOnMono Then
            Dim resources As ComponentResourceManager = New ComponentResourceManager(GetType(ConfigurationDialog))
            resources.ReleaseAllResources()
        End If

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub btnResetToDefault_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnResetToDefault.Click
        ConfigurationManager.ResetToDefault()
    End Sub
End Class
End Namespace
