' Stand-in servers for what AioFunc talks to and can't reach here: the Seedr service (its sign-in a
' plain stand-in, its resource API a small working server over accounts held in memory) and the ISP
' subscriber portal. One HttpListener on 127.0.0.1 serves both, and /www/ serves the pages in www/
' as a web site to scan and to download .torrent files from.
' Start: mono StandInServer.exe PORT [ACCESS_TOKEN_LIFETIME_SECONDS] [ACCOUNTS_JSON] [SUBSCRIBER_JSON]
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class Program
    Public Shared Sub Main(args As String())
        Dim server As New Server(CInt(args(0)), If(args.Length > 1, CInt(args(1)), 3600),
                                 If(args.Length > 2, args(2), Nothing), If(args.Length > 3, args(3), Nothing))
        server.Start()
        Console.WriteLine($"Stand-in server listening on {server.BaseUrl}/")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Class

''' <summary>What a handler answers: a status, a content type and the body.</summary>
Public Class Reply
    Public Property Status As Integer = 200
    Public Property ContentType As String = "text/html; charset=utf-8"
    Public Property Body As Byte()
    Public Property FileName As String

    Public Shared Function Json(status As Integer, value As JObject) As Reply
        Return New Reply With {.Status = status, .ContentType = "application/json", .Body = Encoding.UTF8.GetBytes(value.ToString(Newtonsoft.Json.Formatting.None))}
    End Function

    Public Shared Function Html(status As Integer, text As String) As Reply
        Return New Reply With {.Status = status, .Body = Encoding.UTF8.GetBytes(text)}
    End Function
End Class

Public Class Server
    Private ReadOnly _listener As New HttpListener()
    Private ReadOnly _seedr As SeedrService
    Private ReadOnly _portal As PortalService
    Public ReadOnly Property BaseUrl As String

    ''' <summary>Data paths left Nothing take the files beside the program.</summary>
    Public Sub New(port As Integer, tokenLifetimeSeconds As Integer, Optional accountsPath As String = Nothing, Optional subscriberPath As String = Nothing)
        BaseUrl = $"http://127.0.0.1:{port}"
        _listener.Prefixes.Add(BaseUrl & "/")
        _seedr = New SeedrService(BaseUrl, tokenLifetimeSeconds, If(accountsPath, BesideProgram("seedr-accounts.json")))
        _portal = New PortalService(If(subscriberPath, BesideProgram("portal-subscriber.json")))
    End Sub

    Private Shared Function BesideProgram(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(Server).Assembly.Location), name)
    End Function

    Public Sub Start()
        _listener.Start()
        Dim loopThread As New Thread(
            Sub()
                While _listener.IsListening
                    Try
                        Dim context As HttpListenerContext = _listener.GetContext()
                        ThreadPool.QueueUserWorkItem(Sub() Answer(context))
                    Catch ex As HttpListenerException
                    Catch ex As ObjectDisposedException
                    End Try
                End While
            End Sub) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Close()
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim reply As Reply
        Try
            Dim request As HttpListenerRequest = context.Request
            Dim body As String = New StreamReader(request.InputStream, Encoding.UTF8).ReadToEnd()
            Dim localPath As String = request.Url.AbsolutePath
            If localPath.StartsWith("/0/up/") Then
                reply = _portal.Handle(localPath)
            ElseIf localPath.StartsWith("/www/") Then
                Dim page As String = BesideProgram(Path.Combine("www", Path.GetFileName(localPath)))
                reply = If(Not File.Exists(page), Reply.Html(404, "Not found"),
                           New Reply With {.ContentType = If(page.EndsWith(".torrent"), "application/x-bittorrent", "text/html; charset=utf-8"), .Body = File.ReadAllBytes(page)})
            Else
                reply = _seedr.Handle(request, body)
            End If
        Catch ex As Exception
            reply = Reply.Html(500, "Server error: " & WebUtility.HtmlEncode(ex.Message))
        End Try
        Try
            context.Response.StatusCode = reply.Status
            context.Response.ContentType = reply.ContentType
            If reply.FileName IsNot Nothing Then context.Response.AddHeader("Content-Disposition", $"attachment; filename=""{reply.FileName}""")
            context.Response.ContentLength64 = reply.Body.Length
            context.Response.OutputStream.Write(reply.Body, 0, reply.Body.Length)
            context.Response.Close()
        Catch ex As Exception
        End Try
    End Sub
End Class
