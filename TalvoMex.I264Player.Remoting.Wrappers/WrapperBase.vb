Imports System.Runtime.Remoting
Imports TalvoMex.I264Player.Common.Interfaces
Imports System.ComponentModel
Imports System.Runtime.Remoting.Lifetime

' ----------------------------------------------------------------------------
' Utility class that implements a wrapper object to impersonate a Media Data Receiver object,
' getting events and passing to the app domain thread of the hosting component.
' This is needed as the event object is invoked cross thread and thus needs events to be raised for each subscriber
' on the hosting appDomain/thread. Another benefit from this class is that handles potential crashes in the hosting
' appDomain without throwing an exception in the wrapped component (which cannot be made aware of the hosting appDomain state)
' ----------------------------------------------------------------------------
Friend MustInherit Class WrapperBase
    Inherits MarshalByRefObject
    Implements IDisposable

    ' ============================================================================================================
    '   Members
    ' ============================================================================================================

    ' Holds the wrapped object.
    ' ------------------------------------------------------------------------------------------------------------
    Private _actualObject As Object

    ' true if wrapped ojbect is a wrapper.
    ' --------------------------------------------------------------------------------------------------------------
    Private _actualObjectIsWrapper As Boolean

    ' Holds the object's event as they are added.
    ' -------------------------------------------------------------------------------------------------------------
    Private _eventList As New EventHandlerList

    ' ============================================================================================================
    '   Protected Methods
    ' ============================================================================================================

    ' Adds the given event handler in this object's list of handlers.
    ' ------------------------------------------------------------------------------------------------------------
    Protected Sub [AddHandler](eventKey As Object, handler As [Delegate])
        ' Add to this handler list.
        _eventList.AddHandler(eventKey, handler)
    End Sub

    ' Removes the given event handler from this object's list of handlers.
    ' ------------------------------------------------------------------------------------------------------------
    Protected Sub [RemoveHandler](eventKey As Object, handler As [Delegate])
        ' Remove from this list.
        _eventList.RemoveHandler(eventKey, handler)
    End Sub

    ' Raises the corresponding event with the given arguments and triggers every event subscriber.
    ' ------------------------------------------------------------------------------------------------------------
    Protected Sub [RaiseEvent](eventKey As Object, args As EventArgs)
        ' We assume that we are called by the same-thread as the underlying object.
        Dim del As [Delegate] = _eventList(eventKey)

        ' The list holds nothing for a key until a handler is added, and again after the last
        ' one is removed. Raising with no subscribers does nothing.
        If del Is Nothing Then
            ' We have no such event.
            Return
        End If

        ' Call every handler.
        For Each handler As [Delegate] In del.GetInvocationList
            ' GetInvocationList returns a snapshot array, so removing a handler inside the
            ' loop does not disturb the iteration. For example, with three handlers where the
            ' second's domain has been unloaded, the second is removed and the third still
            ' runs. Any other exception stops the loop and reaches whoever raised the event.
            Try
                ' This wrapper is always passed as the sender, whatever sender the event was
                ' raised with.
                handler.DynamicInvoke(Me, args)

            Catch ex As RemotingException
                ' Remove that handler, there is nothing else we can do here.
                Me.RemoveHandler(eventKey, handler)

            End Try
        Next
    End Sub

    ' ============================================================================================================
    '   Properties
    ' ============================================================================================================

    ' Gets wrapped by object.
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property ActualObject() As Object
        Get
            ' This returns Nothing after Dispose, and the derived classes check for that.
            Return _actualObject
        End Get
    End Property

    ' Returns the infinite time span to avoid lease issues.
    ' ------------------------------------------------------------------------------------------------------------
    Public Overrides Function InitializeLifetimeService() As Object
        ' A Nothing lease never expires. The wrapper stays reachable until Dispose disconnects
        ' it.
        Return Nothing
    End Function


    ' ============================================================================================================
    '   Properties
    ' ============================================================================================================

    ' Gets whether the wrapped object is a wrapper too.
    ' ------------------------------------------------------------------------------------------------------------
    Public ReadOnly Property ActualObjectIsWrapper As Boolean
        Get
            Return _actualObjectIsWrapper
        End Get
    End Property

    ' If given object is a local object, just returns it. Otherwise it return a local wrapper for it.
    ' WARNING: Components dealing with local objects should never return remote objects back.
    ' XXX: *VERY* smelly code here, if the underlying object is one of our wrappers, then expose it directly 
    '       since we are runnig in the same-appDomain.
    ' ------------------------------------------------------------------------------------------------------------
    Friend Shared Function RewrapForLocalCall(Of TInterface)(obj As TInterface) As TInterface
        ' A chain of wrappers collapses to its innermost wrapper. For example, if A wraps B
        ' and B wraps a plain object, B is returned when B lives in this domain; otherwise B
        ' is wrapped anew.
        If TypeOf obj Is WrapperBase Then
            Dim castedObj As WrapperBase = CType(CObj(obj), WrapperBase)

            ' The flag was fixed in each constructor, so every step's ActualObject was a
            ' WrapperBase when it was wrapped.
            While castedObj.ActualObjectIsWrapper
                ' recursively get the innermost wrapper.
                castedObj = CType(castedObj.ActualObject, WrapperBase)
            End While

            If Not RemotingServices.IsObjectOutOfAppDomain(castedObj) Then
                ' local object, expose it directly.
                Return CType(CObj(castedObj), TInterface)
            End If

            ' Wrapped object is remote, then expose a new wrapper.
            Return RemotePlayerComponentFactory.WrapObject(CType(CObj(castedObj), TInterface))
        ElseIf Not RemotingServices.IsObjectOutOfAppDomain(obj) Then
            ' Just return it, it is a local object.
            Return obj
        End If
        ' Else wrap it for local-thread access.
        Return RemotePlayerComponentFactory.WrapObject(obj)
    End Function

    ' ============================================================================================================
    '   Constructor
    ' ============================================================================================================

    ' Creates a new instance of WrapperBase
    ' ------------------------------------------------------------------------------------------------------------
    Protected Sub New(actualObject As Object)
        ' Every wrapper holds a non-null object from construction, so ActualObject is Nothing
        ' only after Dispose.
        If (actualObject Is Nothing) Then
            Throw New ArgumentNullException("actualObject", "actualObject is null.")
        End If

        Me._actualObject = actualObject

        ' Mark whether we are wrapping a wrapper.
        If TypeOf actualObject Is WrapperBase Then
            ' This is set once and never changes, even after Dispose clears the reference.
            _actualObjectIsWrapper = True
        End If
    End Sub

