Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports UpdateManager

Public Class MainWindow
    ''' <summary>
    ''' One client instance is shared by every call to DownloadFileAsync, so the manifest and all
    ''' listed files are fetched through the same client during a run.
    ''' </summary>
    Private ReadOnly httpClient As HttpClient = New HttpClient()

    Public Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' The default target is a subfolder of the Program Files folder. btnFolder_Click may
        ' replace it, and btnDownload_Click reads this text box as the base for every destination
        ' path.
        installFolder.Text = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + "\Melderio"

    End Sub

    ''' <summary>
    ''' Write access is probed by opening the path for writing with OpenOrCreate, so a missing file
    ''' is created as a side effect. Access denied returns True, while any other failure is shown to
    ''' the user and returns False.
    ''' </summary>
    Private Function RequiresAdminRights(filePath As String) As Boolean
        Try
            ' Versuche, die Datei zum Schreiben zu öffnen
            Using fs As FileStream = New FileStream(filePath, FileMode.OpenOrCreate, FileAccess.Write)
            End Using
            Return False
        Catch ex As UnauthorizedAccessException
            ' Zugriff verweigert – Administratorrechte erforderlich
            Return True
        Catch ex As Exception
            MessageBox.Show($"Fehler beim Überprüfen der Datei: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Extracts each file entry of the archive under extractPath and logs every entry. Errors are
    ''' logged and shown rather than thrown, so the loop in btnDownload_Click goes on with the next
    ''' file.
    ''' </summary>
    Private Sub UnzipFile(zipFilePath As String, extractPath As String)
        Try
            ' Öffne die ZIP-Datei
            Using archive As ZipArchive = ZipFile.OpenRead(zipFilePath)
                ' basePath gets a trailing separator so the prefix test below cannot accept a
                ' sibling folder. For example, the base C:\App\ rejects C:\AppX\file.txt, which a
                ' bare C:\App would match.
                Dim basePath As String = Path.GetFullPath(extractPath)
                If Not basePath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    basePath &= Path.DirectorySeparatorChar
                End If
                ' Durchlaufe alle Einträge in der ZIP-Datei
                For Each entry As ZipArchiveEntry In archive.Entries
                    ' Kombiniere den Extrahierungspfad mit dem Namen des Eintrags (das Verzeichnis)
                    Dim entryOutputPath As String = Path.GetFullPath(Path.Combine(extractPath, entry.FullName))
                    ' Nur Einträge innerhalb des Zielverzeichnisses entpacken
                    If Not entryOutputPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                        ' Entries whose resolved path leaves the target folder, such as
                        ' ..\outside.txt resolving above extractPath, are logged and not written.
                        AddLogEntry($"Übersprungen: {entry.FullName}")
                        Continue For
                    End If
                    ' Stelle sicher, dass das Verzeichnis existiert
                    Dim dirToExtract As String = Path.GetDirectoryName(entryOutputPath)
                    ' The folder is created before the directory-entry check, so entries that only
                    ' name a folder still produce that folder on disk.
                    If Not Directory.Exists(dirToExtract) Then
                        Directory.CreateDirectory(dirToExtract)
                    End If
                    ' Überspringe Verzeichnisse, extrahiere nur Dateien
                    If String.IsNullOrEmpty(entry.Name) Then
                        ' Eintrag ist ein Verzeichnis, also nichts tun
                        Continue For
                    End If

                    ' Extrahiere die Datei nach dem Verzeichnis
                    entry.ExtractToFile(entryOutputPath, True)
                    AddLogEntry($"Entpackt: {entry.FullName}")
                Next
            End Using

            ' This summary is logged only when no exception occurred, even if some entries were
            ' skipped.
            AddLogEntry($"Alle Dateien aus {Path.GetFileName(zipFilePath)} wurden entpackt.")
        Catch ex As Exception
            AddLogEntry($"Fehler beim Entpacken: {ex.Message}")
            MessageBox.Show($"Fehler beim Entpacken: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Deserializes the downloaded XML into C_Update. On any parse or I/O failure it shows the
    ''' message and returns Nothing, which btnDownload_Click treats as a failed manifest load.
    ''' </summary>
    Private Function LoadUpdateInfo(filePath As String) As UpdateManager.C_Update
        Try
            Dim serializer As New XmlSerializer(GetType(UpdateManager.C_Update))
            Using fs As New StreamReader(filePath)
                Return CType(serializer.Deserialize(fs), UpdateManager.C_Update)
            End Using
        Catch ex As Exception
            MessageBox.Show($"Fehler beim Laden der Update-Informationen: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' DownloadFileAsync calls this after each chunk it writes. progressBarFile tracks the current
    ''' file, while progressBar in btnDownload_Click counts processed files.
    ''' </summary>
    Private Sub UpdateProgress(progress As Integer, bytesRead As Long, totalBytes As Long)
        ' Aktualisiert den ProgressBar-Wert

        If progressBarFile IsNot Nothing Then
            ' progress is -1 when the length is unknown. The WPF range control coerces Value into
            ' its Minimum..Maximum range.
            progressBarFile.Value = progress
        End If

        ' Aktualisiert den Status-Text (optional, um die aktuelle Download-Größe zu zeigen)
        If statusText IsNot Nothing Then
            ' Sizes are shown in KB with two decimals and culture digit grouping. For example,
            ' 524288 of 1048576 bytes shows 512.00 KB of 1,024.00 KB (50%).
            statusText.Text = $"Heruntergeladen: {bytesRead / 1024:N2} KB von {totalBytes / 1024:N2} KB ({progress}%)"
        End If
    End Sub

    ''' <summary>
    ''' Uses the WinForms folder dialog from WPF. It starts in Program Files, and only a confirmed
    ''' OK selection replaces the install folder text.
    ''' </summary>
    Private Sub btnFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New System.Windows.Forms.FolderBrowserDialog()
        dialog.ShowNewFolderButton = False
        dialog.SelectedPath = System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)

        ' Wenn der Benutzer auf "Auswählen" klickt, ändert sich der Ordner
        If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            installFolder.Text = dialog.SelectedPath
        End If
    End Sub

    Private Sub AddLogEntry(ByVal message As String)
        ' Inserting at index 0 keeps the newest entry at the top of the list.
        lbLog.Items.Insert(0, $"{DateTime.Now}: {message}")
    End Sub


    ''' <summary>
    ''' Returns True only when the current token is in the built-in Administrators role. Under UAC,
    ''' a non-elevated process of an admin account reports False.
    ''' </summary>
    Private Function IsRunAsAdmin() As Boolean
        Dim id = WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(id)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Launches a new copy of the running executable with the runas verb, which needs
    ''' UseShellExecute to raise the elevation prompt. The current instance shuts down whether or
    ''' not that start succeeded, including when the prompt is declined.
    ''' </summary>
    Private Sub RestartAsAdmin()
        If Not IsRunAsAdmin() Then
            Dim processInfo As ProcessStartInfo = New ProcessStartInfo()
            processInfo.UseShellExecute = True
            processInfo.WorkingDirectory = System.Environment.CurrentDirectory
            processInfo.FileName = Environment.ProcessPath
            processInfo.Verb = "runas"

            Try
                Process.Start(processInfo)
            Catch ex As Exception
                MessageBox.Show("Diese Anwendung konnte nicht als Administrator gestartet werden.", "Administratorrechte erforderlich", MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
            System.Windows.Application.Current.Shutdown()
        End If
    End Sub


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' The check runs once the window has loaded, so the message appears over the window before
        ' the restart.
        If Not IsRunAsAdmin() Then
            MessageBox.Show("Diese Anwendung muss als Administrator ausgeführt werden.", "Administratorrechte erforderlich", MessageBoxButton.OK, MessageBoxImage.Information)
            RestartAsAdmin()
        End If
    End Sub

    ''' <summary>
    ''' Downloads the manifest next to the executable, parses it, then processes each listed file in
    ''' order. Every download is awaited, so files are handled one at a time on the UI thread.
    ''' </summary>
    Private Async Sub btnDownload_Click(sender As Object, e As RoutedEventArgs)

        Try
            If Not IsRunAsAdmin() Then
                MessageBox.Show("Diese Anwendung muss als Administrator ausgeführt werden.", "Administratorrechte erforderlich", MessageBoxButton.OK, MessageBoxImage.Information)
                RestartAsAdmin()
            End If

            Dim updateFileUrl As String = "https://updates.example/updater/files/installation.xml"
            ' The manifest copy at update.xml in the application folder is overwritten on every
            ' click.
            Dim updateFilePath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update.xml")


            ' Lade die update.xml herunter
            Dim result = Await DownloadFileAsync(updateFileUrl, updateFilePath)
            ' DownloadFileAsync has already logged the reason, so here only the status line
            ' changes before returning.
            If Not result Then
                statusText.Text = "Fehler beim Herunterladen der Update-XML-Datei"
                Return
            End If

            ' Lade die update.xml und die darin enthaltenen Update-Details
            Dim updateInfo = LoadUpdateInfo(updateFilePath)


            ' Maximum is the total number of file entries across all updates. For example, two
            ' updates with 3 and 4 files give 7, and each handled file adds one.
            If updateInfo IsNot Nothing Then
                ' Setze den Maximalwert der ProgressBar basierend auf der Anzahl der Dateien
                progressBar.Maximum = updateInfo.Updates.Sum(Function(u) u.FileList.Count)
                progressBar.Value = 0

                For Each update In updateInfo.Updates

                    For Each file In update.FileList
                        ' DestinationPath is relative to the install folder unless it contains the
                        ' lowercase text %appdata%, since Contains is case-sensitive.
                        Dim deststr = System.IO.Path.Combine(installFolder.Text, file.DestinationPath)

                        If file.DestinationPath.Contains("%appdata%") Then

                            ' The remainder is appended by plain concatenation. For example,
                            ' %appdata%\config gives the ApplicationData folder plus
                            ' \MELDERIO\config.
                            deststr = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "MELDERIO")
                            deststr = deststr + file.DestinationPath.Replace("%appdata%", "")
                        End If

                        ' Forward slashes from the manifest are turned into backslashes.
                        deststr = deststr.Replace("/", "\")

                        ' Erstelle das Zielverzeichnis, falls es nicht existiert
                        If Not IO.Directory.Exists(deststr) Then
                            ' deststr is always treated as a folder, and the file name is appended
                            ' below.
                            IO.Directory.CreateDirectory(deststr)
                        End If

                        Dim destinationPath = System.IO.Path.Combine(deststr, file.FileName)

                        ' Action strings are compared case-sensitively. Any other value falls
                        ' through with no download and no progress step.
                        Select Case file.Action

                            Case "UnZip"

                                ' Datei herunterladen
                                Dim zipFilePath = System.IO.Path.Combine(installFolder.Text, file.FileName)
                                ' The archive is downloaded to the install folder root, not to
                                ' deststr, and stays there after extraction.
                                Dim dresult = Await DownloadFileAsync(file.DownloadURL, zipFilePath)

                                If dresult Then
                                    ' ZIP-Datei entpacken
                                    statusText.Text = $"Entpacke: {file.FileName}"
                                    AddLogEntry($"Entpacke: {file.FileName}")
                                    progressBar.Value += 1
                                    ' Progress is counted before extraction. A zip whose download
                                    ' failed does not advance progressBar.
                                    UnzipFile(zipFilePath, deststr)
                                Else
                                    statusText.Text = $"Fehler beim Herunterladen: {file.FileName}"
                                    AddLogEntry($"Fehler beim Herunterladen: {file.FileName}")
                                End If

                            Case "Copy"
                                ' Datei herunterladen und Ziel überprüfen
                                If System.IO.File.Exists(destinationPath) And Not file.Overwrite Then
                                    ' Reached when the target exists and Overwrite is false. The
                                    ' file is counted as processed and skipped.
                                    statusText.Text = $"Datei existiert bereits: {file.FileName}"
                                    AddLogEntry($"Datei existiert bereits: {file.FileName}")
                                    progressBar.Value += 1
                                    Continue For
                                End If

                                ' Datei herunterladen
                                Dim dresult = Await DownloadFileAsync(file.DownloadURL, destinationPath)
                                ' DownloadFileAsync replaces any existing file through
                                ' FileMode.Create. Both success and failure advance progress.
                                If dresult Then
                                    ' Fortschrittsbalken weiterlaufen lassen
                                    progressBar.Value += 1
                                    statusText.Text = $"Heruntergeladen: {file.FileName}"
                                    AddLogEntry($"Heruntergeladen: {file.FileName}")
                                Else
                                    progressBar.Value += 1
                                    statusText.Text = $"Fehler beim Herunterladen: {file.FileName}"
                                    AddLogEntry($"Fehler beim Herunterladen: {file.FileName}")
                                End If

                        End Select
                    Next
                Next

                ' This status is set after the loop regardless of individual failures, which
                ' appear only in the log.
                statusText.Text = "Download abgeschlossen"
            Else
                statusText.Text = "Fehler beim Laden der Update-Informationen"
            End If

        Catch ex As Exception
            ' Exceptions not caught inside the helpers end the whole run here, for example a null
            ' FileList or a failed directory creation.
            statusText.Text = "Fehler: " & ex.Message
            MessageBox.Show($"Fehler: {ex.Message}")
        End Try
    End Sub

    ' Asynchrone Dateidownload-Funktion mit Fortschritt
    Private Async Function DownloadFileAsync(url As String, destinationPath As String) As Task(Of Boolean)
        ' Streams the response to disk in 8 KB chunks. Returns True after a complete copy and
        ' False after logging any failure, including a non-success HTTP status from
        ' EnsureSuccessStatusCode.
        Try
            ' ResponseHeadersRead returns once the headers arrive, so the body is read
            ' incrementally below rather than buffered whole.
            Using response = Await httpClient.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
                response.EnsureSuccessStatusCode()
                ' This is 0 when the response has no Content-Length header.
                Dim totalBytes = response.Content.Headers.ContentLength.GetValueOrDefault()
                Dim bytesRead As Long = 0
                Dim buffer As Byte() = New Byte(8191) {}
                ' The parent folder is created because callers may pass a path whose folder does
                ' not exist yet.
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(destinationPath))

                ' FileMode.Create truncates an existing file, and the last argument opens the
                ' stream for asynchronous I/O.
                Using fileStream = New FileStream(destinationPath, FileMode.Create, FileAccess.Write, FileShare.None, buffer.Length, True)
                    Using httpStream = Await response.Content.ReadAsStreamAsync()
                        Dim readBytes As Integer
                        Dim read As Boolean

                        Do
                            readBytes = Await httpStream.ReadAsync(buffer, 0, buffer.Length)
                            ' ReadAsync returns 0 only at the end of the stream, which ends the
                            ' loop.
                            If readBytes = 0 Then
                                read = False
                            Else

                                Await fileStream.WriteAsync(buffer, 0, readBytes)
                                bytesRead += readBytes
                                read = True
                                ' For example, 3000 of 12000 bytes gives 25. CInt rounds the
                                ' Double quotient half to even, and the value is -1 when the
                                ' length is unknown.
                                Dim progress As Integer = If(totalBytes > 0, CInt((bytesRead * 100) / totalBytes), -1)
                                UpdateProgress(progress, bytesRead, totalBytes)
                            End If

                        Loop While read

                    End Using

                End Using

            End Using
            ' Reached only after the streams are disposed, so the file is closed before the caller
            ' unzips it.
            Return True

        Catch ex As Exception
            ' This log entry is the only detail the caller gets, since it receives just False.
            AddLogEntry($"Fehler beim Herunterladen der Datei: {ex.Message}")
            Return False
        End Try
    End Function


End Class
