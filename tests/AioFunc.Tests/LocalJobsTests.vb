' Exercises the program's local helpers without any network. These are the two encrypt and decrypt
' pairs in Aio_Encryption, the log file that ErrorLogger appends to, the Aio_IsValidOrNot and
' Aio_Validation input checks, and the registry-backed Aio_SaveToRegistry, SaveSettings and
' Aio_CmnString classes. Several helpers return a Dictionary(Of Boolean, String): a True key
' carries the result and a False key marks a refusal. The registry tests write through one
' instance and read through a fresh one, so a pass shows the value was persisted rather than held
' in the object.
Imports Microsoft.Win32

Public Class EncryptionTests
    <Fact>
    Public Sub BothPairsGiveBackTheText()
        Dim crypto As New Aio_Encryption()
        Dim sealed = crypto.Encrypt("Seedr password: p@ss")
        ' sealed(True) holds the ciphertext. It must differ from the input and decrypt back to it
        ' exactly.
        Assert.NotEqual("Seedr password: p@ss", sealed(True))
        Assert.Equal("Seedr password: p@ss", crypto.Decrypt(sealed(True))(True))
        ' The underscored pair is checked on its own, using an en dash and an accented letter, so
        ' text outside ASCII must survive the round trip.
        Dim sealedAgain = crypto._Encrypt("token 42 – café")
        Assert.NotEqual("token 42 – café", sealedAgain(True))
        Assert.Equal("token 42 – café", crypto._Decrypt(sealedAgain(True))(True))
    End Sub

    <Fact>
    Public Sub EmptyTextIsRefused()
        ' An empty string given to Encrypt and Nothing given to Decrypt both come back under the
        ' False key instead of throwing.
        Assert.True(New Aio_Encryption().Encrypt("").ContainsKey(False))
        Assert.True(New Aio_Encryption().Decrypt(Nothing).ContainsKey(False))
    End Sub
End Class

Public Class ErrorLoggerTests
    Private Shared Function LoggedAfter(errorInfo As Object) As String
        Dim logPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errorlog.txt")
        ' A missing log counts as length 0, so on the first run the whole new file is returned.
        Dim before As Long = If(File.Exists(logPath), New FileInfo(logPath).Length, 0)
        ErrorLogger.LogError(errorInfo, "Tests", "C:\Tool", "LoggedAfter")
        ' Cuts the text at the length the file had before the call, leaving only the entry this
        ' call appended. This assumes the earlier content is single-byte text, since
        ' FileInfo.Length counts bytes.
        Return File.ReadAllText(logPath).Substring(CInt(before))
    End Function

    <Fact>
    Public Sub EachKindIsWrittenWithItsDetails()
        Dim exceptionEntry As String = LoggedAfter(New InvalidOperationException("disk is full"))
        Assert.Contains("Source: Tests", exceptionEntry)
        Assert.Contains("Function: LoggedAfter", exceptionEntry)
        ' For an exception, the stack trace must start on the line right after the message.
        Assert.Contains("Error: disk is full" & Environment.NewLine & "Stack Trace:", exceptionEntry)
        ' A plain string is logged as the error text itself.
        Assert.Contains("Error: plain words", LoggedAfter("plain words"))
        ' A JsonException with no message writes the standard .NET message, followed by its Path
        ' on the next line.
        Assert.Contains("Error: Exception of type 'AioFunc.JsonException' was thrown." & Environment.NewLine & "Path: account.space_max", LoggedAfter(New AioFunc.JsonException With {.Path = "account.space_max"}))
    End Sub
End Class

Public Class ValidationTests
    <Fact>
    Public Sub GoodAndBadInput()
        Dim check As New Aio_IsValidOrNot()
        Assert.True(check.IsEmail("ann@example.com"))
        Assert.False(check.IsEmail("ann at example.com"))
        Assert.True(check.IsLink("https://example.com/page?x=1"))
        Assert.False(check.IsLink("example.com/page"))
        ' A magnet link that carries only a display name and no xt hash is refused.
        Assert.True(check.IsMagnetLink("magnet:?xt=urn:btih:0123456789abcdef0123456789abcdef01234567&dn=Show"))
        Assert.False(check.IsMagnetLink("magnet:?dn=Show"))
        ' Surrounding whitespace and a top-level array are both accepted. A bare number and a
        ' broken object are refused.
        Assert.True(check.IsValidJson(" [1, {""a"": 2}] "))
        Assert.False(check.IsValidJson("5"))
        Assert.False(check.IsValidJson("{""a"": }"))
        Assert.True(check.IsStringEmptyorWhitespace("  "))
        Assert.False(check.IsStringEmptyorWhitespace("x"))
        ' The boundary sits at 40 characters: 40 pass and 41 fail.
        Assert.True(Aio_Validation.IsAccessTokenValid(New String("a"c, 40)))
        Assert.False(Aio_Validation.IsAccessTokenValid(New String("a"c, 41)))
    End Sub
