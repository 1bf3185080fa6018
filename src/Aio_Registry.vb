Imports Microsoft.Win32

''' <summary>
''' Reads and writes one registry value. Each call returns a one-entry dictionary: True with the
''' value (or a success text), or False with the reason. Keys are closed before returning.
''' </summary>
Public Class Aio_Registry
    Public Function GetFromRegistry(regPath As String, valueName As String, hive As RegistryHive) As Dictionary(Of Boolean, String)
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default), key As RegistryKey = baseKey.OpenSubKey(regPath)
                Dim value As Object = key?.GetValue(valueName)
                If value Is Nothing Then
                    Return New Dictionary(Of Boolean, String) From {{False, $"No value {valueName} under {regPath}"}}
                End If
                Return New Dictionary(Of Boolean, String) From {{True, value.ToString()}}
            End Using
        Catch ex As Exception
            Return New Dictionary(Of Boolean, String) From {{False, ex.Message}}
        End Try
    End Function

    ''' <summary>
    ''' The value, a String, Double or Boolean, is stored as text.
    ''' </summary>
    Public Function SaveToRegistry(regPath As String, valueName As String, value As Object, hive As RegistryHive) As Dictionary(Of Boolean, String)
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(hive, RegistryView.Default), key As RegistryKey = baseKey.CreateSubKey(regPath)
                key.SetValue(valueName, If(value, String.Empty).ToString(), RegistryValueKind.String)
            End Using
            Return New Dictionary(Of Boolean, String) From {{True, $"{valueName} is saved"}}
        Catch ex As Exception
            Return New Dictionary(Of Boolean, String) From {{False, ex.Message}}
        End Try
    End Function
End Class
