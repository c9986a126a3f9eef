''' <summary>
''' Static entry points that move JSON between files, strings and dictionaries of JSONValue, each
''' making a fresh JSONStreamer for the work. Reading needs the text to hold one object at the top
''' level. Writing wraps the dictionary in a JSONObject and produces indented text. GetValueOf walks
''' a slash-separated key path through nested objects and reports the outcome as a JSONRval instead
''' of throwing.
''' </summary>
Public Class JSON

    Public Shared Function GetValueOf(pPath As String, pDictionary As Dictionary(Of String, JSONValue), pJsonType As JSONValue.JSONValueType) As JSONRval
        ' A path "a/b/c" splits into three keys: "a" and "b" must each name a nested object, and
        ' "c" is looked up in the last one; an empty path looks up the empty key at the top.
        Dim tKeys = pPath.Split("/")
        Dim tVal As JSONValue = New JSONValue(pDictionary)
        For tKeyID As Integer = 0 To tKeys.Length - 2
            If tVal.ValueType = JSONValue.JSONValueType.Object AndAlso tVal.GetKnownObjectAsDictionary.ContainsKey(tKeys(tKeyID)) Then
                tVal = tVal.GetKnownObjectAsDictionary.Item(tKeys(tKeyID))
            Else
                Return New JSONRval(Nothing, False)
            End If
        Next
        Dim tFinalKeyID = tKeys.Length - 1
        If tVal.ValueType = JSONValue.JSONValueType.Object AndAlso tVal.GetKnownObjectAsDictionary.ContainsKey(tKeys(tFinalKeyID)) Then
            tVal = tVal.GetKnownObjectAsDictionary.Item(tKeys(tFinalKeyID))
            ' Found is true only when the final key exists and holds the requested type; a present
            ' key of another type reports not found, just like a missing one.
            If tVal.ValueType = pJsonType Then
                Return New JSONRval(tVal, True)
            Else
                Return New JSONRval(Nothing, False)
            End If
        Else
            Return New JSONRval(Nothing, False)
        End If

    End Function
    Public Shared Function DecodeFromFile(filePath As String) As Dictionary(Of String, JSONValue)
        Dim s As String
        ' OpenText decodes the file as UTF-8, and the Using block closes it before parsing starts.
        Using sr As System.IO.StreamReader = System.IO.File.OpenText(filePath)
            s = sr.ReadToEnd()
        End Using
        Return DecodeFromStr(s)
    End Function
    Public Shared Function DecodeFromStr(str As String) As Dictionary(Of String, JSONValue)
        Dim jS = New JSONStreamer()
        Return jS.ReadJSONData(str)
    End Function

    Public Shared Function EncodeToStr(obj As Dictionary(Of String, JSONValue)) As String
        Dim JS As JSONStreamer = New JSONStreamer()
        Dim JSONString As String = JS.WriteJSONData(New JSONObject(obj))
        Return JSONString
    End Function


    Public Shared Sub EncodeToFile(content As Dictionary(Of String, JSONValue), filePath As String)
        Dim dataStr As String = EncodeToStr(content)
        ' The text is fully encoded before CreateText replaces any existing file, so an encoding
        ' failure leaves the old file untouched.
        Using sw As System.IO.StreamWriter = System.IO.File.CreateText(filePath)

            sw.Write(dataStr)

        End Using

    End Sub

End Class
