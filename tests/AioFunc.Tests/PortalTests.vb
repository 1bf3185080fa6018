' Drives Aio_Alliance_Usages.UserInfo against the test's Server, whose subscriber data comes from
' a JSON file. Each test instance works on its own temporary copy of portal-subscriber.json, so
' SetState can rewrite the "state" field without affecting other tests, and Dispose stops the
' server. Read gathers UserInfo's six ByRef outputs into one array.
Imports Newtonsoft.Json.Linq
Imports StandInServer

Public Class PortalTests
    Implements IDisposable
    Private ReadOnly _subscriber As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".json")
    Private ReadOnly _server As Server

    Public Sub New()
        File.Copy(Path.Combine(OutputFolder, "portal-subscriber.json"), _subscriber)
        ' The server is given the copy, not the original, so edits stay local to this test.
        _server = StartStandIn(subscriberPath:=_subscriber)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Stop()
    End Sub

    Private Sub SetState(state As String)
        Dim subscriber As JObject = JObject.Parse(File.ReadAllText(_subscriber))
        subscriber("state") = state
        File.WriteAllText(_subscriber, subscriber.ToString())
    End Sub

    Private Shared Function Read(ByRef fields As String(), invoices As List(Of String), ByRef graph As Image) As Dictionary(Of Boolean, String)
        ' Six slots, indexes 0 to 5, filled in place because UserInfo takes them ByRef.
        ' Reallocating on every call means a failed read leaves Nothing in them.
        fields = New String(5) {}
        Return New Aio_Alliance_Usages().UserInfo(fields(0), fields(1), fields(2), fields(3), fields(4), fields(5), invoices, graph)
    End Function

    <Fact>
    Public Sub ReadsTheSubscriberGraphAndInvoices()
        Dim fields As String() = Nothing, invoices As New List(Of String), graph As Image = Nothing
        Assert.Equal("User Info Is Sucessfully Grabbed", Read(fields, invoices, graph)(True))
        Assert.Equal({"Rahim Uddin", "House 12, Road 5, Dhanmondi", "ALN-204518", "Home 20 Mbps", "2027-01-15", "Active"}, fields)
        ' The usage graph must come back as an image of 230 by 120 pixels.
        Assert.Equal(New Size(230, 120), graph.Size)
        Dim portal As String = _server.BaseUrl & "/0/up/"
        ' Invoice links are absolute URLs made of the server base plus "/0/up/invoice/" and the
        ' invoice number.
        Assert.Equal({portal & "invoice/1001", portal & "invoice/1002"}, invoices)
        ' The second link must actually serve that invoice's page.
        Assert.Contains("Invoice 1002", New Net.WebClient().DownloadString(invoices(1)))
    End Sub

    <Fact>
    Public Sub SignedOutExpiredAndSilentPortalsFail()
        Dim fields As String() = Nothing, graph As Image = Nothing
        SetState("signed_out")
        Assert.Equal("User is not Loggedin or Package Expired", Read(fields, New List(Of String), graph)(False))
        SetState("expired")
        ' The expired message quotes both dates from the subscriber file and ends with a space.
        Assert.Equal("Your internet subscription has expired on 2026-11-15 and terminated on 2026-11-20. ", Read(fields, New List(Of String), graph)(False))
        Assert.Null(fields(0))
        Dim settings As New SaveSettings()
        settings.GetSet_AllianceIP = (True, $"127.0.0.1:{FreePort()}")
        Dim silent As String = Read(fields, New List(Of String), graph)(False)
        Assert.StartsWith("We are unable to fetch the User Information and Usages." & vbNewLine, silent)
        ' UserInfo must add further text after the fixed first line.
        Assert.NotEqual("We are unable to fetch the User Information and Usages." & vbNewLine, silent)
    End Sub
End Class
