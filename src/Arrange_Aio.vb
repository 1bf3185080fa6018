' Validates strings and scrapes an account portal for the current user's details. Each
' Aio_IsValidOrNot check builds a fresh Aio_Regex and tests one of its patterns.
' Aio_Alliance_Usages.UserInfo fetches the portal page through Grab, which wraps a shared
' Aio_GetPost. If neither the login button nor the expiry warning appears, UserInfo fetches the
' page again and reads profile fields with regexes into its ByRef arguments. It then fetches a
' graph page for an image and an invoice page for links. Outcomes are returned as a one-entry
' dictionary whose Boolean key marks success and whose value is the message.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class Aio_IsValidOrNot

    Public Function IsEmail(ByVal email As String) As Boolean
        Return New Aio_Regex()._Email_Pattern.IsMatch(email)
    End Function

    Public Function IsLink(ByVal link As String) As Boolean
        Return New Aio_Regex().Link_Pattern.IsMatch(link)
    End Function

    Public Function IsMagnetLink(ByVal link As String) As Boolean
        Return New Aio_Regex().MagnetLink_Pattern.IsMatch(link)
    End Function
    ''' <summary>
    ''' Only text wrapped in a matching {} or [] pair reaches JToken.Parse, so a bare scalar such as
    ''' 42 or true returns False even though it parses. Any parse exception also yields False.
    ''' </summary>
    Public Function IsValidJson(ByVal strInput As String) As Boolean
        If String.IsNullOrWhiteSpace(strInput) Then Return False
        strInput = strInput.Trim()

        If (strInput.StartsWith("{") AndAlso strInput.EndsWith("}")) OrElse
            (strInput.StartsWith("[") AndAlso strInput.EndsWith("]")) Then
            Try
                JToken.Parse(strInput)
                Return True
            Catch ex As JsonReaderException
                Return False
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function
    Public Function IsStringEmptyorWhitespace(ByVal strng As String) As Boolean
        Return String.IsNullOrWhiteSpace(strng)
    End Function
    Sub New()
    End Sub
