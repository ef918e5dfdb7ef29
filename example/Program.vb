''' <summary>
''' Runs an M5eControl on one reader: example PORT read [SECONDS] | write WORD... | rewrite WORD... | detect
''' </summary>
Module Program
    Function Main(Args() As String) As Integer
        ' With fewer than two arguments, Command stays empty and fails the check below, which
        ' prints the usage and exits with 1. Passing the check means Args(0), the port, exists
        ' too.
        Dim Command As String = If(Args.Length > 1, Args(1), "")
        If Not {"read", "write", "rewrite", "detect"}.Contains(Command) Then
            Console.Error.WriteLine("usage: example PORT read [SECONDS] | write WORD... | rewrite WORD... | detect")
            Return 1
        End If
        If Command = "detect" Then
            ' DetectReader is called on the type itself, with no Start and no event handlers.
            Console.WriteLine(If(M5eControl.DetectReader(Args(0)), "A reader answers on ", "No reader answers on ") & Args(0))
            Return 0
        End If

        Dim Reader As New M5eControl() With {.ComPort = Args(0)}
        ' Set by the ReaderInformationChange handler. No command is sent before the reader has
        ' reported itself.
        Dim Connected As New ManualResetEvent(False)
        Dim Written As New ManualResetEvent(False)
        ' Set by the write and timeout handlers before they signal Written. It is read only after
        ' Written.WaitOne, to give the exit code.
        Dim Failed As Boolean = False
        AddHandler Reader.StatusChange, Sub(sender, Status) Console.WriteLine("Status: {0}", Status)
        AddHandler Reader.ConnectionStatusChanged, Sub(IsConnected) Console.WriteLine("Connected: {0}", IsConnected)
        AddHandler Reader.ReaderInformationChange, Sub(sender, Info)
                                                       Console.WriteLine("Reader: {0}", Info)
                                                       Connected.Set()
                                                   End Sub
        AddHandler Reader.RFIDTagsRead, Sub(sender, Tags) Console.WriteLine("Tags read: {0}", String.Join(" ", Tags.Select(Function(Tag) Tag.EPCString)))
        AddHandler Reader.WriteDataResponse, Sub(sender, Status, Data, Msg)
                                                 Failed = Not Status
                                                 Console.WriteLine(If(Status, "Written: " & String.Join(" ", Data.Select(Function(Word) Word.ToString("X4"))), "Write failed: " & Msg))
                                                 Written.Set()
                                             End Sub
        ' A process timeout also ends the wait on Written, and counts as a failure.
        AddHandler Reader.RFIDProcessTimeout, Sub(sender)
                                                  Failed = True
                                                  Console.WriteLine("Timed out")
                                                  Written.Set()
                                              End Sub
        Reader.Start()
        Try
            ' Returning inside Try still runs Finally, so the reader is stopped on this path too.
            If Not Connected.WaitOne(10000) Then
                Console.Error.WriteLine("No reader answers on {0}", Args(0))
                Return 1
            End If

            If Command = "read" Then
                Reader.StartReadTag(Timeout.Infinite)
                ' Seconds may be fractional: "1.5" gives 1500 ms of reading, and no argument gives
                ' 2000 ms.
                Thread.Sleep(CInt(If(Args.Length > 2, Double.Parse(Args(2)), 2.0) * 1000))
                Reader.StopReadTagWithWait()
                Return 0
            End If

            ' Each word is hex, so "AC96" becomes &HAC96. A value above FFFF throws
            ' OverflowException.
            Dim Words() As UShort = Args.Skip(2).Select(Function(Word) Convert.ToUInt16(Word, 16)).ToArray()
            If Command = "write" Then
                Reader.StartWriteTag(5000, Words)
            Else
                Reader.StartReWriteTag(5000, Words)
            End If
            ' Ends when WriteDataResponse or RFIDProcessTimeout sets Written.
            Written.WaitOne()
            Return If(Failed, 1, 0)
        Finally
            Reader.Stop()
        End Try
    End Function
End Module
