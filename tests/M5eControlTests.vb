''' <summary>
''' Tests M5eControl through TestReader against a simulated reader whose RF field is a text file of
''' EPCs. Each test writes that file with Field in its own temporary folder and starts a reader on
''' its path. It then waits with WaitFor for recorded event text and checks that text, the file, or
''' the reader's Settings. WaitFor discards the events it skips, so successive calls also check
''' their order. Dispose stops the reader kept in mReader and deletes the folder, so a test that
''' builds its own reader stores it there.
''' </summary>
Public Class M5eControlTests
    Implements IDisposable

    ''' <summary>
    ''' Not an AWC96 EPC, since it lacks the AC96 header that AWCTag has.
    ''' </summary>
    Private Const BlankTag As String = "E20034120130000012345678"
    Private Const AWCTag As String = "AC96001100220033004400FF"

    Private ReadOnly mFolder As String = Directory.CreateTempSubdirectory().FullName
    Private mReader As TestReader

    ''' <summary>
    ''' Writes a field file holding these tags and returns its path.
    ''' </summary>
    Private Function Field(ParamArray Tags() As String) As String
        ' Always the same name, so a second call in one test replaces the field.
        Dim FilePath As String = Path.Combine(mFolder, "field.txt")
        File.WriteAllLines(FilePath, Tags)
        Return FilePath
    End Function

    ''' <summary>
    ''' The 60 s default is longer than the 10 s WaitFor limit; LosingTheLinkWhileIdleFaults passes
    ''' 200 ms instead.
    ''' </summary>
    Private Function StartReader(ComPort As String, Optional WakeupInterval_ms As Integer = 60000) As TestReader
        mReader = New TestReader(WakeupInterval_ms) With {.ComPort = ComPort}
        mReader.Start()
        Return mReader
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mReader?.Stop()
        Directory.Delete(mFolder, True)
    End Sub

    <Fact>
    Public Sub ConnectsByComPort()
        Dim Port As String = Field(BlankTag)
        Dim Reader = StartReader(Port)

        Reader.WaitFor("Connected True")
        Assert.Contains("Port " & Port, Reader.WaitFor("Info"))
        Assert.True(SpinWait.SpinUntil(Function() Reader.IsIdle, 10000))
    End Sub

    <Fact>
    Public Sub PortWithNoReaderFaults()
        Dim Reader = StartReader(Path.Combine(mFolder, "missing.txt"))

        Reader.WaitFor("Status Faulted")
        Assert.False(Reader.IsConnected)
    End Sub

    <Fact>
    Public Sub ConnectsBySerialNumber()
        Dim SerialNumber As String = Field(BlankTag)
        mReader = New TestReader() With {.SerialNumber = SerialNumber}
        mReader.Start()

        mReader.WaitFor("Connected True")
        Assert.Contains("Port " & SerialNumber, mReader.WaitFor("Info"))
    End Sub

    <Fact>
    Public Sub ReadsEveryTagInTheField()
        Dim Reader = StartReader(Field(BlankTag, AWCTag))

        Reader.StartReadTag(Timeout.Infinite)

        Assert.Equal("Read " & BlankTag & "," & AWCTag, Reader.WaitFor("Read "))
        ' Power is in hundredths of a dBm. With no TxPower set, the test expects 2300, which is
        ' the 23.0 dBm upper bound.
        Assert.Equal(2300US, Reader.Settings.PowerMax)
        ' Expected False here, where nothing holds up the stop, and True below, where a 200 ms
        ' wait runs out.
        Assert.False(Reader.StopReadTagWithWait())
        Reader.WaitFor("Status Idle")
    End Sub

    <Fact>
    Public Sub StopFromAReadHandlerTimesOutAndStillStops()
        Dim Reader = StartReader(Field(BlankTag))
        Dim Stopping As Integer = 0
        AddHandler Reader.RFIDTagsRead, Sub(sender, Tags)
                                            ' Only the first read event calls the stop; later
                                            ' events during the stop record nothing.
                                            If Interlocked.Exchange(Stopping, 1) = 0 Then
                                                ' Called from inside the handler. The test expects
                                                ' the 200 ms wait to run out and the reader still to
                                                ' reach Idle.
                                                Reader.Record("TimedOut " & Reader.StopReadTagWithWait(200))
                                            End If
                                        End Sub

        Reader.StartReadTag(Timeout.Infinite)

        Assert.Equal("TimedOut True", Reader.WaitFor("TimedOut"))
        Reader.WaitFor("Status Idle")
        Reader.Stop()
        Assert.True(Reader.StopReadTagWithWait(200))
    End Sub

    <Fact>
    Public Sub ProcessTimeoutFaults()
        Dim Reader = StartReader(Field(BlankTag))

        ' A 300 ms process timeout: the test expects Faulted, then the Timeout event.
        Reader.StartReadTag(300)

        Reader.WaitFor("Status Faulted")
        Reader.WaitFor("Timeout")
    End Sub

    <Fact>
    Public Sub WritesABlankTag()
        Dim Port As String = Field(BlankTag)
        Dim Reader = StartReader(Port)
        AddHandler Reader.WriteDataResponse, Sub(sender, Status, Data, Msg) Reader.Record("TimedOut " & Reader.StopWriteTagWithWait(200))

        ' Seven words go in, but the expected EPC keeps only the first five and ends in 0000,
        ' giving 24 hex digits.
        Reader.StartWriteTag(5000, {&HAC96US, 1, 2, 3, 4, 5, 6})

        Assert.Equal("Write True AC96,0001,0002,0003,0004,0000", Reader.WaitFor("Write"))
        ' GEN2WriteBlock saves the field file, so the new EPC shows there.
        Assert.Equal({"AC9600010002000300040000"}, File.ReadAllLines(Port))
        Assert.Equal("TimedOut True", Reader.WaitFor("TimedOut"))
        ' The field now holds an AWC tag, which a write refuses, yet the handler still records its
        ' stop's timeout.
        Reader.StartWriteTag(5000, {&HAC96US, 1, 2, 3, 4, 5, 6})
        Assert.Equal("TimedOut True", Reader.WaitFor("TimedOut"))
    End Sub

    <Fact>
    Public Sub ReWritesAnAWCTagKeepingItsFirstWords()
        Dim Reader = StartReader(Field(AWCTag))

        Reader.StartReWriteTag(5000, {1, 2, 3, 4, 5, 6, 7})

        ' From AC96 0011 0022 0033 0044 00FF, the data's first two words go in front, the old
        ' first three follow, then 0000.
        Assert.Equal("Write True 0001,0002,AC96,0011,0022,0000", Reader.WaitFor("Write"))
    End Sub

    <Theory>
    <InlineData(False, "No Tags Detected")>
    <InlineData(False, "Multiple Tags Detected", BlankTag, AWCTag)>
    <InlineData(False, "Tag already formatted!", AWCTag)>
    <InlineData(True, "Tag not formatted for Re-Write!", BlankTag)>
    Public Sub RefusesTheWrongField(ReWrite As Boolean, Message As String, ParamArray Tags() As String)
        ' With no tags, the file is empty but exists, so the reader connects and finds nothing.
        Dim Reader = StartReader(Field(Tags))
        Dim Data() As UShort = {&HAC96US, 1, 2, 3, 4, 5, 6}

        If ReWrite Then
            Reader.StartReWriteTag(5000, Data)
        Else
            Reader.StartWriteTag(5000, Data)
        End If

        Assert.Equal("Write False " & Message, Reader.WaitFor("Write"))
    End Sub

    <Fact>
    Public Sub SettingsReachTheReaderAtTheNextStart()
        Dim Reader = New TestReader()
        ' 30 is held at 23.0 and 5 at 10.0, the bounds that TxPowerIsValid accepts.
        Reader.TxPower = 30
        Assert.Equal(23.0, Reader.TxPower)
        Reader.TxPower = 5
        Assert.Equal(10.0, Reader.TxPower)
        Reader.Gen2StartingQ = 2
        ' A starting Q of 5 is expected to leave the earlier 2 in place.
        Reader.Gen2StartingQ = 5
        Assert.Equal(CByte(2), Reader.Gen2StartingQ)

        mReader = Reader
        Reader.ComPort = Field(BlankTag)
        Reader.TxPower = 20
        Reader.Antenna = Antennas.Antenna2
        Reader.Start()
        Reader.StartReadTag(Timeout.Infinite)
        Reader.WaitFor("Status Gen2AutoInventory")

        Dim Settings = Reader.Settings
        ' 20 dBm is 2000 hundredths, for both the minimum and the maximum.
        Assert.Equal({2000US, 2000US}, {Settings.PowerMin, Settings.PowerMax})
        Assert.Equal(Antennas.Antenna2, Settings.Antenna)
        Assert.Equal(CByte(2), Settings.Q)
    End Sub

    <Fact>
    Public Sub TxPowerIsValidIncludesBothBounds()
        Assert.True(M5eControl.TxPowerIsValid(10.0))
        Assert.True(M5eControl.TxPowerIsValid(23.0))
        Assert.False(M5eControl.TxPowerIsValid(9.99))
        Assert.False(M5eControl.TxPowerIsValid(23.01))
    End Sub

    <Fact>
    Public Sub DetectsAReaderOnlyWhereOneAnswers()
        Assert.True(M5eControl.DetectReader(Field(BlankTag)))
        Assert.False(M5eControl.DetectReader(Path.Combine(mFolder, "missing.txt")))
    End Sub

    <Fact>
    Public Sub LosingTheLinkWhileIdleFaults()
        Dim Port As String = Field(BlankTag)
        Dim Reader = StartReader(Port, WakeupInterval_ms:=200)
        Reader.WaitFor("Info")

        ' Deleting the field file makes MercuryComm.IsAlive false while the reader is connected.
        File.Delete(Port)

        Reader.WaitFor("Status Faulted")
        Reader.WaitFor("Connected False")
    End Sub

    <Fact>
    Public Sub StopDisconnectsThenReportsStopped()
        Dim Reader = StartReader(Field(BlankTag))
        Reader.WaitFor("Info")

        Reader.Stop()

        ' Because WaitFor discards skipped events, this requires the disconnect to come before
        ' Stopped.
        Reader.WaitFor("Connected False")
        Reader.WaitFor("Status Stopped")
    End Sub
End Class
