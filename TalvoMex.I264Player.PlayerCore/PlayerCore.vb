Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports TalvoMex.I264Player.Common

#Region "General utils"
''' <summary>
''' Holds shared helpers only; the private constructor keeps it from being instantiated.
''' </summary>
Public NotInheritable Class PlayerCoreUtils
    Friend Const ASS_FONT_SCALE_COEFFICIENT As Integer = 5 ' At 5, one point in size equals to 1 HTML pixel
    ''' <summary>
    ''' This is written out as PlayResY, so MarginV is measured on a script 300 units tall. A
    ''' MarginV of 30 lifts the text by a tenth of the video height.
    ''' </summary>
    Friend Const ASS_PLAYRESY As Integer = 300

    ''' <summary>
    ''' Filled on the first MonoGetFontName call and reused afterwards.
    ''' </summary>
    Private Shared _fontFamilyNativeObjectPropInfo As PropertyInfo

#Region "Font functions"
    ''' <summary>
    ''' Wrapper around GdipGetFamilyName function from gdiplus library.
    ''' This is missing in Mono Winforms implementation.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("gdiplus.dll", EntryPoint:="GdipGetFamilyName", ExactSpelling:=True, SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
    Friend Shared Function GdipGetFamilyName(ByVal family As HandleRef, ByVal name As System.Text.StringBuilder, ByVal language As Integer) As Integer
    End Function
#End Region

    Private Sub New()
    End Sub

#Region "Font functions"
    ''' <summary>
    ''' Gets FontFamily name in a specified locale. Mono implementation for Windows has bugs and 
    ''' platform independent and works only on cultures that "Mono understands".
    ''' 
    ''' This implementation is tested only for Windows and Linux. In other systems, use at your own risk.
    ''' </summary>
    ''' <param name="language">LCID value</param>
    Shared Function MonoGetFontName(family As FontFamily, language As Integer) As String
        ' Looks up the non-public, parameterless IntPtr property NativeObject. If FontFamily
        ' has no such property, the field stays Nothing and GetValue below throws
        ' NullReferenceException rather than ExternalException.
        If _fontFamilyNativeObjectPropInfo Is Nothing Then
            _fontFamilyNativeObjectPropInfo = GetType(FontFamily).GetProperty("NativeObject", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, GetType(IntPtr), Type.EmptyTypes, Nothing)
        End If

        Dim sb As New System.Text.StringBuilder(32)

        ' HandleRef keeps family reachable until the native call returns, so its native handle
        ' can't be released mid-call.
        Dim status = GdipGetFamilyName(New HandleRef(family, CType(_fontFamilyNativeObjectPropInfo.GetValue(family, Nothing), IntPtr)), sb, language)

        ' Zero is the GDI+ success status. The ExternalException is what the font setter in
        ' SubtitleSettings catches before it falls back to FontFamily.GetName.
        If status <> 0 Then
            Throw New System.Runtime.InteropServices.ExternalException(String.Format("GdipGetFamilyName failed with status code {0}", status))
        End If

        Return sb.ToString()
    End Function
#End Region

