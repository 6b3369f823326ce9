Imports log4net
Imports TalvoMex.I264Player.Common.Diagnostics
Imports TalvoMex.I264Player.Common

''' <summary>
''' Launches the notification component named by the first command-line argument: it resolves that
''' name to a type, creates an instance, casts it to INotificationComponent and returns the exit
''' code from its Run method, which gets the remaining arguments. Codes 1, 2 and 3 mean no
''' arguments, a type lookup that threw, and a failed creation.
''' </summary>
Module Main
    Private ReadOnly Log As ILog = LoggingUtils.GetStaticLog(GetType(Main))

    <STAThread()>
    Public Function Main(ByVal args As String()) As Integer
        UnhandledExceptionHandler.Register()
        If args.Length = 0 Then
            Log.Warn("Run without arguments")
            Return 1
        End If

        Dim TypeString As String = args(0)
        Dim ComponentType As Type
        Try
            ' An unknown name returns Nothing rather than throwing, ending in code 3.
            ComponentType = Type.GetType(TypeString)
        Catch ex As Exception
            Log.ErrorFormat("Can't load component type {0}: {1}", TypeString, ex)
            Return 2
        End Try

        Dim Component As INotificationComponent
        Try
            ' A type with no public parameterless constructor, or one that does not implement
            ' INotificationComponent, also throws here and returns 3.
            Component = DirectCast(Activator.CreateInstance(ComponentType), INotificationComponent)
        Catch ex As Exception
            Log.ErrorFormat("Can't create component type {0}: {1}", TypeString, ex)
            Return 3
        End Try

        ' Upper bound is Length - 2: one argument gives an empty array, three give two.
        Dim ComponentArgs(args.Length - 2) As String
        If ComponentArgs.Length > 0 Then
            ' For example, arguments "T", "a" and "b" pass "a" and "b".
            Array.Copy(args, 1, ComponentArgs, 0, ComponentArgs.Length)
        End If
        Return Component.Run(ComponentArgs)
    End Function
End Module
