' Keeps a local version number in a JSON file under the user's application-data folder and
' compares it with an online JSON feed read as C_Update. GetLocalVersion and SaveLocalVersion
' handle the local file. The online methods each fetch and parse the feed again through one shared
' HttpClient. IsUpdateRequiredAsync combines both sides. GetOnlineFiles gathers the file entries
' of every listed update newer than a version the caller passes in.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Http
Imports Newtonsoft.Json

Namespace MelderioUpdateManager
Public Class UpdateManager

    ''' <summary>
    ''' One HttpClient instance serves every request this manager makes.
    ''' </summary>
    Private ReadOnly httpClient As New HttpClient()
    Private ReadOnly appDataPath As String
    Private ReadOnly updateInfoPath As String
    Private ReadOnly localVersionPath As String

    Public Sub New(AppName As String)
        appDataPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), AppName)
        updateInfoPath = Path.Combine(appDataPath, "updates.json")
        localVersionPath = Path.Combine(appDataPath, "local_version.json")
        ' Creating the folder here lets SaveLocalVersion write its file later without a
        ' missing-directory failure; the call does nothing if the folder already exists.
        Directory.CreateDirectory(appDataPath)
    End Sub


    ' Methode zum Abrufen der lokalen Version
    Public Function GetLocalVersion() As Integer
        If File.Exists(localVersionPath) Then
            Dim versionData = File.ReadAllText(localVersionPath)
            Dim versionInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of VersionInfo)(versionData)
            Return versionInfo.Version
        End If
        ' With no local file the version is 0, so any online version of 1 or more counts as newer.
        Return 0
    End Function

    ' Methode zum Speichern der lokalen Version
    Public Sub SaveLocalVersion(version As Integer)
        Dim versionInfo = New VersionInfo With {.Version = version}
        Dim json = JsonConvert.SerializeObject(versionInfo)
        ' Replaces the whole file each time, so only the last saved version remains.
        File.WriteAllText(localVersionPath, json)
    End Sub

    ' Hilfsklasse zur Speicherung der Versionsinformationen
    Public Class VersionInfo
        Public Property Version As Integer
    End Class

    Public Class UpdateInfo
        Public Property AktuelleVersion As Integer
    End Class

    ' Asynchrone Methode zum Abrufen der Online-Version
    Public Async Function GetOnlineVersionAsync(updateUrl As String) As Task(Of Integer)
        Try
            Dim jsonData = Await httpClient.GetStringAsync(updateUrl)
            Dim updateInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of C_Update)(jsonData)
            ' The highest VersionNumber wins, e.g. updates 3, 5, 4 give 5; an empty list gives 1,
            ' which still exceeds a missing local file's 0.
            Return If(updateInfo.Updates.Any(), updateInfo.Updates.Max(Function(u) u.VersionNumber), 1)
        Catch ex As Exception
            ' Callers receive a plain Exception carrying only the original message text.
            Throw New Exception("Fehler beim Abrufen der Online-Version: " & ex.Message)
        End Try
    End Function

    ' Asynchrone Methode zum Überprüfen, ob ein Update erforderlich ist
    Public Async Function IsUpdateRequiredAsync(updateUrl As String) As Task(Of Boolean)
        Try
            Dim localVersion = GetLocalVersion()
            Dim onlineVersion = Await GetOnlineVersionAsync(updateUrl)
            Return onlineVersion > localVersion
        Catch ex As Exception
            ' Any network or parsing failure is reported as "no update needed" rather than thrown.
            Return False
        End Try
    End Function

    ' Asynchrone Methode zum Abrufen der Online-Update-Informationen
    Public Async Function GetOnlineUpdate(updateURL As String) As Task(Of C_Update)
        Try
            Dim jsonData = Await httpClient.GetStringAsync(updateURL)
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of C_Update)(jsonData)
        Catch ex As Exception
            ' Callers must check for Nothing, which stands for any fetch or parse failure.
            Return Nothing
        End Try
    End Function

    Public Async Function GetOnlineFiles(updateURL As String, localVersion As Integer) As Task(Of ObservableCollection(Of UpdateDetail.C_UpdateFile))
        Try
            Dim jsonData As String = Await httpClient.GetStringAsync(updateURL)
            Dim updateInfo As C_Update = Newtonsoft.Json.JsonConvert.DeserializeObject(Of C_Update)(jsonData)

            Dim newFiles As New ObservableCollection(Of UpdateDetail.C_UpdateFile)

            For Each update As UpdateDetail In updateInfo.Updates
                ' Only strictly newer updates count; an update equal to localVersion is skipped.
                If update.VersionNumber > localVersion Then
                    For Each newFile As UpdateDetail.C_UpdateFile In update.FileList
                        ' A file is skipped if an entry with the same FileName and a non-null
                        ' DownloadURL is already collected, so the first such entry in feed order
                        ' wins.
                        If Not newFiles.Any(Function(f) f.FileName = newFile.FileName And Not f.DownloadURL Is Nothing) Then
                            newFiles.Add(newFile)
                        End If
                    Next
                End If
            Next

            Return newFiles

        Catch ex As Exception
            ' On failure the caller gets Nothing, not an empty collection.
            Return Nothing
        End Try
    End Function


End Class
End Namespace
