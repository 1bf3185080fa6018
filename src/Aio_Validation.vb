' Provides shared format checks for strings. Most return a pair: a Boolean result and a fixed
' message the caller can show. IsAccessTokenValid returns only the Boolean.
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Friend Class Aio_Validation

    Public Shared Function IsEmail(email As String) As (isValid As Boolean, message As String)
        Dim emailPattern As New Regex("^[^@\s]+@[^@\s]+\.[^@\s]+$")
        If emailPattern.IsMatch(email) Then
            Return (True, "Valid email.")
        Else
            Return (False, "Invalid email format.")
        End If
    End Function
    Public Shared Function IsNullOrBlank(input As String) As (isNullOrBlank As Boolean, message As String)
        If String.IsNullOrWhiteSpace(input) Then
            Return (True, "String is null or blank.")
        Else
            Return (False, "Valid string.")
        End If
    End Function
    Public Shared Function IsValidJson(jsonData As String) As (isValid As Boolean, message As String)
        Try
            ' Only JsonReaderException is turned into an invalid result. Any other exception from
            ' parsing propagates.
            JToken.Parse(jsonData)
            Return (True, "Valid JSON.")
        Catch ex As JsonReaderException
            Return (False, "Invalid JSON.")
        End Try
    End Function
    Public Shared Function IsIpAddress(ipAddresses As String) As (isValid As Boolean, message As String)
        ' Accepts both IPv4 and IPv6 text. The parsed address is discarded, since only the success
        ' flag is used.
        If System.Net.IPAddress.TryParse(ipAddresses, Nothing) Then
            Return (True, "Valid IP address.")
        Else
            Return (False, "Invalid IP address.")
        End If
    End Function
    Public Shared Function IsMacAddress(macAddress As String) As (isValid As Boolean, message As String)
        ' Accepts six hex pairs joined by ":" or "-", such as "00:1A:2B:3C:4D:5E", or twelve hex
        ' digits with no separators. The separators need not match each other.
        Dim macPattern As New Regex("^([0-9A-Fa-f]{2}[:-]){5}([0-9A-Fa-f]{2})$|^([0-9A-Fa-f]{12})$")
        If macPattern.IsMatch(macAddress) Then
            Return (True, "Valid MAC address.")
        Else
            Return (False, "Invalid MAC address.")
        End If
    End Function
    Public Shared Function IsAccessTokenValid(accessToken As String) As Boolean
        ' Allows 0 to 40 ASCII letters and digits, so an empty string matches and any 41-character
        ' token fails.
        Return Regex.IsMatch(accessToken, "^[a-zA-Z0-9]{0,40}$", RegexOptions.IgnoreCase)
    End Function
End Class
