' Wraps a remote OAuth resource endpoint in async calls that each return a ResponseResult instead
' of throwing. A base64 JSON token given to the constructor supplies the access token, refresh
' token and device code. Every API request goes through RequestAsync, which puts the access token
' and a func name in the query string and sends any payload as a JSON body over one shared
' HttpClient. Most public calls pass a lambda to AutoRefreshAsync, which on an expired_token error
' refreshes the access token once and repeats the lambda. After a refresh, the optional callback
' receives a new token string in the constructor's format.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Public Class Seedr
    ''' <summary>
    ''' Created in the constructor with a 10-second timeout and shared by every RequestAsync call,
    ''' including the token refresh.
    ''' </summary>
    Private ReadOnly httpClient As HttpClient

    ''' <summary>
    ''' Shape of the decoded constructor token; CreateToken serializes it back, so these property
    ''' names are the token's JSON keys.
    ''' </summary>
    Private Class TokenResponse
        Public Property AccessToken As String
        Public Property RefreshToken As String
        Public Property DeviceCode As String
    End Class

    ''' <summary>
    ''' Outcome of every call: Status True with the response body in Output, or Status False with
    ''' ErrorMsg holding the error body or exception message and Output Nothing.
    ''' </summary>
    Public Class ResponseResult
        Public Sub New(status As Boolean, errorMsg As String, output As String)
            Me.Status = status
            Me.ErrorMsg = errorMsg
            Me.Output = output
        End Sub

        Public Property Status As Boolean
        Public Property ErrorMsg As String
        Public Property Output As String
    End Class

    ''' <summary>
    ''' _accessToken is read by each request lambda at the moment it runs, and RefreshTokenAsync
    ''' replaces it; _refreshToken and _deviceCode are set only from the constructor token.
    ''' </summary>
    Private _accessToken As String
    Private _refreshToken As String
    Private _deviceCode As String
    Private _callbackFunc As Action(Of String)
    ''' <summary>
    ''' All resource calls target this one URL, and the func query parameter selects the operation.
    ''' </summary>
    Private ReadOnly BaseUrl As String = SeedrUrl() & "/oauth_test/resource.php"

    Public Sub New(token As String, Optional callbackFunc As Action(Of String) = Nothing)
        ' The token is base64 of UTF-8 JSON, the inverse of CreateToken; text that is not valid
        ' base64 or JSON throws out of New rather than yielding a failed result.
        Dim tokenResponse = JsonConvert.DeserializeObject(Of TokenResponse)(Encoding.UTF8.GetString(Convert.FromBase64String(token)))
        _callbackFunc = callbackFunc
        _accessToken = tokenResponse.AccessToken
        _refreshToken = tokenResponse.RefreshToken
        _deviceCode = tokenResponse.DeviceCode
        httpClient = New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}
    End Sub

    ''' <summary>
    ''' Example: a TokenResponse with AccessToken "a" becomes JSON with the keys AccessToken,
    ''' RefreshToken and DeviceCode, then base64, which New decodes back into the same three values.
    ''' </summary>
    Private Function CreateToken(tokenResponse As TokenResponse) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(tokenResponse)))
    End Function

    ''' <summary>
    ''' The request is passed as a function so it can run twice; because each lambda reads
    ''' _accessToken when invoked, the second run carries the token RefreshTokenAsync just stored.
    ''' Only one refresh is tried: if it fails, its own failure is returned in place of the
    ''' original, and a retry that fails again is returned unchanged.
    ''' </summary>
    Private Async Function AutoRefreshAsync(func As Func(Of Task(Of ResponseResult))) As Task(Of ResponseResult)
        Dim Result = Await func.Invoke
        ' ErrorMsg holds the body of a non-success response, so this matches an expired_token
        ' error reported by the server; a Nothing ErrorMsg counts as no match.
        If Not Result.Status AndAlso If(Result.ErrorMsg?.Contains("expired_token"), False) Then
            Dim resp = Await RefreshTokenAsync()
            If resp.Status Then
                Result = Await func.Invoke
            Else
                Return resp
            End If
        End If
        Return Result
    End Function

    Public Async Function GetSettingsAsync() As Task(Of ResponseResult)
        ' GET with no body: the access token and func travel only in the query string.
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Get, BaseUrl, Nothing, New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "get_settings"}
            }))
        Return response
    End Function

    Public Async Function GetMemoryBandwidthAsync() As Task(Of ResponseResult)
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Get, BaseUrl, Nothing, New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "get_memory_bandwidth"}
            }))
        Return response
    End Function

    ''' <summary>
    ''' Not wrapped in AutoRefreshAsync, so an expired token comes back as a failed result with no
    ''' refresh attempt. Magnet and wishlist values left as Nothing are still sent, as JSON nulls,
    ''' and folderId defaults to "-1".
    ''' </summary>
    Public Async Function AddTorrentAsync(Optional magnetLink As String = Nothing, Optional torrentFile As String = Nothing,
                                    Optional wishlistId As String = Nothing, Optional folderId As String = "-1") As Task(Of ResponseResult)
        Try
            Dim data As Dictionary(Of String, String), params As Dictionary(Of String, String)
            params = New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "add_torrent"}
            }
            data = New Dictionary(Of String, String) From {
            {"torrent_magnet", magnetLink},
            {"wishlist_id", wishlistId},
            {"folder_id", folderId}
        }
            ' A torrentFile that parses as an absolute URI is downloaded, and anything else is
            ' read as a local path. Either way the bytes go base64-encoded into the JSON body, and
            ' a download or file error is caught below as a failed result.
            If Not String.IsNullOrEmpty(torrentFile) Then
                Dim bytes As Byte()
                If Uri.IsWellFormedUriString(torrentFile, UriKind.Absolute) Then
                    ' This download uses its own client with the default timeout, not the shared
                    ' 10-second one.
                    Dim httpClient As New HttpClient
                    bytes = Await httpClient.GetByteArrayAsync(torrentFile)
                Else
                    bytes = File.ReadAllBytes(torrentFile)
                End If
                data.Add("torrent_file", Convert.ToBase64String(bytes))
            End If
            Dim response = Await RequestAsync(HttpMethod.Post, BaseUrl, data, params)
            Return response
        Catch ex As Exception
            Return New ResponseResult(False, ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Scan a webpage for torrent files or magnets.
    ''' </summary>
    Public Async Function ScanPageAsync(url As String) As Task(Of ResponseResult)
        ' The page URL goes in the JSON body, while the token and func stay in the query string.
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                                                      New Dictionary(Of String, String) From {{"url", url}},
                                                                      New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "scan_page"}
            }))
        Return response
    End Function

    ''' <summary>
    ''' Generate a .zip archive from one of your folders.
    ''' </summary>
    Public Async Function CreateArchiveAsync(folderId As String) As Task(Of ResponseResult)
        ' folderId is put into the JSON text without quotes, so "42" gives
        ' [{"type":"folder","id":42}]. That text is then sent as a string value inside the
        ' serialized body.
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                                                   New Dictionary(Of String, String) From {
                                                                   {"archive_arr", $"[{{""type"":""folder"",""id"":{folderId}}}]"}
                                                                   },
                                                                      New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "create_empty_archive"}
            }))
        Return response
    End Function

    ''' <summary>
    ''' Returns the URL of a file which is ready to download.
    ''' </summary>
    Public Async Function FetchFileAsync(fileId As String) As Task(Of ResponseResult)
        ' The file id is sent in the body under the folder_file_id key.
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                                                   New Dictionary(Of String, String) From {
                                                                   {"folder_file_id", fileId}
                                                                   },
                                                                      New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "fetch_file"}
            }))
        Return response
    End Function

    ''' <summary>
    ''' Returns a list of folders and/or torrents in specified directory.
    ''' </summary>
    Public Async Function ListContentsAsync(Optional folderId As String = "0", Optional contentType As String = "folder") As Task(Of ResponseResult)
        ' With the defaults this lists the contents of id "0" with content type "folder".
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                                                   New Dictionary(Of String, String) From {
                                                                                {"content_type", contentType},
                                                                                {"content_id", folderId}
                                                                   },
                                                                   New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "list_contents"}
            }))
        Return response
    End Function

    ''' <summary>
    ''' Uses the same rename func as RenameFolderAsync; the file_id body key is what marks the
    ''' target as a file.
    ''' </summary>
    Public Async Function RenameFileAsync(fileId As String, renameTo As String) As Task(Of ResponseResult)
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                      New Dictionary(Of String, String) From {
                                      {"rename_to", renameTo},
                                      {"file_id", fileId}
                                      },
                                      New Dictionary(Of String, String) From {
                 {"access_token", _accessToken},
                 {"func", "rename"}
                 }))
        Return response
    End Function

    ''' <summary>
    ''' Same func as RenameFileAsync; the folder_id key marks the target as a folder.
    ''' </summary>
    Public Async Function RenameFolderAsync(folderId As String, renameTo As String) As Task(Of ResponseResult)
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                      New Dictionary(Of String, String) From {
                                      {"rename_to", renameTo},
                                      {"folder_id", folderId}
                                      },
                                      New Dictionary(Of String, String) From {
                 {"access_token", _accessToken},
                 {"func", "rename"}
                 }))
        Return response
    End Function

    Public Async Function DeleteFileAsync(fileId As String) As Task(Of ResponseResult)
        ' Built like the archive array: fileId "7" gives delete_arr [{"type":"file","id":7}].
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                    New Dictionary(Of String, String) From {
                                    {"delete_arr", $"[{{""type"":""file"",""id"":{fileId}}}]"}
                                    },
                                    New Dictionary(Of String, String) From {
                {"access_token", _accessToken},
                {"func", "delete"}
                }))
        Return response
    End Function

    Public Async Function DeleteFolderAsync(folderId As String) As Task(Of ResponseResult)
        ' Same delete func as DeleteFileAsync, with the type set to folder in the array.
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                    New Dictionary(Of String, String) From {
                                    {"delete_arr", $"[{{""type"":""folder"",""id"":{folderId}}}]"}
                                    },
                                    New Dictionary(Of String, String) From {
                {"access_token", _accessToken},
                {"func", "delete"}
                }))
        Return response
    End Function

    Public Async Function DeleteWishlistAsync(wishlistId As String) As Task(Of ResponseResult)
        Dim response = Await AutoRefreshAsync(Function() RequestAsync(HttpMethod.Post, BaseUrl,
                                             New Dictionary(Of String, String) From {
                                             {"id", wishlistId}
                                             },
                                             New Dictionary(Of String, String) From {
                        {"access_token", _accessToken},
                        {"func", "remove_wishlist"}
                        }))
        Return response
    End Function

    ''' <summary>
    ''' Central sender: a thrown exception or a non-success status both become a False result, so
    ''' callers never get an exception from here.
    ''' </summary>
    Private Async Function RequestAsync(method As HttpMethod, endpoint As String, Optional data As Object = Nothing, Optional params As Dictionary(Of String, String) = Nothing) As Task(Of ResponseResult)
        Try
            Dim request As New HttpRequestMessage(method, endpoint)

            ' Any data object is serialized to JSON, so a Dictionary becomes a flat JSON object.
            If data IsNot Nothing Then
                request.Content = New StringContent(JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json")
            End If

            ' Setting Query replaces any query the endpoint already had. Values are escaped and
            ' keys are not, and a Nothing value makes EscapeDataString throw, which the Catch
            ' returns as a failed result. Example: access_token "abc" and func "test" give
            ' ?access_token=abc&func=test.
            If Not params Is Nothing Then
                Dim uriBuilder As New UriBuilder(endpoint)
                uriBuilder.Query = String.Join("&", params.Select(Function(p) $"{p.Key}={Uri.EscapeDataString(p.Value)}"))
                request.RequestUri = uriBuilder.Uri
            End If

            Dim response As HttpResponseMessage = Await httpClient.SendAsync(request)
            ' The body is read before the status check so that it can become Output on success or
            ' ErrorMsg on failure.
            Dim responseString As String = Await response.Content.ReadAsStringAsync()

            If response.IsSuccessStatusCode Then
                Return New ResponseResult(True, Nothing, responseString)
            Else
                Return New ResponseResult(False, responseString, Nothing)
            End If
        Catch ex As Exception
            Return New ResponseResult(False, ex.Message, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Calls RequestAsync directly, so an expired token is reported rather than refreshed.
    ''' </summary>
    Public Async Function TestTokenAsync() As Task(Of ResponseResult)
        Dim response = Await RequestAsync(HttpMethod.Get, BaseUrl, Nothing, New Dictionary(Of String, String) From {
            {"access_token", _accessToken},
            {"func", "test"}
            })
        Return response
    End Function

    Private Async Function RefreshTokenAsync() As Task(Of ResponseResult)
        Try
            ' The refresh goes to the token endpoint on the same host as BaseUrl.
            Dim url = SeedrUrl() & "/oauth_test/token.php"
            Dim data = New Dictionary(Of String, String) From {
                {"grant_type", "refresh_token"},
                {"refresh_token", _refreshToken},
                {"client_id", "YOUR_CLIENT_ID"}
            }

            ' No params are passed, so the URL is used as built and the refresh token travels only
            ' in the JSON body.
            Dim response As ResponseResult = Await RequestAsync(HttpMethod.Post, url, data)

            If response.Status Then
                ' token.php answers access_token, and may answer refresh_token. A body that does
                ' not parse as JSON throws, and the Catch turns that into a failed result.
                Dim refreshed = Newtonsoft.Json.Linq.JObject.Parse(response.Output)
                Dim tokenResponse As New TokenResponse With {.AccessToken = refreshed("access_token")?.ToString(), .RefreshToken = If(refreshed("refresh_token")?.ToString(), _refreshToken), .DeviceCode = _deviceCode}
                _accessToken = tokenResponse.AccessToken
                If _callbackFunc IsNot Nothing Then
                    ' The callback receives the new token in the constructor's format, so it
                    ' can be passed to a later New. A refresh response without a refresh token
                    ' keeps the current one, and the device code is carried over.
                    _callbackFunc(CreateToken(tokenResponse))
                End If
                ' On success the raw token.php body is returned as Output.
                Return New ResponseResult(True, Nothing, response.Output)
            Else
                Return response
            End If
        Catch ex As Exception
            Return New ResponseResult(False, ex.Message, Nothing)
        End Try
    End Function

End Class
