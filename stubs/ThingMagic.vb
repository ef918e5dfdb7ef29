' A working replacement, written for this project, of the NorthernApex.RFID.ThingMagic library.
' MercuryComm stands in for the M5e reader with its driver: the reader's RF field is a text file.
Imports NorthernApex.FTDI
Imports NorthernApex.RFID.EPCglobal

Namespace NorthernApex.RFID.ThingMagic

    ''' <summary>
    ''' The M5e's two antenna ports.
    ''' </summary>
    Public Enum Antennas
        NoAntenna
        Antenna1
        Antenna2
    End Enum

    Public Enum BaudRate As UInteger
        RateNormal = 9600
        RateFast = 921600
        Rate230Kbps = 230400
        Rate115Kbps = 115200
        Rate57Kbps = 57600
        Rate28Kbps = 28800
        Rate19Kbps = 19200
    End Enum

    Public Enum ProtocolValue
        GEN2 = 5
    End Enum

    Public Enum RegionCodes
        UNSPEC
    End Enum

    Public Enum ReaderConfigCode
        PORTFIELD_ENABLE
        PORTNAME
    End Enum

    Public Enum ProtocolParam
        SESSION
        Q_PROTOCOL_PARAMS
        TARGET
        SCANTIME
    End Enum

    Public Enum MetaDataFlags
        None
    End Enum

    ''' <summary>
    ''' What the reader reports of itself: the port or USB serial number it answers on and the
    ''' settings it holds. Power is in hundredths of a dBm.
    ''' </summary>
    Public Class ReaderInformation
        Public Port As String
        Public PowerMin As UShort
        Public PowerMax As UShort
        Public Antenna As Antennas
        Public Session As C1G2.Session
        Public Target As C1G2.Target
        Public Q As Byte

        Friend Function Copy() As ReaderInformation
            Return CType(MemberwiseClone(), ReaderInformation)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("Port {0}, Power {1}-{2}, {3}, Session {4}, Target {5}, Q {6}", Port, PowerMin, PowerMax, Antenna, Session, Target, Q)
        End Function
    End Class

    ''' <summary>
    ''' A simulated M5e. A COM port name, or a USB serial number, is the path of a text file that
    ''' is the reader's RF field, with one tag a line, each line that tag's EPC in hex. A reader
    ''' answers there while the file exists.
    ''' </summary>
    Public Class MercuryComm
        Private Const NO_TAGS_FOUND As Integer = &H400
        Private Const FIELD_UNREADABLE As Integer = &H100

        Private mConnected As Boolean
        Private mInfo As New ReaderInformation()
        Private mTagBuffer As New List(Of C1G2.RFIDTag)
        Private mLastErrorCode As Integer

        Public ReadOnly Property LastErrorCode As Integer
            Get
                Return mLastErrorCode
            End Get
        End Property

        Public Sub connect(ComPort As String)
            mInfo.Port = ComPort
            mConnected = File.Exists(ComPort)
        End Sub

        ''' <summary>
        ''' The simulated reader answers at any rate.
        ''' </summary>
        Public Sub connect(Link As FTDIUSBConnection)
            connect(Link.SerialNumber)
        End Sub

        Public Sub disconnect()
            mConnected = False
        End Sub

        Public Function IsConnected() As Boolean
            Return mConnected
        End Function

        Public Function IsAlive() As Boolean
            Return mConnected AndAlso File.Exists(mInfo.Port)
        End Function

        Public Function setTagProtocol(Protocol As UShort) As Boolean
            Return mConnected
        End Function

        Public Function setRegion(Region As RegionCodes) As Boolean
            Return mConnected
        End Function

        Public Function setAntennaConfig(Code As ReaderConfigCode, Value As Byte) As Boolean
            Return mConnected
        End Function

        Public Function setPowerMin(Power As UShort) As Boolean
            mInfo.PowerMin = Power
            Return mConnected
        End Function

        Public Function setPowerMax(Power As UShort) As Boolean
            mInfo.PowerMax = Power
            Return mConnected
        End Function

        ''' <summary>
        ''' The M5e sends and receives on the same port, so only the transmit antenna is kept.
        ''' </summary>
        Public Function setProtocolAntenna(TxAntenna As Antennas, RxAntenna As Antennas) As Boolean
            mInfo.Antenna = TxAntenna
            Return mConnected
        End Function

        Public Function setProtocolConfig(Protocol As ProtocolValue, Param As ProtocolParam, [Option] As Byte, Value As Byte) As Boolean
            Select Case Param
                Case ProtocolParam.SESSION
                    mInfo.Session = CType(Value, C1G2.Session)
                Case ProtocolParam.TARGET
                    mInfo.Target = CType(Value, C1G2.Target)
                Case ProtocolParam.Q_PROTOCOL_PARAMS
                    mInfo.Q = Value
            End Select
            Return mConnected
        End Function

        Public Function getReaderInformation() As ReaderInformation
            Return mInfo.Copy()
        End Function

        Public Function clearTagBuffer() As Boolean
            mTagBuffer.Clear()
            Return mConnected
        End Function

        ''' <summary>
        ''' Reads the field file at this moment: every non-blank line is a tag in the field.
        ''' </summary>
        Public Function readTagMultiple(ByRef TagCount As Byte, Timeout_ms As Integer) As Boolean
            Try
                mTagBuffer = File.ReadAllLines(mInfo.Port).Select(Function(Line) Line.Trim()).Where(Function(Line) Line <> "").
                    Select(Function(Line) New C1G2.RFIDTag(ParseWords(Line))).ToList()
            Catch ex As Exception
                mLastErrorCode = FIELD_UNREADABLE
                Return False
            End Try

            TagCount = CByte(mTagBuffer.Count)
            mLastErrorCode = If(TagCount = 0, NO_TAGS_FOUND, 0)
            Return True
        End Function

        Public Function getTagBuffer(Flags As MetaDataFlags, ByRef Tags As List(Of C1G2.RFIDTag)) As Boolean
            Tags = New List(Of C1G2.RFIDTag)(mTagBuffer)
            Return True
        End Function

        ''' <summary>
        ''' Writes Data into the EPC bank of the first tag in the field from WordAddress on, where
        ''' word 2 is the EPC's first word, and saves the field file.
        ''' </summary>
        Public Function GEN2WriteBlock(AccessPassword As UInteger, Bank As C1G2.MemoryBank, WordAddress As UShort, Data() As UShort) As Boolean
            Dim TagCount As Byte
            If Not readTagMultiple(TagCount, 0) OrElse TagCount = 0 Then
                Return False
            End If

            Dim Words As New List(Of UShort)(mTagBuffer(0).EPC)
            For i As Integer = 0 To Data.Length - 1
                Dim At As Integer = WordAddress - 2 + i
                While Words.Count <= At
                    Words.Add(0)
                End While
                Words(At) = Data(i)
            Next
            mTagBuffer(0) = New C1G2.RFIDTag(Words.ToArray())
            File.WriteAllLines(mInfo.Port, mTagBuffer.Select(Function(Tag) Tag.EPCString))
            Return True
        End Function

        Private Shared Function ParseWords(Hex As String) As UShort()
            If Hex.Length Mod 4 <> 0 Then
                Throw New FormatException("An EPC has four hex digits a word: " & Hex)
            End If
            Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(i) Convert.ToUInt16(Hex.Substring(4 * i, 4), 16)).ToArray()
        End Function
    End Class

End Namespace
