Namespace Host

    Public Interface IMiscServices
        ''' <summary>
        ''' Returns this instance's arguments. Arguments from later launches arrive through
        ''' GetStartupNextInstanceObservable instead.
        ''' </summary>
        Function GetCommandLine() As String()

        ''' <summary>
        ''' This method will return an observerable object. Each time the next instance fires its infoObserver's
        ''' on_next event, the args array will be passed to the observer. For example:
        ''' observable.on_next(args) 
        ''' </summary>
        Function GetStartupNextInstanceObservable() As IObservable(Of IEnumerable(Of String))

        Sub ShowDebugUI()

        Sub LaunchFileOrUrl(ByVal fileOrUrl As String)

        ''' <summary>
        ''' Int64 values above 2^53 - 1 lose precision if they pass through JavaScript numbers.
        ''' </summary>
        Function UpdateLatestMovieTimestampAsync() As IObservable(Of Int64)

        ReadOnly Property RecordedMovieTimestamp() As Int64
    End Interface
End Namespace
