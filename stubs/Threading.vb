' A working replacement, written for this project, of the NorthernApex.Threading library.
Namespace NorthernApex.Threading

    ''' <summary>
    ''' Runs ThreadMain on a background thread of its own, from Start until [Stop].
    ''' </summary>
    Public MustInherit Class ThreadManager
        ''' <summary>
        ''' Set by [Stop]; ThreadMain waits on it and returns once it is set.
        ''' </summary>
        Protected ReadOnly StopEvent As New ManualResetEvent(False)
        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        Public Sub Start()
            StopEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.Name = Name, .IsBackground = True}
            mThread.Start()
        End Sub

        Public Sub [Stop]()
            StopEvent.Set()
            mThread?.Join()
        End Sub
    End Class

End Namespace
