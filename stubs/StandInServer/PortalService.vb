' The ISP subscriber portal stand-in: the pages under /0/up/ in the markup that
' Aio_Alliance_Usages.UserInfo reads, for the subscriber in the data file. The file is read at every
' request, so a change of state shows at once. Its state is active, signed_out or expired.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports System.Text

Public Class PortalService
    Private ReadOnly _subscriberPath As String

    Public Sub New(subscriberPath As String)
        _subscriberPath = subscriberPath
    End Sub

    ''' <summary>
    ''' This stub reads nothing of a request but localPath, ignoring the method, the form fields and
    ''' the cookies. Posting the login form therefore signs nobody in, and a signed_out subscriber
    ''' keeps getting the form until the data file's state is edited, unlike a working portal, which
    ''' would start a session on the right credentials.
    ''' </summary>
    Public Function Handle(localPath As String) As Reply
        Dim subscriber As JObject = JObject.Parse(File.ReadAllText(_subscriberPath))
        Dim field = Function(name As String) WebUtility.HtmlEncode(subscriber.Value(Of String)(name))
        If subscriber.Value(Of String)("state") = "signed_out" Then
            Return Page("<form method=""post"" action=""/0/up/"">User: <input name=""user""> Password: <input type=""password"" name=""pass"">" & vbLf &
                        "<div><button type=""submit"" name=""login"" value=""Login"" class=""btnlink1"">Login </button></div></form>")
        End If
        Select Case localPath
            Case "/0/up/"
                If subscriber.Value(Of String)("state") = "expired" Then
                    Return Page($"<div class=""warning"">Your internet subscription has expired on <b>{field("expired_on")}</b> and terminated on <b>{field("terminated_on")}</b>. </div>")
                End If
                Return Page("<table>" & vbLf &
                    $"<tr><td width=""100"" height=""17"" align=""left""><p><span>Name:</span></p></td><td align=""left"">{field("name")}</td></tr>" & vbLf &
                    $"<tr><td height=""17"" align=""left""><p><span>Address:</span></p></td><td align=""left"">{field("address")}</td></tr> " & vbLf &
                    $"<tr><td height=""18"" align=""left""><p><span>CLIENT ID:</span></p></td><td align=""left"">{field("client_id")}</td></tr> " & vbLf &
                    $"<tr><td height=""18"" align=""left""><p><span>Package:</span></p></td><td align=""left"">{field("package")}</td></tr>" & vbLf &
                    $"<tr><td height=""18"" align=""left""><p><span>Expiry date:</span></p></td><td align=""left"">{field("expiry")}<span class=""span2""></span></td></tr>" & vbLf &
                    "</table>" & vbLf & $"<b>Service Status</b><br>" & vbLf & $"<font color=""green"">{field("service_status")}</font><br><br>")
            Case "/0/up/grph"
                Return Page("Daily graph:<br>" & vbLf & "<img src=""graph.png""><br>")
            Case "/0/up/graph.png"
                Return New Reply With {.ContentType = "image/png", .Body = DrawUsage(subscriber("daily_usage_mb").Select(Function(v) CDbl(v)).ToArray())}
            Case "/0/up/linv"
                Dim rows As New StringBuilder("<table>" & vbLf)
                For Each invoice In subscriber("invoices")
                    Dim link As String = $"invoice/{invoice("number")}"
                    rows.Append($"<tr>{vbLf}  <td><a href=""{link}"">{invoice("date")}</a></td>{vbLf}  <td><a href=""{link}"">{invoice("number")}</a></td>{vbLf}" &
                                $"  <td align=right><a href=""{link}"">{invoice("amount")}</a></td>{vbLf}</tr>{vbLf}")
                Next
                Return Page(rows.Append("</table>").ToString())
        End Select
        Dim asked = subscriber("invoices").FirstOrDefault(Function(invoice) localPath = $"/0/up/invoice/{invoice("number")}")
        If asked IsNot Nothing Then
            Return Page($"<h1>Invoice {asked("number")}</h1><p>{field("name")}, {field("client_id")}</p><p>Date: {asked("date")}</p><p>Amount: {asked("amount")}</p>")
        End If
        Return Reply.Html(404, "Not found")
    End Function

    Private Shared Function Page(content As String) As Reply
        Return Reply.Html(200, "<html><body>" & vbLf & content & vbLf & "</body></html>")
    End Function

    ''' <summary>A bar a day, scaled to the largest day.</summary>
    Private Shared Function DrawUsage(dailyMegabytes As Double()) As Byte()
        Dim highest As Double = Math.Max(1, dailyMegabytes.DefaultIfEmpty(0).Max())
        Using graph As New Bitmap(20 + 30 * dailyMegabytes.Length, 120), canvas As Graphics = Graphics.FromImage(graph), png As New MemoryStream()
            canvas.Clear(Color.White)
            For day As Integer = 0 To dailyMegabytes.Length - 1
                Dim height As Integer = CInt(100 * dailyMegabytes(day) / highest)
                canvas.FillRectangle(Brushes.SteelBlue, 15 + 30 * day, 110 - height, 20, height)
            Next
            graph.Save(png, ImageFormat.Png)
            Return png.ToArray()
        End Using
    End Function
End Class
