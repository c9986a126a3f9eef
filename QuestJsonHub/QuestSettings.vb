' Loads the service's JSON settings from a text file in the application's base directory. It first
' writes a template with one placeholder account when the file does not exist, then decodes the
' file into the dictionary returned by GetSettings.
Imports System.IO

Public Class QuestSettings
    Private mFileName As String
    Private mSettings As Dictionary(Of String, ezjson.JSONValue)
    ''' <summary>
    ''' Returns the stored dictionary itself, so changes made by a caller are seen by later callers.
    ''' </summary>
    Public Function GetSettings() As Dictionary(Of String, ezjson.JSONValue)
        Return mSettings
    End Function

    Public Sub New()
        mFileName = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CAREWareQuestHubServiceSettings.txt")
        If Not File.Exists(mFileName) Then
            ' The template is written before reading, so a first run reads back placeholder values
            ' rather than failing.
            makeDefaultSettingsFile()
        End If
        readSettings()
    End Sub
    Private Sub readSettings()
        Using reader As StreamReader = New StreamReader(mFileName)
            mSettings = ezjson.JSON.DecodeFromStr(reader.ReadToEnd())
        End Using
    End Sub
    ''' <summary>
    ''' The template holds an Accounts array with one account of seven keys, plus the low-level
    ''' logging flag set to False and timeoutseconds set to 30.0.
    ''' </summary>
    Private Sub makeDefaultSettingsFile()
        Dim acct As Dictionary(Of String, ezjson.JSONValue) = New Dictionary(Of String, ezjson.JSONValue)
        acct("ResultsUrl") = New ezjson.JSONValue("Put URL to get quest lab results here")
        acct("AckUrl") = New ezjson.JSONValue("Put URL to ack quest lab results here")
        acct("User") = New ezjson.JSONValue("Put quest user name here")
        acct("Password") = New ezjson.JSONValue("Put quest password here")
        acct("CwHl7Dir") = New ezjson.JSONValue("Put the full file path to the CAREWare incomming HL7 files directory here")
        acct("CwPdfDir") = New ezjson.JSONValue("Put the full file path to the CAREWare PDF lab files directory here")
        acct("CwPdfXmlDir") = New ezjson.JSONValue("Put the full file path to the CAREWare PDF lab files directory here")
        Dim lstAccts As List(Of ezjson.JSONValue) = New List(Of ezjson.JSONValue)
        lstAccts.Add(New ezjson.JSONValue(acct))
        Dim all As Dictionary(Of String, ezjson.JSONValue) = New Dictionary(Of String, ezjson.JSONValue)
        all("Accounts") = New ezjson.JSONValue(lstAccts)
        all("WriteLowLevelCommunicationToLog") = New ezjson.JSONValue(False)
        all("timeoutseconds") = New ezjson.JSONValue(30.0)

        Dim sets As String = ezjson.JSON.EncodeToStr(all)
        ' Deletes any existing file so the template fully replaces it.
        If File.Exists(mFileName) Then
            File.Delete(mFileName)
        End If
        Using writer As StreamWriter = New StreamWriter(mFileName)
            writer.Write(sets)
        End Using
    End Sub
End Class
