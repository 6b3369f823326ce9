Imports System.Runtime.CompilerServices

''' <summary>
''' IsNullOrEmpty is an extension and can be called on a string instance; the Format functions
''' are plain module functions.
''' </summary>
Public Module StringExtensions
	<Extension()>
	Public Function IsNullOrEmpty(s As String) As Boolean
		Return String.IsNullOrEmpty(s)
	End Function

	''' <summary>
	''' One to three arguments bind to the fixed-arity overloads below; this form takes zero or four
	''' and more.
	''' </summary>
	Public Function Format(formatS As String, ParamArray args() As Object) As String
		Return String.Format(formatS, args)
	End Function

	Public Function Format(formatS As String, arg0 As Object) As String
		Return String.Format(formatS, arg0)
	End Function

	Public Function Format(formatS As String, arg0 As Object, arg1 As Object) As String
		Return String.Format(formatS, arg0, arg1)
	End Function

	Public Function Format(formatS As String, arg0 As Object, arg1 As Object, arg2 As Object) As String
		Return String.Format(formatS, arg0, arg1, arg2)
	End Function

End Module
