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
    ''' <summary>
    ''' The Seedr address that Login and Seedr call: the one saved in SaveSettings, or
    ''' https://www.seedr.cc when none is saved.
    ''' </summary>
    Public Function SeedrUrl() As String
        Dim saved = New SaveSettings().GetSet_SeedrUrl
        Return If(saved.Item1 AndAlso Not String.IsNullOrWhiteSpace(saved.Item2), saved.Item2.TrimEnd("/"c), "https://www.seedr.cc")
    End Function
End Module
