''' <summary>
''' The update feed: read from updates JSON by the library and from installation.xml by the installer.
''' </summary>
Public Class C_Update
    Public Property Updates As List(Of UpdateDetail)
End Class

Public Class UpdateDetail
    Public Property VersionNumber As Integer
    Public Property FileList As List(Of C_UpdateFile)

    Public Class C_UpdateFile
        Public Property FileName As String
        Public Property DownloadURL As String
        Public Property DestinationPath As String
        ''' <summary>"Copy" or "UnZip".</summary>
        Public Property Action As String
        Public Property Overwrite As Boolean
    End Class
End Class
