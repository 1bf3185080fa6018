Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Small shared functions: the IDM install check, the clipboard and readable sizes.
''' </summary>
Public Class Aio_CmnFunc
    ''' <summary>
    ''' IDM records its program under HKCU\Software\DownloadManager, value ExePath. True with the
    ''' folder it is installed in, or False with the folder where it was looked for.
    ''' </summary>
    Public Function Is_IDM_Installed() As Dictionary(Of Boolean, String)
        Dim exePath As String = TryCast(Registry.GetValue("HKEY_CURRENT_USER\Software\DownloadManager", "ExePath", Nothing), String)
        If Not String.IsNullOrEmpty(exePath) AndAlso File.Exists(exePath) Then
            Return New Dictionary(Of Boolean, String) From {{True, Path.GetDirectoryName(exePath)}}
        End If
        Return New Dictionary(Of Boolean, String) From {{False, If(String.IsNullOrEmpty(exePath), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Internet Download Manager"), Path.GetDirectoryName(exePath))}}
    End Function

    ''' <summary>
    ''' Puts text on the clipboard, after what is there when appendText is set, and tells the user
    ''' when notifyUser is set. The clipboard needs an STA thread, so one is used for the call.
    ''' </summary>
    Public Sub _CopyToClipBoard(text As String, appendText As Boolean, notifyUser As Boolean)
        Dim copier As New Thread(Sub() Clipboard.SetText(If(appendText AndAlso Clipboard.ContainsText(), Clipboard.GetText() & text, text)))
        copier.SetApartmentState(ApartmentState.STA)
        copier.Start()
        copier.Join()
        If notifyUser Then MsgBox("Copied to clipboard.")
    End Sub

    ''' <summary>
    ''' A size in bytes as a person reads it, in steps of 1024: 1610612736 gives "1.5 GB".
    ''' </summary>
    Public Function _ProperSize(bytes As Long) As String
        Dim units As String() = {"B", "KB", "MB", "GB", "TB", "PB"}
        Dim size As Double = bytes
        Dim unit As Integer = 0
        While Math.Abs(size) >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        Return $"{Math.Round(size, 2)} {units(unit)}"
    End Function
End Class
