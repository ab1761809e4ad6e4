' Stand-in for the program's update site and error-report site, which cannot be reached from here:
' a small HTTP server on 127.0.0.1 that serves the files of a folder (the update site's
' version.xml and downloads) and appends every posted error report to a file, answering the post.
'
' ReportServer <site folder> <reports file> [port] [host name]
' The port is 80 unless given. With a host name, requests addressed to that name are answered too,
' so that a hosts entry can point the program's own addresses at this machine.
Imports System.Net

Module ReportServer

    Sub Main(args As String())
        Dim SiteFolder As String = IO.Path.GetFullPath(args(0))
        Dim ReportsFile As String = args(1)
        Dim Port As String = If(args.Length > 2, args(2), "80")
        Dim Listener As New HttpListener
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        If args.Length > 3 Then Listener.Prefixes.Add("http://" & args(3) & ":" & Port & "/")
        Listener.Start()
        Console.WriteLine("Serving " & SiteFolder & " on port " & Port & "; reports go to " & ReportsFile)
        Do
            Answer(Listener.GetContext(), SiteFolder, ReportsFile)
        Loop
    End Sub

    Sub Answer(Context As HttpListenerContext, SiteFolder As String, ReportsFile As String)
        Dim Reply As Byte()
        If Context.Request.HttpMethod = "POST" Then
            Using Reader As New IO.StreamReader(Context.Request.InputStream)
                IO.File.AppendAllText(ReportsFile, Date.Now.ToString("s") & " " & Context.Request.Url.AbsolutePath & " " & Reader.ReadToEnd() & Environment.NewLine)
            End Using
            Reply = Text.Encoding.UTF8.GetBytes("Report received")
        Else
            Dim FilePath As String = IO.Path.Combine(SiteFolder, Uri.UnescapeDataString(Context.Request.Url.AbsolutePath).TrimStart("/"c))
            If IO.File.Exists(FilePath) Then
                Reply = IO.File.ReadAllBytes(FilePath)
            Else
                Context.Response.StatusCode = 404
                Reply = Text.Encoding.UTF8.GetBytes("Not found")
            End If
        End If
        Console.WriteLine(Context.Request.HttpMethod & " " & Context.Request.Url.AbsolutePath & " " & Context.Response.StatusCode)
        Context.Response.OutputStream.Write(Reply, 0, Reply.Length)
        Context.Response.Close()
    End Sub
End Module
