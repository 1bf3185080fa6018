' Wraps one SimpleWifi Wifi instance, created in the constructor and shared by every method,
' behind async calls that run the blocking library work on the thread pool. The scan-based methods
' sort access points strongest signal first, and ConnectAsync relies on that ordering through
' ListAsync. ConnectAsync picks a network by name, collects credentials through InputBox and
' PasswordPromptAsync when needed, then awaits the library's callback-based connect. Failures are
' turned into False, empty results or fixed message strings rather than thrown.
Imports SimpleWifi

Public Class Aio_MyWiFi
    Public wifi As Wifi

    Public Sub New()
        wifi = New Wifi()
    End Sub

    Public Function OnConnectedComplete(success As Boolean) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The result is the connection status read after the disconnect, so True means the adapter
    ''' still reports Connected.
    ''' </summary>
    Public Async Function DisconnectAsync() As Task(Of Boolean)
        Try
            Await Task.Run(Sub() wifi.Disconnect())
            Return Await StatusAsync()
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Async Function StatusAsync() As Task(Of Boolean)
        Try
            Return Await Task.Run(Function() wifi.ConnectionStatus = WifiStatus.Connected)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Async Function Connected_WiFi_NameAsync() As Task(Of String)
        Try
            ' A failed scan yields an empty list here, so the caller sees "No WiFi Is Connected"
            ' instead of "Error occurred".
            Dim accessPoints As List(Of AccessPoint) = Await Task.Run(Function()
                                                                          Try
                                                                              Return wifi.GetAccessPoints().OrderByDescending(Function(ap) ap.SignalStrength).ToList()
                                                                          Catch ex As Exception
                                                                              Return New List(Of AccessPoint)()
                                                                          End Try
                                                                      End Function)
            ' Returns the first connected point in signal order, which is the strongest one if
            ' several report IsConnected.
            For Each point As AccessPoint In accessPoints
                If point.IsConnected Then
                    Return point.Name
                End If
            Next
            Return "No WiFi Is Connected"
        Catch ex As Exception
            Return "Error occurred"
        End Try
    End Function

    Public Async Function Available_WiFi_NameAsync() As Task(Of List(Of String))
        Dim names As New List(Of String)()
        Try
            Dim accessPoints As List(Of AccessPoint) = Await Task.Run(Function() wifi.GetAccessPoints().OrderByDescending(Function(ap) ap.SignalStrength).ToList())
            For Each point As AccessPoint In accessPoints
                names.Add(point.Name)
            Next
        Catch ex As Exception
            ' The scan fails before any name is added, so on error the list holds only this one
            ' entry.
            names.Add("Error occurred")
        End Try
        Return names
    End Function

    Public Async Function ListAsync() As Task(Of IEnumerable(Of AccessPoint))
        Try
            Dim accessPoints As List(Of AccessPoint) = Await Task.Run(Function() wifi.GetAccessPoints().OrderByDescending(Function(ap) ap.SignalStrength).ToList())
            Return accessPoints
        Catch ex As Exception
            Return Enumerable.Empty(Of AccessPoint)()
        End Try
    End Function

    ''' <summary>
    ''' Returns False for an empty name, an unknown name, a cancelled password prompt or any
    ''' exception; otherwise returns the success flag from the library's connect callback.
    ''' </summary>
    Public Async Function ConnectAsync(ByVal wifiName As String) As Task(Of Boolean)
        If String.IsNullOrEmpty(wifiName) Then
            Return False
        End If
        Try
            Dim tcs As TaskCompletionSource(Of Boolean)
            Dim accessPoints As IEnumerable(Of AccessPoint) = Await ListAsync()
            Dim selectedIndex As Integer = -1
            Dim index As Integer = 0
            ' Finds the first exact name match in signal order; for example, with ListAsync
            ' returning Home then Cafe, asking for Cafe gives index 1.
            For Each point As AccessPoint In accessPoints
                If wifiName = point.Name Then
                    selectedIndex = index
                    Exit For
                End If
                index += 1
            Next
            If selectedIndex = -1 OrElse selectedIndex >= accessPoints.Count() Then
                Return False
            End If
            Dim selectedAP As AccessPoint = accessPoints.ElementAt(selectedIndex)
            Dim authRequest As New AuthRequest(selectedAP)
            ' Credentials are gathered only when a password is needed and no stored profile
            ' exists; with a profile, overwrite becomes False and the saved profile is used as is.
            Dim overwrite As Boolean = True
            If authRequest.IsPasswordRequired Then
                If selectedAP.HasProfile Then
                    overwrite = False
                End If
                If overwrite Then
                    If authRequest.IsUsernameRequired Then
                        authRequest.Username = InputBox("Please enter a username: ")
                    End If
                    authRequest.Password = Await PasswordPromptAsync(selectedAP)
                    ' An empty password means the prompt was cancelled, so the connect is
                    ' abandoned.
                    If String.IsNullOrEmpty(authRequest.Password) Then
                        Return False
                    End If
                    If authRequest.IsDomainSupported Then
                        authRequest.Domain = InputBox("Please enter a domain: ")
                    End If
                End If
            End If
            ' The TaskCompletionSource turns the library's callback into an awaitable, finishing
            ' with the success value the callback receives.
            tcs = New TaskCompletionSource(Of Boolean)()
            selectedAP.ConnectAsync(authRequest, overwrite, Sub(success) tcs.SetResult(success))
            Return Await tcs.Task
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Async Function PasswordPromptAsync(selectedAP As AccessPoint) As Task(Of String)
        Dim password As String = String.Empty
        Dim validPassword As Boolean = False
        ' Keeps asking until IsValidPassword accepts the text for this network, showing a message
        ' after each rejected attempt.
        Do While Not validPassword
            password = Await Task.Run(Function() InputBox("Please enter the wifi password: "))
            If String.IsNullOrEmpty(password) Then
                ' Cancel or empty input ends the loop with String.Empty, which ConnectAsync treats
                ' as abort.
                Return String.Empty
            End If
            validPassword = selectedAP.IsValidPassword(password)
            If Not validPassword Then
                MessageBox.Show(vbCrLf & "Password is not valid for this network type.")
            End If
        Loop
        Return password
    End Function

End Class
