' A working replacement, written for this project, of the NorthernApex.RFID.EPCglobal library.
Namespace NorthernApex.RFID.EPCglobal

    ''' <summary>
    ''' EPCglobal Class 1 Generation 2 (Gen2) tags.
    ''' </summary>
    Public Class C1G2
        Public Enum Session
            S0
            S1
            S2
            S3
        End Enum

        Public Enum Target
            A
            B
            AB
            BA
        End Enum

        Public Enum MemoryBank
            EPC = 1
        End Enum

        Public Class RFIDTag
            Private ReadOnly mEPC() As UShort

            Public Sub New(EPC() As UShort)
                mEPC = EPC
            End Sub

            ''' <summary>
            ''' The EPC's words, CRC and PC left out.
            ''' </summary>
            Public ReadOnly Property EPC() As UShort()
                Get
                    Return mEPC
                End Get
            End Property

            ''' <summary>
            ''' The EPC in hex, four upper-case digits a word.
            ''' </summary>
            Public ReadOnly Property EPCString As String
                Get
                    Return String.Concat(mEPC.Select(Function(Word) Word.ToString("X4")))
                End Get
            End Property
        End Class
    End Class

End Namespace
