''' <summary>
''' Reports failed assertions as warnings through Log, and only when the condition is false, each
''' with a StackFrame created inside Assert. The longer overloads add a message, the last one a
''' String.Format of the given arguments. The WriteLine overloads have empty bodies, so output sent
''' to them is discarded.
''' </summary>
Public Class Debug
  Overloads Shared Sub Assert(condition As Boolean)
    If Not condition Then
      Log.WarnFormat("Assertion failed, stack trace: {0}", New StackFrame)
    End If
  End Sub
  Overloads Shared Sub Assert(condition As Boolean, message As String)
    If Not condition Then
      Log.WarnFormat("Assertion failed: {0}, stack trace: {1}", message, New StackFrame)
    End If
  End Sub
  Overloads Shared Sub Assert(condition As Boolean, message As String, detailMessage As String)
    If Not condition Then
      Log.WarnFormat("Assertion failed: {0} {1}, stack trace: {2}", message, detailMessage, New StackFrame)
    End If
  End Sub
  Overloads Shared Sub Assert(condition As Boolean, message As String, detailMessageFormat As String, ParamArray args As Object())
    If Not Condition Then
      Log.WarnFormat("Assertion failed: {0} {1}, stack trace: {2}", message, String.Format(detailMessageFormat, args), New StackFrame)
    End If
  End Sub
  Overloads Shared Sub WriteLine(value As Object)
  End Sub
  Overloads Shared Sub WriteLine(message As String)
  End Sub
  Overloads Shared Sub WriteLine(format As String, ParamArray args() As Object)
  End Sub
End Class
