' Binds a player configuration section to an editor page of combo boxes and sliders, and writes
' the user's changes back to it. SetConfigurationObject fills the shared lists and then binds
' three BindingSources: the configuration itself, its subtitle settings, and a
' ConfigurationBindings adapter that converts between displayed and stored values.
' DisconnectFromConfigurationObject undoes this, with SaveState called before the unbinding and
' RollbackState after it. Slider scrolls push values through their bindings at once, and on Mono
' font names are read through GDI+ directly.
Imports System.Drawing.Text
Imports System.ComponentModel
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Common.Configuration
Imports TalvoMex.I264Player.Common.Diagnostics

Partial Public Class ConfigurationUI

#Region "Constants"

    ''' <summary>
    ''' Each pair holds the display text (Key) and the stored setting (Value). The combo shows Key
    ''' and the adapter maps between the two. Entry 0 is the fallback shown when the stored value
    ''' matches no entry.
    ''' </summary>
    Private Shared ReadOnly _videoOutputDevices() As KeyValuePair(Of String, String) = {
        New KeyValuePair(Of String, String)(My.Resources.DirectX, "directx"),
        New KeyValuePair(Of String, String)(My.Resources.DirectXNoAccel, "directx:noaccel"),
        New KeyValuePair(Of String, String)(My.Resources.Direct3D, "direct3d"),
        New KeyValuePair(Of String, String)(My.Resources.OpenGL, "gl:yuv=4"),
        New KeyValuePair(Of String, String)(My.Resources.OpenGL2, "gl:yuv=2")
    }

    Private Shared ReadOnly _audioOutputDevices() As KeyValuePair(Of String, String) = {
        New KeyValuePair(Of String, String)(My.Resources.DirectSound, "dsound"),
        New KeyValuePair(Of String, String)(My.Resources.Win32WaveOut, "win32")
    }

    ''' <summary>
    ''' The order makes index minus one equal the stored alignment: stored -1 shows the Auto entry,
    ''' 0 Top, 1 Center and 2 Bottom.
    ''' </summary>
    Private Shared ReadOnly _alignments() As String = {
        My.Resources.Alignment_Auto, My.Resources.Top, My.Resources.Center, My.Resources.Bottom
    }
#End Region

    ''' <summary>
    ''' Installed font family names, filled on the first SetConfigurationObject and then shared by
    ''' every instance.
    ''' </summary>
    Private Shared _fontNames As IList(Of String)

#Region "Constructors"
    Public Sub New()
        ' On Mono, a resource manager for this type is created and its cached resources released
        ' before the designer code loads them.
        If Utils.IsRunningOnMono Then
            Dim resources As New ComponentResourceManager(GetType(ConfigurationUI))
            resources.ReleaseAllResources()
        End If

        ' This call is required by the designer.
        InitializeComponent()

        Title = My.Resources.PlayerConfigurationTitle
    End Sub
#End Region

    ''' <summary>
    ''' Attaches a source and re-enables what RemoveDataSource turned off: ResumeBinding pairs with
    ''' its SuspendBinding, and ResetBindings(False) makes the bound controls reread their values
    ''' without treating the schema as changed.
    ''' </summary>
    Private Shared Sub DataBind(ByVal bindingSource As BindingSource, ByVal dataSource As Object)
        bindingSource.DataSource = dataSource
        bindingSource.RaiseListChangedEvents = True
        bindingSource.ResumeBinding()
        bindingSource.ResetBindings(False)
    End Sub

    Public Overrides Sub SetConfigurationObject(section As PlayerComponentConfigurationBase)

        MyBase.SetConfigurationObject(section)

        Dim playerConfig = TryCast(section, MPlayerConfiguration)

        ' The font scan runs once per process; later pages reuse the cached list.
        If _fontNames Is Nothing Then
            Using installedFontCollection = New InstalledFontCollection
                _fontNames = Array.ConvertAll(installedFontCollection.Families, Function(family) family.Name)
            End Using
        End If

        cboAlignment.DataSource = _alignments

        cboFont.DataSource = _fontNames
        cboFont.DisplayMember = "Name"

        cboVO.DataSource = _videoOutputDevices
        cboVO.DisplayMember = "Key"
        cboVO.ValueMember = "Value"

        cboAO.DataSource = _audioOutputDevices
        cboAO.DisplayMember = "Key"
        cboAO.ValueMember = "Value"

        ' The device lists name Windows outputs only. Elsewhere the configured devices are kept:
        ' the combos stay empty and never write back (Mono validates every control on closing).
        If Not Utils.IsRunningOnWindows Then
            cboVO.DataSource = Nothing
            cboAO.DataSource = Nothing
            ' This assumes each combo's designer binding sits at index 0 of its DataBindings.
            cboVO.DataBindings(0).DataSourceUpdateMode = DataSourceUpdateMode.Never
            cboAO.DataBindings(0).DataSourceUpdateMode = DataSourceUpdateMode.Never
            cboVO.Enabled = False
            cboAO.Enabled = False
        End If

        ' Binding the subtitle source raises its DataSourceChanged, so tbShadow_ValueChanged runs
        ' once here and sets the shadow controls from the loaded value.
        DataBind(MPlayerConfigurationBindingSource, playerConfig)
        DataBind(SubtitleSettingsElementBindingSource, playerConfig.SubtitleSettings)
        DataBind(ConfigurationBindingsBindingSource, New ConfigurationBindings(playerConfig))

    End Sub

    ''' <summary>
    ''' Skips sources that were never bound. Suspending binding and muting list events first keeps
    ''' the controls from reacting while the source is cleared.
    ''' </summary>
    Private Sub RemoveDataSource(ByVal bindingSource As BindingSource)
        With bindingSource
            If .DataSource Is Nothing Then
                Return
            End If
            .SuspendBinding()
            .RaiseListChangedEvents = False
            .DataSource = Nothing
        End With
    End Sub

    ''' <summary>
    ''' SaveState is taken before any source is detached and RollbackState is applied after the last
    ''' one, so the teardown sits between the two calls.
    ''' </summary>
    Protected Overrides Sub DisconnectFromConfigurationObject()
        MyBase.DisconnectFromConfigurationObject()
        ConfigurationObject.SaveState()
        cboFont.DataSource = Nothing

        RemoveDataSource(MPlayerConfigurationBindingSource)

        RemoveDataSource(SubtitleSettingsElementBindingSource)

        RemoveDataSource(ConfigurationBindingsBindingSource)
        ConfigurationObject.RollbackState()
    End Sub

    ''' <summary>
    ''' Runs both when the shadow slider changes and when the subtitle source is attached. A shadow
    ''' of 0 disables the colour and alpha controls, while a value such as 3 enables them. Nothing
    ''' happens while the source is unbound.
    ''' </summary>
    Private Sub tbShadow_ValueChanged(ByVal sender As Object, e As Object) Handles _
        tbShadow.ValueChanged, SubtitleSettingsElementBindingSource.DataSourceChanged
        If SubtitleSettingsElementBindingSource.DataSource Is Nothing Then
            Return
        End If

        cbtnShadowColor.Enabled = tbShadow.Value > 0
        tbShadowAlpha.Enabled = tbShadow.Value > 0
    End Sub

    ''' <summary>
    ''' Writes each binding of the scrolled slider to its source on every scroll step, instead of
    ''' waiting for the control to be validated. It is skipped while either source is detached.
    ''' </summary>
    Private Sub Slider_Scroll(sender As Object, e As EventArgs) Handles _
        tbBorderThickness.Scroll, tbPosition.Scroll, tbShadow.Scroll, tbShadowAlpha.Scroll, tbSize.Scroll
        If SubtitleSettingsElementBindingSource.DataSource Is Nothing Then
            Return
        End If
        If ConfigurationBindingsBindingSource.DataSource Is Nothing Then
            Return
        End If
        For Each binding As Binding In DirectCast(sender, Control).DataBindings
            binding.WriteValue()
        Next

    End Sub

#Region "Nested Classes"

    ''' <summary>
    ''' Adapter bound through ConfigurationBindingsBindingSource. Each property converts between
    ''' what a control shows and what the wrapped configuration stores, reading and writing that
    ''' configuration directly.
    ''' </summary>
    Public Class ConfigurationBindings
        Inherits LoggableClass

        Private _configObj As MPlayerConfiguration
        ''' <summary>
        ''' Reflection lookup for FontFamily's non-public NativeObject property, cached once for all
        ''' instances.
        ''' </summary>
        Private Shared _fontFamilyNativeObjectPropInfo As PropertyInfo

        Public Sub New(ByVal configObj As MPlayerConfiguration)
            Me._configObj = configObj
        End Sub

        ''' <summary>
        ''' Returns a GDI+ status code, where 0 means success. MonoGetFontName is its only caller.
        ''' </summary>
        <DllImport("gdiplus.dll", CharSet:=CharSet.Unicode, SetLastError:=True, ExactSpelling:=True)>
        Friend Shared Function GdipGetFamilyName(family As HandleRef, name As StringBuilder, language As Integer) As Integer
        End Function

        Public Property Alignment() As String
            Get
                ' Example: a stored Alignment of 1 reads index 2, the Center text.
                Return _alignments(_configObj.SubtitleSettings.Alignment + 1)
            End Get
            Set(ByVal value As String)
                ' Example: choosing the Center text finds index 2 and stores 1.
                _configObj.SubtitleSettings.Alignment = Array.IndexOf(_alignments, value) - 1
            End Set
        End Property

        Public Property VideoOutputDevice() As String
            Get
                ' When no pair's value matches, Array.Find returns a default pair whose Key is
                ' Nothing, so the first entry's text is shown instead.
                Dim item = Array.Find(_videoOutputDevices, Function(p) String.Compare(p.Value, _configObj.VideoOutputDevice) = 0)
                If item.Key IsNot Nothing Then
                    Return item.Key
                Else
                    Return _videoOutputDevices(0).Key
                End If
            End Get
            Set(ByVal value As String)
                ' Maps the chosen display text back to its stored value.
                Dim newItem = Array.Find(_videoOutputDevices, Function(p) String.Compare(p.Key, value) = 0)
                _configObj.VideoOutputDevice = newItem.Value
            End Set
        End Property

        Public Property AudioOutputDevice() As String
            Get
                ' This follows the same lookup and fallback as VideoOutputDevice, using the audio
                ' list.
                Dim item = Array.Find(_audioOutputDevices, Function(p) String.Compare(p.Value, _configObj.AudioOutputDevice) = 0)
                If item.Key IsNot Nothing Then
                    Return item.Key
                Else
                    Return _audioOutputDevices(0).Key
                End If
            End Get
            Set(ByVal value As String)
                Dim newItem = Array.Find(_audioOutputDevices, Function(p) String.Compare(p.Key, value) = 0)
                _configObj.AudioOutputDevice = newItem.Value
            End Set
        End Property

        Public Property FontName() As String
            Get
                Try
                    ' The stored name is normalised through FontFamily. A font that cannot be
                    ' created is logged and yields an empty string, which selects no item.
                    Using fontFamily As New FontFamily(_configObj.SubtitleSettings.Font)
                        Return fontFamily.Name
                    End Using
                Catch ex As Exception
                    Log.ErrorFormat("Unable to create FontFamily for ""{0}"": {1}", _configObj.SubtitleSettings.Font, ex.Message)
                    Return ""
                End Try
            End Get
            Set(ByVal value As String)
                ' An empty selection falls back to the system default font family.
                If String.IsNullOrEmpty(value) Then
                    value = SystemFonts.DefaultFont.FontFamily.Name
                End If

                Using fontFamily As New FontFamily(value)
                    ' On Mono the native GDI+ call is tried first. If it throws ExternalException,
                    ' the code logs a warning and falls through to GetName.
                    If Utils.IsRunningOnMono Then
                        Try
                            _configObj.SubtitleSettings.Font = MonoGetFontName(fontFamily, &H409)
                            Return
                        Catch ex As ExternalException
                            Log.Warn("Can't get english font name for the FontFamily: ", ex)
                        End Try
                    End If
                    ' The name stored is the one for language identifier &H409, which the warning
                    ' above calls the English name, not the name in the current UI language.
                    _configObj.SubtitleSettings.Font = fontFamily.GetName(&H409)
                End Using
            End Set
        End Property

        Private Function MonoGetFontName(ByVal family As FontFamily, ByVal language As Integer) As String
            ' Font family name retrieval doesn't work on Mono in version 2.0. See http://bugzilla.ximian.com/show_bug.cgi?id=80019

            Const successCode As Integer = 0

            LoggingUtils.Enter(Log, "MonoGetFontName")
            Try
                If _fontFamilyNativeObjectPropInfo Is Nothing Then
                    _fontFamilyNativeObjectPropInfo = GetType(FontFamily).GetProperty("NativeObject", BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, GetType(IntPtr), Type.EmptyTypes, Nothing)
                End If

                ' 32 is only the initial capacity of the buffer that GdipGetFamilyName fills.
                Dim nameBuilder As New StringBuilder(32)
                ' HandleRef keeps the family object reachable until the native call returns.
                Dim handleRef As New HandleRef(family, CType(_fontFamilyNativeObjectPropInfo.GetValue(family, Nothing), IntPtr))
                Dim statusCode As Integer = GdipGetFamilyName(handleRef, nameBuilder, language)
                If statusCode <> successCode Then
                    Throw New ExternalException(String.Format("GdipGetFamilyName failed with status code {0}", statusCode))
                End If
                Return nameBuilder.ToString
            Finally
                LoggingUtils.Exit(Log, "MonoGetFontName")
            End Try
        End Function

        Public Property IsGrayscale() As Boolean
            Get
                ' The checkbox meaning is the inverse of EnableLibass: checked means the flag is
                ' off.
                Return Not _configObj.SubtitleSettings.EnableLibass
            End Get
            Set(ByVal value As Boolean)
                _configObj.SubtitleSettings.EnableLibass = Not value
            End Set
        End Property

        Public Property ShadowColor() As Color
            Get
                ' The colour is returned fully opaque so the colour button shows only RGB; the
                ' alpha is edited separately through ShadowAlpha.
                Return Color.FromArgb(255, _configObj.SubtitleSettings.ShadowColor)
            End Get
            Set(ByVal value As Color)

                ' Keeps the stored alpha and takes only RGB from the picker. Example: stored alpha
                ' 128 with a picked red gives red at alpha 128.
                _configObj.SubtitleSettings.ShadowColor = _
                    Color.FromArgb(_configObj.SubtitleSettings.ShadowColor.A, value)
            End Set
        End Property

        Public Property ShadowAlpha() As Byte
            Get
                Return _configObj.SubtitleSettings.ShadowColor.A
            End Get
            Set(ByVal value As Byte)
                ' Replaces only the alpha and keeps the stored RGB.
                _configObj.SubtitleSettings.ShadowColor = _
                    Color.FromArgb(value, _configObj.SubtitleSettings.ShadowColor)
            End Set
        End Property

        Public Property SubtitleSize() As Integer
            Get
                ' The slider works in tenths: a Size of 2.5 reads as 25, and a slider value of 37
                ' stores 3.7.
                Return CInt(_configObj.SubtitleSettings.Size * 10.0)
            End Get
            Set(ByVal value As Integer)
                _configObj.SubtitleSettings.Size = CDbl(value) / 10.0
            End Set
        End Property

    End Class
#End Region

End Class
