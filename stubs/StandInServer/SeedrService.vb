' The Seedr stand-in: device and password sign-in (a plain stand-in) and the resource API over each
' account's folders, files, torrents and wishlist, held in memory and seeded from the accounts file.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Public Class SeedrService
    Private ReadOnly _baseUrl As String
    Private ReadOnly _lifetime As Integer
    Private ReadOnly _accounts As JArray
    Private ReadOnly _gate As New Object()
    Private _nextId As Long = 1000
    Private ReadOnly _accessTokens As New Dictionary(Of String, (Account As JObject, Issued As DateTime))
    Private ReadOnly _refreshTokens As New Dictionary(Of String, JObject)
    ''' <summary>Device code to its user code and, once approved, the account.</summary>
    Private ReadOnly _devices As New Dictionary(Of String, (UserCode As String, Account As JObject))
    Private ReadOnly _downloads As New Dictionary(Of String, (Account As JObject, FileId As Long))
    Private ReadOnly _archives As New Dictionary(Of String, (Account As JObject, FolderId As Long))

    Public Sub New(baseUrl As String, tokenLifetimeSeconds As Integer, accountsPath As String)
        _baseUrl = baseUrl
        _lifetime = tokenLifetimeSeconds
        _accounts = JArray.Parse(File.ReadAllText(accountsPath))
    End Sub

    Public Function Handle(request As HttpListenerRequest, body As String) As Reply
        SyncLock _gate
            Select Case request.Url.AbsolutePath
                ' This stub never expires device codes and never enforces the expires_in and
                ' interval it advertises. The OAuth device grant, by contrast, drops a code once
                ' expires_in has passed and may answer slow_down to a client that polls faster
                ' than interval.
                Case "/api/device/code"
                    Dim deviceCode As String = NewCode()
                    _devices(deviceCode) = (NewCode().Substring(0, 8).ToUpperInvariant(), Nothing)
                    Return Reply.Json(200, New JObject From {{"device_code", deviceCode}, {"user_code", _devices(deviceCode).UserCode},
                                                             {"verification_url", _baseUrl & "/devices"}, {"expires_in", 1800}, {"interval", 5}})
                Case "/devices"
                    Return If(request.HttpMethod = "POST", ApproveDevice(HttpUtility.ParseQueryString(body)), Reply.Html(200, VerificationPage("")))
                Case "/api/device/authorize"
                    Dim deviceCode As String = HttpUtility.ParseQueryString(body)("device_code")
                    If deviceCode Is Nothing OrElse Not _devices.ContainsKey(deviceCode) Then Return Failure(400, "invalid_grant", "Unknown device code")
                    If _devices(deviceCode).Account Is Nothing Then Return Failure(400, "authorization_pending", "The user code is not approved yet")
                    Dim account As JObject = _devices(deviceCode).Account
                    _devices.Remove(deviceCode)
                    Return Reply.Json(200, IssueTokens(account, NewCode()))
                Case "/oauth_test/token.php"
                    Return Token(If(If(request.ContentType, "").Contains("json"), ToForm(JObject.Parse(body)), HttpUtility.ParseQueryString(body)))
                Case "/oauth_test/resource.php"
                    Return Resource(request.QueryString("access_token"), request.QueryString("func"), If(String.IsNullOrWhiteSpace(body), New JObject(), JObject.Parse(body)))
            End Select
            If request.Url.AbsolutePath.StartsWith("/download/") AndAlso _downloads.ContainsKey(request.Url.Segments.Last()) Then
                Dim download = _downloads(request.Url.Segments.Last())
                Dim file As JObject = Item(download.Account, "files", download.FileId)
                If file Is Nothing Then Return Reply.Html(404, "The file is gone.")
                Dim content As Byte() = Encoding.UTF8.GetBytes(file.Value(Of String)("content"))
                download.Account("bandwidth_used") = download.Account.Value(Of Long)("bandwidth_used") + content.Length
                Return New Reply With {.ContentType = "application/octet-stream", .Body = content, .FileName = file.Value(Of String)("name")}
            End If
            If request.Url.AbsolutePath.StartsWith("/archive/") AndAlso _archives.ContainsKey(request.Url.Segments.Last()) Then
                Dim archive = _archives(request.Url.Segments.Last())
                Return New Reply With {.ContentType = "application/zip", .Body = Zip(archive.Account, archive.FolderId), .FileName = request.Url.Segments.Last()}
            End If
            Return Reply.Html(404, "Not found")
        End SyncLock
    End Function

    Private Shared Function NewCode() As String
        Return Guid.NewGuid().ToString("N")
    End Function

    Private Shared Function Failure(status As Integer, errorCode As String, description As String) As Reply
        Return Reply.Json(status, New JObject From {{"result", False}, {"error", errorCode}, {"error_description", description}})
    End Function

    Private Shared Function ToForm(json As JObject) As Specialized.NameValueCollection
        Dim form As New Specialized.NameValueCollection()
        For Each field In json.Properties()
            form(field.Name) = field.Value.ToString()
        Next
        Return form
    End Function

    Private Function FindAccount(email As String, password As String) As JObject
        Return _accounts.OfType(Of JObject)().FirstOrDefault(Function(a) String.Equals(a.Value(Of String)("email"), email, StringComparison.OrdinalIgnoreCase) AndAlso a.Value(Of String)("password") = password)
    End Function

    Private Function IssueTokens(account As JObject, refreshToken As String) As JObject
        Dim accessToken As String = NewCode()
        _accessTokens(accessToken) = (account, DateTime.UtcNow)
        _refreshTokens(refreshToken) = account
        Return New JObject From {{"access_token", accessToken}, {"refresh_token", refreshToken}, {"expires_in", _lifetime}, {"token_type", "bearer"}}
    End Function

    Private Function VerificationPage(message As String) As String
        Return "<html><body><h1>Add a media device</h1><p>" & WebUtility.HtmlEncode(message) & "</p>" &
               "<form method=""post"" action=""/devices"">User code: <input name=""user_code""><br>Email: <input name=""email""><br>" &
               "Password: <input type=""password"" name=""password""><br><button type=""submit"">Approve</button></form></body></html>"
    End Function

    Private Function ApproveDevice(form As Specialized.NameValueCollection) As Reply
        Dim deviceCode As String = _devices.Keys.FirstOrDefault(Function(code) String.Equals(_devices(code).UserCode, Trim(form("user_code")), StringComparison.OrdinalIgnoreCase))
        If deviceCode Is Nothing Then Return Reply.Html(400, VerificationPage("That user code is unknown."))
        Dim account As JObject = FindAccount(form("email"), form("password"))
        If account Is Nothing Then Return Reply.Html(400, VerificationPage("Wrong email or password."))
        _devices(deviceCode) = (_devices(deviceCode).UserCode, account)
        Return Reply.Html(200, VerificationPage("The device is approved."))
    End Function

    Private Function Token(form As Specialized.NameValueCollection) As Reply
        Select Case form("grant_type")
            Case "password"
                Dim account As JObject = FindAccount(form("username"), form("password"))
                If account Is Nothing Then Return Failure(401, "invalid_grant", "Invalid username and password combination")
                Return Reply.Json(200, IssueTokens(account, NewCode()))
            Case "refresh_token"
                Dim refreshToken As String = form("refresh_token")
                If refreshToken Is Nothing OrElse Not _refreshTokens.ContainsKey(refreshToken) Then Return Failure(400, "invalid_grant", "Unknown refresh token")
                ' The refresh token stays valid, so the reply names only the new access token.
                Dim refreshed As JObject = IssueTokens(_refreshTokens(refreshToken), refreshToken)
                refreshed.Remove("refresh_token")
                Return Reply.Json(200, refreshed)
        End Select
        Return Failure(400, "unsupported_grant_type", "grant_type must be password or refresh_token")
    End Function

    Private Shared Function Item(account As JObject, list As String, id As Long) As JObject
        Return account(list).OfType(Of JObject)().FirstOrDefault(Function(entry) entry.Value(Of Long)("id") = id)
    End Function

    Private Shared Function FolderExists(account As JObject, id As Long) As Boolean
        Return id = 0 OrElse Item(account, "folders", id) IsNot Nothing
    End Function

    Private Shared Function SpaceUsed(account As JObject) As Long
        Return account("files").Sum(Function(file) CLng(Encoding.UTF8.GetByteCount(file.Value(Of String)("content")))) + account("torrents").Sum(Function(t) t.Value(Of Long)("size"))
    End Function

    Private Function Resource(accessToken As String, func As String, data As JObject) As Reply
        If accessToken Is Nothing OrElse Not _accessTokens.ContainsKey(accessToken) Then Return Failure(401, "invalid_token", "The access token is unknown")
        If (DateTime.UtcNow - _accessTokens(accessToken).Issued).TotalSeconds > _lifetime Then Return Failure(401, "expired_token", "The access token has expired")
        Dim account As JObject = _accessTokens(accessToken).Account
        Dim ok As New JObject From {{"result", True}}
        Select Case func
            Case "test"
                ok("username") = account("username")
            Case "get_settings"
                ok("account") = New JObject From {{"username", account("username")}, {"email", account("email")}, {"package_name", account("package_name")},
                                                  {"space_max", account("space_max")}, {"space_used", SpaceUsed(account)}}
            Case "get_memory_bandwidth"
                ok("space_max") = account("space_max")
                ok("space_used") = SpaceUsed(account)
                ok("bandwidth_max") = account("bandwidth_max")
                ok("bandwidth_used") = account.Value(Of Long)("bandwidth_used")
            Case "add_torrent"
                Return AddTorrent(account, data)
            Case "scan_page"
                Return ScanPage(data.Value(Of String)("url"))
            Case "list_contents"
                Dim folderId As Long = CLng(If(data.Value(Of String)("content_id"), "0"))
                If Not FolderExists(account, folderId) Then Return Failure(404, "not_found", "No folder " & folderId)
                ok("folder_id") = folderId
                ok("name") = If(folderId = 0, "/", Item(account, "folders", folderId)("name").ToString())
                ok("folders") = New JArray(account("folders").Where(Function(f) f.Value(Of Long)("parent") = folderId).Select(Function(f) New JObject From {{"id", f("id")}, {"name", f("name")}}))
                ok("files") = New JArray(account("files").Where(Function(f) f.Value(Of Long)("folder") = folderId).Select(
                    Function(f) New JObject From {{"folder_file_id", f("id")}, {"name", f("name")}, {"size", Encoding.UTF8.GetByteCount(f.Value(Of String)("content"))}}))
                ok("torrents") = New JArray(account("torrents").Where(Function(t) t.Value(Of Long)("folder") = folderId).Select(Function(t) t.DeepClone()))
            Case "fetch_file"
                Dim file As JObject = Item(account, "files", CLng(If(data.Value(Of String)("folder_file_id"), "-1")))
                If file Is Nothing Then Return Failure(404, "not_found", "No such file")
                Dim key As String = NewCode()
                _downloads(key) = (account, file.Value(Of Long)("id"))
                ok("name") = file("name")
                ok("url") = $"{_baseUrl}/download/{key}"
            Case "create_empty_archive"
                Dim entry As JObject = JArray.Parse(data.Value(Of String)("archive_arr")).OfType(Of JObject)().FirstOrDefault()
                If entry Is Nothing OrElse entry.Value(Of String)("type") <> "folder" OrElse Not FolderExists(account, entry.Value(Of Long)("id")) Then Return Failure(404, "not_found", "No such folder")
                _nextId += 1
                _archives($"{_nextId}.zip") = (account, entry.Value(Of Long)("id"))
                ok("archive_id") = _nextId
                ok("archive_url") = $"{_baseUrl}/archive/{_nextId}.zip"
            Case "rename"
                Dim target As JObject = If(data("file_id") IsNot Nothing, Item(account, "files", data.Value(Of Long)("file_id")), Item(account, "folders", If(data.Value(Of Long?)("folder_id"), -1)))
                If target Is Nothing Then Return Failure(404, "not_found", "No such file or folder")
                If String.IsNullOrWhiteSpace(data.Value(Of String)("rename_to")) Then Return Failure(400, "invalid_name", "rename_to is empty")
                target("name") = data.Value(Of String)("rename_to")
            Case "delete"
                For Each entry As JObject In JArray.Parse(data.Value(Of String)("delete_arr"))
                    Dim target As JObject = Item(account, If(entry.Value(Of String)("type") = "folder", "folders", "files"), entry.Value(Of Long)("id"))
                    If target Is Nothing Then Return Failure(404, "not_found", $"No {entry("type")} {entry("id")}")
                    If entry.Value(Of String)("type") = "folder" Then DeleteFolder(account, target.Value(Of Long)("id")) Else target.Remove()
                Next
            Case "remove_wishlist"
                Dim wish As JObject = Item(account, "wishlist", CLng(If(data.Value(Of String)("id"), "-1")))
                If wish Is Nothing Then Return Failure(404, "not_found", "No such wishlist item")
                wish.Remove()
            Case Else
                Return Failure(400, "invalid_func", "Unknown func " & func)
        End Select
        Return Reply.Json(200, ok)
    End Function

    Private Shared Sub DeleteFolder(account As JObject, folderId As Long)
        For Each child In account("folders").Where(Function(f) f.Value(Of Long)("parent") = folderId).Select(Function(f) f.Value(Of Long)("id")).ToList()
            DeleteFolder(account, child)
        Next
        For Each list In {"files", "torrents"}
            For Each entry In account(list).Where(Function(f) f.Value(Of Long)("folder") = folderId).ToList()
                entry.Remove()
            Next
        Next
        Item(account, "folders", folderId).Remove()
    End Sub

    Private Function AddTorrent(account As JObject, data As JObject) As Reply
        Dim folderId As Long = CLng(If(data.Value(Of String)("folder_id"), "-1"))
        If folderId = -1 Then folderId = 0
        If Not FolderExists(account, folderId) Then Return Failure(404, "not_found", "No folder " & folderId)
        Dim torrent As JObject
        If data.Value(Of String)("torrent_file") IsNot Nothing Then
            torrent = ReadTorrentFile(Convert.FromBase64String(data.Value(Of String)("torrent_file")))
        ElseIf data.Value(Of String)("torrent_magnet") IsNot Nothing Then
            torrent = ReadMagnet(data.Value(Of String)("torrent_magnet"))
        ElseIf data.Value(Of String)("wishlist_id") IsNot Nothing Then
            Dim wish As JObject = Item(account, "wishlist", CLng(data.Value(Of String)("wishlist_id")))
            If wish Is Nothing Then Return Failure(404, "not_found", "No such wishlist item")
            torrent = ReadMagnet(wish.Value(Of String)("magnet"))
            If torrent IsNot Nothing Then wish.Remove()
        Else
            Return Failure(400, "missing_torrent", "Give torrent_magnet, torrent_file or wishlist_id")
        End If
        If torrent Is Nothing Then Return Failure(400, "invalid_torrent", "The torrent could not be read")
        _nextId += 1
        torrent("id") = _nextId
        torrent("folder") = folderId
        ' The torrent is only recorded in the account. This stub never downloads it, so no files
        ' or folders ever come from it, unlike Seedr, which fetches a torrent's content into the
        ' account.
        CType(account("torrents"), JArray).Add(torrent)
        Return Reply.Json(200, New JObject From {{"result", True}, {"user_torrent_id", _nextId}, {"title", torrent("name")}, {"torrent_hash", torrent("hash")}})
    End Function

    Private Shared Function ReadMagnet(magnet As String) As JObject
        Dim hash As Match = Regex.Match(magnet, "^magnet:\?.*?xt=urn:btih:([0-9a-z]+)", RegexOptions.IgnoreCase)
        If Not hash.Success Then Return Nothing
        Dim name As String = HttpUtility.ParseQueryString(magnet.Substring(magnet.IndexOf("?"c) + 1))("dn")
        ' A magnet added here keeps size 0 because no metadata is ever fetched. A .torrent file
        ' takes its size from the info dictionary's single length field, so a multi-file torrent,
        ' which has no such field, also stays at 0.
        Return New JObject From {{"name", If(name, hash.Groups(1).Value)}, {"hash", hash.Groups(1).Value.ToLowerInvariant()}, {"size", 0}}
    End Function

    ''' <summary>Name and length from the bencoded info dictionary; the hash is SHA-1 of its bytes.</summary>
    Private Shared Function ReadTorrentFile(data As Byte()) As JObject
        Try
            Dim info = Entries(data, 0).FirstOrDefault(Function(e) e.Key = "info")
            If info.Key Is Nothing Then Return Nothing
            Dim torrent As New JObject From {{"size", 0}}
            For Each field In Entries(data, info.Start)
                If field.Key = "name" Then torrent("name") = BencodedText(data, field.Start, field.Finish)
                If field.Key = "length" Then torrent("size") = CLng(Encoding.ASCII.GetString(data, field.Start + 1, field.Finish - field.Start - 2))
            Next
            Using sha1 As SHA1 = SHA1.Create()
                torrent("hash") = BitConverter.ToString(sha1.ComputeHash(data, info.Start, info.Finish - info.Start)).Replace("-", "").ToLowerInvariant()
            End Using
            Return If(torrent("name") Is Nothing, Nothing, torrent)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>The keys of the bencoded dictionary at start, each with where its value starts and ends.</summary>
    Private Shared Function Entries(data As Byte(), start As Integer) As List(Of (Key As String, Start As Integer, Finish As Integer))
        If data(start) <> AscW("d"c) Then Throw New FormatException("Not a bencoded dictionary")
        Dim found As New List(Of (Key As String, Start As Integer, Finish As Integer))
        Dim position As Integer = start + 1
        While data(position) <> AscW("e"c)
            Dim keyEnd As Integer = SkipValue(data, position)
            Dim valueEnd As Integer = SkipValue(data, keyEnd)
            found.Add((BencodedText(data, position, keyEnd), keyEnd, valueEnd))
            position = valueEnd
        End While
        Return found
    End Function

    Private Shared Function BencodedText(data As Byte(), start As Integer, finish As Integer) As String
        Dim raw As String = Encoding.UTF8.GetString(data, start, finish - start)
        Return raw.Substring(raw.IndexOf(":"c) + 1)
    End Function

    Private Shared Function SkipValue(data As Byte(), position As Integer) As Integer
        Select Case ChrW(data(position))
            Case "i"c
                Return Array.IndexOf(data, CByte(AscW("e"c)), position) + 1
            Case "l"c, "d"c
                position += 1
                While data(position) <> AscW("e"c)
                    position = SkipValue(data, position)
                End While
                Return position + 1
            Case Else
                Dim colon As Integer = Array.IndexOf(data, CByte(AscW(":"c)), position)
                Return colon + 1 + CInt(Encoding.ASCII.GetString(data, position, colon - position))
        End Select
    End Function

    ''' <summary>Fetches the page and lists its magnet links and .torrent links.</summary>
    Private Function ScanPage(url As String) As Reply
        Dim page As String
        ' The lock is let go while fetching, since the page may be served by this server.
        Threading.Monitor.Exit(_gate)
        Try
            page = New WebClient().DownloadString(url)
        Catch ex As Exception
            Return Failure(400, "page_unreadable", "The page could not be read: " & ex.Message)
        Finally
            Threading.Monitor.Enter(_gate)
        End Try
        Dim found As New JArray()
        For Each magnet As Match In Regex.Matches(page, "magnet:\?[^""'<>\s]+")
            Dim link As String = WebUtility.HtmlDecode(magnet.Value)
            found.Add(New JObject From {{"type", "magnet"}, {"title", ReadMagnet(link)?("name")}, {"link", link}})
        Next
        For Each href As Match In Regex.Matches(page, "href=""([^""]+?\.torrent)""", RegexOptions.IgnoreCase)
            Dim link As New Uri(New Uri(url), WebUtility.HtmlDecode(href.Groups(1).Value))
            found.Add(New JObject From {{"type", "torrent"}, {"title", Path.GetFileName(link.AbsolutePath)}, {"link", link.ToString()}})
        Next
        Return Reply.Json(200, New JObject From {{"result", True}, {"torrents", found}})
    End Function

    Private Shared Function Zip(account As JObject, folderId As Long) As Byte()
        Using buffer As New MemoryStream()
            Using archive As New ZipArchive(buffer, ZipArchiveMode.Create, True)
                For Each file In account("files").Where(Function(f) f.Value(Of Long)("folder") = folderId)
                    Using writer As New StreamWriter(archive.CreateEntry(file.Value(Of String)("name")).Open())
                        writer.Write(file.Value(Of String)("content"))
                    End Using
                Next
            End Using
            Return buffer.ToArray()
        End Using
    End Function
End Class
