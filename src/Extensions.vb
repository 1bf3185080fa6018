' Provides a dictionary lookup that returns a caller-supplied fallback instead of throwing.
Imports MySeedr.Seedr
Imports System
Imports System.Web
Imports System.Security
Imports System.IO.Compression
Imports System.Net.Mail
Imports System.Net.Mime
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Management
Imports Microsoft.Win32
Imports SimpleWifi
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports System.Collections.Generic
Module Extensions
    ''' <summary>
    ''' Returns defaultValue for a null dictionary or a missing key. A null key makes ContainsKey
    ''' throw, and the Catch also turns that into defaultValue. Example: a key that isn't in the
    ''' dictionary, with default 0, returns 0.
    ''' </summary>
    Public Function GetValueOrDefault(Of TKey, TValue)(dict As Dictionary(Of TKey, TValue), key As TKey, defaultValue As TValue) As TValue
        Dim result As TValue = defaultValue
        Try
            If dict Is Nothing Then
                Return defaultValue
            End If

            If dict.ContainsKey(key) Then
                result = dict(key)
            End If
        Catch ex As Exception
            ' Return the default value in case of exception
            result = defaultValue
        End Try
        Return result
    End Function
End Module
