''' <summary>
''' Writes the log. LogInfo puts the local date and time, a code that marks the calling place, a
''' category and a message on one line; LogRawText writes text as it is, on lines of its own.
''' </summary>
Public Class LogFmt
    Public Shared Sub LogInfo(log As StreamWriter, code As String, category As String, message As String)
        log.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & code & " " & category & ": " & message)
    End Sub
    Public Shared Sub LogRawText(log As StreamWriter, text As String)
        log.WriteLine(text)
    End Sub
End Class
