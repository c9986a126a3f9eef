Imports ezjson

''' <summary>
''' Runs the program's Main, which keeps its settings and log in this assembly's folder, so these
''' tests share one class and run one at a time.
''' </summary>
Public Class ProgramTests
    Implements IDisposable
    ''' <summary>
    ''' Main reads its settings from this folder and writes its log there, so each test overwrites
    ''' the same settings file.
    ''' </summary>
    Private ReadOnly mBase As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly mSettings As String = Path.Combine(mBase, "CAREWareQuestHubServiceSettings.txt")
    ''' <summary>
    ''' Each test gets its own temporary folder for the hub queue and the three output folders, and
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly mWork As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
    Private ReadOnly mQueue As String = Path.Combine(mWork, "hub")

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mWork) Then Directory.Delete(mWork, True)
    End Sub

    Private Function RunMain() As String
        Dim logFile = Path.Combine(mBase, "QuestJsonHubLog.txt")
        ' Main opens the log for appending, so the old file is deleted first and the text read
        ' back comes only from this run.
        File.Delete(logFile)
        QuestJsonHub.Program.Main()
        Return File.ReadAllText(logFile)
    End Function

    Private Function RunAgainstHub(ackToOtherHub As Boolean) As String
        ' With ackToOtherHub, acks go to a second hub on the same queue folder; its mDelivered is
        ' empty, so it refuses every requestId.
        Dim port = FreePort(), ackPort = If(ackToOtherHub, FreePort(), port)
        Dim hub As New ResultsHub.ResultsHub(port, mQueue, "user", "secret")
        Dim otherHub = If(ackToOtherHub, New ResultsHub.ResultsHub(ackPort, mQueue, "user", "secret"), Nothing)
        Dim acct As New Dictionary(Of String, JSONValue)
        acct("ResultsUrl") = New JSONValue("http://127.0.0.1:" & port & "/results")
        acct("AckUrl") = New JSONValue("http://127.0.0.1:" & ackPort & "/ack")
        acct("User") = New JSONValue("user")
        acct("Password") = New JSONValue("secret")
        For Each key As String In {"CwHl7Dir", "CwPdfDir", "CwPdfXmlDir"}
            acct(key) = New JSONValue(Path.Combine(mWork, key))
        Next
        Dim all As New Dictionary(Of String, JSONValue)
        all("Accounts") = New JSONValue(New List(Of JSONValue) From {New JSONValue(acct)})
        ' With this set to true the log carries the raw traffic that the "Message received is
        ' below." assertion looks for.
        all("WriteLowLevelCommunicationToLog") = New JSONValue(True)
        all("timeoutseconds") = New JSONValue(30.0)
        JSON.EncodeToFile(all, mSettings)
        Try
            Return RunMain()
        Finally
            ' Both listeners are closed even when Main throws, which frees their ports.
            hub.Close()
            If otherHub IsNot Nothing Then otherHub.Close()
        End Try
    End Function

    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        ' Port 0 asks the OS for any free port. Assigning to the function name sets the return
        ' value.
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub Queue(name As String, text As String)
        Directory.CreateDirectory(mQueue)
        File.WriteAllText(Path.Combine(mQueue, name), text)
    End Sub

    Private Sub QueueHl7(name As String, controlId As String)
        ' Split on "|", index 9 is the controlId that the hub's ControlId reads. CLINIC9 at index
        ' 5 is what the providerID assertion later expects.
        Queue(name, "MSH|^~\&|LAB|HUB|CW|CLINIC9|20261201120000||ORU^R01|" & controlId & "|P|2.3.1" & vbCr & "PID|1||42" & vbCr)
    End Sub

    Private Function Files(dir As String, pattern As String) As String()
        Dim full = Path.Combine(mWork, dir)
        ' A folder that was never created gives an empty array, so "nothing written" can be
        ' asserted without an exception.
        Return If(Directory.Exists(full), Directory.GetFiles(full, pattern, SearchOption.AllDirectories), New String() {})
    End Function

    <Fact>
    Public Sub FirstRunWritesTheTemplateAndStopsAtItsPlaceholderUrl()
        ' With no settings file, Main writes its template and runs it. Console output is captured
        ' because the test expects the text "request URI" there.
        File.Delete(mSettings)
        Dim console As New StringWriter
        Dim out = System.Console.Out
        System.Console.SetOut(console)
        Dim log As String
        Try
            log = RunMain()
        Finally
            System.Console.SetOut(out)
        End Try
        Dim acct = JSON.DecodeFromFile(mSettings)("Accounts").GetKnownArrayAsList(0).GetKnownObjectAsDictionary
        Assert.Equal("Put URL to get quest lab results here", acct("ResultsUrl").GetKnownString)
        Assert.Contains("Checking messages for Put quest user name here", log)
        Assert.Contains("request URI", console.ToString)
    End Sub

    <Fact>
    Public Sub ImportsHl7AndPrintableResultsAndAcknowledgesThem()
        QueueHl7("1.hl7", "CTRL1")
        QueueHl7("2.hl7", "CTRL2")
        ' Both PDFs start with "CTRL1_", so the hub hands them out as one result with two
        ' documents. The log is expected to count 1 printable file even though two PDFs are
        ' written.
        Queue("CTRL1_ACCT7.pdf", "%PDF-1.4 result")
        Queue("CTRL1_ACCT8.pdf", "%PDF-1.4 copy")
        Dim log = RunAgainstHub(False)

        Assert.Equal(2, Files("CwHl7Dir", "*.HL7").Length)
        Dim rows = Files("CwPdfXmlDir", "*.XML").Select(Function(x)
                                                           Dim index As New Data.DataSet
                                                           index.ReadXml(x)
                                                           Return index.Tables(0).Rows(0)
                                                       End Function).OrderBy(Function(r) r("providerAcctId")).ToArray
        Assert.Equal({"ACCT7", "ACCT8"}, rows.Select(Function(r) CStr(r("providerAcctId"))))
        Assert.Equal(2, Files("CwPdfDir", "*.PDF").Length)
        Dim pdf As String = rows(0)("pdfPath")
        Assert.Equal("%PDF-1.4 result", File.ReadAllText(pdf))
        Assert.StartsWith(Path.Combine(mWork, "CwPdfDir", Now.Year.ToString, Now.Month.ToString), pdf)
        Assert.Equal("CLINIC9", rows(0)("providerID"))
        Assert.Equal("CTRL1", rows(0)("messageControlId"))
        ' The hub deletes a file only on an accepted ack, so an empty queue shows that every
        ' message and document was acknowledged.
        Assert.Empty(Directory.GetFiles(mQueue))
        Assert.Contains("2 HL7 messages were imported.", log)
        Assert.Contains("1 printable files were imported.", log)
        Assert.Contains("Message received is below.", log)
    End Sub

    <Fact>
    Public Sub RefusedAckDeletesTheWrittenFile()
        QueueHl7("1.hl7", "CTRL1")
        ' The refused ack must make the program delete the HL7 file it wrote, and the message
        ' stays queued on the hub.
        Dim log = RunAgainstHub(True)

        Assert.Empty(Files("CwHl7Dir", "*.HL7"))
        Assert.Contains("File deleted HL7 below", log)
        Assert.Single(Directory.GetFiles(mQueue))
    End Sub

    <Fact>
    Public Sub WithNoHl7WaitingNothingIsWrittenAndPrintableFilesStayOnTheHub()
        ' With no HL7 waiting, printable files are skipped, so the PDF is never fetched and no
        ' output folder is created.
        Queue("CTRL1_ACCT7.pdf", "%PDF-1.4 result")
        Dim log = RunAgainstHub(False)

        Assert.Contains("There are no HL7 messages to process.", log)
        Assert.Contains("Skiping printable files", log)
        Assert.False(Directory.Exists(Path.Combine(mWork, "CwHl7Dir")))
        Assert.False(Directory.Exists(Path.Combine(mWork, "CwPdfDir")))
        Assert.Single(Directory.GetFiles(mQueue))
    End Sub
End Class