#Region "IDispose implementation"
    ' ============================================================================================================
    '   IDisposable Implementation
    ' ============================================================================================================

    ' Disposes the underlying object.
    ' ------------------------------------------------------------------------------------------------------------
    Private disposedValue As Boolean = False        ' To detect redundant calls

    'IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only RemotingException is swallowed. Any other exception propagates before
                ' the reference is cleared, the wrapper is disconnected or disposedValue is
                ' set, so a later Dispose call tries again.
                Try
                    ' We only dispose if the object is still registered with the parent app domain.
                    If ActualObject IsNot Nothing AndAlso TypeOf ActualObject Is IDisposable Then
                        ' The wrapper owns the wrapped object and disposes it along with
                        ' itself.
                        CType(ActualObject, IDisposable).Dispose()
                    End If

                Catch ex As RemotingException
                    ' Swallow these exceptions as we could be calling the object through the appDomain is being removed already.

                Catch generalEx As Exception
                    Throw
                End Try

                ' remove the underlying reference.
                _actualObject = Nothing

                ' Without Disconnect, remote domains could keep reaching this wrapper
                ' indefinitely, since its lease never expires.
                Try
                    ' Disconnect the object from the remoting runtime so there are no
                    ' live references to it.
                    RemotingServices.Disconnect(Me)

                Catch
                    ' Ignore any issues disconnecting the object, there is nothing we can do
                    ' to rectify the condition.
                End Try

            End If
        End If
        ' This is set even when disposing is False, so a later Dispose(True) does nothing.
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class

' Represents a generic class specialization of the non-generic implementation and is used
' mostly for own-declared interfaces.
' ----------------------------------------------------------------------------
Friend Class WrapperBase(Of T)
    Inherits WrapperBase

#Region "Properties"
    ' ============================================================================================================
    '   Properties
    ' ============================================================================================================

    ' Overrides base class version to cast on the way out.
    ' ------------------------------------------------------------------------------------------------------------
    Public Shadows ReadOnly Property ActualObject() As T
        Get
            ' The constructor accepts only T, so this cast holds. After Dispose it yields
            ' Nothing.
            Return CType(MyBase.ActualObject, T)
        End Get
    End Property
#End Region

    ' ============================================================================================================
    '   Constructor
    ' ============================================================================================================

    ' Creates a new instance of WrapperBase
    ' ------------------------------------------------------------------------------------------------------------
    Protected Sub New(actualObject As T)
        MyBase.New(actualObject)
    End Sub
End Class
