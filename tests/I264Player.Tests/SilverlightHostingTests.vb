Imports System.Runtime.InteropServices
Imports System.Threading
Imports TalvoMex.I264Player.Common
Imports TalvoMex.I264Player.Silverlight.Hosting
Imports TalvoMex.I264Player.Silverlight.InteropContracts.Silverlight

''' <summary>
''' The test plays the GUI: it holds the host object's IDispatch pointer (DispatchObject's table)
''' and calls members by name through GetIDsOfNames and Invoke, sending numbers as Double and enums
''' as JSON strings. Its event sink is an IDispatch object of its own.
''' </summary>
Public Class SilverlightHostingTests

    Public Interface IHostedService
        Function Describe(ByVal count As Integer, ByVal state As PlayerState) As String
        Property Volume() As Integer
        Sub SetEventSink(ByVal sink As IPlayerCoreEventSink)
        Sub Fail()
    End Interface

    ''' <summary>A host service as 012's are: the base class and a contract.</summary>
    Private Class HostedService
        Inherits DispatchObjectImplementerBase
        Implements IHostedService

        Public SinkWasScriptObject As Boolean

        Public Function Describe(ByVal count As Integer, ByVal state As PlayerState) As String Implements IHostedService.Describe
            Return count & ":" & state.ToString()
        End Function

        Public Property Volume As Integer Implements IHostedService.Volume

        Public Sub SetEventSink(ByVal sink As IPlayerCoreEventSink) Implements IHostedService.SetEventSink
            Dim scriptObj As ScriptObject = Nothing
            SinkWasScriptObject = ScriptObject.TryUnwrapTypedObject(Of ScriptObject)(sink, scriptObj)
            sink.OnStateChanged(PlayerState.Opening, PlayerState.Playing)
        End Sub

        Public Sub Fail() Implements IHostedService.Fail
            Throw New InvalidOperationException("the engine is gone")
        End Sub
    End Class

    ''' <summary>The GUI's sink, reached by the host through its IDispatch pointer.</summary>
    Private Class GuiSink
        Inherits AutoGeneneratedDispatchObjectImplementerBase

        Public Received As New List(Of String)

        Public Sub OnStateChanged(ByVal oldValue As PlayerState, ByVal newValue As PlayerState)
            Received.Add(oldValue & ">" & newValue)
        End Sub
    End Class

    Private Shared Function Connect(ByVal host As IComDispatchWrapper) As ScriptObject
        Return New ScriptObject(host.GetPointer(), False, Nothing, Thread.CurrentThread.ManagedThreadId)
    End Function

    <Fact>
    Public Sub GuiCallsHostMembersAndHostCallsTheSinkBack()
        Dim host As New HostedService()
        Dim gui = Connect(host)

        Assert.Equal("3:Playing", gui.Invoke("Describe", 3.0R, "2"))
        gui.Invoke("set_Volume", 40.0R)
        Assert.Equal(40, host.Volume)
        Assert.Equal(40, gui.Invoke("get_Volume"))

        Dim sink As New GuiSink()
        gui.Invoke("SetEventSink", sink)
        Assert.True(host.SinkWasScriptObject)
        Assert.Equal({CInt(PlayerState.Opening) & ">" & CInt(PlayerState.Playing)}, sink.Received)
    End Sub

    <Fact>
    Public Sub UnknownNamesAndThrowingMembersAnswerDispatchErrors()
        Dim gui = Connect(New HostedService())

        Dim unknown = Assert.Throws(Of COMException)(Function() gui.Invoke("Rewind"))
        Assert.Equal(&H80020006, unknown.ErrorCode) 'DISP_E_UNKNOWNNAME
        ' Only the contract is reached, not the bridge's own members.
        Assert.Equal(&H80020006, Assert.Throws(Of COMException)(Function() gui.Invoke("Release")).ErrorCode)

        Dim failed = Assert.Throws(Of COMException)(Function() gui.Invoke("Fail"))
        Assert.Equal(&H80020009, failed.ErrorCode) 'DISP_E_EXCEPTION
        Assert.Contains("the engine is gone", failed.Message)
    End Sub
End Class
