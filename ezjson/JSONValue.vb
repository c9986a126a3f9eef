''' <summary>
''' Wraps a single JSON value as a private node object paired with a ValueType tag, and each
''' constructor sets both together so they agree. The typed accessors cast the node to the expected
''' kind, so asking for the wrong kind throws InvalidCastException rather than converting. WriteJSON
''' dispatches on the tag to the node's own writer. Arrays recurse into each element's WriteJSON and
''' pass along the same Indenter, so nesting depth carries through one render. ToString returns raw
''' text for strings and otherwise renders through WriteJSON into a memory stream.
''' </summary>
<System.Serializable()>
Public Class JSONValue
    ''' <summary>
    ''' Brackets escape reserved words so they can be used as member names.
    ''' </summary>
    Public Enum JSONValueType
        [String]
        Number
        Array
        [Object]
        [true]
        [false]
        [null]
    End Enum
    ''' <summary>
    ''' Its runtime class always matches ValueType, because every constructor assigns the two as a
    ''' pair.
    ''' </summary>
    ReadOnly mNativeJSONClass As Object
    Public ReadOnly ValueType As JSONValueType

    Public Function IsNull() As Boolean
        ' The runtime type must match exactly, so this is true only for the node made by the
        ' parameterless constructor.
        Return Me.mNativeJSONClass.GetType() Is GetType(JSONNull)
    End Function
    Public Function GetKnownString() As String
        ' A null value yields an empty string instead of failing; any other non-string kind throws
        ' in the DirectCast.
        If TypeOf mNativeJSONClass Is JSONNull Then Return ""
        Return DirectCast(mNativeJSONClass, JSONString).Value

    End Function

    Public Function GetKnownDouble() As Double
        Return DirectCast(Me.mNativeJSONClass, JSONNumber).Value
    End Function

    Public Function GetKnownArrayAsList() As List(Of JSONValue)
        ' This is the list the constructor received, not a copy, so adding or removing items
        ' through it changes this value.
        Return DirectCast(Me.mNativeJSONClass, JSONArray).Value
    End Function

    Public Overrides Function ToString() As String
        ' Strings come back unquoted and unescaped, so the text a"b is returned as a"b, which is
        ' not valid JSON, unlike what WriteJSON produces.
        If ValueType = JSONValueType.String Then
            Return GetKnownString()
        End If
        Using tMemStream As New System.IO.MemoryStream
            Using tStream As New System.IO.StreamWriter(tMemStream)
                ' Each call gets its own Indenter, so indentation state from other renders cannot
                ' leak in.
                Dim tInd As New Indenter
                Me.WriteJSON(tStream, tInd)
                ' Without the flush, text still buffered in the writer would be missing when the
                ' stream is read back.
                tStream.Flush()
                tMemStream.Position = 0
                Using tReader As New System.IO.StreamReader(tMemStream)
                    Return tReader.ReadToEnd
                End Using
            End Using
        End Using
    End Function


    Public Function getValueAsObject() As Object
        Select Case ValueType
            Case JSONValueType.Array
                Return DirectCast(mNativeJSONClass, JSONArray).Value
            Case JSONValueType.false
                Return DirectCast(mNativeJSONClass, JSONFalse).Value
            Case JSONValueType.null
                ' Null maps to DBNull.Value rather than Nothing, so callers can tell a JSON null
                ' apart from a missing result.
                Return DBNull.Value
            Case JSONValueType.Number
                Return DirectCast(mNativeJSONClass, JSONNumber).Value
            Case JSONValueType.Object
                Return DirectCast(mNativeJSONClass, JSONObject).Value
            Case JSONValueType.String
                Return DirectCast(mNativeJSONClass, JSONString).Value
            Case JSONValueType.true
                Return DirectCast(mNativeJSONClass, JSONTrue).Value
            Case Else
                Throw New Exception("Unknown value type: " & ValueType.ToString)
        End Select
    End Function
    Public Function GetKnownBoolean() As Boolean
        ' Every kind other than true or false, null included, falls through to the exception.
        If mNativeJSONClass.GetType Is GetType(JSONTrue) Then
            Return True
        ElseIf mNativeJSONClass.GetType Is GetType(JSONFalse) Then
            Return False
        End If
        Throw New Exception("Not a boolean.")
    End Function
    Public Function GetKnownObjectAsDictionary() As Dictionary(Of String, JSONValue)
        Try
            ' Only valid for the Object kind; any other kind throws InvalidCastException, which is
            ' rethrown here.
            Return DirectCast(Me.mNativeJSONClass, JSONObject).Value
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Sub New()
        mNativeJSONClass = New JSONNull
        ValueType = JSONValueType.null
    End Sub

    ''' <summary>
    ''' A Nothing argument becomes an empty string value, not a JSON null.
    ''' </summary>
    Public Sub New(pKnownString As String)
        mNativeJSONClass = New JSONString(pKnownString)
        ValueType = JSONValueType.String
    End Sub

    Public Sub New(pDate As Date)
        ' The current culture's default format is used, so the same date can produce different
        ' text on different machines.
        Dim tStr As String = pDate.ToString
        ' The default Date value becomes an empty string instead of its formatted form.
        If pDate = Nothing Then tStr = ""
        mNativeJSONClass = New JSONString(tStr)
        ValueType = JSONValueType.String
    End Sub

    Public Sub New(pKnownDouble As Double)
        mNativeJSONClass = New JSONNumber(pKnownDouble)
        ValueType = JSONValueType.Number
    End Sub

    Public Sub New(pValue As List(Of JSONValue))
        ' A Nothing list is rejected by JSONArray's constructor.
        mNativeJSONClass = New JSONArray(pValue)
        ValueType = JSONValueType.Array
    End Sub

    Public Sub New(pValue As Dictionary(Of String, JSONValue))
        mNativeJSONClass = New JSONObject(pValue)
        ValueType = JSONValueType.Object
    End Sub

    Public Sub New(pValue As Boolean)
        If pValue Then
            mNativeJSONClass = New JSONTrue()
            ValueType = JSONValueType.true
        Else
            mNativeJSONClass = New JSONFalse()
            ValueType = JSONValueType.false
        End If
    End Sub

    ''' <summary>
    ''' Only the container kinds use ind; scalar kinds write their text directly.
    ''' </summary>
    Public Sub WriteJSON(pStream As System.IO.StreamWriter, ind As Indenter)
        Select Case ValueType
            Case JSONValueType.Array
                DirectCast(mNativeJSONClass, JSONArray).WriteJSON(
                    pStream, ind)
            Case JSONValueType.false
                DirectCast(mNativeJSONClass, JSONFalse).WriteJSON(pStream)
            Case JSONValueType.null
                DirectCast(mNativeJSONClass, JSONNull).WriteJSON(
                    pStream)
            Case JSONValueType.Number
                DirectCast(mNativeJSONClass, JSONNumber).WriteJSON(
                    pStream)
            Case JSONValueType.Object
                DirectCast(mNativeJSONClass, JSONObject).WriteJSON(
                    pStream, ind)
            Case JSONValueType.String
                DirectCast(mNativeJSONClass, JSONString).WriteJSON(
                    pStream)
            Case JSONValueType.true
                DirectCast(mNativeJSONClass, JSONTrue).WriteJSON(
                    pStream)
            Case Else
                Throw New Exception("Unknown value type: " & ValueType.ToString)
        End Select
    End Sub


    <System.Serializable()>
    Private Class JSONTrue
        Public ReadOnly Value As Boolean = True

        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter)
            pStreamWriter.Write("true")
        End Sub
    End Class

    <System.Serializable()>
    Private Class JSONString
        Public Value As String

        Public Sub New(pValue As String)
            If pValue Is Nothing Then
                Value = ""
                Return
            End If
            Me.Value = pValue
        End Sub

        Public Sub New(pValue As Char())
            Me.Value = New String(pValue)
        End Sub

        Public Sub WriteJSON(pStream As System.IO.StreamWriter)
            pStream.Write(JSONStreamer.EncodeString(Value))
        End Sub
    End Class

    <System.Serializable()>
    Private Class JSONNumber
        Public ReadOnly Value As Double

        Public Sub New(pValue As Double)
            Me.Value = pValue
        End Sub

        Public Sub WriteJSON(pStream As System.IO.StreamWriter)
            Try
                ' The formatted text is parsed back as a check before anything is written, so a
                ' failure leaves the stream untouched.
                Double.Parse(Value.ToString(Globalization.CultureInfo.InvariantCulture), Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Throw New Exception("Unable to parse numeric value.")
            End Try
            ' Invariant culture keeps the dot as the decimal separator, so 1.5 is written as 1.5
            ' even on machines whose locale uses a comma.
            pStream.Write(Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub
    End Class

    <System.Serializable()>
    Private Class JSONNull
        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter)
            pStreamWriter.Write("null")
        End Sub
    End Class

    <System.Serializable()>
    Private Class JSONFalse


        Public Value As Boolean = False
        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter)
            pStreamWriter.Write("false")
        End Sub
    End Class

    <System.Serializable()>
    Private Class JSONArray
        ''' <summary>
        ''' Holds the caller's list by reference; later changes to that list appear in the output.
        ''' </summary>
        Public ReadOnly Value As List(Of JSONValue)

        Public Sub New(pValue As List(Of JSONValue))
            If pValue Is Nothing Then
                Throw New Exception("pValue cannot be nothing.")
            End If
            Me.Value = pValue
        End Sub

        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter, ind As Indenter)
            pStreamWriter.Write("[")
            ' The Inc here and the Dec before the closing bracket must stay paired so the depth
            ' returns to its starting level. An empty list still gets both line breaks, one after
            ' the other.
            pStreamWriter.Write(ind.Inc.CrAndTabs)
            Dim tFirst = True
            For Each tVal In Me.Value
                ' The separator goes before every element except the first, so no trailing comma
                ' is written.
                If Not tFirst Then
                    pStreamWriter.Write(",")
                    pStreamWriter.Write(ind.CrAndTabs)
                Else
                    tFirst = False
                End If
                tVal.WriteJSON(pStreamWriter, ind)
            Next
            pStreamWriter.Write(ind.Dec.CrAndTabs)
            pStreamWriter.Write("]")
        End Sub
    End Class


End Class
