' Runs HTTP requests asynchronously and exposes each response body as an IObservable(Of String).
' The public overloads all feed a private MakeRequestAsync that takes headers, optional content
' and an encoding, with UTF-8 as the default. The session-token variant requires a logged-on
' session and adds the token as a header. On failure, one lazily created message box offers Retry:
' retrying issues the same request again and pushes its outcome into the subject already returned,
' while any other choice sends the original exception to that subject.
Imports System.Text
Imports System.IO
Imports TalvoMex.I264Player.Silverlight.Observable.WebRequestExts
Imports TalvoMex.I264Player.SilverlightGui.Profile

Namespace WebUtils

    <HideModuleName()> _
    Public Module WebUtils

        Public Function MakeRequestAsync(ByVal url As String) As IObservable(Of String)
            Return MakeRequestAsync(url, Nothing, Encoding.UTF8)
        End Function

        Public Function MakeRequestAsync(ByVal url As String, _
                                         ByVal needSessionToken As Boolean) As IObservable(Of String)
            ' Passing Nothing as content selects the overload that takes a String and a Boolean.
            Return MakeRequestAsync(url, Nothing, needSessionToken)
        End Function

        Public Function MakeRequestAsync(ByVal url As String, _
                                         ByVal content As String) As IObservable(Of String)
            Return MakeRequestAsync(url, content, Encoding.UTF8)
        End Function

        Public Function MakeRequestAsync(ByVal url As String, _
                                         ByVal content As String, _
                                         ByVal needSessionToken As Boolean) As IObservable(Of String)
            If needSessionToken = False Then
                Return MakeRequestAsync(url, content, Encoding.UTF8)
            Else
                ' This check throws immediately to the caller, not through the returned
                ' observable.
                If SessionManager.Instance.IsLoggedOn = False Then
                    Throw New InvalidOperationException("Not logged in.")
                End If

                Dim headers = New Dictionary(Of String, String)
                headers.Add("X-SessionToken", SessionManager.Instance.Token)
                Return MakeRequestAsync(url, headers, content, Encoding.UTF8)
            End If
        End Function

        Public Function MakeRequestAsync(ByVal url As String, _
                                         ByVal content As String, _
                                         ByVal encoding As Encoding) As IObservable(Of String)
            ' The same empty dictionary instance is handed to every call made without headers.
            Return MakeRequestAsync(url, _emptyStringDictionary, content, encoding)
        End Function

        Public Function MakeRequestAsync(ByVal url As String, _
                                         ByVal headers As IDictionary(Of String, String)) As IObservable(Of String)
            Return MakeRequestAsync(url, headers, Nothing, Encoding.UTF8)
        End Function

        ''' <summary>
        ''' One box is shared by every request made through this module.
        ''' </summary>
        Private _messageBox As New Lazy(Of MessageBox)

        Private Function MakeRequestAsync(ByVal url As String, _
                ByVal headers As IDictionary(Of String, String), _
                ByVal content As String, _
                ByVal encoding As Encoding) As IObservable(Of String)

            Dim fallBack = Function(ex As Exception) As IObservable(Of String)
                               Dim subj = New Subject(Of String)

                               ' Message and buttons are set only on the first failure, because
                               ' reading Value is what creates the box. Later failures reuse those
                               ' settings.
                               If _messageBox.IsValueCreated = False Then
                                   _messageBox.Value.Message = My.Resources.Strings.String_NetworkError
                                   _messageBox.Value.VisibleButtons = MessageBoxButtons.Retry
                               End If

                               ' The lambda receives its own handler as self so that it can detach
                               ' on the first Closed event. This way each failure's handler runs
                               ' once. Requests that fail while the box is open each attach their
                               ' own handler, and a single close resolves all of them with the
                               ' same choice.
                               AddHandler _messageBox.Value.Closed, FixedPoint.Create(Of EventHandler)( _
                                Function(self As EventHandler) As EventHandler
                                    Return Sub()
                                               RemoveHandler _messageBox.Value.Closed, self

                                               ' A retry goes back through this same method, so a
                                               ' second failure reaches the fallback again and
                                               ' shows the box again.
                                               If _messageBox.Value.MessageBoxResult = MessageBoxButtons.Retry Then
                                                   'Retry
                                                   MakeRequestAsync(url, headers, content, encoding).Subscribe(subj)
                                               Else
                                                   'Error!!! 
                                                   subj.OnError(ex)
                                               End If
                                           End Sub
                                End Function)

                               _messageBox.Value.Show()

                               ' Returned right away. It emits nothing until the box is closed and
                               ' the retry or error is forwarded.
                               Return subj
                           End Function

            'Combine with the awaiting messagebox fallback

            Return Url.WebRequestAsync(url, headers, content, encoding, Function() True).ToObservable _
                                .Catch(fallBack)

        End Function

        Private ReadOnly _emptyStringDictionary As New Dictionary(Of String, String)

    End Module

End Namespace
