' Launches a component type in a new process of the executing assembly. It checks the type, quotes
' any argument containing spaces, and builds a command line of the type's quoted
' assembly-qualified name and those arguments. That line is passed to Utils.CreateManagedProcess,
' then the process is started and disposed.
Imports TalvoMex.I264Player.Common

Public NotInheritable Class NotificationLauncher

    Public Shared Sub Launch(Of T As INotificationComponent)(ByVal ParamArray args() As String)
        Launch(GetType(T), args)
    End Sub


    Public Shared Sub Launch(ByVal componentType As Type, ByVal ParamArray args() As String)
        If componentType Is Nothing Then
            Throw New ArgumentNullException("componentType", "componentType is nothing.")
        ElseIf Not GetType(INotificationComponent).IsAssignableFrom(componentType) Then
            Throw New ArgumentException("componentType must be a INotificationComponent.", "componentType")
        ElseIf componentType.GetConstructor(Type.EmptyTypes) Is Nothing Then
            Throw New ArgumentException("componentType must have a public parameterless constructor.", "componentType")
        End If
        For i = 0 To args.Length - 1
            ' Wrapping keeps a spaced argument as one token, so my file becomes "my file". The
            ' array is changed in place, so a caller passing its own array sees the quotes.
            If (args(i).Contains(" ")) Then
                args(i) = """" & args(i) & """"
            End If
        Next
        ' The type name is quoted first because assembly-qualified names contain spaces after
        ' their commas.
        Dim process = Utils.CreateManagedProcess(Reflection.Assembly.GetExecutingAssembly.Location, _
                                     String.Format("""{0}"" {1}", _
                                                  componentType.AssemblyQualifiedName, _
                                                  String.Join(" ", args)))
        process.Start()
        ' Dispose releases only this handle and does not wait for the launched process to finish.
        process.Dispose()
    End Sub

    Private Sub New()
        MyBase.New()
    End Sub
End Class
