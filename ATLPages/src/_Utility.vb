''' <summary>
''' Step one aborts and remembers the current thread; step two cancels that abort and forgets it.
''' </summary>
Public Module _Utility
    Private _CurrentThread As Threading.Thread

    Public Sub StopDebuggingStep1()
        _CurrentThread = System.Threading.Thread.CurrentThread
        _CurrentThread.Abort()
    End Sub

    Public Sub StopDebuggingStep2()
        System.Threading.Thread.ResetAbort()
        _CurrentThread = Nothing
    End Sub
End Module
