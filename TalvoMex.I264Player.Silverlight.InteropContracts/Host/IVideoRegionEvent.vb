Imports TalvoMex.I264Player.Silverlight.InteropContracts.Structures

Namespace Host

    ''' <summary>
    ''' Point here resolves to the Structures type, which is imported above.
    ''' </summary>
    Public Interface IVideoRegionEvent
        '这个 interface 提供的 MouseMove 事件只会在鼠标在 region 内部移动或者刚刚进入的时候发生，不包含刚刚离
        '开 region 的情况。
        Function MouseMove() As IObservable(Of Point)
    End Interface
End Namespace
