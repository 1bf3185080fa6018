''' <summary>
''' Tests Aio_MyWiFi against a network list written to a temporary file, which the constructor names
''' through the SIMPLEWIFI_NETWORKS environment variable so each test starts from its own file.
''' Tests list, connect, query and disconnect; password dialogs are answered by a DialogCloser.
''' Connects that prompt run through OnMessageLoop so that the dialog opens on the UI thread.
''' Parallelization is off for the assembly, which matters because the environment variable is
''' shared by the whole process.
''' </summary>
Public Class WifiTests
    Private ReadOnly _networks As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")

    Public Sub New()
        File.WriteAllLines(_networks, {"CafeOpen, 40, none, no", "HomeNet, 90, home-pass-1, no", "OfficeNet, 70, office-pass, yes"})
        Environment.SetEnvironmentVariable("SIMPLEWIFI_NETWORKS", _networks)
    End Sub

    <Fact>
    Public Async Function ListsStrongestFirstAndMarksAMissingAdapter() As Task
        Assert.Equal({"HomeNet", "OfficeNet", "CafeOpen"}, Await New Aio_MyWiFi().Available_WiFi_NameAsync())
        ' Clearing the variable leaves no network source, so listing returns only the error entry.
        Environment.SetEnvironmentVariable("SIMPLEWIFI_NETWORKS", Nothing)
        Assert.Equal({"Error occurred"}, Await New Aio_MyWiFi().Available_WiFi_NameAsync())
        Assert.Equal("No WiFi Is Connected", Await New Aio_MyWiFi().Connected_WiFi_NameAsync())
    End Function

    <Fact>
    Public Async Function ConnectsOpenAndSavedNetworksThenDisconnects() As Task
        Dim wifi As New Aio_MyWiFi()
        Using closer As New DialogCloser()
            Assert.True(Await wifi.ConnectAsync("CafeOpen"))
            Assert.Equal("CafeOpen", Await wifi.Connected_WiFi_NameAsync())
            Assert.True(Await wifi.ConnectAsync("OfficeNet"))
            Assert.Equal("OfficeNet", Await wifi.Connected_WiFi_NameAsync())
            Assert.True(Await wifi.StatusAsync())
            ' CafeOpen's password column is none and OfficeNet's last column is yes, and neither
            ' connect opened a dialog.
            Assert.Empty(closer.Seen)
        End Using
        Assert.False(Await wifi.DisconnectAsync())
        Assert.False(Await wifi.StatusAsync())
        Assert.False(Await wifi.ConnectAsync("NoSuchNet"))
    End Function

    <Fact>
    Public Async Function PasswordIsAskedAndAWrongOneDoesNotConnect() As Task
        Dim wifi As New Aio_MyWiFi()
        Await wifi.DisconnectAsync()
        Using closer As New DialogCloser("wrong-pass-9")
            ' The queued answer does not match HomeNet's third column, so the connect is refused.
            Assert.False(OnMessageLoop(Function() wifi.ConnectAsync("HomeNet")))
            Assert.Contains("Please enter the wifi password: ", closer.Seen.Single())
        End Using
        Assert.Equal("No WiFi Is Connected", Await wifi.Connected_WiFi_NameAsync())
        Using closer As New DialogCloser("home-pass-1")
            Assert.True(OnMessageLoop(Function() wifi.ConnectAsync("HomeNet")))
        End Using
        Assert.Equal("HomeNet", Await wifi.Connected_WiFi_NameAsync())
    End Function
End Class
