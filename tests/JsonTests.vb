Imports ezjson

Public Class JsonTests
    <Fact>
    Public Sub ParsesText()
        Dim d = JSON.DecodeFromStr(" {""s"":""a\""b\\c\/d\n\t\u00e9"", ""n"":-1.5e2, ""i"":7, ""t"":true, ""f"":false, ""z"":null, ""a"":[1,[""x""],{}], ""o"":{""p"":{""q"":[]}}} ")
        Assert.Equal("a""b\c/d" & vbLf & vbTab & "é", d("s").GetKnownString)
        ' -1.5e2 is -1.5 × 10² = -150, and the integer 7 also comes back through GetKnownDouble,
        ' as 7.0.
        Assert.Equal(-150.0, d("n").GetKnownDouble)
        Assert.Equal(7.0, d("i").GetKnownDouble)
        Assert.True(d("t").GetKnownBoolean)
        Assert.False(d("f").GetKnownBoolean)
        Assert.True(d("z").IsNull)
        Dim a = d("a").GetKnownArrayAsList
        Assert.Equal("x", a(1).GetKnownArrayAsList(0).GetKnownString)
        Assert.Empty(a(2).GetKnownObjectAsDictionary)
        Assert.Empty(d("o").GetKnownObjectAsDictionary("p").GetKnownObjectAsDictionary("q").GetKnownArrayAsList)
    End Sub

    <Fact>
    Public Sub WritesIndentedTextAndAFileThatReadsBack()
        Dim d = JSON.DecodeFromStr("{""s"":""a\""b/c"",""n"":2.5,""b"":false,""z"":null,""a"":[1,{""k"":""v""}],""o"":{}}")
        Dim text = JSON.EncodeToStr(d)
        ' The encoder puts CRLF and a tab before each member, keeps the keys in input order (s,
        ' then n) and writes "/" as "\/" even though the input left it bare.
        Assert.StartsWith("{" & vbCrLf & vbTab & """s"":""a\""b\/c""," & vbCrLf & vbTab & """n"":2.5,", text)
        Dim file = Path.GetTempFileName()
        JSON.EncodeToFile(d, file)
        ' The check compares encoded text rather than values, so a file written and read back must
        ' give the same order and formatting.
        Assert.Equal(text, JSON.EncodeToStr(JSON.DecodeFromFile(file)))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub GetValueOfFindsByPathAndType()
        Dim d = JSON.DecodeFromStr("{""a"":{""b"":{""c"":""v""}},""n"":1}")
        ' The path is split on "/" into keys; Found is true only when every key exists and the
        ' last value has the asked type.
        Dim hit = JSON.GetValueOf("a/b/c", d, JSONValue.JSONValueType.String)
        Assert.True(hit.Found)
        Assert.Equal("v", hit.Rval.GetKnownString)
        ' Found is also false on a type mismatch, a missing middle key, a missing top key, and a
        ' path that goes on past a number.
        Assert.False(JSON.GetValueOf("a/b/c", d, JSONValue.JSONValueType.Number).Found)
        Assert.False(JSON.GetValueOf("a/x/c", d, JSONValue.JSONValueType.String).Found)
        Assert.False(JSON.GetValueOf("m", d, JSONValue.JSONValueType.Number).Found)
        Assert.False(JSON.GetValueOf("n/x", d, JSONValue.JSONValueType.String).Found)
    End Sub

    <Fact>
    Public Sub ReadsAndWritesADecimalPointInACommaCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes 2,5, so this proves that decoding and encoding both use "." whatever the
        ' thread culture is.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim d = JSON.DecodeFromStr("{""n"":2.5}")
            Assert.Equal(2.5, d("n").GetKnownDouble)
            Assert.Contains("""n"":2.5", JSON.EncodeToStr(d))
        Finally
            ' The original culture is restored even when an assertion fails, so later tests on
            ' this thread are not affected.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Theory>
    <InlineData("{""a"" 1}", "Expected: :")>
    <InlineData("{""a"":1,}", "Expected: """)>
    <InlineData("{""a"":1,""a"":2}", "same key")>
    <InlineData("[1]", "Expected: {")>
    Public Sub RejectsMalformedText(text As String, reason As String)
        ' Only a fragment of the message is checked and any exception type passes. A trailing
        ' comma fails while a quote for the next key is expected, a repeated key is refused, and a
        ' root that is not an object is refused.
        Assert.Contains(reason, Assert.ThrowsAny(Of Exception)(Function() JSON.DecodeFromStr(text)).Message)
    End Sub
End Class
