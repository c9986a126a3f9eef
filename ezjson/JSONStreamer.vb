' Converts between JSON text and JSONValue trees with a hand-written recursive reader and a writer
' built on JSONObject.WriteJSON. Reading peeks one character at a time from a StringReader and
' dispatches on the first non-whitespace character to the string, number, literal, array or object
' readers, which call back into ReadJSONValue for nested values. Each reader consumes only its own
' text and leaves the next character unread for the caller to peek at. Any unexpected character or
' early end of input throws.
Imports System
Imports System.Collections.Generic
Imports System.IO

Public Class JSONStreamer
    Private Shared ReadOnly Backslash As Char = "\"c
    Private Shared ReadOnly Quote As Char = """"c
    Private Shared ReadOnly Forwardslash As Char = "/"c
    Private Shared ReadOnly Backspace As Char = ChrW(8)
    Private Shared ReadOnly Formfeed As Char = ChrW(12)
    Private Shared ReadOnly Linefeed As Char = ChrW(10)
    Private Shared ReadOnly VerticalTab As Char = ChrW(11)
    Private Shared ReadOnly CarriageReturn As Char = ChrW(13)
    Private Shared ReadOnly Tab As Char = ChrW(9)
    Private Shared ReadOnly OpenCBracket As Char = "{"c
    Private Shared ReadOnly CloseCBracket As Char = "}"c
    Private Shared ReadOnly OpenSqBracket As Char = "["c
    Private Shared ReadOnly CloseSqBracket As Char = "]"c
    Private Shared ReadOnly Colon As Char = ":"c
    Private Shared ReadOnly Comma As Char = ","c
    Private Shared ReadOnly cFalse As Char() = "false".ToCharArray()
    Private Shared ReadOnly cTrue As Char() = "true".ToCharArray()
    Private Shared ReadOnly cNull As Char() = "null".ToCharArray()
    Private Shared ReadOnly cPeriod As Char = "."c
    Private Shared ReadOnly cE As Char = "e"c
    ''' <summary>
    ''' Characters that always take a backslash on output; isControlChar adds every Unicode control
    ''' character to these.
    ''' </summary>
    Private Shared ReadOnly ControlChars As Char() = {Backslash, Quote, Forwardslash, Tab}
    ''' <summary>
    ''' Every character that may open a value; ReadJSONValue refuses anything else, so a leading
    ''' plus sign or a stray comma fails here.
    ''' </summary>
    Private Shared ReadOnly PossibleValueStartingChars As Char() = {Quote, OpenCBracket, OpenSqBracket, cTrue(0), cFalse(0), cNull(0), "-"c, "0"c, "1"c, "2"c, "3"c, "4"c, "5"c, "6"c, "7"c, "8"c, "9"c, cPeriod}

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Writes into a memory stream and reads it back as one string, starting the indentation at
    ''' level zero for the top object.
    ''' </summary>
    Public Function WriteJSONData(pJSONObject As JSONObject) As String

        Dim tempStream = New MemoryStream
        Dim sw = New StreamWriter(tempStream)
        Try
            Dim ind As New Indenter
            pJSONObject.WriteJSON(sw, ind)

            ' Flush pushes the buffered text into the memory stream and the position goes back to
            ' its start; without either step ReadToEnd would return nothing.
            sw.Flush()
            tempStream.Position = 0
            Dim sr = New StreamReader(tempStream)
            Try

                Return sr.ReadToEnd()
            Catch ex As Exception
                tempStream.Close()
                Throw ex
            End Try
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Wraps the text in quotes and escapes each character isControlChar flags, so a"b followed by
    ''' a line feed becomes "a\"b\n". Control characters with no case in addCtrlCharEncoding, such
    ''' as backspace, add nothing and are left out.
    ''' </summary>
    Public Shared Function EncodeString(pString As String) As String
        Dim escapedString As New List(Of Char)
        escapedString.Add(Quote)
        For Each c As Char In pString.ToCharArray()
            If isControlChar(c) Then
                addCtrlCharEncoding(escapedString, c)
            Else
                escapedString.Add(c)
            End If
        Next
        escapedString.Add(Quote)
        Return New String(escapedString.ToArray)
    End Function
    ''' <summary>
    ''' Each case appends a backslash and then the escape letter. A vertical tab has no such letter
    ''' and is written as \u000b.
    ''' </summary>
    Private Shared Sub addCtrlCharEncoding(chars As List(Of Char), c As Char)
        Select Case c

            Case Tab
                chars.Add(Backslash)
                chars.Add("t"c)
            Case Linefeed
                chars.Add(Backslash)
                chars.Add("n"c)
            Case VerticalTab
                chars.AddRange("\u000b".ToCharArray())
            Case Backslash
                chars.Add(Backslash)
                chars.Add(Backslash)
            Case Quote
                chars.Add(Backslash)
                chars.Add(Quote)
            Case Forwardslash
                chars.Add(Backslash)
                chars.Add(Forwardslash)
            Case Formfeed
                chars.Add(Backslash)
                chars.Add("f"c)
            Case CarriageReturn
                chars.Add(Backslash)
                chars.Add("r"c)
        End Select
    End Sub
    ''' <summary>
    ''' True for the four ControlChars and for anything Char.IsControl accepts, such as a line feed
    ''' or ChrW(0); both the writer and the string reader rely on this test.
    ''' </summary>
    Public Shared Function isControlChar(myChar As Char) As Boolean
        For Each cc As Char In ControlChars
            If myChar = cc Then
                Return True
            End If
        Next

        Return Char.IsControl(myChar)
    End Function
    ''' <summary>
    ''' Puts a backslash before each ControlChars member and copies everything else as is, so a tab
    ''' becomes a backslash plus a raw tab and other control characters stay unescaped.
    ''' </summary>
    Public Shared Function xEncodeString(pString As String) As String


        Dim escapedString As New List(Of Char)
        escapedString.Add(Quote)
        For Each myChar In pString.ToCharArray()

            For Each cc As Char In ControlChars
                If myChar = cc Then
                    escapedString.Add(Backslash)
                    Exit For
                End If
            Next
            escapedString.Add(myChar)
        Next
        escapedString.Add(Quote)

        Return New String(escapedString.ToArray)
    End Function

    ''' <summary>
    ''' The top-level value must be an object; any text after its closing brace is never read.
    ''' </summary>
    Public Function ReadJSONData(pJSONData As StringReader) As Dictionary(Of String, JSONValue)

        Return ReadJSONObject(pJSONData).GetKnownObjectAsDictionary
    End Function
    Public Function ReadJSONData(pJSONData As String) As Dictionary(Of String, JSONValue)

        Dim temp = New StringReader(pJSONData)
        Try
            Return ReadJSONData(temp)
        Catch ex As Exception
            Throw ex
        Finally
            temp.Close()
        End Try

    End Function

    ''' <summary>
    ''' Expects optional whitespace then "[". For "[1, 2]" the loop reads 1, sees the comma, reads
    ''' 2, sees "]" and returns two elements; "[1,]" fails because "]" cannot start a value.
    ''' </summary>
    Private Function ReadJSONArray(pStream As StringReader) As JSONValue
        SkipWhiteSpaceTo(pStream, OpenSqBracket)
        pStream.Read()
        Dim valueList As List(Of JSONValue) = New List(Of JSONValue)
        ' This throws at end of input, so the Peek below always sees a real character.
        GoToNextNonWhiteSpaceChar(pStream)
        If ChrW(pStream.Peek()) = CloseSqBracket Then
            pStream.Read()
            Return New JSONValue(valueList)
        End If
        While True
            Dim nextValue As JSONValue = ReadJSONValue(pStream)
            valueList.Add(nextValue)
            GoToNextNonWhiteSpaceChar(pStream)
            Dim nextchar = ChrW(pStream.Peek())
            If nextchar = CloseSqBracket Then
                pStream.Read()
                Return New JSONValue(valueList)
            ElseIf nextchar = Comma Then
                pStream.Read()
            Else
                Throw New Exception("Expected , or ]")
            End If
        End While
    End Function

    ''' <summary>
    ''' Any failure, including malformed text such as 1-2 or running out of input, throws. The
    ''' period is read as the decimal point whatever the current culture.
    ''' </summary>
    Public Shared Function ReadJSONNumber(pStream As StringReader) As Double

        Dim myNumberText As String

        Dim number As Double = 0
        Try
            ' Digits, period, e or E, plus and minus are collected greedily, so "-1.5e+3," yields
            ' -1500 and leaves the comma unread.
            myNumberText = ReadToEndOfDigits(pStream)
            number = Double.Parse(myNumberText, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Throw New Exception("Unable to parse numeric value.", ex)
        End Try

        Return number

    End Function

    ''' <summary>
    ''' Stops before the first character that cannot belong to a number, without consuming it. Some
    ''' character must follow the number, because reaching end of input throws even when digits were
    ''' collected.
    ''' </summary>
    Private Shared Function ReadToEndOfDigits(pStream As StringReader) As String
        Dim digitChars As List(Of Char) = New List(Of Char)
        While pStream.Peek >= 0

            Dim c = ChrW(pStream.Peek())
            If ((Not Char.IsDigit(c)) AndAlso c <> cPeriod AndAlso Char.ToLower(c) <> cE AndAlso Char.ToLower(c) <> "-") AndAlso Char.ToLower(c) <> "+" Then
                Return New String(digitChars.ToArray())
            End If
            digitChars.Add(c)
            pStream.Read()
        End While
        Throw New Exception("End of file reached.")
    End Function

    ''' <summary>
    ''' Reads "{", then key, colon and value triples separated by commas until "}". Keys go through
    ''' ReadJSONString, so an unquoted key throws, and a repeated key makes Dictionary.Add throw an
    ''' ArgumentException.
    ''' </summary>
    Private Function ReadJSONObject(pStream As StringReader) As JSONValue
        SkipWhiteSpaceTo(pStream, OpenCBracket)
        pStream.Read()
        Dim valueDictionary As Dictionary(Of String, JSONValue) = New Dictionary(Of String, JSONValue)
        GoToNextNonWhiteSpaceChar(pStream)
        If ChrW(pStream.Peek()) = CloseCBracket Then
            pStream.Read()
            Return New JSONValue(valueDictionary)
        End If
        While True
            Dim nextKey As String = ReadJSONString(pStream).GetKnownString
            SkipWhiteSpaceTo(pStream, Colon)
            pStream.Read()
            Dim newValue As JSONValue = ReadJSONValue(pStream)
            valueDictionary.Add(nextKey, newValue)
            GoToNextNonWhiteSpaceChar(pStream)
            Dim nextchar = ChrW(pStream.Peek())
            If nextchar = CloseCBracket Then
                pStream.Read()
                Return New JSONValue(valueDictionary)
            ElseIf nextchar = Comma Then
                pStream.Read()
            Else
                Throw New Exception("Expected , or }")
            End If
        End While

    End Function

    ''' <summary>
    ''' Leaves the reader on the first non-whitespace character without consuming it; end of input
    ''' throws, which lets callers peek safely afterwards.
    ''' </summary>
    Private Sub GoToNextNonWhiteSpaceChar(pStream As StringReader)
        While pStream.Peek >= 0
            If Char.IsWhiteSpace(ChrW(pStream.Peek())) Then
                pStream.Read()
            Else
                Exit Sub
            End If
        End While

        Throw New Exception("End of file reached.")
    End Sub

    ''' <summary>
    ''' Only the first character picks the reader: "t", "f" and "n" commit to the literal readers,
    ''' which then demand the whole word. A number may start with a digit, minus or period, so ".5"
    ''' parses to 0.5.
    ''' </summary>
    Private Function ReadJSONValue(pStream As StringReader) As JSONValue
        SkipWhiteSpaceTo(pStream, PossibleValueStartingChars)
        Dim nextchar = ChrW(pStream.Peek())
        Select Case nextchar
            Case Quote
                Return ReadJSONString(pStream)
            Case OpenCBracket
                Return ReadJSONObject(pStream)
            Case OpenSqBracket
                Return ReadJSONArray(pStream)
            Case "t"c

                Return ReadJSONTrue(pStream)
            Case "f"c

                Return ReadJSONFalse(pStream)
            Case "n"c

                Return ReadJSONNull(pStream)
            Case Else
                If Char.IsDigit(nextchar) OrElse nextchar = "-"c OrElse nextchar = "."c Then
                    Return New JSONValue(ReadJSONNumber(pStream))
                Else
                    Throw New Exception("Unexpected character: " & nextchar.ToString)
                End If

        End Select

    End Function

    ''' <summary>
    ''' Skips whitespace and stops before the first other character, which must be one of pChars or
    ''' the method throws; end of input also throws.
    ''' </summary>
    Private Sub SkipWhiteSpaceTo(pStream As StringReader, pChars As Char())
        While pStream.Peek() >= 0
            If Not Char.IsWhiteSpace(ChrW(pStream.Peek())) Then

                For Each c As Char In pChars
                    If ChrW(pStream.Peek()) = c Then
                        Exit Sub
                    End If
                Next
                Throw New Exception("Unexpected character.")
            End If
            pStream.Read()
        End While
        Throw New Exception("Expected: " & New String(pChars) & " End of file reached.")
    End Sub

    Private Function decodeEscapedUnicodeChar(pStream As StringReader) As Char
        Dim i As Integer = 0
        Dim cr As Char() = New Char(3) {}
        While pStream.Peek >= 0 And i <= 3
            cr(i) = ChrW(pStream.Read())
            i = i + 1
        End While
        Dim c As Char = ChrW(Integer.Parse(New String(cr), System.Globalization.NumberStyles.HexNumber))
        Return c
    End Function

    Private Sub SkipWhiteSpaceTo(pStream As StringReader, pChar As Char)
        While pStream.Peek >= 0
            Dim mychar = ChrW(pStream.Peek())
            If mychar = pChar Then
                Exit Sub
            ElseIf Not Char.IsWhiteSpace(mychar) Then
                Throw New Exception("Expected: " & pChar.ToString)
            End If
            pStream.Read()
        End While
        Throw New Exception("Expected: " & pChar.ToString & " End of file reached.")
    End Sub

    ''' <summary>
    ''' Each literal reader consumes its word one character at a time and throws at the first
    ''' mismatch; ReadJSONValue has only peeked at the first letter.
    ''' </summary>
    Private Function ReadJSONFalse(pStream As StringReader) As JSONValue
        For Each c As Char In cFalse
            If c <> ChrW(pStream.Read()) Then
                Throw New Exception("Expected: " & New String(cFalse))
            End If
        Next
        Return New JSONValue(False)
    End Function

    Private Function ReadJSONTrue(pStream As StringReader) As JSONValue
        For Each c As Char In cTrue
            If c <> ChrW(pStream.Read()) Then
                Throw New Exception("Expected: " & New String(cTrue))
            End If
        Next
        Return New JSONValue(True)
    End Function

    Private Function ReadJSONNull(pStream As StringReader) As JSONValue
        For Each c As Char In cNull
            If c <> ChrW(pStream.Read()) Then
                Throw New Exception("Expected: " & New String(cNull))
            End If
        Next
        Return New JSONValue()
    End Function

    ''' <summary>
    ''' The opening quote, placed by SkipWhiteSpaceTo, is the character read while i is 0. The loop
    ''' returns at the first unescaped quote, and running out of input throws.
    ''' </summary>
    Private Function ReadJSONString(pStream As StringReader) As JSONValue
        Dim i As Integer = 0
        Dim isEncodedChar As Boolean = False
        Dim cString As List(Of Char) = New List(Of Char)
        SkipWhiteSpaceTo(pStream, Quote)
        While pStream.Peek >= 0
            Dim c As Char = ChrW(pStream.Read())
            Dim isSkip As Boolean = False ' this was added to handle blank or "not visible" chars, if it is then don't add it to the string
            ' For example, a raw ChrW(1) is discarded while a raw line feed or tab is kept.
            If isSkipChar(c) Then isSkip = True
            If i = 0 Then
                If c = Quote Then
                    ' ignore.. This is just the opening quote
                Else
                    Throw New Exception("String must begin with """"")
                End If
            Else
                ' After a backslash the next character picks the escape. An escaped quote,
                ' backslash or slash matches no case and is kept as is because isControlChar
                ' accepts it; any other letter, such as x, throws below.
                If isEncodedChar = True Then
                    Dim control As Boolean = False
                    Select Case c
                        Case "u"c
                            c = decodeEscapedUnicodeChar(pStream)
                            control = True
                            If isSkipChar(c) Then isSkip = True
                            Exit Select
                        Case "n"c
                            c = Linefeed
                            Exit Select
                        Case "t"c
                            c = Tab
                            Exit Select
                        Case "r"c
                            c = CarriageReturn
                            Exit Select
                        Case "f"c
                            ' \f and \b are decoded but never stored, so "a\bc" reads as ac.
                            isSkip = True
                            c = Formfeed
                            Exit Select
                        Case "b"c
                            isSkip = True
                            c = Backspace
                            Exit Select
                    End Select
                    If control = False AndAlso Not isControlChar(c) Then
                        Throw New Exception("String contains backslach without a following control character.")
                    Else
                        If Not isSkip Then cString.Add(c)
                    End If
                    isEncodedChar = False
                    control = False
                ElseIf c = Backslash Then
                    isEncodedChar = True
                ElseIf c = Quote Then
                    Return New JSONValue(New String(cString.ToArray()))
                Else
                    If Not isSkip Then cString.Add(c)
                End If
            End If
            i = i + 1
        End While
        Throw New Exception("End of file reached.")
    End Function

    ''' <summary>
    ''' Control characters other than CR, LF and tab, so ChrW(0), ChrW(7) and DEL all count.
    ''' </summary>
    Private Function isSkipChar(c As Char) As Boolean

        Return Char.IsControl(c) AndAlso c <> CarriageReturn AndAlso c <> Linefeed AndAlso c <> Tab
    End Function

End Class
