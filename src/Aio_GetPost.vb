Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Plain HTTP fetches that share the process-wide CookieContainer of GlobalSettings, so a portal
''' session set by one request is sent with the next. Each returns a one-entry dictionary: True
''' with the result, or False.
''' </summary>
Public Class Aio_GetPost
    ''' <summary>
    ''' True with the page's text, or False with the reason. With usePost the postData is sent as a
    ''' form, or as multipart data with the given boundary when isMultipart is set.
    ''' </summary>
    Public Function GrabSource(url As String, usePost As Boolean, isMultipart As Boolean, postData As String, headers As Dictionary(Of String, String),
                               keepAlive As Boolean, timeout As Integer, proxy As IWebProxy, boundary As String) As Dictionary(Of Boolean, String)
        Try
            Dim request As HttpWebRequest = CreateRequest(url, keepAlive, timeout, "")
            If proxy IsNot Nothing Then request.Proxy = proxy
            If headers IsNot Nothing Then
                For Each header In headers
                    request.Headers(header.Key) = header.Value
                Next
            End If
            If usePost Then
                request.Method = "POST"
                request.ContentType = If(isMultipart, "multipart/form-data; boundary=" & boundary, "application/x-www-form-urlencoded")
                Dim body As Byte() = Encoding.UTF8.GetBytes(If(postData, ""))
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(body, 0, body.Length)
                End Using
            End If
            Using response As WebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                Return New Dictionary(Of Boolean, String) From {{True, reader.ReadToEnd()}}
            End Using
        Catch ex As Exception
            Return New Dictionary(Of Boolean, String) From {{False, ex.Message}}
        End Try
    End Function

    ''' <summary>
    ''' True with the image at url, or False with an empty 1x1 bitmap in its place.
    ''' </summary>
    Public Function GetImage(url As String, keepAlive As Boolean, referer As String) As Dictionary(Of Boolean, Image)
        Try
            Using response As WebResponse = CreateRequest(url, keepAlive, 15000, referer).GetResponse(), data As New MemoryStream()
                response.GetResponseStream().CopyTo(data)
                Return New Dictionary(Of Boolean, Image) From {{True, New Bitmap(Image.FromStream(data))}}
            End Using
        Catch ex As Exception
            Return New Dictionary(Of Boolean, Image) From {{False, New Bitmap(1, 1)}}
        End Try
    End Function

    Private Function CreateRequest(url As String, keepAlive As Boolean, timeout As Integer, referer As String) As HttpWebRequest
        Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
        request.CookieContainer = GlobalSettings.CookieContainer
        request.KeepAlive = keepAlive
        request.Timeout = timeout
        If Not String.IsNullOrEmpty(referer) Then request.Referer = referer
        Return request
    End Function
End Class
