' Wraps log4net with helpers that take the target ILog as their first argument, build logger names
' from a name plus an instance id, and configure log4net once. Names join the name, a separator
' read from CommonConfiguration, and the id. The separator is only loaded by ConfigureLog4net, so
' names built before that call have no separator. The module constructor initializes
' ConfigurationManager before any member runs, except in design mode.
Imports System.Globalization
Imports System.IO
Imports log4net
Imports log4net.Config
Imports log4net.Core
Imports TalvoMex.I264Player.Common.Configuration
Imports log4net.Util
Imports System.Reflection

Namespace Diagnostics
	Public Module LoggingUtils
		''' <summary>
		''' Passed to Logger.Log as the stack boundary type, so log4net reports the caller of these
		''' helpers as the location rather than this module.
		''' </summary>
		Private ReadOnly _thisType As Type = GetType(LoggingUtils)
		Private ReadOnly _verboseLevel As Level = Level.Verbose

		''' <summary>
		''' No early enabled check here; the message object is handed over unformatted.
		''' </summary>
		Public Sub Verbose(ByVal [Me] As log4net.ILog, ByVal message As Object)
			[Me].Logger.Log(_thisType, _verboseLevel, message, Nothing)
		End Sub

		Public Sub Verbose(ByVal [Me] As log4net.ILog, ByVal message As Object, ByVal exception As Exception)
			[Me].Logger.Log(_thisType, _verboseLevel, message, exception)
		End Sub

		''' <summary>
		''' Each format overload checks the level first, so no SystemStringFormat is built when
		''' Verbose is off. Formatting waits until an appender renders the message, using the
		''' invariant culture.
		''' </summary>
		Public Sub VerboseFormat(ByVal [Me] As log4net.ILog, ByVal format As String, ByVal arg0 As Object)
			If (Not [Me].Logger.IsEnabledFor(_verboseLevel)) Then
				Return
			End If
			[Me].Logger.Log(_thisType, _verboseLevel, New SystemStringFormat(CultureInfo.InvariantCulture, format, arg0), Nothing)
		End Sub

		Public Sub VerboseFormat(ByVal [Me] As log4net.ILog, ByVal format As String, ByVal ParamArray args As Object())
			If (Not [Me].Logger.IsEnabledFor(_verboseLevel)) Then
				Return
			End If
			[Me].Logger.Log(_thisType, _verboseLevel, New SystemStringFormat(CultureInfo.InvariantCulture, format, args), Nothing)
		End Sub

		''' <summary>
		''' Same as the other format overloads, but the caller chooses the culture.
		''' </summary>
		Public Sub VerboseFormat(ByVal [Me] As log4net.ILog, ByVal provider As IFormatProvider, ByVal format As String, ByVal ParamArray args As Object())
			If (Not [Me].Logger.IsEnabledFor(_verboseLevel)) Then
				Return
			End If
			[Me].Logger.Log(_thisType, _verboseLevel, New SystemStringFormat(provider, format, args), Nothing)
		End Sub

		Public Sub VerboseFormat(ByVal [Me] As log4net.ILog, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object)
			If (Not [Me].Logger.IsEnabledFor(_verboseLevel)) Then
				Return
			End If
			[Me].Logger.Log(_thisType, _verboseLevel, New SystemStringFormat(CultureInfo.InvariantCulture, format, arg0, arg1), Nothing)
		End Sub

		Public Sub VerboseFormat(ByVal [Me] As log4net.ILog, ByVal format As String, ByVal arg0 As Object, ByVal arg1 As Object, ByVal arg2 As Object)
			If (Not [Me].Logger.IsEnabledFor(_verboseLevel)) Then
				Return
			End If
			[Me].Logger.Log(_thisType, _verboseLevel, New SystemStringFormat(CultureInfo.InvariantCulture, format, arg0, arg1, arg2), Nothing)
		End Sub

		Public Sub Enter(ByVal [Me] As log4net.ILog, ByVal methodName As String)
			' Logs "Entering: <methodName>"; Exit mirrors it with "Exiting: ".
			VerboseFormat([Me], "Entering: {0}", methodName)
		End Sub

		Public Sub [Exit](ByVal [Me] As log4net.ILog, ByVal methodName As String)
			VerboseFormat([Me], "Exiting: {0}", methodName)
		End Sub

		''' <summary>
		''' Returns the log4net logger named by logName, the separator and instanceId concatenated.
		''' </summary>
		Public Function GetLog(ByVal logName As String, ByVal instanceId As String) As ILog
			Return LogManager.GetLogger(String.Format("{0}{1}{2}", logName, _instanceIdSeparator, instanceId))
		End Function

		Public Function GetLog(ByVal type As Type) As ILog
			' Takes the first 8 of the 32 hex digits of a new Guid, so each call yields a logger
			' name that no other instance of the type shares.
			Dim instanceId As String = Guid.NewGuid.ToString("N").Substring(0, 8)
			Return GetLog(type.Name, instanceId)
		End Function

		Public Function GetStaticLog(ByVal type As Type) As ILog
			' Uses the fixed id "STATIC", so every caller for a type shares one logger.
			Return GetLog(type.Name, "STATIC")
		End Function

		Public ReadOnly Property LogPath() As String
			Get
				' Profile directory joined with the configured suffix, read from configuration on
				' every access.
				Return Path.Combine(ConfigurationManager.ProfileDirectory, ConfigurationManager.GetConfiguration(Of CommonConfiguration).LogPathSuffix)
			End Get
		End Property

		Public ReadOnly Property LogFilePattern() As String
			Get
				' Pattern in which "*" is replaced by the entry assembly name during
				' configuration.
				Return ConfigurationManager.GetConfiguration(Of CommonConfiguration).LogFilePattern
			End Get
		End Property

		''' <summary>
		''' Makes ConfigureLog4net run once; ResetConfiguration clears it.
		''' </summary>
		Private _log4netConfigured As Boolean

        Private _instanceIdSeparator As String

        Friend Sub ConfigureLog4net()
            If _log4netConfigured Then
                Return
            End If

            ' The flag is set before the entry-assembly check. When GetEntryAssembly returns
            ' Nothing (process started from unmanaged code), configuration is skipped but still
            ' counts as done.
            _log4netConfigured = True
            _instanceIdSeparator = ConfigurationManager.GetConfiguration(Of CommonConfiguration).LoggingInstanceIdSeparator

            Dim entryAssembly As Assembly = Assembly.GetEntryAssembly()
            If (entryAssembly Is Nothing) Then
                Return
            End If

            ' Both variables are set before Configure reads the file, so they already exist when
            ' anything in it reads them.
            Environment.SetEnvironmentVariable("LOG_PATH", LogPath)
            ' Example: pattern "*.log" with entry assembly "Player" gives "Player.log".
            Environment.SetEnvironmentVariable("LOG_FILENAME", LogFilePattern.Replace("*", entryAssembly.GetName().Name))
            ' Reads "<this assembly's path>.config", the library's own config file beside its DLL.
            XmlConfigurator.Configure(New FileInfo(Assembly.GetExecutingAssembly().Location & ".config"))
        End Sub

		''' <summary>
		''' Clears log4net's configuration and the flag, so the next ConfigureLog4net call reads the
		''' file again.
		''' </summary>
		Friend Sub ResetConfiguration()
			LogManager.ResetConfiguration()
			_log4netConfigured = False
		End Sub

        ''' <summary>
        ''' Module constructor, run before the first member use.
        ''' </summary>
        Sub New()
            If (Utils.IsDesignMode) Then
                Return
            End If

            ConfigurationManager.EnsureInitialized()
        End Sub
    End Module
End Namespace
