''' <summary>
''' A stand-in for the results hub, the outside server that QuestJsonAccount talks to; it is not
''' that server. It speaks only what QuestJsonAccount sends and reads, on 127.0.0.1:
''' POST /results hands out the first waiting message of the asked type, POST /ack takes it off the
''' queue. The queue is a folder: *.hl7 files (HL7 text) and *.pdf files named
''' messageControlId_providerAcctId.pdf, served in file name order, the PDFs of one messageControlId
''' as the documents of one result; an acknowledged file is removed.
''' Start: mono ResultsHub.exe port folder user password
''' </summary>
Public Class ResultsHub
    Private ReadOnly mListener As New HttpListener
    Private ReadOnly mFolder As String
    Private ReadOnly mAuthorization As String
    ''' <summary>The files handed out under each requestId.</summary>
    Private ReadOnly mDelivered As New Dictionary(Of String, String())

    Public Shared Sub Main(args As String())
        Dim hub As New ResultsHub(CInt(args(0)), args(1), args(2), args(3))
        Console.WriteLine("Results hub stand-in listening on http://127.0.0.1:" & args(0) & "/ until stopped.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer, folder As String, user As String, password As String)
        mFolder = folder
        mAuthorization = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(user & ":" & password))
        mListener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        mListener.Start()
        Dim serving As New Threading.Thread(AddressOf Serve)
        serving.IsBackground = True
        serving.Start()
    End Sub

    Public Sub Close()
        mListener.Close()
    End Sub

    Private Sub Serve()
        While True
            Dim ctx As HttpListenerContext
            Try
                ctx = mListener.GetContext()
            Catch ex As Exception
                Return ' closed
            End Try
            Dim reply As New Dictionary(Of String, ezjson.JSONValue)
            Try
                If ctx.Request.Headers("Authorization") <> mAuthorization Then
                    ctx.Response.StatusCode = 401
                    reply("errorMessages") = Reasons("Wrong user or password.")
                Else
                    Dim req As Dictionary(Of String, ezjson.JSONValue)
                    Using reader As New StreamReader(ctx.Request.InputStream)
                        req = ezjson.JSON.DecodeFromStr(reader.ReadToEnd())
                    End Using
                    Dim ext As String = If(req("resultServiceType").GetKnownString.ToLower = "hl7", ".hl7", ".pdf")
                    Select Case ctx.Request.Url.AbsolutePath
                        Case "/results"
                            reply = NextResult(ext)
                        Case "/ack"
                            reply("errorMessages") = Ack(ext, req)
                        Case Else
                            ctx.Response.StatusCode = 404
                            reply("errorMessages") = Reasons("No such path.")
                    End Select
                End If
            Catch ex As Exception
                ctx.Response.StatusCode = 400
                reply("errorMessages") = Reasons(ex.Message)
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(ezjson.JSON.EncodeToStr(reply))
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    ''' <summary>
    ''' The first waiting file of the type, under a new requestId; results is null when none waits.
    ''' </summary>
    Private Function NextResult(ext As String) As Dictionary(Of String, ezjson.JSONValue)
        Dim files As String() = Directory.GetFiles(mFolder, "*" & ext)
        Array.Sort(files, StringComparer.Ordinal)
        Dim reply As New Dictionary(Of String, ezjson.JSONValue)
        Dim requestId As String = Guid.NewGuid.ToString
        reply("requestId") = New ezjson.JSONValue(requestId)
        If files.Length = 0 Then
            reply("results") = New ezjson.JSONValue()
            Return reply
        End If
        Dim batch As String() = {files(0)}
        Dim result As New Dictionary(Of String, ezjson.JSONValue)
        If ext = ".hl7" Then
            Dim msg As New Dictionary(Of String, ezjson.JSONValue)
            msg("controlId") = New ezjson.JSONValue(ControlId(files(0)))
            msg("message") = New ezjson.JSONValue(Convert.ToBase64String(File.ReadAllBytes(files(0))))
            result("hl7Message") = New ezjson.JSONValue(msg)
        Else
            Dim prefix As String = Path.GetFileName(files(0)).Split("_"c)(0) & "_"
            batch = Array.FindAll(files, Function(f) Path.GetFileName(f).StartsWith(prefix))
            Dim docs As New List(Of ezjson.JSONValue)
            For Each pdf As String In batch
                Dim ids As String() = Path.GetFileNameWithoutExtension(pdf).Split("_"c)
                Dim info As New Dictionary(Of String, ezjson.JSONValue)
                info("messageControlId") = New ezjson.JSONValue(ids(0))
                info("providerAcctId") = New ezjson.JSONValue(ids(1))
                Dim doc As New Dictionary(Of String, ezjson.JSONValue)
                doc("documentData") = New ezjson.JSONValue(Convert.ToBase64String(File.ReadAllBytes(pdf)))
                doc("resultInfo") = New ezjson.JSONValue(info)
                docs.Add(New ezjson.JSONValue(doc))
            Next
            result("documents") = New ezjson.JSONValue(docs)
        End If
        mDelivered(requestId) = batch
        reply("results") = New ezjson.JSONValue(New List(Of ezjson.JSONValue) From {New ezjson.JSONValue(result)})
        reply("isMore") = New ezjson.JSONValue(files.Length > batch.Length)
        Return reply
    End Function

    ''' <summary>
    ''' Null when the ack matches a file handed out under its requestId, which then leaves the
    ''' queue; otherwise the reasons, and the file stays.
    ''' </summary>
    Private Function Ack(ext As String, req As Dictionary(Of String, ezjson.JSONValue)) As ezjson.JSONValue
        Dim requestId As String = req("requestId").GetKnownString
        Dim batch As String() = Nothing
        Dim file As String = Nothing
        If mDelivered.TryGetValue(requestId, batch) Then file = batch(0)
        If ext = ".pdf" AndAlso file IsNot Nothing Then
            Dim params As New Dictionary(Of String, String)
            For Each p As ezjson.JSONValue In req("requestParameters").GetKnownArrayAsList
                params(p.GetKnownObjectAsDictionary("parameterName").GetKnownString) = p.GetKnownObjectAsDictionary("parameterValue").GetKnownString
            Next
            file = Array.Find(batch, Function(f) Path.GetFileName(f) = params("messageControlId") & "_" & params("providerAcctId") & ext)
        End If
        If file Is Nothing OrElse Not file.EndsWith(ext) OrElse Not IO.File.Exists(file) Then
            Return Reasons("No waiting message was handed out under requestId " & requestId & ".")
        End If
        Dim errors As New List(Of ezjson.JSONValue)
        If ext = ".hl7" Then
            Dim id As String = ControlId(file)
            Dim ackMsg As Dictionary(Of String, ezjson.JSONValue) = req("ackMessages").GetKnownArrayAsList(0).GetKnownObjectAsDictionary
            If ackMsg("controlId").GetKnownString <> id Then errors.Add(New ezjson.JSONValue("controlId is not " & id & "."))
            If Not Encoding.UTF8.GetString(Convert.FromBase64String(ackMsg("message").GetKnownString)).Contains("MSA|CA|" & id) Then
                errors.Add(New ezjson.JSONValue("The ack holds no MSA|CA|" & id & "."))
            End If
        End If
        If errors.Count > 0 Then Return New ezjson.JSONValue(errors)
        IO.File.Delete(file)
        Return New ezjson.JSONValue()
    End Function

    ''' <summary>MSH-10 of the file's first segment, split on its own field separator.</summary>
    Private Shared Function ControlId(file As String) As String
        Dim msh As String = IO.File.ReadAllText(file).Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)(0)
        Return msh.Split(msh(3))(9)
    End Function

    Private Shared Function Reasons(reason As String) As ezjson.JSONValue
        Return New ezjson.JSONValue(New List(Of ezjson.JSONValue) From {New ezjson.JSONValue(reason)})
    End Function
End Class
