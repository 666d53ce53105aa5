Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' xUnit builds a new instance for each test, so every test gets its own app name and manager, and
''' Dispose runs after that test.
''' </summary>
Public Class UpdateManagerTests
    Implements IDisposable

    ' Each test keeps its local_version.json in a folder of its own under the application data.
    Private ReadOnly appName As String = "UpdateManagerTests-" & Guid.NewGuid().ToString("N")
    Private ReadOnly appFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), appName)
    Private ReadOnly manager As New MelderioUpdateManager.UpdateManager(appName)

    ''' <summary>
    ''' The versions arrive out of order (1, 3, 2), and version 3 lists b.dll twice, once with a
    ''' null URL, so ordering and duplicates show in the results. Entries that omit fields keep
    ''' their defaults.
    ''' </summary>
    Private Const ThreeVersions As String =
        "{'Updates':[" &
        "{'VersionNumber':1,'FileList':[{'FileName':'a.exe','DownloadURL':'http://host/1/a.exe','DestinationPath':'','Action':'Copy','Overwrite':true}]}," &
        "{'VersionNumber':3,'FileList':[{'FileName':'b.dll','DownloadURL':null},{'FileName':'b.dll','DownloadURL':'http://host/3/b.dll'},{'FileName':'c.zip','DownloadURL':'http://host/3/c.zip','DestinationPath':'Vorlagen','Action':'UnZip'}]}," &
        "{'VersionNumber':2,'FileList':[{'FileName':'c.zip','DownloadURL':'http://host/2/c.zip'}]}]}"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removes the app folder recursively, together with its local_version.json.
        Directory.Delete(appFolder, True)
    End Sub

    <Fact>
    Public Sub LocalVersionIsZeroUntilSavedThenTheSavedNumber()
        ' Nothing has been saved yet, so the manager reports 0.
        Assert.Equal(0, manager.GetLocalVersion())
        manager.SaveLocalVersion(7)
        Assert.True(File.Exists(Path.Combine(appFolder, "local_version.json")))
        ' A second manager with the same app name reads 7 back, so the value came from the file
        ' rather than from the first instance.
        Assert.Equal(7, New MelderioUpdateManager.UpdateManager(appName).GetLocalVersion())
    End Sub

    <Fact>
    Public Async Function OnlineVersionIsTheHighestOneForAnEmptyListAndThrowsOnFailure() As Task
        Using server As New FeedServer(ThreeVersions)
            ' The highest of 1, 3 and 2 is 3, whatever the feed order.
            Assert.Equal(3, Await manager.GetOnlineVersionAsync(server.FeedUrl))
            ' The server's 404 surfaces as a plain Exception with this message prefix.
            Dim ex = Await Assert.ThrowsAsync(Of Exception)(Function() manager.GetOnlineVersionAsync(server.MissingUrl))
            Assert.StartsWith("Fehler beim Abrufen der Online-Version: ", ex.Message)
        End Using
        Using server As New FeedServer("{'Updates':[]}")
            ' An empty update list reports 1, not 0.
            Assert.Equal(1, Await manager.GetOnlineVersionAsync(server.FeedUrl))
        End Using
    End Function

    <Fact>
    Public Async Function UpdateIsRequiredOnlyWhileTheOnlineVersionIsHigher() As Task
        Using server As New FeedServer(ThreeVersions)
            manager.SaveLocalVersion(2)
            Assert.True(Await manager.IsUpdateRequiredAsync(server.FeedUrl))
            manager.SaveLocalVersion(3)
            ' Equal local and online versions need no update.
            Assert.False(Await manager.IsUpdateRequiredAsync(server.FeedUrl))
            manager.SaveLocalVersion(0)
            ' A failing feed gives False here instead of throwing, unlike GetOnlineVersionAsync.
            Assert.False(Await manager.IsUpdateRequiredAsync(server.MissingUrl))
        End Using
    End Function

    <Fact>
    Public Async Function OnlineUpdateGivesTheFeedOrNothingForNoJson() As Task
        Using server As New FeedServer(ThreeVersions)
            Dim feed = Await manager.GetOnlineUpdate(server.FeedUrl)
            ' The feed order is kept as sent, not sorted.
            Assert.Equal({1, 3, 2}, feed.Updates.Select(Function(u) u.VersionNumber))
            ' Index 1 is version 3, and FileList index 2 is its c.zip entry, which sets a
            ' destination and an action.
            Dim zip = feed.Updates(1).FileList(2)
            Assert.Equal({"c.zip", "http://host/3/c.zip", "Vorlagen", "UnZip"}, {zip.FileName, zip.DownloadURL, zip.DestinationPath, zip.Action})
            Assert.True(feed.Updates(0).FileList(0).Overwrite)
        End Using
        Using server As New FeedServer("<html>no json</html>")
            ' A body that is not JSON gives Nothing rather than an exception.
            Assert.Null(Await manager.GetOnlineUpdate(server.FeedUrl))
        End Using
    End Function

    <Fact>
    Public Async Function OnlineFilesAreThoseAboveTheLocalVersionFirstListedWins() As Task
        Using server As New FeedServer(ThreeVersions)
            Dim files = Await manager.GetOnlineFiles(server.FeedUrl, 1)
            ' Above local version 1, the result holds both b.dll entries of version 3 and its
            ' c.zip. Version 2's c.zip, listed later in the feed, is left out.
            Assert.Equal({"b.dll", "b.dll", "c.zip"}, files.Select(Function(f) f.FileName))
            Assert.Equal({Nothing, "http://host/3/b.dll", "http://host/3/c.zip"}, files.Select(Function(f) f.DownloadURL))
            Assert.Null(Await manager.GetOnlineFiles(server.MissingUrl, 1))
        End Using
    End Function

    <Fact>
    Public Sub InstallationXmlReadsAsTheInstallerLoadsIt()
        ' Element names match the type and property names that XmlSerializer maps by default.
        Dim xml =
            <C_Update>
                <Updates>
                    <UpdateDetail>
                        <VersionNumber>1</VersionNumber>
                        <FileList>
                            <C_UpdateFile><FileName>Melderio.exe</FileName><DownloadURL>http://host/Melderio.exe</DownloadURL><DestinationPath></DestinationPath><Action>Copy</Action><Overwrite>true</Overwrite></C_UpdateFile>
                            <C_UpdateFile><FileName>Daten.zip</FileName><DownloadURL>http://host/Daten.zip</DownloadURL><DestinationPath>%appdata%/Daten</DestinationPath><Action>UnZip</Action><Overwrite>false</Overwrite></C_UpdateFile>
                        </FileList>
                    </UpdateDetail>
                </Updates>
            </C_Update>
        Using reader As New StringReader(xml.ToString())
            Dim update = CType(New XmlSerializer(GetType(C_Update)).Deserialize(reader), C_Update)
            Dim files = update.Updates.Single().FileList
            Assert.Equal({"Copy", "UnZip"}, files.Select(Function(f) f.Action))
            ' An empty element reads as an empty string, and %appdata% stays unexpanded.
            Assert.Equal({"", "%appdata%/Daten"}, files.Select(Function(f) f.DestinationPath))
            Assert.Equal({True, False}, files.Select(Function(f) f.Overwrite))
        End Using
    End Sub
End Class
