' Obtains a Seedr access token, either from an email and password or through the device-code flow,
' and then stores the account details in aiosave. AccessToken_From_Usercode drives the device
' path: Register_User_Device fetches a device code and a user code, opens the verification page,
' copies the user code and waits on a dialog. The device code it returns is then authorized, and
' Get_AccountInfo saves the account details with the token. Failures come back as tuples with
' Success set to False and a message, not as exceptions.
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Aio_PrivateFile

Public Class SeedrImplement
    Sub New()

    End Sub
    ''' <summary>
    ''' Get_AccountInfo writes the account details and the token here; cmnfunc handles the clipboard
    ''' and formats the space figures.
    ''' </summary>
    Private aiosave As New Aio_SaveToRegistry
    Private cmnfunc As New Aio_CmnFunc
    Private Shared runningTasks As New List(Of Task)
    ''' <summary>
    ''' The token is only returned; unlike the device path, this method does not call
    ''' Get_AccountInfo, so nothing is written to aiosave.
    ''' </summary>
    Public Async Function AccessToken_From_EmailPass(username As String, password As String) As Task(Of (Success As Boolean, Message As String, accToken As String))
        Try

            ' Aio_Validation returns a tuple whose Item1 is the verdict, so a False Item1 rejects
            ' the username before any network call.
            If Not Aio_Validation.IsEmail(username).Item1 Then
                Return (False, "Invalid email address.", Nothing)
            End If

            If Aio_Validation.IsNullOrBlank(password).Item1 Then
                Return (False, "Invalid password.", Nothing)
            End If

            ' Create the login with username and password and authorize it
            Dim EmailPassLogin As New Login(username, password)

            ' No device code is passed here, because this Login was built with the username and
            ' password instead.
            Await EmailPassLogin.AuthorizeAsync(Nothing)
            If EmailPassLogin.Token IsNot Nothing Then
                ' AuthorizeAsync answers for a wrong password too; only a token on the Login
                ' instance means success.
                Dim accesstoken = EmailPassLogin.Token
                Return (True, "AccessToken_From_EmailPass: Login successful, access token obtained.", accesstoken)
            Else
                Return (False, "Access token is missing.", Nothing)
            End If
        Catch ex As Exception
            ' Any exception, from the network or from Login, ends up in Message, so callers must
            ' check Success rather than catch.
            Return (False, "An error occurred: " & ex.Message, Nothing)
        End Try

    End Function

    ''' <summary>
    ''' A Login with no credentials asks the service for a device code. The JSON reply must hold
    ''' device_code and user_code, and it also needs verification_url.
    ''' </summary>
    Public Async Function Register_User_Device() As Task(Of (Success As Boolean, Message As String, UsertoClipboard As String, DeviceCodeToAuthorize As String))
        Try
            ' Create a login and get the device code asynchronously
            Dim SeedrApiMakeDevice As New Login(Nothing, Nothing)
            Dim result As String = Await SeedrApiMakeDevice.GetDeviceCodeAsync()

            ' Ensure the result is not null
            If result IsNot Nothing Then
                ' Parse the JSON response to a JObject
                Dim readResponse As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(result)

                ' Check if the expected keys are present in the parsed object
                If Not readResponse.ContainsKey("device_code") OrElse Not readResponse.ContainsKey("user_code") Then
                    ' If verification_url is absent, the indexer below yields Nothing and its
                    ' ToString throws, which lands in the generic catch at the end.
                    Return (False, "Invalid response: Missing device_code or user_code.", Nothing, Nothing)
                End If

                ' Retrieve device code and user code from the parsed object
                Dim DeviceCode As String = readResponse("device_code").ToString()
                Dim usercode As String = readResponse("user_code").ToString()

                ' Open the verification URL in the browser. Mono's shell execute does not hand a URL
                ' on to xdg-open, so on Unix xdg-open is started by name.
                If Environment.OSVersion.Platform = PlatformID.Unix Then Process.Start("xdg-open", readResponse("verification_url").ToString()) Else Process.Start(readResponse("verification_url").ToString())

                ' Copy the user code to the clipboard and show instructions
                cmnfunc._CopyToClipBoard(usercode, False, False)

                ' deviceNotice is the text shown in the dialog, while usermsgBox is handed back to
                ' the caller; the two differ only in wording.
                Dim deviceNotice As String

                Dim usermsgBox As String = "UserCode is copied to clipboard" &
                                vbCrLf & "Paste this UserCode in the next browser page:" &
                                vbCrLf & vbCrLf &
                                "----------------------------------------------" & vbCrLf &
                                "Add Media Device Code: " & usercode & vbCrLf &
                                "----------------------------------------------" & vbCrLf & vbCrLf &
                                "Did you paste the code and authorize with your account password? If yes, press YES, or complete the job and press YES to get Authorization Code."

                deviceNotice = "UserCode is copied to clipboard" &
                vbCrLf & "Paste This UserCode in Next Browser Page:" &
                vbCrLf & vbCrLf &
                "----------------------------------------------" & vbCrLf &
                "Add Media Device Code: " & usercode & vbCrLf &
                "----------------------------------------------" & vbCrLf & vbCrLf &
                "Did you paste the Code and Authorized with your account password? If Yes then Press YES or do the Job And Press Yes to get Authorization Code"

                ' The button pressed is never read. The modal dialog only pauses the flow until
                ' the user closes it, and success is returned after Yes or No alike.
                MessageBox.Show(deviceNotice,
                    "UserCode:",
                    MessageBoxButtons.YesNo,
                    MessageBoxIcon.Information)


                ' The third item carries the instruction text, not the bare user code. The fourth
                ' carries the device code that AuthorizeAsync needs.
                Return (True, "Successfully Grabbed Device Code and Usercode. ", usermsgBox, DeviceCode)
            Else
                Return (False, "Failed to retrieve device code: " & vbCrLf & result, Nothing, Nothing)
            End If

        Catch ex As Exception
            ' The exception message is dropped here, so the caller sees only this fixed text.
            Return (False, "An error occurred while registering the device.", Nothing, Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Register_User_Device runs first, so the browser and dialog show a new user code, and the
    ''' device code registered with it is used to authorize, not the deviceCode argument.
    ''' </summary>
    Public Async Function AccessToken_From_Usercode(deviceCode As String) As Task(Of (Success As Boolean, Message As String, accToken As String))
        Try
            Dim result = Await Register_User_Device()
            ' Check if the call was successful
            If result.Success Then

                Dim CallAuth As New Login(Nothing, Nothing)

                ' The raw reply is kept so expires_in can be read from it once a token has
                ' arrived.
                Dim response = Await CallAuth.AuthorizeAsync(result.DeviceCodeToAuthorize)
                If CallAuth.Token IsNot Nothing Then
                    Dim accesstoken = CallAuth.Token
                    ' Parse the JSON response
                    Dim jsonResponse = Newtonsoft.Json.Linq.JObject.Parse(response)
                    ' Calculate expiration time
                    Dim expiresIn = CDbl(jsonResponse("expires_in"))
                    Dim expirationTime = DateTime.Now.AddSeconds(expiresIn)
                    ' The tuple from Get_AccountInfo is ignored, so a token is returned as valid
                    ' even if fetching or saving the account details failed.
                    Await Get_AccountInfo(accesstoken)
                    Return (True, "A Valid AccessToken Is Grabbed.", accesstoken)
                Else
                    Return (False, "Failed to authorize with device code: " & response, Nothing)
                End If
            Else
                Return (False, "Failed to get device code: " & result.Message, Nothing)
            End If
        Catch ex As Exception
            Return (False, "An error occurred: " & ex.Message, Nothing)
        End Try

    End Function


    ''' <summary>
    ''' Uses the token to call GetSettingsAsync and expects an "account" object in the JSON. A
    ''' missing "account" key raises KeyNotFoundException, which the catch turns into a failure
    ''' message.
    ''' </summary>
    Public Async Function Get_AccountInfo(accesstoken As String) As Task(Of (Success As Boolean, message As String))
        Try
            If String.IsNullOrWhiteSpace(accesstoken) Then
                Return (False, "Access token is required.")
            End If

            Dim SeedrGrabAccData As New Seedr(accesstoken, Nothing)
            Dim GrabsettingsData = Await SeedrGrabAccData.GetSettingsAsync()

            If GrabsettingsData.Status Then
                ' Newtonsoft deserializes nested JSON objects inside a Dictionary(Of String,
                ' Object) as JObject, which is why "account" is cast and converted again on the
                ' next line.
                Dim settings = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(GrabsettingsData.Output)

                Dim account = CType(settings("account"), Newtonsoft.Json.Linq.JObject).ToObject(Of Dictionary(Of String, Object))()

                ' Each field is optional and is written only when present, so a value saved
                ' earlier stays in place when the reply omits it. Sizes are stored in the form
                ' cmnfunc._ProperSize returns, not as the raw number.
                If account.ContainsKey("username") Then aiosave.username = account("username").ToString()
                If account.ContainsKey("package_name") Then aiosave.PackageName = account("package_name").ToString()
                If account.ContainsKey("space_max") Then aiosave.SpaceMax = cmnfunc._ProperSize(Convert.ToInt64(account("space_max")))
                If account.ContainsKey("space_used") Then aiosave.SpaceUsed = cmnfunc._ProperSize(Convert.ToInt64(account("space_used")))

                ' The token is saved only after the settings call succeeds; on any failure this
                ' method leaves the stored token as it was.
                aiosave.AccessToken = accesstoken

                Return (True, "Successfully grabbed and saved account info.")
            Else
                ' A False Status takes this branch, and the client's ErrorMsg is appended on a new
                ' line.
                Return (False, $"Account information not found in response. {vbCrLf}{GrabsettingsData.ErrorMsg}")
            End If

        Catch ex As Exception
            Return (False, $"Exception occurred in Getting Account Details: {vbCrLf}{ex.Message}")
        End Try
    End Function

End Class
