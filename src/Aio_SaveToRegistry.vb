' Keeps the program's settings as named values under one registry key in HKEY_LOCAL_MACHINE,
' exposed as properties of Aio_SaveToRegistry. Every getter and setter creates its own
' Aio_Registry helper and passes it the key path, a value name and the hive, so nothing is cached
' and each access goes to the registry. The access token and password pass through DPAPI
' encryption on write and decryption on read. The other values are stored as given. Missing values
' and read errors come back as Nothing, and most setters swallow write errors.
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text

Public Class Aio_SaveToRegistry
    ''' <summary>
    ''' The key path is built from assembly metadata. With a company name it is
    ''' "SOFTWARE\Company\App\Seedr". With a blank company name it is "SOFTWARE\App\Seedr". Changing
    ''' either name moves where settings are read and written.
    ''' </summary>
    Private ReadOnly _AppPath As String = If(String.IsNullOrEmpty(My.Application.Info.CompanyName), "SOFTWARE\" & My.Application.Info.AssemblyName & "\Seedr", "SOFTWARE\" & My.Application.Info.CompanyName & "\" & My.Application.Info.AssemblyName & "\Seedr")

    ''' <summary>
    ''' Null or empty input is returned unencrypted, so an empty value stays empty. Other text is
    ''' encrypted from its UTF-8 bytes with the current Windows user's DPAPI key and no extra
    ''' entropy, then Base64-encoded so it can be stored as a string.
    ''' </summary>
    Private Shared Function ProtectValue(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Dim data As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Nothing, DataProtectionScope.CurrentUser)
        Return Convert.ToBase64String(data)
    End Function

    ''' <summary>
    ''' Reverses ProtectValue. Text that isn't Base64, or that this user's key can't decrypt, is
    ''' returned unchanged. That covers values written without encryption and values encrypted under
    ''' another Windows account.
    ''' </summary>
    Private Shared Function UnprotectValue(value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Try
            Return Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(value), Nothing, DataProtectionScope.CurrentUser))
        Catch ex As FormatException
            Return value
        Catch ex As CryptographicException
            Return value
        End Try
    End Function
    ''' <summary>
    ''' The getters below all follow this pattern: the helper's dictionary is treated as holding the
    ''' stored value under the key True. Without that key, or on any exception, the getter returns
    ''' Nothing.
    ''' </summary>
    Public Property DeviceCode As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "DeviceCode", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                ' Any exception from the write is dropped, so the caller can't tell a failed save.
                ' A later read returns the old value, or Nothing.
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "DeviceCode", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property UserCode As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "UserCode", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "UserCode", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property SeedrVrfyUrl As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "SeedrVrfyUrl", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "SeedrVrfyUrl", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Stored encrypted through ProtectValue and read back through UnprotectValue, so its raw
    ''' registry text is Base64 ciphertext.
    ''' </summary>
    Public Property AccessToken As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "AccessToken", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    ' If another Windows user encrypted the stored value, decryption fails and the
                    ' Base64 text itself is returned instead of the token.
                    Return UnprotectValue(Reg_Dict(True))
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                ' Encryption happens before the helper call. An empty or null token is passed on
                ' unencrypted.
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "AccessToken", ProtectValue(value), RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The registry holds text, which is converted to Double implicitly. Nothing converts to 0, so
    ''' a missing value reads as 0.
    ''' </summary>
    Public Property Expiry As Double
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "Expiry", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    ' A string such as "3600" becomes 3600.0 using the current culture's number
                    ' format. A non-numeric string throws an InvalidCastException, which is caught
                    ' below, so the getter returns 0.
                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Double)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "Expiry", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The registry value name is the lowercase "username". The property can be renamed, but the
    ''' value name must stay the same or saved data is no longer found.
    ''' </summary>
    Public Property username As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "username", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "username", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' The registry value name "package_name" differs from the property name. The same holds for
    ''' SpaceMax and SpaceUsed below, and existing settings depend on these names staying as they
    ''' are.
    ''' </summary>
    Public Property PackageName As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "package_name", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "package_name", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Kept as a string both ways, with no numeric conversion, so callers must parse it themselves.
    ''' </summary>
    Public Property SpaceMax As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "space_max", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "space_max", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property SpaceUsed As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "space_used", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "space_used", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Stored in plain text, unlike MySeedr_Password.
    ''' </summary>
    Public Property MySeedr_Username As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "MySeedr_Username", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "MySeedr_Username", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' This and AccessToken are the only values saved encrypted. The setter encrypts and the
    ''' getter decrypts, so write it only through this property.
    ''' </summary>
    Public Property MySeedr_Password As String
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "MySeedr_Password", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return UnprotectValue(Reg_Dict(True))
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "MySeedr_Password", ProtectValue(value), RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Stored text such as "True" or "False" is converted to Boolean implicitly. Nothing becomes
    ''' False, so a missing value or a failed conversion reads as False.
    ''' </summary>
    Public Property MySeedr_Acnt_Remember As Boolean
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "MySeedr_Acnt_Remember", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Boolean)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "MySeedr_Acnt_Remember", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes the value named "Save_TopMost_Settings", not one matching the property
    ''' name.
    ''' </summary>
    Public Property MySeedr_TopMost_Settings As Boolean
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "Save_TopMost_Settings", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Boolean)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "Save_TopMost_Settings", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property
    Public Property MySeedr_ComboboxAccountInfo As Boolean
        Get
            Try
                Dim get_Reg_Keys As New Aio_Registry
                Dim Reg_Dict As Dictionary(Of Boolean, String) = get_Reg_Keys.GetFromRegistry(_AppPath, "MySeedr_ComboboxAccountInfo", RegistryHive.LocalMachine)
                If Reg_Dict.ContainsKey(True) Then

                    Return Reg_Dict(True)
                Else
                    Return Nothing
                End If

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As Boolean)
            Try
                Dim SaveToReg As New Aio_Registry : SaveToReg.SaveToRegistry(_AppPath, "MySeedr_ComboboxAccountInfo", value, RegistryHive.LocalMachine)

            Catch ex As Exception
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other getters, this one falls back to what the helper returns under the key False
    ''' when there is no True entry.
    ''' </summary>
    Public Property Save_Seedr_Account_Info As String
        Get
            Try

                ' The registry is read up to three times, once for the check and once for the
                ' chosen entry. If neither key is present, the dictionary lookup throws
                ' KeyNotFoundException, which the Catch turns into Nothing.
                Return If(New Aio_Registry().GetFromRegistry(_AppPath, "Save_Seedr_Account_Info", RegistryHive.LocalMachine).ContainsKey(True), New Aio_Registry().GetFromRegistry(_AppPath, "Save_Seedr_Account_Info", RegistryHive.LocalMachine)(True), New Aio_Registry().GetFromRegistry(_AppPath, "Save_Seedr_Account_Info", RegistryHive.LocalMachine)(False))

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(value As String)
            ' There is no Try here, so any exception from the registry helper reaches the caller,
            ' unlike the other setters.
            Call New Aio_Registry().SaveToRegistry(_AppPath, "Save_Seedr_Account_Info", value, RegistryHive.LocalMachine)
        End Set
    End Property
End Class
