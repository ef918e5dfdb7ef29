' A working replacement, written for this project, of the NorthernApex.CabineTRACK.AWC library.
Namespace NorthernApex.CabineTRACK.AWC

    ''' <summary>
    ''' A 96-bit AWC tag: an EPC of 24 hex digits whose first word is the header AC96.
    ''' </summary>
    Public Class AWC96
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for any EPC that is not an AWC96 one, empty or Nothing included.
        ''' </summary>
        Public Shared Function Parse(EPC As String) As AWC96
            If EPC Is Nothing OrElse Not Regex.IsMatch(EPC, "^AC96[0-9A-F]{20}\z", RegexOptions.IgnoreCase) Then
                Return Nothing
            End If
            Return New AWC96()
        End Function
    End Class

End Namespace
