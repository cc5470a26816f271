Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Download against an HttpListener of the test's own on 127.0.0.1, which answers one request.
''' </summary>
Public Class NetHelperTests

    ''' <summary>
    ''' Asks the OS for a free loopback port by binding to port 0, then stops the probe so the port
    ''' can be bound again by whatever uses it next.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Downloads from a listener that answers with the status and body, and returns what the
    ''' listener received: the method and the request body.
    ''' </summary>
    Private Shared Function DownloadFromListener(ByVal postData As String, ByVal status As Integer, ByVal body As String,
                                                 ByRef code As HttpStatusCode, ByRef data As String) As String
        Dim uri As New Uri("http://127.0.0.1:" & FreePort() & "/page")
        Using listener As New HttpListener()
            ' The prefix holds only scheme, host and port and ends in "/", so the listener accepts
            ' "/page" and any other path on that port.
            listener.Prefixes.Add(uri.GetLeftPart(UriPartial.Authority) & "/")
            listener.Start()
            ' GetContext blocks until a request arrives, so the reply is served on a background
            ' task while Download runs on the test thread.
            Dim served As Task(Of String) = Task.Run(
                Function()
                    Dim context As HttpListenerContext = listener.GetContext()
                    ' Joins method, space and request body, so a bodiless GET yields "GET "; the
                    ' StreamReader decodes as UTF-8 by default.
                    Dim received As String = context.Request.HttpMethod & " " & New StreamReader(context.Request.InputStream).ReadToEnd()
                    context.Response.StatusCode = status
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(body)
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    ' Closing the response ends the reply so Download can finish reading it.
                    context.Response.Close()
                    Return received
                End Function)
            code = NetHelper.Download(uri, postData, data)
            ' Waits for the serving task; an exception in the handler surfaces here, wrapped in an
            ' AggregateException.
            Return served.Result
        End Using
    End Function

    <Fact>
    Public Sub AGetReturnsTheStatusAndBody()
        Dim code As HttpStatusCode, data As String = Nothing
        Assert.Equal("GET ", DownloadFromListener(Nothing, 200, "hello", code, data))
        Assert.Equal(HttpStatusCode.OK, code)
        Assert.Equal("hello", data)
    End Sub

    <Fact>
    Public Sub APostSendsItsBody()
        Dim code As HttpStatusCode, data As String = Nothing
        Assert.Equal("POST name=Adá&x=1", DownloadFromListener("name=Adá&x=1", 200, "ok", code, data))
        Assert.Equal("ok", data)
    End Sub

    <Fact>
    Public Sub AnErrorReplyReturnsItsStatusAndBody()
        Dim code As HttpStatusCode, data As String = Nothing
        ' A 404 still fills data from the reply body, not an empty string.
        DownloadFromListener(Nothing, 404, "not here", code, data)
        Assert.Equal(HttpStatusCode.NotFound, code)
        Assert.Equal("not here", data)
    End Sub

    <Fact>
    Public Sub NoListenerGivesBadRequestAndAnEmptyString()
        ' Starts as "old" to prove Download overwrites it on failure.
        Dim data As String = "old"
        ' Nothing listens on the fresh port, so the connection fails.
        Assert.Equal(HttpStatusCode.BadRequest, NetHelper.Download(New Uri("http://127.0.0.1:" & FreePort() & "/"), Nothing, data))
        Assert.Equal("", data)
    End Sub

End Class
