''' <summary>
''' One pass: reads the settings (writing the template on first run), then fetches and acknowledges
''' the messages of each account in turn, logging to a file beside the settings file.
''' </summary>
Public Module Program
    Public Sub Main()
        Dim settings As New ezjson.JSONObject(New QuestSettings().GetSettings())
        Using log As New StreamWriter(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QuestJsonHubLog.txt"), True)
            For Each acctValue As ezjson.JSONValue In settings.Value("Accounts").GetKnownArrayAsList
                Dim acct As New ezjson.JSONObject(acctValue.GetKnownObjectAsDictionary)
                Dim account As New QuestJsonAccount(acct.GetKnownString("ResultsUrl"), acct.GetKnownString("AckUrl"), acct.GetKnownString("User"), acct.GetKnownString("Password"), acct.GetKnownString("CwHl7Dir"), acct.GetKnownString("CwPdfDir"), acct.GetKnownString("CwPdfXmlDir"), settings.GetKnownBoolean("WriteLowLevelCommunicationToLog"), settings.GetKnownDouble("timeoutseconds"))
                account.GetAndAckAllMessages(log)
            Next
        End Using
    End Sub
End Module