End Class
Public Class Aio_Alliance_Usages
    ''' <summary>
    ''' One instance serves every fetch in this class, both page grabs and the graph image download.
    ''' </summary>
    Private onln As New Aio_GetPost
    ''' <summary>
    ''' Fetches url and leaves the page's text, or the reason it failed, in html.
    ''' </summary>
    Private Function Grab(url As String, ByRef html As String) As Boolean
        Dim page = onln.GrabSource(url, False, False, "", Nothing, False, 15000, Nothing, "8sdt52dr4suh24s")
        ' On failure, html receives the False entry's text, so callers can append the failure
        ' reason to their own message.
        html = If(page.ContainsKey(True), page(True), page(False))
        Return page.ContainsKey(True)
    End Function
    ''' <summary>
    ''' The ByRef fields are assigned only on the success path; early returns leave the caller's
    ''' values untouched. User_Invoice_Link must be a non-null list, because rows are added to it.
    ''' </summary>
    Public Function UserInfo(ByRef User_Name As String, ByRef User_Address As String, ByRef User_ID As String, ByRef User_package As String, ByRef User_expiry As String,
                             ByRef User_servicestatus As String, ByRef User_Invoice_Link As List(Of String), ByRef bmp As Image) As Dictionary(Of Boolean, String)
        Dim portalHost = New SaveSettings().GetSet_AllianceIP
        Dim url As String = $"http://{If(portalHost.Item1, portalHost.Item2, "10.254.254.90")}/0/up/"
        Dim rsltDict As New Dictionary(Of Boolean, String)
        Dim html As String = String.Empty
        If Grab(url, html) Then
            ' The login button only appears when there is no active session, so its presence ends
            ' the call with a False result.
            If Regex.IsMatch(html, "<div><button type=""submit"" name=""login"" value=""Login"" class=""btnlink1"">Login </button></div>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline) Then
                rsltDict.Add(False, $"User is not Loggedin or Package Expired")
                Return rsltDict
            ElseIf Regex.IsMatch(html, "<div class=""warning"">Your internet subscription has expired on <b>(.*?)</b> and terminated on <b>(.*?)</b>. </div>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline) Then
                Dim ExpiryDate As String = Regex.Match(html, "<div class=""warning"">Your internet subscription has expired on <b>(.*?)</b> and terminated on <b>(.*?)</b>. </div>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline).Groups(1).Value
                Dim TerminateDt As String = Regex.Match(html, "<div class=""warning"">Your internet subscription has expired on <b>(.*?)</b> and terminated on <b>(.*?)</b>. </div>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline).Groups(2).Value
                rsltDict.Add(False, $"Your internet subscription has expired on {ExpiryDate} and terminated on {TerminateDt}. ")
                Return rsltDict
            Else
                ' The same URL is fetched a second time, and the fresh page is checked for the
                ' login button again before any fields are read.
                If Grab(url, html) Then
                    If Regex.IsMatch(html, "<div><button type=""submit"" name=""login"" value=""Login"" class=""btnlink1"">Login </button></div>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline) Then
                        rsltDict.Add(False, $"User is not Loggedin or Package Expired")
                        Return rsltDict
                    End If
                    User_Name = Regex.Match(html, "<tr><td width=""100"" height=""17"" align=""left""><p><span>Name:</span></p></td><td align=""left"">(.*?)</td></tr>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline).Groups(1).Value
                    ' The Address and ID patterns require a space after </tr> and omit Singleline.
                    ' Without a match, Groups(1).Value is an empty string, so the field ends up
                    ' blank rather than failing.
                    User_Address = Regex.Match(html, "<tr><td height=""17"" align=""left""><p><span>Address:</span></p></td><td align=""left"">(.*?)</td></tr> ", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Groups(1).Value
                    User_ID = Regex.Match(html, "<tr><td height=""18"" align=""left""><p><span>CLIENT ID:</span></p></td><td align=""left"">(.*?)</td></tr> ", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Groups(1).Value
                    User_package = Regex.Match(html, "<tr><td height=""18"" align=""left""><p><span>Package:</span></p></td><td align=""left"">(.*?)</td></tr>", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Groups(1).Value
                    User_expiry = Regex.Match(html, "<tr><td height=""18"" align=""left""><p><span>Expiry date:</span></p></td><td align=""left"">(.*?)<span class=""span2""></span></td></tr>", RegexOptions.IgnoreCase Or RegexOptions.Multiline).Groups(1).Value
                    User_servicestatus = Regex.Match(html, "<b>Service Status</b><br>.*?<font color=""green"">(.*?)</font><br><br>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline).Groups(1).Value
                Else
                    rsltDict.Add(False, "We are unable to fetch the User Information and Usages." & vbNewLine & html)
                    Return rsltDict
                End If
                ' A failed graph fetch leaves bmp as passed in. On a failed image download, bmp
                ' takes the False entry of GetImage.
                If Grab(String.Concat(url, "grph"), html) Then
                    ' The captured img src is relative, so it is joined to the base portal URL;
                    ' with no match the link is just the base URL.
                    Dim GraphLink As String = String.Concat(url, Regex.Match(html, "Daily graph:<br>.*?img src=""(.*?)""><br>", RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline).Groups(1).Value)
                    Dim bmpDict As Dictionary(Of Boolean, Image) = onln.GetImage(GraphLink, False, "")
                    bmp = If(bmpDict.ContainsKey(True), bmpDict(True), bmpDict(False))
                End If
                If Grab(String.Concat(url, "linv"), html) Then
                    Dim invoiceRowPattern As New Regex("<tr>\s+<td><a href=.*?</a></td>\s+<td><a href="".*?"">[0-9]+</a></td>\s+<td align=right><a href=""(.*?)"">.*?</a></td>\s+</tr>", RegexOptions.IgnoreCase)
                    ' Each matched invoice row contributes its third-column href joined to the
                    ' base URL. Entries already in the list are kept, not cleared.
                    For Each invoiceRow As Match In invoiceRowPattern.Matches(html)
                        User_Invoice_Link.Add(String.Concat(url, invoiceRow.Groups(1).Value))
                    Next
                End If
                ' Success is reported even when the graph or invoice page could not be fetched.
                rsltDict.Add(True, $"User Info Is Sucessfully Grabbed")
                Return rsltDict
            End If
        Else
            rsltDict.Add(False, "We are unable to fetch the User Information and Usages." & vbNewLine & html)
            Return rsltDict
        End If
    End Function
End Class
