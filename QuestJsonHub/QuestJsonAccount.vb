' Pulls lab results for one account from a JSON REST hub using HTTP Basic authentication, one
' message per request, writes them into the configured directories and acknowledges each one back
' to the hub. GetAndAckAllMessages owns the HttpClient and runs two capped loops:
' GetAndAckHL7Message first, then GetAndAckPrintableMessage. Both fetch through
' sendJsonHttpRestReq on the results URL, write their files, then post an ack to the ack URL and
' delete what they wrote when the ack is not accepted. The HL7 pass fills mReceivingFacility from
' the first message it parses, and the printable pass stamps that value into every PDF index, so
' the HL7 loop must run first.
Imports System.IO
Imports System.Text
Imports System.Net.Http
Imports System.Net
Imports System.Net.Http.Headers

''' <summary>
''' Holds one account's endpoints, credentials and target directories. An instance keeps
''' mReceivingFacility between calls, so a reused instance carries it into later runs.
''' </summary>
Public Class QuestJsonAccount
    Private mResultsUrl As String
    Private mAckUrl As String
    Private mUser As String
    Private mPassword As String
    Private mCwHl7Dir As String
    Private mCwPdfDir As String
    Private mCwPdfXmlDir As String
    ''' <summary>
    ''' Gates raw logging of request and reply bodies, the decoded HL7 and the generated ack.
    ''' </summary>
    Private mWriteLowLevelToLog As Boolean
    ''' <summary>
    ''' Set only by MakeHl7AckMessage, and only while it is still empty. It starts as Nothing, and
    ''' in VB Nothing = "" is True, so the empty check works before any message has been parsed.
    ''' </summary>
    Private mReceivingFacility As String
    ''' <summary>
    ''' Used by sendJsonHttpRestReq as the wait limit, in seconds, for each POST.
    ''' </summary>
    Private mTimeoutinSeconds As Double
    ''' <summary>
    ''' Zero-based indexes into the MSH line split on its field separator. fields(0) is "MSH" and
    ''' the separator itself counts as MSH-1, so index n is MSH-(n+1): 5 is MSH-6 and 9 is MSH-10.
    ''' </summary>
    Private Shared mshSendingAppPos As Integer = 2
    Private Shared mshSendingFacilityPos As Integer = 3
    Private Shared mshReceivingAppPos As Integer = 4
    Private Shared mshReceivingFacilityPos As Integer = 5
    Private Shared mshControlIdPos As Integer = 9

    ''' <summary>
    ''' Only stores the values. Nothing is checked and no network call is made until
    ''' GetAndAckAllMessages runs.
    ''' </summary>
    Public Sub New(pResultsUrl As String, pAckUrl As String, pUser As String, pPassword As String, pCwHl7Dir As String, pCwPdfDir As String, pCwPdfXmlDir As String, pWriteLowLevelToLog As Boolean, pTimeoutinSeconds As Integer)
        mResultsUrl = pResultsUrl
        mAckUrl = pAckUrl
        mUser = pUser
        mPassword = pPassword
        mCwHl7Dir = pCwHl7Dir
        mCwPdfDir = pCwPdfDir
        mCwPdfXmlDir = pCwPdfXmlDir
        mWriteLowLevelToLog = pWriteLowLevelToLog
        mTimeoutinSeconds = pTimeoutinSeconds
    End Sub


    ''' <summary>
    ''' HL7 messages must be processed before printable files, because MakeHl7AckMessage sets the
    ''' receiving facility that the PDF index records. Any exception ends both loops for this
    ''' account and goes to the console and the log.
    ''' </summary>
    Public Sub GetAndAckAllMessages(log As StreamWriter)
        Try
            LogFmt.LogInfo(log, "y2r1zk", "Info", "Checking messages for " + mUser)
            Dim clientHandler As WebRequestHandler = New WebRequestHandler
            Dim cookieJar = New CookieContainer 'create a cookie container
            ' ServicePointManager settings are process-wide, so this also applies to every other
            ' connection the process opens after this point.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

            clientHandler.CookieContainer = cookieJar 'initialize the cookie jar
            clientHandler.UseCookies = True
            clientHandler.UseDefaultCredentials = True


            Using client As HttpClient = New HttpClient(clientHandler)
                ' For user "u" and password "p" the header becomes "Basic " plus the Base64 of the
                ' ASCII bytes of "u:p". Every request sent through this client carries it.
                Dim userBytes As Byte() = Encoding.ASCII.GetBytes(mUser + ":" + mPassword)
                client.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(userBytes))
                client.DefaultRequestHeaders.Add("WWW-Authenticate", "Basic")

                Dim NumberOfMessagesProcessed As Integer = 0
                Dim LoopCounter As Integer = 0
                While True
                    LoopCounter += 1
                    ' Caps each loop at 1000 messages per run, even if the hub keeps reporting
                    ' isMore.
                    If LoopCounter > 1000 Then
                        Exit While
                    End If
                    ' Item1 is 1 when one message was stored and acked, otherwise 0. Item2 is the
                    ' hub's isMore flag. Either a 0 or a False stops the loop.
                    Dim res As Tuple(Of Integer, Boolean) = GetAndAckHL7Message(client, log)
                    If res.Item1 = 1 Then
                        NumberOfMessagesProcessed += 1
                    Else
                        Exit While
                    End If
                    If Not res.Item2 Then
                        Exit While
                    End If
                End While
                If NumberOfMessagesProcessed > 0 Then
                    LogFmt.LogInfo(log, "mpo3wh", "Info", NumberOfMessagesProcessed.ToString + " HL7 messages were imported.")
                End If

                ' Both counters are reset so the printable loop gets its own count and its own cap
                ' of 1000.
                NumberOfMessagesProcessed = 0
                LoopCounter = 0
                If mReceivingFacility = "" Then
                    LogFmt.LogInfo(log, "y3mzll", "Info", "Skiping printable files since no HL7 files were imported and receiving facility is unknown.")
                    ' Returning inside Using still disposes the client.
                    Return
                End If
                While True
                    LoopCounter += 1
                    If LoopCounter > 1000 Then
                        Exit While
                    End If
                    Dim res As Tuple(Of Integer, Boolean) = GetAndAckPrintableMessage(client, log)
                    If res.Item1 = 1 Then
                        NumberOfMessagesProcessed += 1
                    Else
                        Exit While
                    End If
                    If Not res.Item2 Then
                        Exit While
                    End If
                End While
                If NumberOfMessagesProcessed > 0 Then
                    LogFmt.LogInfo(log, "jafvc3", "Info", NumberOfMessagesProcessed.ToString + " printable files were imported.")
                End If
            End Using
        Catch ex As Exception
            ' Any exception, including one rethrown by a blocked task Result in
            ' sendJsonHttpRestReq, ends both loops. Files already written and acked stay in place.
            Console.WriteLine(ex.Message)
            LogFmt.LogInfo(log, "r7kx2d", "Error", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches at most one HL7 message, writes it to mCwHl7Dir, builds an HL7 ACK for it and posts
    ''' a JSON ack. It returns (1, isMore) only after the ack reply has been accepted.
    ''' </summary>
    Private Function GetAndAckHL7Message(client As HttpClient, log As StreamWriter) As Tuple(Of Integer, Boolean)
        ' Asks for maxMessages "1", which is why every result array other than a one-element array
        ' is rejected below.
        Dim request As Dictionary(Of String, ezjson.JSONValue) = MakeHl7ResultRequest()
        Dim resp As Dictionary(Of String, ezjson.JSONValue) = sendJsonHttpRestReq(request, mResultsUrl, client, log)
        Dim emptyResultsCheck As ezjson.JSONRval = ezjson.JSON.GetValueOf("results", resp, ezjson.JSONValue.JSONValueType.null)
        If emptyResultsCheck.Found Then
            'Since the above is not a typo, if there was a 
            'results key with an empty array as value then we assume this will happen alot since it is
            'a message pool and returning messages re-queues them for the next person.
            'So we will assume that after first Ack is written this topic will be expected.
            LogFmt.LogInfo(log, "ky0e95", "Info", "There are no HL7 messages to process.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim res As ezjson.JSONRval = ezjson.JSON.GetValueOf("results", resp, ezjson.JSONValue.JSONValueType.Array)
        If Not res.Found Then
            LogFmt.LogInfo(log, "y2r1zk", "Error", "Return value did not contain results array.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim lstRes As List(Of ezjson.JSONValue) = res.Rval.GetKnownArrayAsList
        If lstRes.Count = 0 Then
            'we will only process 1 at a time so...
            LogFmt.LogInfo(log, "dw7ojw", "Error", "Return value contained an empty results array.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        If lstRes.Count > 1 Then
            'should never happen
            LogFmt.LogInfo(log, "kyqusq", "Error", "Return value contained more than one result.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim reqId As ezjson.JSONRval = ezjson.JSON.GetValueOf("requestId", resp, ezjson.JSONValue.JSONValueType.String)
        If Not reqId.Found Then
            LogFmt.LogInfo(log, "rmmwtc", "Error", "Return value did not contain a requestId.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        ' The flag is read only when the lookup typed as true finds the key. If the key is absent,
        ' isMore stays False and the loop ends after this message.
        Dim ism As ezjson.JSONRval = ezjson.JSON.GetValueOf("isMore", resp, ezjson.JSONValue.JSONValueType.true)
        Dim isMore As Boolean = False
        If ism.Found Then
            isMore = ism.Rval.GetKnownBoolean
        End If
        Dim msg As Dictionary(Of String, ezjson.JSONValue) = lstRes(0).GetKnownObjectAsDictionary
        ' The path walks the nested object: the "message" string inside "hl7Message", holding the
        ' Base64 text of the HL7.
        Dim HL7b64 As String = ezjson.JSON.GetValueOf("hl7Message/message", msg, ezjson.JSONValue.JSONValueType.String).Rval.GetKnownString
        ' Encoding.Default is the system's ANSI code page, so the bytes are decoded with that code
        ' page rather than UTF-8.
        Dim HL7ResultString As String = Encoding.Default.GetString(Convert.FromBase64String(HL7b64))
        If mWriteLowLevelToLog Then
            LogFmt.LogInfo(log, "w5t0up", "HL7 Results", "HL7 below")
            LogFmt.LogRawText(log, HL7ResultString)
        End If
        ' The file name is generated before the directory check, and the directory is created
        ' before any write.
        Dim NewHL7FileName As String = Path.Combine(mCwHl7Dir, MakeCopySafeFileName)
        If Not Directory.Exists(mCwHl7Dir) Then
            Directory.CreateDirectory(mCwHl7Dir)
        End If
        ' Besides returning the ACK text, the first call also records this message's receiving
        ' facility in mReceivingFacility.
        Dim HL7Ack As String = MakeHl7AckMessage(HL7ResultString)
        If mWriteLowLevelToLog Then
            LogFmt.LogInfo(log, "oqzo9d", "HL7 Ack", "Message below")
            LogFmt.LogRawText(log, HL7Ack)
        End If
        Dim controlId As ezjson.JSONRval = ezjson.JSON.GetValueOf("hl7Message/controlId", msg, ezjson.JSONValue.JSONValueType.String)
        If Not controlId.Found Then
            LogFmt.LogInfo(log, "zluxaq", "Error", "Return message did not contain a controlId.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim ackMsg As Dictionary(Of String, ezjson.JSONValue) = makeJsonAckMsg(reqId.Rval.GetKnownString, controlId.Rval.GetKnownString, HL7Ack)
        ' The HL7 file is written before the ack is sent. If the hub rejects the ack, it is
        ' deleted again just below, so a file is kept only for a message that was acked.
        writeStringToFile(HL7ResultString, NewHL7FileName)
        Dim ackresp As Dictionary(Of String, ezjson.JSONValue) = sendJsonHttpRestReq(ackMsg, mAckUrl, client, log)
        ' The ack counts as accepted only when this key is found with a null value. Any other
        ' reply, including one without the key, is treated as a failure.
        Dim errorCheck As ezjson.JSONRval = ezjson.JSON.GetValueOf("errorMessages", ackresp, ezjson.JSONValue.JSONValueType.null)
        If Not errorCheck.Found Then
            LogFmt.LogInfo(log, "zf3kvo", "Ack Error", ezjson.JSON.EncodeToStr(ackresp))
            LogFmt.LogInfo(log, "jfy9ir", "File deleted HL7 below", NewHL7FileName)
            LogFmt.LogRawText(log, HL7ResultString)
            File.Delete(NewHL7FileName)
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Return New Tuple(Of Integer, Boolean)(1, isMore)
    End Function
    ''' <summary>
    ''' Fetches one printable result and handles every document in it. For each document it writes
    ''' the PDF, writes a one-row XML index beside it, then acks that document on its own.
    ''' </summary>
    Private Function GetAndAckPrintableMessage(client As HttpClient, log As StreamWriter) As Tuple(Of Integer, Boolean)
        Dim request As Dictionary(Of String, ezjson.JSONValue) = MakePrintableResultRequest()
        Dim resp As Dictionary(Of String, ezjson.JSONValue) = sendJsonHttpRestReq(request, mResultsUrl, client, log)
        ' Unlike the HL7 path, requestId is checked before the results.
        Dim reqIdCheck As ezjson.JSONRval = ezjson.JSON.GetValueOf("requestId", resp, ezjson.JSONValue.JSONValueType.String)
        If Not reqIdCheck.Found Then
            LogFmt.LogInfo(log, "k0l2nz", "Error", "Return value did not contain requestId.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim emptyResultsCheck As ezjson.JSONRval = ezjson.JSON.GetValueOf("results", resp, ezjson.JSONValue.JSONValueType.null)
        If emptyResultsCheck.Found Then
            'Since the above is not a typo, if there was a 
            'results key with an empty array as value then we assume this will happen alot since it is
            'a message pool and returning messages re-queues them for the next person.
            'So we will assume that after first Ack is written this topic will be expected.
            LogFmt.LogInfo(log, "xg1s3r", "Info", "There are no printable files to process.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim resultsObj As ezjson.JSONRval = ezjson.JSON.GetValueOf("results", resp, ezjson.JSONValue.JSONValueType.Array)
        If Not resultsObj.Found Then
            LogFmt.LogInfo(log, "fahobe", "Error", "Return value did not contain results array.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim lstRes As List(Of ezjson.JSONValue) = resultsObj.Rval.GetKnownArrayAsList
        If lstRes.Count = 0 Then
            'we will only process 1 at a time so...
            LogFmt.LogInfo(log, "fm6rlp", "Error", "Return value contained an empty results array.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        If lstRes.Count > 1 Then
            'should never happen
            LogFmt.LogInfo(log, "oyfo0j", "Error", "Return value contained more than one result.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If

        Dim ism As ezjson.JSONRval = ezjson.JSON.GetValueOf("isMore", resp, ezjson.JSONValue.JSONValueType.true)
        Dim isMore As Boolean = False
        If ism.Found Then
            isMore = ism.Rval.GetKnownBoolean
        End If

        Dim msg As Dictionary(Of String, ezjson.JSONValue) = lstRes(0).GetKnownObjectAsDictionary
        Dim docs As ezjson.JSONRval = ezjson.JSON.GetValueOf("documents", msg, ezjson.JSONValue.JSONValueType.Array)
        If Not docs.Found Then
            LogFmt.LogInfo(log, "w60otz", "Error", "Return value did not contain results array.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If
        Dim lstDocs As List(Of ezjson.JSONValue) = docs.Rval.GetKnownArrayAsList
        If lstDocs.Count = 0 Then
            'we will only process 1 at a time so...
            LogFmt.LogInfo(log, "egwlbb", "Error", "Return value contained an empty results array.")
            Return New Tuple(Of Integer, Boolean)(0, False)
        End If

        ' Each document is acked separately. If a later document fails, the earlier ones in this
        ' result stay written and acked, and (0, False) still ends the loop.
        For Each docu As ezjson.JSONValue In lstDocs
            Dim doc As ezjson.JSONRval = ezjson.JSON.GetValueOf("documentData", docu.GetKnownObjectAsDictionary, ezjson.JSONValue.JSONValueType.String)
            If Not doc.Found Then
                LogFmt.LogInfo(log, "vth2pm", "Error", "Return value did not contain results array.")
                Return New Tuple(Of Integer, Boolean)(0, False)
            End If
            Dim pdfBytes As Byte() = Convert.FromBase64String(doc.Rval.GetKnownString)
            Dim newPdf As String = Guid.NewGuid.ToString.ToUpper() & ".PDF"
            ' One timestamp feeds both the XML name prefix and the PDF directory, so the two
            ' always name the same week bucket.
            Dim PdfDate As Date = Date.Now
            ' Month is not zero-padded. On day 9 of month 3 this gives the year digits followed by
            ' "3" and then "08-14", while month 11 adds "11".
            Dim PdfXmlSubDir As String = PdfDate.Year.ToString + PdfDate.Month.ToString + ChooseWeek(PdfDate)
            Dim PdfDirectory As String = CreatePdfDirectory(PdfDate)
            Dim PdfFullFileName As String = Path.Combine(PdfDirectory, newPdf)
            ' The PDF and its index are written before the ack. If an id is missing or the ack fails,
            ' what was written is deleted below.
            Using fs As FileStream = File.Create(PdfFullFileName)
                fs.Write(pdfBytes, 0, pdfBytes.Length)
            End Using
            ' The DataSet name becomes the root element of the XML that WriteXml produces, and
            ' each column becomes a child element of the single row.
            Dim ds As DataSet = New DataSet("QuestPDFResultInfo")
            Dim infoTable As DataTable = New DataTable()
            infoTable.Columns.Add(New DataColumn("arrivalDate"))
            infoTable.Columns.Add(New DataColumn("messageControlId"))
            infoTable.Columns.Add(New DataColumn("providerAcctId"))
            infoTable.Columns.Add(New DataColumn("providerID"))
            infoTable.Columns.Add(New DataColumn("pdfPath"))
            Dim infoRow As DataRow = infoTable.NewRow()
            ' Now.ToString uses the current culture's date format, so the stored text depends on
            ' the machine's regional settings.
            infoRow("arrivalDate") = Now.ToString
            Dim msgControlId As ezjson.JSONRval = ezjson.JSON.GetValueOf("resultInfo/messageControlId", docu.GetKnownObjectAsDictionary, ezjson.JSONValue.JSONValueType.String)
            ' A missing id removes the PDF already on disk before returning. No XML has been
            ' written yet at this point.
            If Not msgControlId.Found Then
                LogFmt.LogInfo(log, "njjrsr", "Error", "Missing messageControlId")
                File.Delete(PdfFullFileName)
                Return New Tuple(Of Integer, Boolean)(0, False)
            End If
            infoRow("messageControlId") = msgControlId.Rval.GetKnownString
            Dim providerAcctId As ezjson.JSONRval = ezjson.JSON.GetValueOf("resultInfo/providerAcctId", docu.GetKnownObjectAsDictionary, ezjson.JSONValue.JSONValueType.String)
            If Not providerAcctId.Found Then
                LogFmt.LogInfo(log, "ra9rmn", "Error", "Missing providerAcctId")
                File.Delete(PdfFullFileName)
                Return New Tuple(Of Integer, Boolean)(0, False)
            End If
            infoRow("providerAcctId") = providerAcctId.Rval.GetKnownString
            ' MSH-6 of an HL7 message handled earlier in this object's lifetime; without one the
            ' printable files are skipped.
            infoRow("providerID") = mReceivingFacility
            infoRow("pdfPath") = PdfFullFileName


            infoTable.Rows.Add(infoRow)
            ds.Tables.Add(infoTable)
            ' Strips ".PDF" from the GUID name and adds the week prefix, giving prefix + GUID +
            ' ".XML" in the flat mCwPdfXmlDir.
            Dim AckXmlName As String = PdfXmlSubDir + newPdf.Substring(0, newPdf.Length - 4) + ".XML"
            If Not Directory.Exists(mCwPdfXmlDir) Then
                Directory.CreateDirectory(mCwPdfXmlDir)
            End If
            ds.WriteXml(Path.Combine(mCwPdfXmlDir, AckXmlName))

            ' The ack's two parameters echo this document's messageControlId and providerAcctId
            ' back, together with the request's requestId.
            Dim p1 As New Dictionary(Of String, ezjson.JSONValue)
            p1("parameterName") = New ezjson.JSONValue("messageControlId")
            p1("parameterValue") = New ezjson.JSONValue(msgControlId.Rval.GetKnownString)
            Dim p2 As New Dictionary(Of String, ezjson.JSONValue)
            p2("parameterName") = New ezjson.JSONValue("providerAcctId")
            p2("parameterValue") = New ezjson.JSONValue(providerAcctId.Rval.GetKnownString)
            Dim ackMsg As New Dictionary(Of String, ezjson.JSONValue)
            ackMsg("resultServiceType") = New ezjson.JSONValue("printable")
            ackMsg("requestId") = New ezjson.JSONValue(reqIdCheck.Rval.GetKnownString)
            Dim pVals As New List(Of ezjson.JSONValue)
            pVals.Add(New ezjson.JSONValue(p1))
            pVals.Add(New ezjson.JSONValue(p2))
            ackMsg("requestParameters") = New ezjson.JSONValue(pVals)

            '{ "resultServiceType": "printable",
            '"requestId": "",
            '"requestParameters": [ { "parameterName": "$PARAM_NAME", "parameterValue": "$PARAM_VALUE" },
            '{ "parameterName": "$PARAM_NAME", "parameterValue": "$PARAM_VALUE" } ]
            '}

            'Send Ack to Quest
            Dim ackresp As Dictionary(Of String, ezjson.JSONValue) = sendJsonHttpRestReq(ackMsg, mAckUrl, client, log)
            Dim errorCheck As ezjson.JSONRval = ezjson.JSON.GetValueOf("errorMessages", ackresp, ezjson.JSONValue.JSONValueType.null)
            ' The same acceptance rule as the HL7 ack applies: errorMessages must be present with
            ' a null value. Otherwise both the PDF and its XML index are deleted.
            If Not errorCheck.Found Then
                LogFmt.LogInfo(log, "xqgtuw", "Ack Error", ezjson.JSON.EncodeToStr(ackresp))
                LogFmt.LogInfo(log, "tdv184", "File deleted", PdfFullFileName)
                File.Delete(PdfFullFileName)
                LogFmt.LogInfo(log, "cggabh", "File deleted", Path.Combine(mCwPdfXmlDir, AckXmlName))
                File.Delete(Path.Combine(mCwPdfXmlDir, AckXmlName))
                Return New Tuple(Of Integer, Boolean)(0, False)
            End If
        Next
        Return New Tuple(Of Integer, Boolean)(1, isMore)
    End Function
    ''' <summary>
    ''' Builds a two-segment HL7 ACK from the first line of the received message. It swaps sending
    ''' and receiving application and facility, and acknowledges the received control id with MSA
    ''' code CA.
    ''' </summary>
    Private Function MakeHl7AckMessage(rawHl7ResultsFile As String) As String
        'Parse the input HL7 and get Sending Facility and Control ID
        Dim reader As StreamReader = New StreamReader(New MemoryStream(Encoding.UTF8.GetBytes(rawHl7ResultsFile)))
        Dim firstLine As String = reader.ReadLine
        ' The field separator is the fourth character of the MSH line. For "MSH|^~\&|A|B|C|D|..."
        ' splitting on "|" gives fields(2)="A", (3)="B", (4)="C" and (5)="D".
        Dim mshFields As String() = firstLine.Split(firstLine.Substring(3, 1)) 'split on field seperator
        ' A new Random per call gives the ack's own control id, drawn from 2000000 up to, but not
        ' including, 90000000.
        Dim rand As Random = New Random
        If mReceivingFacility = "" Then
            mReceivingFacility = mshFields(mshReceivingFacilityPos)
        End If
        Dim MSH As String = String.Format("MSH|^~\&|{0}|{1}|{2}|{3}|{4}||ACK|{5}|P|2.3.1", mshFields(mshReceivingAppPos), mshFields(mshReceivingFacilityPos), mshFields(mshSendingAppPos), mshFields(mshSendingFacilityPos), Now.ToString("yyyyMMddHHmmss"), rand.Next(2000000, 90000000))
        Dim MSA As String = String.Format("MSA|CA|{0}", mshFields(mshControlIdPos))
        ' The segments are joined by a carriage return, the HL7 segment terminator. No trailing CR
        ' is added.
        Return MSH & vbCr & MSA
    End Function
    ''' <summary>
    ''' Produces
    ''' {"resultServiceType":"HL7","requestParameters":[{"parameterName":"maxMessages","parameterValue":"1"}]}.
    ''' </summary>
    Private Function MakeHl7ResultRequest() As Dictionary(Of String, ezjson.JSONValue)
        Dim p1 As New Dictionary(Of String, ezjson.JSONValue)
        p1("parameterName") = New ezjson.JSONValue("maxMessages")
        p1("parameterValue") = New ezjson.JSONValue("1")

        Dim pvals As New List(Of ezjson.JSONValue)
        pvals.Add(New ezjson.JSONValue(p1))
        Dim req As New Dictionary(Of String, ezjson.JSONValue)
        req("resultServiceType") = New ezjson.JSONValue("HL7")
        req("requestParameters") = New ezjson.JSONValue(pvals)
        Return req
    End Function
    ''' <summary>
    ''' The printable request sends only the service type, with no parameters.
    ''' </summary>
    Private Function MakePrintableResultRequest() As Dictionary(Of String, ezjson.JSONValue)
        Dim req As New Dictionary(Of String, ezjson.JSONValue)
        req("resultServiceType") = New ezjson.JSONValue("printable")
        Return req
    End Function
    ''' <summary>
    ''' Wraps the HL7 ACK, Base64-encoded from UTF-8 bytes, with its controlId in a one-element
    ''' ackMessages array alongside the requestId.
    ''' </summary>
    Private Function makeJsonAckMsg(reqId As String, controlId As String, hl7AckMsg As String) As Dictionary(Of String, ezjson.JSONValue)
        Dim ackMsg As New Dictionary(Of String, ezjson.JSONValue)
        ackMsg("resultServiceType") = New ezjson.JSONValue("hl7")
        ackMsg("requestId") = New ezjson.JSONValue(reqId)
        Dim msg As New Dictionary(Of String, ezjson.JSONValue)
        msg("message") = New ezjson.JSONValue(Convert.ToBase64String(Encoding.UTF8.GetBytes(hl7AckMsg)))
        msg("controlId") = New ezjson.JSONValue(controlId)
        Dim lst As New List(Of ezjson.JSONValue)
        lst.Add(New ezjson.JSONValue(msg))
        ackMsg("ackMessages") = New ezjson.JSONValue(lst)
        Return ackMsg
    End Function
    ''' <summary>
    ''' A machine named "LAB-PC 01" gives "CW", then "LABPC01", then the time down to milliseconds,
    ''' then the first 8 hex characters of a new GUID, then ".HL7". The GUID part keeps names apart
    ''' within the same millisecond.
    ''' </summary>
    Private Function MakeCopySafeFileName() As String
        Dim guidTail As String = Guid.NewGuid.ToString.Split("-"c)(0)
        Return "CW" & directorySafeMachineName() & Now.ToString("yyyyMMddHHmmssfff") & guidTail & ".HL7"
    End Function
    Private Function directorySafeMachineName() As String
        Dim retval As String = ""
        For Each c As Char In Environment.MachineName.ToCharArray()
            If Char.IsLetterOrDigit(c) Then
                retval += c
            End If
        Next
        Return retval
    End Function
    ''' <summary>
    ''' Any existing file of the same name is replaced. StreamWriter writes the text as UTF-8.
    ''' </summary>
    Private Sub writeStringToFile(pContents As String, pPathAndFileName As String)
        If File.Exists(pPathAndFileName) Then
            File.Delete(pPathAndFileName)
        End If
        Using writer As StreamWriter = New StreamWriter(pPathAndFileName)
            writer.Write(pContents)
        End Using
    End Sub
    ''' <summary>
    ''' Posts the encoded JSON and decodes the reply body into a dictionary. Both the request and
    ''' the reply are logged when low-level logging is on.
    ''' </summary>
    Private Function sendJsonHttpRestReq(request As Dictionary(Of String, ezjson.JSONValue), pUrl As String, client As HttpClient, log As StreamWriter) As Dictionary(Of String, ezjson.JSONValue)
        Dim rawMsg As String = ezjson.JSON.EncodeToStr(request)
        If mWriteLowLevelToLog Then
            LogFmt.LogInfo(log, "dubvq0", "Hub Communication", "Message sent is below.")
            LogFmt.LogRawText(log, rawMsg)
        End If
        Dim content As StringContent = New StringContent(rawMsg, Encoding.UTF8, "application/json")
        Dim resp As Task(Of System.Net.Http.HttpResponseMessage) = client.PostAsync(pUrl, content)
        ' With a 30-second setting the wait is 30000 ms. A timeout or fault is only logged here.
        If Not resp.Wait(CInt(mTimeoutinSeconds * 1000)) Then
            LogFmt.LogInfo(log, "5667w2", "Hub Communication", "Reponse Task Timeout.")
        End If
        If resp.Exception IsNot Nothing Then
            LogFmt.LogInfo(log, "ex23145", "Hub Communication", "Exception during response task:")
            LogFmt.LogRawText(log, resp.Exception.Message)
        End If
        ' Result blocks until the POST ends. If the task failed, it throws an AggregateException
        ' that reaches the catch in GetAndAckAllMessages.
        Dim rawJsonReply As String = resp.Result.Content.ReadAsStringAsync().Result
        Dim reply As Dictionary(Of String, ezjson.JSONValue) = ezjson.JSON.DecodeFromStr(rawJsonReply)
        If mWriteLowLevelToLog Then
            LogFmt.LogInfo(log, "f09bjs", "Hub Communication", "Message received is below.")
            LogFmt.LogRawText(log, ezjson.JSON.EncodeToStr(reply))
        End If
        Return reply
    End Function
    ''' <summary>
    ''' Builds mCwPdfDir\year\month\week and creates the whole chain when it is missing. Day 20 of
    ''' month 3 gives mCwPdfDir\year\3\15-21.
    ''' </summary>
    Private Function CreatePdfDirectory(PDFDate As Date) As String
        Dim Dir As String = mCwPdfDir
        Dir = Path.Combine(Dir, PDFDate.Year.ToString())
        Dir = Path.Combine(Dir, PDFDate.Month.ToString())
        Dir = Path.Combine(Dir, ChooseWeek(PDFDate))
        If Not Directory.Exists(Dir) Then
            Directory.CreateDirectory(Dir)
        End If
        Return Dir
    End Function
    ''' <summary>
    ''' Splits a month into four buckets by day. Day 7 gives "01-07", day 14 gives "08-14", day 21
    ''' gives "15-21", and days 22 to 31 give "22-EoM".
    ''' </summary>
    Private Function ChooseWeek(PDFdate As Date) As String
        If PDFdate.Day >= 1 AndAlso PDFdate.Day <= 7 Then
            Return "01-07"
        ElseIf PDFdate.Day > 7 AndAlso PDFdate.Day < 15 Then
            Return "08-14"
        ElseIf PDFdate.Day > 14 AndAlso PDFdate.Day < 22 Then
            Return "15-21"
        Else
            Return "22-EoM"
        End If
    End Function

End Class
