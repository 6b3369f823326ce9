' Implements announcement content bound to the shared PlayList that decides for itself whether it
' is shown. The check is queued with Dispatcher.BeginInvoke, so it runs after construction has
' finished. The control is shown only when the current page is the home-buttons panel or unset and
' PlayList has a playing state.
Imports TalvoMex.I264Player.Silverlight.InteropContracts
Imports TalvoMex.I264Player.SilverlightGui.PlayListServices
Imports System.Windows.Controls
Imports System

Partial Public Class LastPlayedProgrammeControl
    Inherits UserControl
    Implements IAnnouncementControlContent


    Private _isShown As Boolean
    Public Property IsShown As Boolean Implements IAnnouncementControlContent.IsShown
        Get
            Return _isShown
        End Get
        Set(value As Boolean)
            ' Assigning the current value returns early without raising IsShownChanged.
            If _isShown = value Then Exit Property

            _isShown = value

            RaiseEvent IsShownChanged(Me, EventArgs.Empty)
        End Set
    End Property
    Public Event IsShownChanged As EventHandler Implements IAnnouncementControlContent.IsShownChanged
    Public Sub New()
        Me.InitializeComponent()
        Me.Dispatcher.BeginInvoke(New Action(Sub()
                                                 Me.DataContext = PlayList.Instance
                                                 Debug.WriteLine("LastPlayedProgrammeControl: V3SwitchPageAction.CurrentPage={0}, IsPlayingStatePresent={1}", V3SwitchPageAction.CurrentPage, PlayList.Instance.IsPlayingStatePresent)
                                                 ' For example, a CurrentPage of Nothing with a
                                                 ' playing state present gives True, while any other
                                                 ' page name gives False.
                                                 Me.IsShown = (String.Equals(V3SwitchPageAction.CurrentPage, "PanelTemplate_HomeButtons") OrElse String.IsNullOrEmpty(V3SwitchPageAction.CurrentPage)) AndAlso PlayList.Instance.IsPlayingStatePresent
                                                 Debug.WriteLine("IsShown: {0}", IsShown)
                                             End Sub))
    End Sub
End Class
