''' <summary>
''' Holds a nesting depth; Inc and Dec return the same instance so a call can chain straight into
''' CrAndTabs, which gives CRLF plus one tab per level.
''' </summary>
Public Class Indenter
    Public Level As Integer = 0

    Public Function Inc() As Indenter
        Level += 1
        Return Me
    End Function

    Public Function Dec() As Indenter
        Level -= 1
        Return Me
    End Function

    Public Function CrAndTabs() As String
        Dim s As String = vbCrLf
        For i As Integer = 0 To Level - 1
            s = s & vbTab
        Next
        Return s
    End Function

End Class