#Region "SSA/ASS utilites"
    ''' <summary>
    ''' Given the subtitle settings, make the ForceStyles value for ffdshow and libass.
    ''' </summary>
    Public Shared Function MakeAssForceStyles(subtitleSettings As SubtitleSettings) As String
        Return MakeAssForceStyles(subtitleSettings, 0)
    End Function

    ''' <summary>
    ''' Given the subtitle settings, make the ForceStyles value for MPlayer, ffdshow and libass.
    ''' </summary>
    Public Shared Function MakeAssForceStyles(subtitleSettings As SubtitleSettings, marginV As Integer) As String
        If subtitleSettings Is Nothing Then Throw New ArgumentNullException("subtitleSettings", "subtitleSettings is nothing.")

        ' Invariant culture keeps the output independent of the current thread culture.
        Dim inv As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
        ' ASS colours are &HAABBGGRR, so each colour is written blue, green, red: R=255,
        ' G=128, B=0 gives &H000080FF. Primary and outline alpha is fixed at 00 (opaque), so
        ' the alpha of Color and BorderColor is dropped. ASS alpha runs the other way from
        ' .NET, hence Not ShadowColor.A: A=128 becomes 7F, and an empty ShadowColor (A=0)
        ' becomes FF, fully transparent. Alignment=2 is always bottom centre.
        Const forceStyles As String = "Default.Outline={0},Default.PrimaryColour=&H00{4:X2}{3:X2}{2:X2},Default.OutlineColour=&H00{7:X2}{6:X2}{5:X2},Default.Shadow={8},Default.BackColour=&H{9:X2}{12:X2}{11:X2}{10:X2},Default.Fontname={13},Default.Alignment=2,Default.MarginV={14},PlayResY={15}"
        Return String.Format(
            inv,
            forceStyles,
            subtitleSettings.BorderThickness,
            subtitleSettings.Size,
            subtitleSettings.Color.R,
            subtitleSettings.Color.G,
            subtitleSettings.Color.B,
            subtitleSettings.BorderColor.R,
            subtitleSettings.BorderColor.G,
            subtitleSettings.BorderColor.B,
            subtitleSettings.Shadow,
            CByte(Not subtitleSettings.ShadowColor.A),
            subtitleSettings.ShadowColor.R,
            subtitleSettings.ShadowColor.G,
            subtitleSettings.ShadowColor.B,
            subtitleSettings.Font.Replace("-", "\-"),   ' Escapes the - so that style overriding works, see http://ffmpeg.org/pipermail/libav-user/2011-March/001086.html 
            marginV,
            ASS_PLAYRESY)
    End Function
#End Region

    ''' <summary>
    ''' Inserts environment variables needed for MPlayer/MEncoder to 
    ''' work as expected when used by the integrated player.
    ''' </summary>
    Public Shared Sub SetMplayerEnvironmentVariables(ByVal process As Process)
        ' Must run before process.Start, because StartInfo is only read at start. Add throws
        ' ArgumentException when MPLAYER_HOME is already in the dictionary, which starts out
        ' filled from this process's environment. HOME and FONTCONFIG_FILE are assigned
        ' through the indexer and overwrite instead.
        With process.StartInfo
            .EnvironmentVariables.Add("MPLAYER_HOME", System.IO.Path.GetTempPath())
            .EnvironmentVariables("HOME") = Common.Configuration.ConfigurationManager.ProfileDirectory
            ' fontconfig.config is looked for next to this assembly, not in the working
            ' directory.
            .EnvironmentVariables("FONTCONFIG_FILE") = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "fontconfig.config")
        End With
    End Sub

#End Region
End Class

#Region "Classes for Player"
''' <summary>
''' Runs one background thread per redirected stream. Events are raised on those threads, not
''' the UI thread, so handlers that touch controls must marshal. The streams need draining
''' continuously, because a full pipe blocks the player's writes.
''' </summary>
Friend Class StandardStreamAsyncReader
    Inherits LoggableClass
    Implements IDisposable

    ''' <summary>
    ''' Stop is checked only between lines, so a thread blocked in ReadLine notices it only
    ''' after the next line or the end of the stream.
    ''' </summary>
    Private Class ReadStandardStreamState
        Public Callback As Action(Of StandardStreamDataReceivedEventArgs)
        Public Reader As System.IO.StreamReader
        Public [Stop] As Boolean
    End Class

#Region "Fields"
    Private _process As Process
    Private _states As New List(Of ReadStandardStreamState)
    Private disposedValue As Boolean = False        ' To detect redundant calls
#End Region

    Public Sub New(process As Process)
        _process = process
    End Sub

#Region "Public events"
    Public Event StdErrDataReceived As EventHandler(Of StandardStreamDataReceivedEventArgs)
    Public Event StdOutDataReceived As EventHandler(Of StandardStreamDataReceivedEventArgs)
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Only signals the threads; it neither waits for them nor closes the streams. A thread
    ''' blocked in ReadLine still raises the line it gets, then returns.
    ''' </summary>
    Public Sub [Stop]()
        For Each state In _states
            state.Stop = True
        Next
        _states.Clear()
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The process must have been started with the matching RedirectStandardOutput or
    ''' RedirectStandardError set, otherwise the stream getters throw InvalidOperationException.
    ''' Each call starts new threads.
    ''' </summary>
    Public Sub Start(readStdOut As Boolean, readStdErr As Boolean)
        If readStdOut Then
            StartReadThread(AddressOf OnStdOutDataReceived, _process.StandardOutput)
        End If
        If readStdErr Then
            StartReadThread(AddressOf OnStdErrDataReceived, _process.StandardError)
        End If
    End Sub

    Public Sub Start()
        Start(True, True)
    End Sub
