''' <summary>
''' Holds the access token plus optional refresh token and device code that Login serializes to
''' JSON; Nothing arguments leave those properties unset.
''' </summary>
Public Class TokenResult
    Public Property AccessToken As String
    Public Property RefreshToken As String
    Public Property DeviceCode As String
    Public Sub New(accessToken As String, Optional refreshToken As String = Nothing, Optional deviceCode As String = Nothing)
        Me.AccessToken = accessToken
        If Not refreshToken Is Nothing Then
            Me.RefreshToken = refreshToken
        End If
        If Not deviceCode Is Nothing Then
            Me.DeviceCode = deviceCode
        End If
    End Sub
End Class