End Class

Public Class RegistryTests
    <Fact>
    Public Sub AccountStateReadsBackWithThePasswordProtected()
        Dim state As New Aio_SaveToRegistry()
        state.username = "ann"
        ' The fractional value checks that Expiry keeps its decimals through storage.
        state.Expiry = 3600.5
        state.MySeedr_Acnt_Remember = True
        state.MySeedr_Password = "ann-pass-1"
        state.MySeedr_ComboboxAccountInfo = False
        state.AccessToken = "ann-token-1"
        ' A fresh instance can only return the values if each setter wrote them to the registry.
        Dim again As New Aio_SaveToRegistry()
        Assert.Equal("ann", again.username)
        Assert.Equal(3600.5, again.Expiry)
        Assert.True(again.MySeedr_Acnt_Remember)
        Assert.Equal("ann-pass-1", again.MySeedr_Password)
        Assert.Equal("ann-token-1", again.AccessToken)
        ' The path is the one the program names: SOFTWARE\company\assembly\Seedr of the running program.
        Dim program As New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetEntryAssembly())
        Dim seedrPath As String = $"SOFTWARE\{program.CompanyName}\{program.AssemblyName}\Seedr"
        ' Reads the raw stored values from HKLM, bypassing Aio_SaveToRegistry. The password and
        ' the token must be stored in a form different from what was set.
        Dim stored = New Aio_Registry().GetFromRegistry(seedrPath, "MySeedr_Password", RegistryHive.LocalMachine)
        Assert.True(stored.ContainsKey(True))
        Assert.DoesNotContain("ann-pass-1", stored(True))
        Assert.DoesNotContain("ann-token-1", New Aio_Registry().GetFromRegistry(seedrPath, "AccessToken", RegistryHive.LocalMachine)(True))
    End Sub

    <Fact>
    Public Sub SettingsReadBackAndAMissingOneIsFalse()
        Dim settings As New SaveSettings()
        settings.GetSet_RouterIP = (True, "router.home")
        ' GetSet_Config reads the same entry by its bare name, "RouterIP".
        Assert.Equal((True, "router.home"), New SaveSettings().GetSet_RouterIP)
        Assert.Equal((True, "router.home"), New SaveSettings().GetSet_Config("RouterIP"))
        settings.GetSet_PingDomainOrIP = (True, "")
        ' Saving an empty string reads back as a failure tuple, not as an empty success.
        Assert.Equal((False, "Value Is Null Or Empty"), New SaveSettings().GetSet_PingDomainOrIP)
        ' A name built from a new GUID can never have been written, so the lookup must report
        ' False.
        Assert.False(New SaveSettings().GetSet_Config("Never_Saved_" & Guid.NewGuid().ToString("N")).Item1)
    End Sub

    <Fact>
    Public Sub IdmStatusBothWays()
        ' Puts an empty file under the expected executable name in a unique temp folder. Only the
        ' file's existence and the registry path matter.
        Dim idmExe As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "IDMan.exe")
        Directory.CreateDirectory(Path.GetDirectoryName(idmExe))
        File.WriteAllText(idmExe, "")
        ' Aio_CmnString reads this per-user value when it is constructed.
        Registry.SetValue("HKEY_CURRENT_USER\Software\DownloadManager", "ExePath", idmExe)
        Try
            Dim installed As New Aio_CmnString()
            ' idmpath is the folder that holds ExePath, not the file itself.
            Assert.Equal(Path.GetDirectoryName(idmExe), installed.idmpath)
            Assert.Equal($"IDM is installed in {Path.GetDirectoryName(idmExe)}", installed(New Aio_CmnFunc().Is_IDM_Installed()))
            ' The registry value stays while the file is deleted, which shows the status checks
            ' the disk and not just the registry.
            File.Delete(idmExe)
            Assert.Equal($"IDM is not installed in {Path.GetDirectoryName(idmExe)}", New Aio_CmnString().idmStatus(New Aio_CmnFunc().Is_IDM_Installed()))
            Assert.Equal("", New Aio_CmnString().idmpath)
        Finally
            ' Runs even when an assertion fails. Passing False to DeleteValue avoids an exception
            ' if the value is already gone.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\DownloadManager", True)
                key.DeleteValue("ExePath", False)
            End Using
        End Try
    End Sub
End Class