#End Region

#Region "Private/protected event firing methods"
    ' NOTE: Use Protected to allow subclass overriding
    Protected Overridable Sub OnStdErrDataReceived(ea As StandardStreamDataReceivedEventArgs)
        RaiseEvent StdErrDataReceived(Me, ea)
    End Sub

    ' NOTE: Use Protected to allow subclass overriding
    Protected Overridable Sub OnStdOutDataReceived(ea As StandardStreamDataReceivedEventArgs)
        RaiseEvent StdOutDataReceived(Me, ea)
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' At end of stream ReadLine returns Nothing, and that Nothing is still passed to the
    ''' callback once. Handlers therefore see Data = Nothing as the end marker. A read error
    ''' ends the loop without that final event.
    ''' </summary>
    Private Sub ReadStandardStream(state As Object)
        Dim readStandardStreamState = DirectCast(state, ReadStandardStreamState)
        Dim reader = readStandardStreamState.Reader
        Dim callback As Action(Of StandardStreamDataReceivedEventArgs) = readStandardStreamState.Callback
        Dim line As String
        Do
            If readStandardStreamState.Stop Then Return
            Try
                line = reader.ReadLine()
            Catch ex As Exception
                Log.Warn("Error while reading from stream: ", ex)
                Exit Do
            End Try
            callback(New StandardStreamDataReceivedEventArgs(line))
        Loop While Not line Is Nothing
    End Sub

    ''' <summary>
    ''' The state is registered before the thread starts, so a Stop issued right after Start
    ''' reaches it.
    ''' </summary>
    Private Sub StartReadThread(callback As Action(Of StandardStreamDataReceivedEventArgs), reader As System.IO.StreamReader)
        Dim osReadThread As New System.Threading.Thread(
            New System.Threading.ParameterizedThreadStart(AddressOf ReadStandardStream))
        ' A background thread does not keep the application alive if the player never closes
        ' its streams.
        osReadThread.IsBackground = True

        Dim state As ReadStandardStreamState = New ReadStandardStreamState With {.Callback = callback, .Reader = reader}
        _states.Add(state)

        osReadThread.Start(state)
        osReadThread.Priority = System.Threading.ThreadPriority.AboveNormal
    End Sub

#End Region

#Region "IDisposable Support"
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Stop runs only on an explicit Dispose. The process reference is dropped but never
        ' disposed or killed here; whoever created it stays responsible for it.
        If Not Me.disposedValue Then
            If disposing Then
                [Stop]()
            End If
            _process = Nothing
        End If
        disposedValue = True
    End Sub
#End Region
End Class

''' <summary>
''' Contains the data associated with the event, which is raised after the player outputs a line to one of the standard streams.
''' </summary>
<Serializable()> _
Friend Class StandardStreamDataReceivedEventArgs
    Inherits EventArgs

    Private _data As String

    ''' <summary>
    ''' Initiates a new instance of StandardStreamDataReceivedEventArgs
    ''' </summary>
    Public Sub New(data As String)
        ' data is Nothing for the final event raised at end of stream.
        _data = data
    End Sub

    ''' <summary>
    ''' Gets the line output by the player to one of the standard streams.
    ''' </summary>
    Public ReadOnly Property Data As String
        Get
            Return _data
        End Get
    End Property
End Class

''' <summary>
''' Contains the data associated with the event, which is raised after the status line is received from MPlayer (old or new format).
''' </summary>
<Serializable()>
Friend Class StatusLineReceivedEventArgs
    Inherits EventArgs

    Private _match As Match

    ''' <summary>
    ''' Initiates a new instance of StatusLineReceivedEventArgs
    ''' </summary>
    Public Sub New(ByVal match As Match)
        _match = match
    End Sub

    ''' <summary>
    ''' Gets the System.Text.RegularExpressions.Match object including commonly needed information.
    ''' </summary>
    Public ReadOnly Property Match As Match
        Get
            Return _match
        End Get
    End Property
End Class
#End Region
