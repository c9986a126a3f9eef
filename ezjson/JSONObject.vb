' Wraps a non-null dictionary of JSONValue as a JSON object, with typed lookups that throw on
' unknown keys and a writer for indented text. WriteJSON shares one Indenter with the values it
' writes, raising the depth around the entries and lowering it before the closing brace. ToString
' and Parse hand the full text round trip to JSONStreamer.
Imports System
Imports System.IO

Public Class JSONObject

    ''' <summary>
    ''' ReadOnly fixes only the reference; entries can still change through anyone holding the
    ''' dictionary.
    ''' </summary>
    Public ReadOnly Value As Dictionary(Of String, JSONValue)

    Public Sub New(pValue As Dictionary(Of String, JSONValue))
        If pValue Is Nothing Then Throw New Exception("pValue cannot be nothing.")
        Value = pValue
    End Sub
    ''' <summary>
    ''' Each GetKnown method checks the key first so a missing key throws with its name; converting
    ''' the value is left to JSONValue.
    ''' </summary>
    Public Function GetKnownString(key As String) As String
        If Not Value.ContainsKey(key) Then
            Throw New Exception(key & " is an unknown key in this object")
        Else
            Return Value.Item(key).GetKnownString
        End If
    End Function
    Public Function GetKnownBoolean(key As String) As Boolean
        If Not Value.ContainsKey(key) Then
            Throw New Exception(key & " is an unknown key in this object")
        Else
            Return Value.Item(key).GetKnownBoolean
        End If
    End Function
    Public Function GetKnownDouble(key As String) As Double
        If Not Value.ContainsKey(key) Then
            Throw New Exception(key & " is an unknown key in this object")
        Else
            Return Value.Item(key).GetKnownDouble
        End If
    End Function

    ''' <summary>
    ''' For {"a":1} at level 0 this writes "{", CRLF and one tab, "a":, the value's own text, then
    ''' CRLF and "}"; an empty dictionary gives {} with no line break.
    ''' </summary>
    Public Sub WriteJSON(pStreamWriter As StreamWriter, ind As Indenter)
        If Value.Count = 0 Then
            pStreamWriter.Write("{}")
        Else
            pStreamWriter.Write("{")
            pStreamWriter.Write(ind.Inc.CrAndTabs)
            Dim lIsFirst As Boolean = True
            ' The lock is held for the whole loop, so other code locking on the same dictionary
            ' waits until every entry is written.
            SyncLock Value
                For Each kv In Value.Keys
                    If Not lIsFirst Then
                        pStreamWriter.Write(",")
                        pStreamWriter.Write(ind.CrAndTabs)
                    Else
                        lIsFirst = False
                    End If
                    pStreamWriter.Write(JSONStreamer.EncodeString(kv))
                    pStreamWriter.Write(":")
                    Value.Item(kv).WriteJSON(pStreamWriter, ind)
                Next
            End SyncLock
            pStreamWriter.Write(ind.Dec.CrAndTabs)
            pStreamWriter.Write("}")
        End If

    End Sub

    Public Overrides Function ToString() As String
        Dim jS As New JSONStreamer()
        Return jS.WriteJSONData(Me)
    End Function
    Public Shared Function Parse(s As String) As JSONObject
        Dim jS As New JSONStreamer()
        Return New JSONObject(jS.ReadJSONData(s))
    End Function
End Class
