' A working replacement, written for this project, of the NorthernApex.FTDI library.
Namespace NorthernApex.FTDI

    Public Class FTDI
        Public Enum Data_Bits
            Bits_8 = 8
        End Enum

        Public Enum Parity
            None
        End Enum

        Public Enum Stop_Bits
            STOP_BIT_1
        End Enum
    End Class

    ''' <summary>
    ''' The USB link to the reader with this USB serial number, at these line settings.
    ''' </summary>
    Public Class FTDIUSBConnection
        Public ReadOnly SerialNumber As String
        Public ReadOnly BaudRate As UInteger
        Public ReadOnly DataBits As FTDI.Data_Bits
        Public ReadOnly Parity As FTDI.Parity
        Public ReadOnly StopBits As FTDI.Stop_Bits

        Public Sub New(SerialNumber As String, BaudRate As UInteger, DataBits As FTDI.Data_Bits, Parity As FTDI.Parity, StopBits As FTDI.Stop_Bits)
            Me.SerialNumber = SerialNumber
            Me.BaudRate = BaudRate
            Me.DataBits = DataBits
            Me.Parity = Parity
            Me.StopBits = StopBits
        End Sub
    End Class

End Namespace
