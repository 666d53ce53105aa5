' Example caller of the update library: dotnet run --project 002_UpdateManager/example -- <feed URL> <app name>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: UpdateManagerExample <feed URL> <app name>")
            ' Exit code 2 means wrong usage. A failure caught below returns 1, and success returns
            ' 0.
            Return 2
        End If
        Try
            ' The second argument is the app name the manager is built with. The first, the feed
            ' URL, goes to each online call.
            Dim manager As New MelderioUpdateManager.UpdateManager(args(1))
            Dim localVersion = manager.GetLocalVersion()
            Console.WriteLine($"Local version: {localVersion}")
            ' Main is synchronous, so each online call blocks on Result. A failure then arrives
            ' wrapped in an AggregateException, which is why the handler prints the inner
            ' exception's message.
            Dim onlineVersion = manager.GetOnlineVersionAsync(args(0)).Result
            Console.WriteLine($"Online version: {onlineVersion}")
            Dim required = manager.IsUpdateRequiredAsync(args(0)).Result
            Console.WriteLine($"Update required: {required}")

            Dim feed = manager.GetOnlineUpdate(args(0)).Result
            For Each update In feed.Updates
                Console.WriteLine($"Version {update.VersionNumber}: {update.FileList.Count} file(s)")
            Next
            For Each newFile In manager.GetOnlineFiles(args(0), localVersion).Result
                Console.WriteLine($"New file: {newFile.FileName} from {newFile.DownloadURL} to {newFile.DestinationPath} ({newFile.Action})")
            Next

            ' The online version is saved only when it was higher, so a later run against the same
            ' feed reports no update required.
            If required Then
                manager.SaveLocalVersion(onlineVersion)
                Console.WriteLine($"Local version saved: {onlineVersion}")
            End If
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(If(ex.InnerException, ex).Message)
            Return 1
        End Try
    End Function
End Module
