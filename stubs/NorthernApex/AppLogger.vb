' Stands in for the logger of the maker's NorthernApex library: one line a message, with time and
' level, on standard error.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace NorthernApex.Logger
    Public Enum LogLevel
        CRITICAL
        Err
        Diagnostic
    End Enum

    Public NotInheritable Class AppLogger
        ''' <summary>While False, Diagnostic messages are left out; other levels always show.</summary>
        Public Shared Property VerboseLoggingEnabled As Boolean

        Public Shared Sub LogMsg(ByVal level As LogLevel, ByVal template As String, ByVal ParamArray args() As Object)
            If level = LogLevel.Diagnostic AndAlso Not VerboseLoggingEnabled Then Return
            LogMsgUncond(level, template, args)
        End Sub

        Public Shared Sub LogMsgUncond(ByVal level As LogLevel, ByVal template As String, ByVal ParamArray args() As Object)
            ' A hole is filled by its number ("{0}") or, when named ("{Exception}"), by its place.
            Dim place As Integer = 0
            Dim text As String = Regex.Replace(template, "\{(\w+)\}",
                Function(m)
                    Dim index As Integer
                    If Not Integer.TryParse(m.Groups(1).Value, index) Then index = place
                    place += 1
                    If index >= args.Length Then Return m.Value
                    Return Convert.ToString(args(index), CultureInfo.InvariantCulture)
                End Function)
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", DateTime.Now, level,
                                    Regex.Replace(text, "\s*[\r\n]+\s*", " "))
        End Sub
    End Class
End Namespace
