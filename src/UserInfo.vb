' Plain holder for the values Aio_Alliance_Usages.UserInfo returns by reference: profile text,
' invoice links and graph image.
Imports System.Drawing

Public Class UserInfo
    Public Property User_Name As String
    Public Property User_Address As String
    Public Property User_ID As String
    Public Property User_package As String
    Public Property User_expiry As String
    Public Property User_servicestatus As String
    Public Property User_Invoice_Link As List(Of String)
    Public Property bmp As Image
End Class
