' A working replacement, written for this project, of the NorthernApex.Logger library.
Namespace NorthernApex.Logger

    Public Enum LogLevel
        [Error]
    End Enum

    Public Class Log
        ''' <summary>
        ''' Writes one line to standard error: the time, the level and the formatted text.
        ''' </summary>
        Public Shared Sub Send(Level As LogLevel, Format As String, ParamArray Args() As Object)
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", DateTime.Now, Level, String.Format(Format, Args))
        End Sub
    End Class

End Namespace
