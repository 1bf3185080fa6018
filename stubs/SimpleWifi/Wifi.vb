' Stand-in for the SimpleWifi package, which is not served here: a plain replacement for the
' Wi-Fi adapter, holding only what Aio_MyWiFi calls. The networks come from the text file named by
' the SIMPLEWIFI_NETWORKS environment variable, one network a line:
'   name,signal strength,password (or none for an open network),yes or no for a saved profile
' Without that file GetAccessPoints throws, as it would with no adapter. The connection lives in
' this process only.
Imports System.IO
Imports System.Linq

Namespace SimpleWifi
    Public Enum WifiStatus
        Disconnected
        Connected
    End Enum

    Public Class Wifi
        Friend Shared ConnectedName As String

        Public ReadOnly Property ConnectionStatus As WifiStatus
            Get
                Return If(ConnectedName Is Nothing, WifiStatus.Disconnected, WifiStatus.Connected)
            End Get
        End Property

        Public Function GetAccessPoints() As List(Of AccessPoint)
            Dim listPath As String = Environment.GetEnvironmentVariable("SIMPLEWIFI_NETWORKS")
            If String.IsNullOrEmpty(listPath) OrElse Not File.Exists(listPath) Then
                Throw New InvalidOperationException("No Wi-Fi adapter was found.")
            End If
            Return File.ReadAllLines(listPath).Where(Function(line) line.Contains(",")).Select(
                Function(line)
                    Dim parts As String() = line.Split(","c).Select(Function(part) part.Trim()).ToArray()
                    Return New AccessPoint(parts(0), CInt(parts(1)), If(parts(2) = "none", Nothing, parts(2)), parts(3) = "yes")
                End Function).ToList()
        End Function

        Public Sub Disconnect()
            ConnectedName = Nothing
        End Sub
    End Class

    Public Class AccessPoint
        Private ReadOnly _password As String

        Friend Sub New(name As String, signalStrength As Integer, password As String, hasProfile As Boolean)
            Me.Name = name
            Me.SignalStrength = signalStrength
            _password = password
            Me.HasProfile = hasProfile
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property SignalStrength As Integer
        Public ReadOnly Property HasProfile As Boolean

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return Name = Wifi.ConnectedName
            End Get
        End Property

        Friend ReadOnly Property IsSecure As Boolean
            Get
                Return _password IsNot Nothing
            End Get
        End Property

        ''' <summary>A WPA key has 8 to 63 characters; an open network takes any.</summary>
        Public Function IsValidPassword(password As String) As Boolean
            Return Not IsSecure OrElse (password.Length >= 8 AndAlso password.Length <= 63)
        End Function

        ''' <summary>An open network, a saved profile that is kept, or the right password connects.</summary>
        Public Sub ConnectAsync(request As AuthRequest, overwrite As Boolean, onConnectComplete As Action(Of Boolean))
            Threading.Tasks.Task.Run(
                Sub()
                    Dim success As Boolean = Not IsSecure OrElse (HasProfile AndAlso Not overwrite) OrElse request.Password = _password
                    If success Then Wifi.ConnectedName = Name
                    onConnectComplete(success)
                End Sub)
        End Sub
    End Class

    Public Class AuthRequest
        Private ReadOnly _accessPoint As AccessPoint

        Public Sub New(accessPoint As AccessPoint)
            _accessPoint = accessPoint
        End Sub

        Public ReadOnly Property IsPasswordRequired As Boolean
            Get
                Return _accessPoint.IsSecure
            End Get
        End Property
        Public ReadOnly Property IsUsernameRequired As Boolean = False
        Public ReadOnly Property IsDomainSupported As Boolean = False
        Public Property Username As String
        Public Property Password As String
        Public Property Domain As String
    End Class
End Namespace
