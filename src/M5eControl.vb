' Drives a Gen2 RFID reader from a dedicated worker thread, with the caller talking to that thread
' only through a queue of CtrlEvent items. Public Start/Stop methods and the timeout timer enqueue
' events; ThreadMain connects and configures the reader when it is not connected, then drains the
' queue through ProcessEventQueue, which sets or clears the read and write wait handles.
' ThreadMain then waits on those handles and runs one inventory (ProcessReadTag) or one write
' attempt (DoWriteTag). Results go back through events raised on the worker thread. Write results
' are first queued as TagWritten or TagWriteFailed, then reported on a later pass.
Imports System.Threading
Imports NorthernApex.RFID.ThingMagic
Imports NorthernApex.RFID.EPCglobal
Imports NorthernApex.Logger
Imports NorthernApex.Utility
Imports NorthernApex.FTDI
Imports NorthernApex.Threading

Public Class M5eControl
    Inherits ThreadManager
    Public Enum CtrlEventId
        ReadTagStart
        ReadTagStop
        ReadTag
        TagRead

        WriteTagStart
        WriteTagStop
        ReWriteTagStart
        ReWriteTagStop
        TagWritten
        TagWriteFailed

        ProcessTimeout

        GetReaderStatus
    End Enum

    Public Enum CtrlState
        Idle
        Initializing
        ReadingTag
        WritingTag

        Gen2Inventory
        Gen2AutoInventory
        GetReaderStatus
        Gen2WriteEPC
        Stopped
        Faulted
    End Enum


    ''' <summary>
    ''' Queue item. Data holds a UShort() for WriteTagStart, ReWriteTagStart and TagWritten, a
    ''' String for TagWriteFailed, and Nothing for the rest.
    ''' </summary>
    Public Class CtrlEvent
        Public EventId As CtrlEventId
        Public Data As Object
        Public Sub New(EventId As CtrlEventId)
            Me.New(EventId, Nothing)
        End Sub

        Public Sub New(EventId As CtrlEventId, Data As Object)
            Me.EventId = EventId
            Me.Data = Data
        End Sub

        Public Overrides Function ToString() As String
            Dim str As String = EventId.ToString()
            If Data IsNot Nothing Then
                str &= ", " & CStr(Data)
            End If
            Return str
        End Function

    End Class

    ''' <summary>
    ''' All of these events are raised with RaiseEvent from the worker thread, so handlers run on
    ''' that thread, block the control loop while they run, and must marshal to a UI thread
    ''' themselves.
    ''' </summary>
    Public Delegate Sub ConnectionStatusChangedDelegate(IsConnected As Boolean)
    Public Delegate Sub RFIDTagsReadDelegate(sender As M5eControl, TagList As List(Of C1G2.RFIDTag))
    Public Delegate Sub StatusChangeDelegate(sender As M5eControl, Status As CtrlState)
    Public Delegate Sub WriteDataResponseDelegate(sender As M5eControl, Status As Boolean, DataWritten() As UShort, FailedMsg As String)
    Public Delegate Sub RFIDProcessTimeoutDelegate(sender As M5eControl)
    Public Delegate Sub ReaderInformationChangeDelegate(sender As M5eControl, ReaderInfo As ReaderInformation)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event RFIDTagsRead As RFIDTagsReadDelegate
    Public Event StatusChange As StatusChangeDelegate
    Public Event WriteDataResponse As WriteDataResponseDelegate
    Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate

    Public Event ReaderInformationChange As ReaderInformationChangeDelegate
    ''' <summary>
    ''' mWakeupInterval is the WaitAny timeout in ThreadMain; when it expires with nothing
    ''' signalled, the reader is checked with IsAlive.
    ''' </summary>
    Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
    Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000
    Protected mWakeupInterval As Integer = DEFAULT_WAKEUP_INTERVAL_MS
    Protected WithEvents mMercuryComm As MercuryComm = New MercuryComm()

    ''' <summary>
    ''' Only one addressing mode is kept: each property setter clears the other field, and
    ''' SetUpReader tries the serial number first.
    ''' </summary>
    Protected mComPort As String = ""
    Protected mSerialNumber As String = ""

    Protected mAntenna As Antennas = Antennas.NoAntenna
    Protected mTxPower_dBm As Double = 23.0
    Protected mGen2StartingQ As Byte = 4

    Protected mGen2Session As C1G2.Session = C1G2.Session.S0
    Protected mGen2Target As C1G2.Target = C1G2.Target.AB

    ''' <summary>
    ''' Both fields are set together in ProcessEventQueue and read by DoWriteTag on the worker
    ''' thread, so a write always uses the data and mode of the most recent start event.
    ''' </summary>
    Protected mTagDataToWrite() As UShort
    Protected mTagRewrite As Boolean

    ''' <summary>
    ''' Filled from caller threads and the timer callback; only ThreadMain removes items, so every
    ''' state change happens on the worker thread.
    ''' </summary>
    Protected mEventQueue As BlockingQueue(Of CtrlEvent)

    ''' <summary>
    ''' False until SetUpReader finishes configuring the reader; cleared when a read or write starts
    ''' and set again on stop or timeout.
    ''' </summary>
    Protected mIsIdle As Boolean = False

    ''' <summary>
    ''' Created disarmed and only armed one-shot (period Infinite), so each start produces at most
    ''' one ProcessTimeout event.
    ''' </summary>
    Protected mProcessTimeOutTimer As New Threading.Timer(AddressOf ProcessTimeOutTimerCallback, Nothing, Timeout.Infinite, Timeout.Infinite)
    Protected mProcessTimeOut_ms As Integer = Timeout.Infinite

    '## The following events provide a method for threads to communicate
    Protected mWriteTagEvent As ManualResetEvent
    ''' <summary>
    ''' Manual-reset: while set it keeps WaitAny returning index 3, so an inventory runs on every
    ''' loop pass until ReadTagStop or ProcessTimeout resets it.
    ''' </summary>
    Protected mPollReaderEvent As ManualResetEvent
    ''' <summary>
    ''' Auto-reset handshakes signalled by ProcessEventQueue when a stop is handled, used by the
    ''' Stop...WithWait methods.
    ''' </summary>
    Protected mReadTagStopped As AutoResetEvent
    Protected mWriteTagStopped As AutoResetEvent

    ''' <summary>
    ''' Milliseconds. Used both as the StopEvent poll at the top of each loop pass and as the
    ''' back-off after a failed connection.
    ''' </summary>
    Protected Const ThreadSleep = 250

    ''' <summary>
    ''' Order matters: ConnectToReaderBySerialNumber tries these rates front to back and keeps the
    ''' first that connects.
    ''' </summary>
    Protected BaudRateList As New List(Of UInteger)({BaudRate.RateNormal, BaudRate.RateFast, BaudRate.Rate230Kbps, BaudRate.Rate115Kbps, BaudRate.Rate57Kbps, BaudRate.Rate28Kbps, BaudRate.Rate19Kbps})

    ''' <summary>
    ''' Bounds for TxPower, inclusive at both ends; the setter clamps to them and TxPowerIsValid
    ''' checks against them.
    ''' </summary>
    Public Const MinTxPower_dBm As Double = 10.0
    Public Const MaxTxPower_dBm As Double = 23.0

    ''' <summary>
    ''' The wait handles start unsignalled, so the worker thread neither reads nor writes until a
    ''' start event is processed.
    ''' </summary>
    Public Sub New()
        mEventQueue = New BlockingQueue(Of CtrlEvent)(100)
        mReadTagStopped = New AutoResetEvent(False)
        mWriteTagStopped = New AutoResetEvent(False)
        mPollReaderEvent = New ManualResetEvent(False)
        mWriteTagEvent = New ManualResetEvent(False)
    End Sub

    ''' <summary>
    ''' Changing the address does not touch an existing connection; it is only used the next time
    ''' SetUpReader runs.
    ''' </summary>
    Public Property ComPort() As String
        Get
            Return mComPort
        End Get
        Set(value As String)
            mComPort = value
            mSerialNumber = Nothing
        End Set
    End Property

    Public Property SerialNumber() As String
        Get
            Return mSerialNumber
        End Get
        Set(value As String)
            mSerialNumber = value
            mComPort = Nothing
        End Set
    End Property
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Return mMercuryComm IsNot Nothing AndAlso mMercuryComm.IsConnected()
        End Get
    End Property
    Public ReadOnly Property IsIdle() As Boolean
        Get
            Return mIsIdle
        End Get
    End Property

    ''' <summary>
    ''' Out-of-range values are clamped, not rejected: setting 30.0 stores 23.0 and 5.0 stores 10.0.
    ''' The value reaches the reader only at the next SetReaderConfiguration, which runs when a read
    ''' or write starts.
    ''' </summary>
    Public Property TxPower() As Double
        Get
            Return mTxPower_dBm
        End Get

        Set(value As Double)
            If value < MinTxPower_dBm Then
                value = MinTxPower_dBm
            ElseIf value > MaxTxPower_dBm Then
                value = MaxTxPower_dBm
            End If

            mTxPower_dBm = value
        End Set
    End Property
    Public Property Antenna As Antennas
        Get
            Return mAntenna
        End Get
        Set(ByVal value As Antennas)
            mAntenna = value
        End Set
    End Property
    Public Property Gen2Session As C1G2.Session
        Get
            Return mGen2Session
        End Get
        Set(ByVal value As C1G2.Session)
            mGen2Session = value
        End Set
    End Property
    Public Property Gen2Target As C1G2.Target
        Get
            Return mGen2Target
        End Get
        Set(ByVal value As C1G2.Target)
            mGen2Target = value
        End Set
    End Property
    ''' <summary>
    ''' Values above 4 are ignored and the previous Q is kept, e.g. setting 7 leaves 4. The &gt;= 0
    ''' test always holds for a Byte.
    ''' </summary>
    Public Property Gen2StartingQ As Byte
        Get
            Return mGen2StartingQ
        End Get
        Set(ByVal value As Byte)
            If value >= 0 AndAlso value <= 4 Then
                mGen2StartingQ = value
            End If
        End Set
    End Property
    Public Overrides ReadOnly Property Name As String
        Get
            Return "M5e Control"
        End Get
    End Property
    ''' <summary>
    ''' mProcessTimeOut_ms is shared with the write starts and read when the event is dequeued, so
    ''' the last Start call made before processing sets the timeout. Timeout.Infinite leaves the
    ''' timer disarmed.
    ''' </summary>
    Public Sub StartReadTag(TimeOut_ms As Integer)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
    End Sub
    ''' <summary>
    ''' Returns True when the stop was not confirmed in time. The handle is reset first so a signal
    ''' left from an earlier stop cannot satisfy this wait. The stop is handled only by the worker
    ''' loop, so calling this from a handler of this class's events blocks until the timeout.
    ''' </summary>
    Public Function StopReadTagWithWait(Optional Timeout_ms As Integer = 1500) As Boolean
        Dim TimeOut As Boolean = False

        mReadTagStopped.Reset()
        StopReadTag()
        If mReadTagStopped.WaitOne(Timeout_ms, False) Then
            TimeOut = False
        Else
            TimeOut = True
            Log.Send(LogLevel.Error, "StopReadTagWithWait - *** TimeOut ***")
        End If

        Return TimeOut
    End Function
    Public Sub StopReadTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
    End Sub
    ''' <summary>
    ''' The array is queued as the event's Data; DoWriteTag drops its last element and writes the
    ''' rest starting at EPC word 2.
    ''' </summary>
    Public Sub StartWriteTag(TimeOut_ms As Integer, TagData() As UShort)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, TagData))
    End Sub
    ''' <summary>
    ''' Same as StartWriteTag, but DoWriteTag then requires an already formatted tag and keeps its
    ''' first three EPC words.
    ''' </summary>
    Public Sub StartReWriteTag(TimeOut_ms As Integer, TagData() As UShort)
        mProcessTimeOut_ms = TimeOut_ms
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ReWriteTagStart, TagData))
    End Sub
    ''' <summary>
    ''' Mirrors StopReadTagWithWait: True means timed out.
    ''' </summary>
    Public Function StopWriteTagWithWait(Optional Timeout_ms As Integer = 1500) As Boolean
        Dim TimeOut As Boolean = False

        mWriteTagStopped.Reset()
        StopWriteTag()
        If mWriteTagStopped.WaitOne(Timeout_ms, False) Then
            TimeOut = False
        Else
            TimeOut = True
            Log.Send(LogLevel.Error, "StopWriteTagWithWait - *** TimeOut ***")
        End If

        Return TimeOut
    End Function
    Public Sub StopWriteTag()
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
    End Sub
    ''' <summary>
    ''' Each pass either exits on StopEvent, tries to connect, or drains the queue and then waits
    ''' for work. Any exception is logged, reported as Faulted, and the loop continues. On the next
    ''' pass a lost connection sends the loop back to SetUpReader.
    ''' </summary>
    Protected Overrides Sub ThreadMain()
        Dim ExitThread As Boolean = False
        ' Order sets priority: WaitAny returns the lowest signalled index, so stop and queued
        ' events win over a write, and a write wins over a poll read.
        Dim EventWaitHandles() As WaitHandle = {Me.StopEvent, Me.mEventQueue.WaitHandle, mWriteTagEvent, mPollReaderEvent}
        Dim Signal As Integer = WaitHandle.WaitTimeout

        While Not ExitThread
            Try
                ' This 250 ms wait also paces the loop, so consecutive inventories are at least
                ' ThreadSleep apart.
                If Me.StopEvent.WaitOne(ThreadSleep, False) Then
                    ExitThread = True
                    Me.mWriteTagEvent.Reset()
                    Me.mPollReaderEvent.Reset()

                ElseIf Not Me.IsConnected() Then
                    SetUpReader()       '## Attempt to connect and configure the reader
                Else
                    '## Process the Command Queue entries
                    While Not Me.mEventQueue.IsEmpty
                        ' Draining runs before the wait, so events raised during processing (e.g.
                        ' WriteTagStop enqueued on TagWritten) are handled in the same pass.
                        Dim QueuedEvent = Me.mEventQueue.Dequeue()
                        ProcessEventQueue(QueuedEvent)
                    End While

                    '## Run code in the appropriate state
                    Signal = WaitHandle.WaitAny(EventWaitHandles, Me.mWakeupInterval, False)
                    Select Case Signal
                        ' Nothing to do here: StopEvent is caught by the next pass's WaitOne, and
                        ' queue items by the next drain.
                        Case 0, 1

                        ' One write attempt per signal. The result is queued rather than raised,
                        ' so the WriteDataResponse and state change happen in ProcessEventQueue.
                        Case 2
                            Dim DataWritten() As UShort = Nothing
                            Dim FailedMsg As String = Nothing
                            If DoWriteTag(mTagDataToWrite, DataWritten, FailedMsg) Then
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, DataWritten))
                            Else
                                mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, FailedMsg))
                            End If
                            ' Reset after a single attempt, so a failed write is not retried
                            ' unless another start event arrives.
                            mWriteTagEvent.Reset()
                        Case 3
                            ProcessReadTag()
                        ' A full wakeup interval passed with no work; a reader that is not alive
                        ' is disconnected so the next pass reconnects through SetUpReader.
                        Case WaitHandle.WaitTimeout
                            If Not mMercuryComm.IsAlive() Then
                                RaiseEvent StatusChange(Me, CtrlState.Faulted)
                                ReconnectReader()
                            End If
                    End Select
                End If
            Catch ex As Exception
                RaiseEvent StatusChange(Me, CtrlState.Faulted)
                Log.Send(LogLevel.Error, "ThreadMain - {0}", ex.Message)
            End Try
        End While

        ' Runs on every exit path of the loop, so ConnectionStatusChanged(False) is always raised
        ' before Stopped.
        ReconnectReader()                    'Close port and clean up mMercuryComm if not already done.
        RaiseEvent StatusChange(Me, CtrlState.Stopped)
    End Sub
    ''' <summary>
    ''' Turns queued events into handle and timer changes plus state events; it does no reader I/O
    ''' except through SetReaderConfiguration and the ReadTag case.
    ''' </summary>
    Private Sub ProcessEventQueue(QueuedEvent As CtrlEvent)
        '''' The following switch will place the control in the correct state.
        Select Case QueuedEvent.EventId

            ' Configuration is pushed before the poll handle is set, so the first inventory uses
            ' the current power, antenna and Gen2 settings.
            Case CtrlEventId.ReadTagStart
                SetReaderConfiguration()

                mPollReaderEvent.Set()
                mIsIdle = False

                RaiseEvent StatusChange(Me, CtrlState.Gen2AutoInventory)
                mProcessTimeOutTimer.Change(Me.mProcessTimeOut_ms, Timeout.Infinite)

            Case CtrlEventId.ReadTag
                ProcessReadTag()

            Case CtrlEventId.TagRead

            ' Disarms the timer and the poll handle, then signals any StopReadTagWithWait caller.
            Case CtrlEventId.ReadTagStop
                mProcessTimeOutTimer.Change(Timeout.Infinite, Timeout.Infinite)
                mPollReaderEvent.Reset()

                RaiseEvent StatusChange(Me, CtrlState.Idle)
                mIsIdle = True
                mReadTagStopped.Set()

            ' Both start kinds share this path; mTagRewrite records which one it was for
            ' DoWriteTag.
            Case CtrlEventId.WriteTagStart, CtrlEventId.ReWriteTagStart
                mTagDataToWrite = CType(QueuedEvent.Data, UShort())
                mTagRewrite = QueuedEvent.EventId = CtrlEventId.ReWriteTagStart
                mIsIdle = False

                RaiseEvent StatusChange(Me, CtrlState.Gen2WriteEPC)
                SetReaderConfiguration()

                mWriteTagEvent.Set()
                mProcessTimeOutTimer.Change(Me.mProcessTimeOut_ms, Timeout.Infinite)

            ' StopWriteTag enqueues WriteTagStop ahead of the response, and the drain loop handles
            ' it in this same pass.
            Case CtrlEventId.TagWritten
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, True, TryCast(QueuedEvent.Data, UShort()), Nothing)

            Case CtrlEventId.TagWriteFailed
                StopWriteTag()
                RaiseEvent WriteDataResponse(Me, False, Nothing, CStr(QueuedEvent.Data))

            Case CtrlEventId.WriteTagStop, CtrlEventId.ReWriteTagStop
                mProcessTimeOutTimer.Change(Timeout.Infinite, Timeout.Infinite)
                mWriteTagEvent.Reset()
                ' WaitOne(0) only tests the poll handle: if an inventory is still running, the
                ' state goes back to Gen2AutoInventory instead of Idle.
                If Not mPollReaderEvent.WaitOne(0, False) Then
                    mIsIdle = True
                    RaiseEvent StatusChange(Me, CtrlState.Idle)
                Else
                    RaiseEvent StatusChange(Me, CtrlState.Gen2AutoInventory)
                End If
                mWriteTagStopped.Set()

            ' Stops both reading and writing, but signals neither stop handshake, so a pending
            ' Stop...WithWait call runs until its own timeout.
            Case CtrlEventId.ProcessTimeout
                mIsIdle = True
                mPollReaderEvent.Reset()
                mWriteTagEvent.Reset()

                RaiseEvent StatusChange(Me, CtrlState.Faulted)
                RaiseEvent RFIDProcessTimeout(Me)

            Case CtrlEventId.GetReaderStatus

        End Select
    End Sub
    ''' <summary>
    ''' Called on every loop pass while not connected. With no address set it only raises
    ''' Initializing and returns, so it repeats every ThreadSleep. After a failed connection it
    ''' sleeps ThreadSleep before the next try.
    ''' </summary>
    Private Sub SetUpReader()
        Dim ErrMsg As String = Nothing
        Dim Baud As UInteger = 0
        Dim IsSuccess As Boolean

        RaiseEvent StatusChange(Me, CtrlState.Initializing)

        '## Connect the device.
        If Not String.IsNullOrEmpty(mSerialNumber) Then
            '## Connect to a device based upon its USB Serial Number.
            ErrMsg = ConnectToReaderBySerialNumber(mSerialNumber, Baud)
        ElseIf Not String.IsNullOrEmpty(mComPort) Then
            '## Connect to a device based upon its Assigned Com Port.
            ErrMsg = ConnectToReader(mComPort)
        Else
            Return
        End If

        If Not String.IsNullOrEmpty(ErrMsg) Then
            RaiseEvent StatusChange(Me, CtrlState.Faulted)
            Thread.Sleep(ThreadSleep)
            Return
        End If

        '## Verify, Set and Read Transmit Power, Region, Settings and Versions.
        IsSuccess = False
        ' Each step runs only if the previous one succeeded. A failure disconnects the reader, so
        ' the next loop pass starts over from the connection.
        If mMercuryComm.IsConnected() Then
            IsSuccess = mMercuryComm.setTagProtocol(CUShort(ProtocolValue.GEN2))
            If IsSuccess Then
                IsSuccess = mMercuryComm.setRegion(RegionCodes.UNSPEC)
            End If
            If IsSuccess Then
                IsSuccess = mMercuryComm.setAntennaConfig(ReaderConfigCode.PORTFIELD_ENABLE, 1)
            End If
            If IsSuccess Then
                IsSuccess = mMercuryComm.setAntennaConfig(ReaderConfigCode.PORTNAME, 1)
            End If

            If IsSuccess Then
                RaiseEvent ConnectionStatusChanged(True)
                RaiseEvent ReaderInformationChange(Me, mMercuryComm.getReaderInformation())
                mIsIdle = True
            ElseIf mMercuryComm.IsConnected() Then
                mMercuryComm.disconnect()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reuses the existing MercuryComm when there is one. Returns Nothing on success or an error
    ''' text for SetUpReader.
    ''' </summary>
    Private Function ConnectToReader(ComPort As String) As String

        If Me.mMercuryComm Is Nothing Then
            Me.mMercuryComm = New MercuryComm()
        End If

        Me.mMercuryComm.connect(ComPort)

        RaiseEvent ConnectionStatusChanged(Me.mMercuryComm.IsConnected())

        If Not Me.mMercuryComm.IsConnected() Then
            Return "Could not connect to the reader."
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Any current connection is dropped before the rate scan, since each attempt opens a new USB
    ''' connection at a different rate.
    ''' </summary>
    Private Function ConnectToReaderBySerialNumber(SerialNumber As String, ByRef ConnectedBaud As UInteger) As String

        If Me.mMercuryComm Is Nothing Then
            Me.mMercuryComm = New MercuryComm()
        Else
            Me.mMercuryComm.disconnect()
        End If

        If Not String.IsNullOrEmpty(SerialNumber) Then
            ' Rates are tried in BaudRateList order, and the first rate that connects is kept. If
            ' none connects, ConnectedBaud is left unchanged.
            For Each Baud As UInteger In BaudRateList
                Dim UsbConnection As FTDIUSBConnection = New FTDIUSBConnection(SerialNumber, Baud, FTDI.Data_Bits.Bits_8, FTDI.Parity.None, FTDI.Stop_Bits.STOP_BIT_1)
                Me.mMercuryComm.connect(UsbConnection)

                If Me.mMercuryComm.IsConnected() Then
                    ConnectedBaud = Baud
                    Exit For
                End If
            Next
        End If

        RaiseEvent ConnectionStatusChanged(Me.mMercuryComm.IsConnected())

        If Not Me.mMercuryComm.IsConnected() Then
            Return "Could not connect to the reader."
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only disconnects and reports disconnected; the actual reconnection happens when ThreadMain
    ''' next finds IsConnected False. Always returns 0.
    ''' </summary>
    Private Function ReconnectReader() As Integer
        If Me.mMercuryComm IsNot Nothing Then
            If Me.mMercuryComm.IsConnected() Then
                Me.mMercuryComm.disconnect()
            End If
        End If

        RaiseEvent ConnectionStatusChanged(False)

        Return 0
    End Function
    ''' <summary>
    ''' Power is sent in hundredths of a dBm, with min and max equal for a fixed level: 23.0 dBm
    ''' becomes 2300 and 10.0 becomes 1000.
    ''' </summary>
    Private Sub SetReaderConfiguration()
        mMercuryComm.setPowerMin(CUShort(mTxPower_dBm * 100.0))
        mMercuryComm.setPowerMax(CUShort(mTxPower_dBm * 100.0))
        mMercuryComm.setProtocolAntenna(mAntenna, mAntenna)

        mMercuryComm.setProtocolConfig(ProtocolValue.GEN2, ProtocolParam.SESSION, Nothing, CByte(mGen2Session))
        mMercuryComm.setProtocolConfig(ProtocolValue.GEN2, ProtocolParam.Q_PROTOCOL_PARAMS, 0, mGen2StartingQ)
        mMercuryComm.setProtocolConfig(ProtocolValue.GEN2, ProtocolParam.TARGET, 1, CByte(mGen2Target))
        mMercuryComm.setProtocolConfig(ProtocolValue.GEN2, ProtocolParam.SCANTIME, Nothing, 1)

    End Sub

    ''' <summary>
    ''' One inventory pass: clear the reader buffer, run readTagMultiple with 500, then fetch the
    ''' buffer only when tags were counted. RFIDTagsRead is raised on every path, with an empty list
    ''' after an exception or when nothing was read.
    ''' </summary>
    Private Sub ProcessReadTag()
        Dim TagList As List(Of C1G2.RFIDTag) = New List(Of C1G2.RFIDTag)()
        Dim TagCount As Byte
        Dim tagResults As List(Of C1G2.RFIDTag) = New List(Of C1G2.RFIDTag)()
        Dim IsSuccess As Boolean = False

        Try
            IsSuccess = mMercuryComm.clearTagBuffer()
            IsSuccess = mMercuryComm.readTagMultiple(TagCount, 500)
            If IsSuccess Then
                If TagCount > 0 Then
                    IsSuccess = mMercuryComm.getTagBuffer(MetaDataFlags.None, tagResults)
                End If
            End If

            ' A failure whose LastErrorCode is &H400 does not raise Faulted; any other failure
            ' does. The tags gathered so far are reported either way.
            If Not IsSuccess AndAlso mMercuryComm.LastErrorCode <> &H400 Then
                RaiseEvent StatusChange(Me, CtrlState.Faulted)
            End If

            TagList.AddRange(tagResults)
        Catch ex As Exception
            Log.Send(LogLevel.Error, "ProcessReadTag - {0}", ex.Message)
            RaiseEvent StatusChange(Me, CtrlState.Faulted)
        End Try

        RaiseEvent RFIDTagsRead(Me, TagList)
    End Sub

    ''' <summary>
    ''' Returns True on a completed write, with destTagData holding the words sent. Otherwise it
    ''' returns False with ErrMsg set; exceptions also end here with a generic message.
    ''' </summary>
    Private Function DoWriteTag(ByVal srctagdata() As UInt16, ByRef destTagData() As UInt16, ByRef ErrMsg As String) As Boolean
        Dim TagCount As Byte

        Try
            ' The upper bound is Length-2, so destTagData holds one word fewer than srctagdata: 8
            ' source words give 7 destination words.
            destTagData = New UInt16(srctagdata.Length - 2) {}
            ErrMsg = Nothing

            Me.mMercuryComm.clearTagBuffer()
            Dim IsSuccess As Boolean = True

            IsSuccess = Me.mMercuryComm.readTagMultiple(TagCount, 500)
            If Not IsSuccess Then
                ErrMsg = "The Reader may not be functioning correctly.  Check status and re-power."
                Return False
            End If

            ' The write needs exactly one tag in the field; this is checked both on the count and
            ' on the fetched buffer.
            If TagCount = 0 Then
                ErrMsg = "No Tags Detected"
                Return False
            End If

            If TagCount > 1 Then
                ErrMsg = "Multiple Tags Detected"
                Return False
            End If

            Dim TagList As List(Of C1G2.RFIDTag)
            TagList = Nothing
            IsSuccess = Me.mMercuryComm.getTagBuffer(MetaDataFlags.None, TagList)
            If Not IsSuccess Then
                ErrMsg = "Write Tag Error - Could not read the tag"
                Return False
            End If

            If TagList Is Nothing OrElse TagList.Count = 0 Then
                ErrMsg = "Write Tag Error - Empty Reply"
                Return False
            End If

            If TagList.Count > 1 Then
                ErrMsg = "Multiple Tags Detected"
                Return False
            End If

            ' A tag counts as formatted when its EPC parses as AWC96 (non-Nothing result). A plain
            ' write needs an unformatted tag, and a re-write needs a formatted one.
            Dim AWCtag As NorthernApex.CabineTRACK.AWC.AWC96 = Nothing
            AWCtag = NorthernApex.CabineTRACK.AWC.AWC96.Parse(TagList(0).EPCString)
            Dim IsAWCTagCorrect As Boolean = AWCtag IsNot Nothing

            If IsAWCTagCorrect AndAlso Not Me.mTagRewrite Then
                ErrMsg = "Tag already formatted!"
                Return False
            End If

            If Not IsAWCTagCorrect AndAlso Me.mTagRewrite Then
                ErrMsg = "Tag not formatted for Re-Write!"
                Return False
            End If

            Dim i As Integer = 0
            ' Copies indices 0 to Length-3, so the last source word is dropped and the last
            ' destination word stays 0. For 8 source words, indices 0-5 are copied and index 6 is
            ' 0.
            For i = 0 To srctagdata.Length - 3
                destTagData(i) = srctagdata(i)
            Next

            'Keep the existing tag words when re-writing
            If Me.mTagRewrite Then
                ' Needs destTagData to have at least 5 words, i.e. at least 6 source words;
                ' shorter data throws and ends in the generic error.
                destTagData(2) = TagList(0).EPC(0)
                destTagData(3) = TagList(0).EPC(1)
                destTagData(4) = TagList(0).EPC(2)
            End If


            ' Word address 2 of the Gen2 EPC bank is where the EPC starts, after the CRC and PC
            ' words.
            IsSuccess = Me.mMercuryComm.GEN2WriteBlock(0, C1G2.MemoryBank.EPC, 2, destTagData)

            If Not IsSuccess Then
                ErrMsg = "No Tags Detected"
                Return False
            End If

            Return True
        Catch ex As Exception
            ErrMsg = "Command not completed.  See Log for more information."
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks reader health: Faulted if the reader is not alive, otherwise it republishes the
    ''' reader information.
    ''' </summary>
    Private Sub UpdateAudioVisualReader()
        If Not mMercuryComm.IsAlive() Then
            RaiseEvent StatusChange(Me, CtrlState.Faulted)
        Else
            RaiseEvent ReaderInformationChange(Me, mMercuryComm.getReaderInformation())
        End If
    End Sub
    ''' <summary>
    ''' Runs on a thread-pool thread, so it only enqueues and leaves the state change to ThreadMain.
    ''' </summary>
    Private Sub ProcessTimeOutTimerCallback(State As Object)
        mEventQueue.Enqueue(New CtrlEvent(CtrlEventId.ProcessTimeout))
    End Sub

    ''' <summary>
    ''' Uses its own temporary MercuryComm, independent of any instance connection. Any exception
    ''' during connect or disconnect reports False.
    ''' </summary>
    Public Shared Function DetectReader(ComPort As String) As Boolean
        Dim Port As MercuryComm
        Dim detected As Boolean = False
        Port = New MercuryComm()

        Try
            Port.connect(ComPort)
            detected = Port.IsConnected()
            Port.disconnect()
            Port = Nothing
        Catch ex As Exception
            detected = False
        End Try

        Return detected
    End Function
    ''' <summary>
    ''' Inclusive range test matching the TxPower clamp: 23.0 is valid, 23.1 is not.
    ''' </summary>
    Public Shared Function TxPowerIsValid(TxPower As Double) As Boolean
        Return MinTxPower_dBm <= TxPower And TxPower <= MaxTxPower_dBm
    End Function
End Class
