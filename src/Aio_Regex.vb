Imports System.Text.RegularExpressions

''' <summary>
''' The patterns that Aio_IsValidOrNot checks input against.
''' </summary>
Public Class Aio_Regex
    Public ReadOnly _Email_Pattern As New Regex("^[^@\s]+@[^@\s]+\.[^@\s]+$")
    Public ReadOnly Link_Pattern As New Regex("^(https?|ftp)://[^\s/?#]+[^\s]*$", RegexOptions.IgnoreCase)
    Public ReadOnly MagnetLink_Pattern As New Regex("^magnet:\?xt=urn:btih:([0-9a-f]{40}|[a-z2-7]{32})(&\S*)?$", RegexOptions.IgnoreCase)
End Class
