' Routes System.Diagnostics trace output into log4net. Plain Write and WriteLine go to one shared
' "Trace-" logger at Verbose level. Categorized writes and TraceEvent calls go to per-source
' loggers, which are kept in a shared dictionary guarded by a lock. Those writes are dropped early
' unless TraceLog is enabled for their level. On Mono, WriteLine parses the standard trace line
' back into a TraceEvent call, so the source and level survive.
Imports log4net
Imports log4net.Config
Imports log4net.Core
Imports log4net.Util
Imports TalvoMex.I264Player.Common.Diagnostics
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Globalization
Imports System.Diagnostics

Namespace Diagnostics
	Public Class Log4netTraceListener
		Inherits DefaultTraceListener

#Region " TraceListener implementation "
		''' <summary>
		''' Shared default logger for uncategorized text; its enabled level also gates the
		''' categorized and event writes.
		''' </summary>
		Private Shared ReadOnly TraceLog As ILog = LoggingUtils.GetLog("Trace-", "N/A")

		Public Overrides ReadOnly Property IsThreadSafe() As Boolean
			Get
				Return True
			End Get
		End Property

		Public Overrides Sub Write(ByVal message As String)
			LoggingUtils.Verbose(TraceLog, message)
		End Sub

		Public Overrides Sub WriteLine(ByVal message As String)
			' Off Mono, lines are logged verbatim without parsing.
			If Not Utils.IsRunningOnMono Then
				LoggingUtils.Verbose(TraceLog, message)
				Return
			End If

			' Expects "source eventType : 0 : message". The source may hold one colon after a
			' single character, as in a drive path: "C:\app\Player.exe Warning : 0 : disk full"
			' yields assembly "C:\app\Player.exe", eventType "Warning", message "disk full".
			Static traceLineRegex As New Regex("^(?<assembly>[^\:]+|[^\:]\:[^\:]+)\s+(?<eventType>[A-Za-z]+)\s+\:\s+0\s+\:\s+(?<message>.*)$", RegexOptions.ExplicitCapture Or RegexOptions.Compiled Or RegexOptions.Singleline)
			Dim traceMatch As Match = traceLineRegex.Match(message)
			' Lines that do not fit the pattern are logged unchanged.
			If Not traceMatch.Success Then
				LoggingUtils.Verbose(TraceLog, message)
				Return
			End If

			Dim newMessage As String = traceMatch.Groups("message").Value
			Dim eventTypeStr = traceMatch.Groups("eventType").Value
			Dim eventType As TraceEventType
			Try
				' Enum.Parse is case-sensitive here, so a word that is not an exact TraceEventType
				' name throws ArgumentException. The word is then kept as a "[word]" prefix and
				' the line is logged at Information.
				eventType = [Enum].Parse(GetType(TraceEventType), eventTypeStr)
			Catch ex As ArgumentException
				newMessage = String.Format("[{0}] {1}", eventTypeStr, newMessage)
				eventType = TraceEventType.Information
			End Try
			' The source becomes the file name without extension, so the example above logs under
			' "Trace-Player". Passing args as Nothing logs the message literally rather than
			' formatting it.
			TraceEvent(Nothing, Path.GetFileNameWithoutExtension(traceMatch.Groups("assembly").Value), eventType, 0, newMessage, Nothing)

		End Sub
#End Region

#Region " Write methods for log4net "
		''' <summary>
		''' Cache of loggers keyed by logger name concatenated with instance id.
		''' </summary>
		Private Shared ReadOnly Logs As Dictionary(Of String, ILogger) = New Dictionary(Of String, ILogger)
		Private Shared ReadOnly ThisType As Type = GetType(Log4netTraceListener)

		Public Overrides Sub Write(ByVal message As String, ByVal category As String)
			WriteLine(message, category)
		End Sub

		''' <summary>
		''' The check uses TraceLog's Verbose setting, not that of the category logger.
		''' </summary>
		Public Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
			If Not TraceLog.Logger.IsEnabledFor(Level.Verbose) Then
				Return
			End If

		    ' Each category gets logger "Trace-<category>" with instance id "N/A", sharing the
		    ' cache with TraceEvent.
		    Dim log = GetLogger(String.Format("Trace-{0}", category), "N/A")
			log.Log(ThisType, Level.Verbose, message, Nothing)
		End Sub

		''' <summary>
		''' Returns the cached ILogger for the name and id pair, creating it through
		''' LoggingUtils.GetLog on first request.
		''' </summary>
		Private Shared Function GetLogger(ByVal logName As String, ByVal instanceId As String) As ILogger
			Dim key = logName + instanceId
			Dim result As ILogger = Nothing
			SyncLock Logs
				' Checked under the lock, so no read runs during an Add and two threads never Add the
				' same key, because Add throws on a duplicate.
				If Logs.TryGetValue(key, result) Then
					Return result
				Else
					result = LoggingUtils.GetLog(logName, instanceId).Logger
					Logs.Add(key, result)
					Return result
				End If
			End SyncLock
		End Function
#End Region

#Region " TraceEvent methods for log4net "
		Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer, ByVal message As String)
			TraceEvent(eventCache, source, eventType, id, message, Nothing)
		End Sub

		Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer, ByVal format As String, ByVal ParamArray args As Object())
			Dim logLevel As Level
			' Verbose, Start, Stop, Suspend, Resume and Transfer all fall to Verbose.
			Select Case eventType
				Case TraceEventType.Information : logLevel = Level.Info
				Case TraceEventType.Warning : logLevel = Level.Warn
				Case TraceEventType.Error : logLevel = Level.Error
				Case TraceEventType.Critical : logLevel = Level.Critical
				Case Else : logLevel = Level.Verbose
			End Select

			If Not TraceLog.Logger.IsEnabledFor(logLevel) Then
				Return
			End If

			Dim logName As String = String.Format("Trace-{0}", source)
			' The event id becomes the instance id, so source "Net" with id 3 and with id 4 log
			' through different loggers.
			Dim log = GetLogger(logName, id.ToString)
			' SystemStringFormat defers formatting until rendering and uses the invariant culture.
			' With no args the format string is logged as is, so braces in it are not interpreted.
			log.Log(ThisType, logLevel, If(args IsNot Nothing, New SystemStringFormat(CultureInfo.InvariantCulture, format, args), format), Nothing)
		End Sub

		Public Overrides Sub TraceEvent(ByVal eventCache As TraceEventCache, ByVal source As String, ByVal eventType As TraceEventType, ByVal id As Integer)
			' An id-only event logs an empty message.
			TraceEvent(eventCache, source, eventType, id, "", Nothing)
		End Sub

#End Region

	End Class
End Namespace
