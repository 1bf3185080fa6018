Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Aio_PrivateFile



Module GlobalSettings
    ''' <summary>
    ''' Module members are shared, so one cookie container serves the whole process.
    ''' </summary>
    Public Property CookieContainer As New CookieContainer
End Module
