Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Threading
Imports System.Windows.Forms
Imports TalvoMex.I264Player.Common.Interfaces
Imports TalvoMex.I264Player.PlayerFrontEnd
Imports TalvoMex.I264Player.Silverlight.Hosting

' INTERIM: a controller answering defaults, until 009 is in the build.
Public Class DefaultsProxy
    Inherits RealProxy
    Public Sub New(t As Type)
        MyBase.New(t)
    End Sub
    Public Overrides Function Invoke(msg As IMessage) As IMessage
        Dim c = CType(msg, IMethodCallMessage)
        Dim m = CType(c.MethodBase, Reflection.MethodInfo)
        Dim r As Object = Nothing
        If m.ReturnType.IsInterface Then
            r = New DefaultsProxy(m.ReturnType).GetTransparentProxy()
        ElseIf m.ReturnType.IsValueType AndAlso m.ReturnType IsNot GetType(Void) Then
            r = Activator.CreateInstance(m.ReturnType)
        End If
        Return New ReturnMessage(r, Nothing, 0, c.LogicalCallContext, c)
    End Function
End Class

''' <summary>
''' The player's window with its controller, as the player starts them, run on a thread of its own.
''' </summary>
Public Class PlayerWindow
    Implements IDisposable

    Public Window As SilverlightFrontEndWindow
    Public Plugin As SilverlightPlugin.SilverlightPlugin
    Private ReadOnly _thread As Thread

    Public Sub New()
        Dim created As New ManualResetEventSlim()
        _thread = New Thread(
            Sub()
                Dim controller = CType(New DefaultsProxy(GetType(IPlayerController)).GetTransparentProxy(), IPlayerController)
                Window = New SilverlightFrontEndWindow()
                Window.Initialize(controller)
                Plugin = Window.Controls.OfType(Of SilverlightPlugin.SilverlightPlugin)().Single()
                created.Set()
                Application.Run(Window)
            End Sub)
        _thread.SetApartmentState(ApartmentState.STA)
        _thread.Start()
        Assert.True(created.Wait(30000))
        Assert.True(SpinWait.SpinUntil(Function() Plugin.ServiceProvider IsNot Nothing, 30000), "The GUI's stand-in got no provider.")
    End Sub

    ''' <summary>
    ''' The service named so, as the GUI gets it: by name from the provider, through IDispatch.
    ''' </summary>
    Public Function Service(ByVal name As String) As ScriptObject
        Dim provider As ScriptObject = Nothing
        Assert.True(ScriptObject.TryUnwrapTypedObject(Plugin.ServiceProvider, provider))
        Return CType(provider.Invoke("GetService", name), ScriptObject)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _thread.IsAlive Then Window.BeginInvoke(New MethodInvoker(AddressOf Window.Close))
        _thread.Join(30000)
    End Sub
End Class

<CollectionDefinition("Player window", DisableParallelization:=True)>
Public Class PlayerWindowCollection
End Class

<Collection("Player window")>
Public Class PlayerWindowTests
    Implements IClassFixture(Of PlayerWindow)

    Private ReadOnly _player As PlayerWindow

    Public Sub New(ByVal player As PlayerWindow)
        _player = player
    End Sub

    <Fact>
    Public Sub GuiReachesTheServicesByNameThroughIDispatch()
        Assert.Equal(False, _player.Service("IPlayerCore").Invoke("get_IsInTrialMode"))
        Dim window = _player.Service("IApplicationWindow")
        window.Invoke("ToggleMaximized")
        Assert.True(SpinWait.SpinUntil(Function() CBool(window.Invoke("get_IsMaximized")), 5000))
        window.Invoke("ToggleMaximized")
        Assert.True(SpinWait.SpinUntil(Function() Not CBool(window.Invoke("get_IsMaximized")), 5000))
        _player.Service("ISettingManager").Invoke("Save")
    End Sub
End Class
