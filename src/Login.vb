' Signs a user in to a remote token service, either with a device code or with the username and
' password given to the constructor, and keeps the result as an encoded token. GetDeviceCodeAsync
' fetches a device code, and AuthorizeAsync can then post it for authorization; without a code,
' AuthorizeAsync falls back to the stored credentials. When the reply holds an access_token,
' CreateToken packs it into JSON, Base64-encodes it and stores it in Token. Network and parsing
' failures return Nothing rather than throwing.
Imports System.Net.Http
Imports System.Web.Script.Serialization
Imports System.Text

Public Class Login
    Private ReadOnly _username As String
    Private ReadOnly _password As String
    Public Property Token As String

    Public Sub New(Optional username As String = Nothing, Optional password As String = Nothing)
        _username = username
        _password = password
        Me.Token = Nothing
    End Sub

    ''' <summary>
    ''' The response must contain "access_token", or the indexer throws KeyNotFoundException. The
    ''' result is Base64 over UTF-8 JSON with AccessToken, RefreshToken and DeviceCode properties,
    ''' and values left unset serialize as null.
    ''' </summary>
    Private Function CreateToken(response As Dictionary(Of String, Object), Optional deviceCode As String = Nothing) As String
        Dim result As New TokenResult(response("access_token").ToString())
        If response.ContainsKey("refresh_token") Then
            result.RefreshToken = response("refresh_token").ToString()
        End If
        If Not deviceCode Is Nothing Then
            result.DeviceCode = deviceCode
        End If

        Dim serializer As New JavaScriptSerializer()
        Dim jsonString As String = serializer.Serialize(result)
        Dim encodedToken As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(jsonString))
        Return encodedToken
    End Function

    Public Async Function GetDeviceCodeAsync() As Task(Of String)
        Try
            Dim endpoint As String = SeedrUrl() & "/api/device/code?client_id=YOUR_DEVICE_CLIENT_ID"
            ' The raw response body comes back unparsed, and any failure, including the ten-second
            ' timeout, gives Nothing.
            Dim response As String = Await (New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}).GetStringAsync(endpoint)
            Return response
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Async Function AuthorizeAsync(Optional deviceCode As String = Nothing) As Task(Of String)
        Try
            Dim endpoint As String
            Dim data As Dictionary(Of String, String)
            Dim content As FormUrlEncodedContent
            Dim response As String = Nothing

            ' A device code takes precedence over stored credentials when both are present.
            If Not deviceCode Is Nothing Then
                endpoint = SeedrUrl() & "/api/device/authorize"
                data = New Dictionary(Of String, String) From {
                        {"client_id", "YOUR_DEVICE_CLIENT_ID"},
                        {"device_code", deviceCode}
                        }
                content = New FormUrlEncodedContent(data)
                response = Await (Await (New HttpClient()).PostAsync(endpoint, content)).Content.ReadAsStringAsync()
            ElseIf Not String.IsNullOrEmpty(_username) AndAlso Not String.IsNullOrEmpty(_password) Then
                endpoint = SeedrUrl() & "/oauth_test/token.php"
                data = New Dictionary(Of String, String) From {
                        {"grant_type", "password"},
                        {"client_id", "YOUR_PASSWORD_CLIENT_ID"},
                        {"type", "login"},
                        {"username", _username},
                        {"password", _password}
                        }
                content = New FormUrlEncodedContent(data)
                response = Await (Await (New HttpClient()).PostAsync(endpoint, content)).Content.ReadAsStringAsync()
            Else
                ' The Catch below also catches this, so callers get Nothing rather than the
                ' message.
                Throw New Exception("No device code or email/password provided")
            End If

            Dim serializer As New JavaScriptSerializer()
            ' A reply that is not a JSON object throws here and ends in Nothing.
            Dim result As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(response)

            ' Token stays unchanged when the reply lacks access_token, as in an error reply, but
            ' the raw reply is still returned for the caller to inspect.
            If result.ContainsKey("access_token") Then
                Me.Token = CreateToken(result, deviceCode)
            End If

            Return response
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
