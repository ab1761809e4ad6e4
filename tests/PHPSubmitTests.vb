Imports System.Net

Public Class PHPSubmitTests

    <Fact>
    Public Sub SubmitPostsTheFormBodyAndHandsBackTheReply()
        ' Binding to port 0 lets the system pick a free port; the probe is closed so that the
        ' HttpListener can take that port.
        Dim Port As Integer
        Using Probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            Probe.Start()
            Port = CType(Probe.LocalEndpoint, IPEndPoint).Port
        End Using
        Dim URL As String = "http://127.0.0.1:" & Port & "/reporting/errorreport.php"
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Try
            ' The task answers exactly one request, then returns its method, path, content type
            ' and body for the assertion.
            Dim Served = Threading.Tasks.Task.Run(Function()
                                                       Dim Context = Listener.GetContext()
                                                       Dim Body As String
                                                       Using Reader As New IO.StreamReader(Context.Request.InputStream)
                                                           Body = Reader.ReadToEnd()
                                                       End Using
                                                       Dim Reply = Text.Encoding.UTF8.GetBytes("Report received")
                                                       Context.Response.OutputStream.Write(Reply, 0, Reply.Length)
                                                       Context.Response.Close()
                                                       Return Context.Request.HttpMethod & " " & Context.Request.Url.AbsolutePath & " " & Context.Request.ContentType & " " & Body
                                                   End Function)
            Dim ReturnString As String = Nothing

            ' The test expects Submit to place the reply body in ReturnString.
            PHPSubmit.Submit("Program=Challenge&Msg=Error text", URL, ReturnString)

            Assert.Equal("Report received", ReturnString)
            ' Result blocks until the served request has finished.
            Assert.Equal("POST /reporting/errorreport.php application/x-www-form-urlencoded Program=Challenge&Msg=Error text", Served.Result)
        Finally
            ' Stopping in Finally frees the port even when an assertion fails.
            Listener.Stop()
        End Try
    End Sub
End Class
