' Covers the Seedr client and SeedrImplement end to end against the test's Server. xUnit builds a
' new class instance for each test, so each test starts its own server and Dispose stops it.
' SignIn obtains a token through the email and password flow. TokenFor builds a token in the same
' shape, Base64 of a JSON object holding AccessToken and RefreshToken, so tests can present tokens
' the server never issued. Names returns the "name" of each entry in one list of a listing's JSON
' Output. Seedr calls return a ResponseResult, whose Status flags success and whose ErrorMsg
' carries the server's error code.
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports StandInServer

Public Class SeedrTests
    Implements IDisposable
    Private ReadOnly _server As Server = StartStandIn()

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Stop()
    End Sub

    Private Shared Async Function SignIn(Optional email As String = "ann@example.com", Optional password As String = "ann-pass-1") As Task(Of String)
        Return (Await New SeedrImplement().AccessToken_From_EmailPass(email, password)).accToken
    End Function

    Private Shared Function TokenFor(accessToken As String, Optional refreshToken As String = Nothing) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(New JObject From {{"AccessToken", accessToken}, {"RefreshToken", refreshToken}}.ToString()))
    End Function

    Private Shared Function Names(listing As Seedr.ResponseResult, list As String) As String()
        ' Parses Output, takes the array under the given key, and returns each element's name in
        ' order.
        Return JObject.Parse(listing.Output)(list).Select(Function(entry) entry.Value(Of String)("name")).ToArray()
    End Function

    <Fact>
    Public Async Function SignsInWithEmailAndRefusesBadInput() As Task
        Dim accepted = Await New SeedrImplement().AccessToken_From_EmailPass("ann@example.com", "ann-pass-1")
        Assert.True(accepted.Success)
        Assert.True((Await New Seedr(accepted.accToken).TestTokenAsync()).Status)
        ' A malformed email and a blank password each get their own message and no token.
        Assert.Equal((False, "Invalid email address.", CStr(Nothing)), Await New SeedrImplement().AccessToken_From_EmailPass("ann.example.com", "ann-pass-1"))
        Assert.Equal((False, "Invalid password.", CStr(Nothing)), Await New SeedrImplement().AccessToken_From_EmailPass("ann@example.com", " "))
        ' A wrong password gives a failure reported as a missing token.
        Assert.Equal((False, "Access token is missing.", CStr(Nothing)), Await New SeedrImplement().AccessToken_From_EmailPass("ann@example.com", "wrong-pass"))
    End Function

    <Fact>
    Public Async Function RegistersTheDeviceAndGetsATokenOnceApproved() As Task
        Dim opened As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".url")
        ' Writes a shell script that saves its first argument to the .url file. The test expects
        ' the page Register_User_Device opens to reach that file through the BROWSER variable.
        File.WriteAllText(opened & ".sh", $"echo ""$1"" > {opened}{vbLf}")
        Environment.SetEnvironmentVariable("BROWSER", $"sh {opened}.sh")
        Using closer As New DialogCloser()
            Dim device = OnMessageLoop(Function() New SeedrImplement().Register_User_Device())
            Assert.True(device.Success)
            ' The user code is read back from the clipboard, where the registration must have put
            ' it.
            Dim userCode As String = OnMessageLoop(Function() Task.FromResult(Clipboard.GetText()))
            Assert.Contains("Add Media Device Code: " & userCode, device.UsertoClipboard)
            Assert.StartsWith("UserCode: | ", closer.Seen.Single())
            ' Polls up to 100 times at 100 ms intervals, about 10 seconds, because the script runs
            ' in another process and may finish after the call returns.
            For wait As Integer = 1 To 100
                If File.Exists(opened) Then Exit For
                Thread.Sleep(100)
            Next
            Assert.Equal(_server.BaseUrl & "/devices", File.ReadAllText(opened).Trim())

            Dim pending = OnMessageLoop(Function() New SeedrImplement().AccessToken_From_Usercode(device.DeviceCodeToAuthorize))
            Assert.False(pending.Success)
            ' Before approval, polling reports the authorization_pending error rather than a
            ' token.
            Assert.Contains("authorization_pending", pending.Message)
            ' As the dialog asks, the user approves the new user code it shows before pressing YES.
            closer.BeforeClose = Sub() Call New Net.WebClient().UploadValues(_server.BaseUrl & "/devices", New Specialized.NameValueCollection From {
                {"user_code", Clipboard.GetText()}, {"email", "ann@example.com"}, {"password", "ann-pass-1"}})
            ' This poll can only succeed because BeforeClose approves the code while its dialog is
            ' still open.
            Dim approved = OnMessageLoop(Function() New SeedrImplement().AccessToken_From_Usercode(device.DeviceCodeToAuthorize))
            Assert.True(approved.Success)
            Assert.True((Await New Seedr(approved.accToken).TestTokenAsync()).Status)
        End Using
    End Function

    <Fact>
    Public Async Function SavesTheAccountInfo() As Task
        Dim token As String = Await SignIn()
        ' A successful Get_AccountInfo also writes the account into the registry, which a fresh
        ' Aio_SaveToRegistry then reads back.
        Assert.True((Await New SeedrImplement().Get_AccountInfo(token)).Success)
        Dim saved As New Aio_SaveToRegistry()
        ' Sizes are saved as formatted text, for example "100 GB" and "70 B", along with the token
        ' used.
        Assert.Equal({"ann", "Premium", "100 GB", "70 B", token}, {saved.username, saved.PackageName, saved.SpaceMax, saved.SpaceUsed, saved.AccessToken})
        Assert.Equal((False, "Access token is required."), Await New SeedrImplement().Get_AccountInfo(" "))
        Dim refused = Await New SeedrImplement().Get_AccountInfo(TokenFor("not-issued"))
        Assert.False(refused.Success)
        ' A well-formed token the server never issued is refused with invalid_token.
        Assert.Contains("invalid_token", refused.message)
    End Function

    <Fact>
    Public Async Function AccountCalls() As Task
        Dim seedr As New Seedr(Await SignIn("bob@example.com", "bob-pass-2"))
        Assert.Equal("Free", JObject.Parse((Await seedr.GetSettingsAsync()).Output)("account").Value(Of String)("package_name"))
        ' 2147483648 bytes is exactly 2 GiB. It is read as Long because it is larger than
        ' Integer.MaxValue.
        Assert.Equal(2147483648L, JObject.Parse((Await seedr.GetMemoryBandwidthAsync()).Output).Value(Of Long)("space_max"))
        Assert.True((Await seedr.TestTokenAsync()).Status)
        Dim refused = Await New Seedr(TokenFor("not-issued")).TestTokenAsync()
        Assert.False(refused.Status)
        Assert.Contains("invalid_token", refused.ErrorMsg)
    End Function

    <Fact>
    Public Async Function AddsTorrentsFromEachSource() As Task
        Dim seedr As New Seedr(Await SignIn())
        ' Awaits an add and reads the "title" from its JSON Output.
        Dim title = Async Function(added As Task(Of Seedr.ResponseResult)) JObject.Parse((Await added).Output).Value(Of String)("title")
        ' Each call adds from a different source: a magnet link, a local .torrent file into folder
        ' 1, a remote .torrent URL, and a wishlist id.
        Assert.Equal("Open Film", Await title(seedr.AddTorrentAsync(magnetLink:="magnet:?xt=urn:btih:aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa&dn=Open+Film")))
        Assert.Equal("demo.txt", Await title(seedr.AddTorrentAsync(torrentFile:=Path.Combine(OutputFolder, "www", "demo.torrent"), folderId:="1")))
        Assert.Equal("demo.txt", Await title(seedr.AddTorrentAsync(torrentFile:=_server.BaseUrl & "/www/demo.torrent")))
        Assert.Equal("Wished Show", Await title(seedr.AddTorrentAsync(wishlistId:="21")))
        ' A wishlist item can be added only once.
        Assert.False((Await seedr.AddTorrentAsync(wishlistId:="21")).Status)
        ' A missing local file ends with Status False instead of an exception.
        Assert.False((Await seedr.AddTorrentAsync(torrentFile:=Path.Combine(Path.GetTempPath(), "missing.torrent"))).Status)
        ' The local file went into folder 1, so the root's demo.txt is the copy added by URL.
        Assert.Equal({"Open Film", "demo.txt", "Wished Show"}, Names(Await seedr.ListContentsAsync(), "torrents"))
        Assert.Equal({"demo.txt"}, Names(Await seedr.ListContentsAsync("1"), "torrents"))
    End Function

    <Fact>
    Public Async Function ScansAPageForTorrents() As Task
        Dim seedr As New Seedr(Await SignIn())
        Dim found = JObject.Parse((Await seedr.ScanPageAsync(_server.BaseUrl & "/www/releases.html")).Output)("torrents")
        Assert.Equal({"Open Film", "demo.torrent"}, found.Select(Function(t) t.Value(Of String)("title")))
        ' The link found on the page comes back as an absolute URL on the same server.
        Assert.Equal(_server.BaseUrl & "/www/demo.torrent", found(1).Value(Of String)("link"))
        ' A page that does not exist gives Status False.
        Assert.False((Await seedr.ScanPageAsync(_server.BaseUrl & "/www/gone.html")).Status)
    End Function

    <Fact>
    Public Async Function BrowsesFetchesAndArchives() As Task
        Dim seedr As New Seedr(Await SignIn())
        Dim root = Await seedr.ListContentsAsync()
        Assert.Equal({"Movies"}, Names(root, "folders"))
        Assert.Equal({"readme.txt"}, Names(root, "files"))
        Assert.Equal({"trailer.txt", "notes.txt"}, Names(Await seedr.ListContentsAsync("1"), "files"))
        Assert.False((Await seedr.ListContentsAsync("999")).Status)
        ' FetchFileAsync returns a download URL, not the content, so the text is then fetched from
        ' that URL.
        Dim link As String = JObject.Parse((Await seedr.FetchFileAsync("11")).Output).Value(Of String)("url")
        Assert.Equal("A trailer, in words.", Await New HttpClient().GetStringAsync(link))
        Assert.False((Await seedr.FetchFileAsync("999")).Status)
        Dim archive As String = JObject.Parse((Await seedr.CreateArchiveAsync("1")).Output).Value(Of String)("archive_url")
        ' The archive of folder 1 must hold the same two files as its listing, in the same order.
        Using zip As New ZipArchive(New MemoryStream(Await New HttpClient().GetByteArrayAsync(archive)))
            Assert.Equal({"trailer.txt", "notes.txt"}, zip.Entries.Select(Function(e) e.Name))
        End Using
    End Function

    <Fact>
    Public Async Function RenamesAndDeletes() As Task
        Dim seedr As New Seedr(Await SignIn())
        Assert.True((Await seedr.RenameFileAsync("11", "clip.txt")).Status)
        Assert.True((Await seedr.RenameFolderAsync("1", "Films")).Status)
        Assert.True((Await seedr.DeleteFileAsync("12")).Status)
        Assert.True((Await seedr.DeleteFolderAsync("2")).Status)
        Assert.True((Await seedr.DeleteWishlistAsync("21")).Status)
        Dim films = Await seedr.ListContentsAsync("1")
        ' After the rename, listing folder 1 shows the new name.
        Assert.Equal("Films", JObject.Parse(films.Output).Value(Of String)("name"))
        Assert.Equal({"clip.txt"}, Names(films, "files"))
        Assert.Empty(Names(films, "folders"))
        ' Deleted items can't be added or deleted again, and an empty new name is refused.
        Assert.False((Await seedr.AddTorrentAsync(wishlistId:="21")).Status)
        Assert.False((Await seedr.DeleteFileAsync("12")).Status)
        Assert.False((Await seedr.RenameFileAsync("11", "")).Status)
    End Function

    <Fact>
    Public Async Function RefreshesAnExpiredTokenOnce() As Task
        ' A second server that issues tokens with a 2-second lifetime. The 2.5 s sleeps make sure
        ' a token has expired before it is used.
        Dim shortLived As Server = StartStandIn(tokenLifetimeSeconds:=2)
        Try
            Dim token As String = Await SignIn()
            Thread.Sleep(2500)
            Dim given As New List(Of String)
            ' The callback receives every refreshed token, and given.Single later demands exactly
            ' one refresh.
            Dim seedr As New Seedr(token, Sub(newToken) given.Add(newToken))
            ' TestTokenAsync reports the expiry instead of refreshing.
            Assert.Contains("expired_token", (Await seedr.TestTokenAsync()).ErrorMsg)
            ' GetSettingsAsync, started with the expired token, must refresh and still succeed.
            Assert.True((Await seedr.GetSettingsAsync()).Status)
            Assert.True((Await New Seedr(given.Single()).TestTokenAsync()).Status)
            Thread.Sleep(2500)
            ' Once the refreshed token has expired too, a Seedr built without a callback must
            ' still refresh and succeed.
            Assert.True((Await New Seedr(given.Single()).GetSettingsAsync()).Status)
            ' Decodes the Base64 JSON to recover the expired raw access token.
            Dim expired As String = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(token))).Value(Of String)("AccessToken")
            ' Pairs the expired token with a refresh token the server never issued, so the refresh
            ' is refused with invalid_grant.
            Dim notRefreshed = Await New Seedr(TokenFor(expired, "not-issued")).GetSettingsAsync()
            Assert.Contains("invalid_grant", notRefreshed.ErrorMsg)
        Finally
            ' Stopped in Finally so the extra server never outlives a failed assertion.
            shortLived.Stop()
        End Try
    End Function
End Class
