Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Serves one feed body at /updates.json on 127.0.0.1 (any other path answers 404), so that the
''' library's own HttpClient code does the reading. Single quotes in the body are sent as double quotes.
''' </summary>
Friend NotInheritable Class FeedServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener()
    Public ReadOnly BaseUrl As String

    Public Sub New(body As String)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseUrl = $"http://127.0.0.1:{CType(probe.LocalEndpoint, IPEndPoint).Port}/"
        probe.Stop()
        listener.Prefixes.Add(BaseUrl)
        listener.Start()
        Dim content = Encoding.UTF8.GetBytes(body.Replace("'", """"))
        Task.Run(Async Function()
                     While listener.IsListening
                         Dim context = Await listener.GetContextAsync()
                         If context.Request.Url.AbsolutePath = "/updates.json" Then
                             Await context.Response.OutputStream.WriteAsync(content, 0, content.Length)
                         Else
                             context.Response.StatusCode = 404
                         End If
                         context.Response.Close()
                     End While
                 End Function)
    End Sub

    Public ReadOnly Property FeedUrl As String
        Get
            Return BaseUrl & "updates.json"
        End Get
    End Property

    Public ReadOnly Property MissingUrl As String
        Get
            Return BaseUrl & "missing.json"
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class
