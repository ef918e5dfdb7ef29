''' <summary>
''' An M5eControl that records its events, as they come on its own thread, for a test to wait for.
''' </summary>
Public Class TestReader
    Inherits M5eControl

    Private ReadOnly mSeen As New BlockingCollection(Of String)

    Public Sub New(Optional WakeupInterval_ms As Integer = DEFAULT_WAKEUP_INTERVAL_MS)
        mWakeupInterval = WakeupInterval_ms
        AddHandler StatusChange, Sub(sender, Status) mSeen.Add("Status " & Status.ToString())
        AddHandler ConnectionStatusChanged, Sub(IsConnected) mSeen.Add("Connected " & IsConnected)
        AddHandler ReaderInformationChange, Sub(sender, Info) mSeen.Add("Info " & Info.ToString())
        AddHandler RFIDTagsRead, Sub(sender, Tags) mSeen.Add("Read " & String.Join(",", Tags.Select(Function(Tag) Tag.EPCString)))
        AddHandler WriteDataResponse, Sub(sender, Status, Data, Msg) mSeen.Add("Write " & Status & " " & If(Data Is Nothing, Msg, String.Join(",", Data.Select(Function(Word) Word.ToString("X4")))))
        AddHandler RFIDProcessTimeout, Sub(sender) mSeen.Add("Timeout")
    End Sub

    Public Sub Record(Text As String)
        mSeen.Add(Text)
    End Sub

    Public ReadOnly Property Settings As ReaderInformation
        Get
            Return mMercuryComm.getReaderInformation()
        End Get
    End Property

    ''' <summary>
    ''' Skips recorded events up to the first that begins with Prefix, and returns it.
    ''' </summary>
    Public Function WaitFor(Prefix As String) As String
        Dim Text As String = Nothing
        Dim Clock = Stopwatch.StartNew()
        While mSeen.TryTake(Text, Math.Max(0, 10000 - CInt(Clock.ElapsedMilliseconds)))
            If Text.StartsWith(Prefix) Then
                Return Text
            End If
        End While
        Throw New TimeoutException("No event " & Prefix)
    End Function
End Class
