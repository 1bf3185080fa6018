' Records errors as text entries appended to errorlog.txt in the application's base directory.
' LogError asks GetErrorMessage to turn the error value into text, wraps it with the caller's
' source, path and function name, and appends the block to the file. GetErrorMessage picks a
' format from the runtime type of the value, so the order of its branches decides which format a
' type gets. The exception classes at the end carry the extra fields some of those formats print.
' A failed write is swallowed, so logging never throws back into the caller.
Imports System.Runtime.ExceptionServices
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json
Public Class ErrorLogger
    ''' <summary>
    ''' Computed once per process, so every call appends to the same file next to the executable,
    ''' whatever the current working directory is.
    ''' </summary>
    Private Shared ReadOnly LogFilePath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "errorlog.txt")

    ''' <summary>
    ''' The optional context values default to empty strings, so every entry has the same five
    ''' labelled lines even when the caller passes only the error.
    ''' </summary>
    Public Shared Sub LogError(errorInfo As Object, Optional source As String = "", Optional path As String = "", Optional functionName As String = "")
        Dim errorMessage As String = GetErrorMessage(errorInfo)
        ' Each entry ends with a dashed line so entries stay apart in the file. DateTime.Now gives
        ' local time in the current culture's format.
        Dim logEntry As String = $"Timestamp: {DateTime.Now}{Environment.NewLine}" &
                                 $"Source: {source}{Environment.NewLine}" &
                                 $"Path: {path}{Environment.NewLine}" &
                                 $"Function: {functionName}{Environment.NewLine}" &
                                 $"Error: {errorMessage}{Environment.NewLine}" &
                                 $"-------------------------------{Environment.NewLine}"
        ' If the file is locked or can't be written, the exception is dropped and the entry is
        ' lost, so a logging failure can't start a second error in the caller.
        Try
            ' Append the log entry to the log file
            File.AppendAllText(LogFilePath, logEntry)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Branch order matters: a type is formatted by the first branch it matches, and null or
    ''' unlisted non-exception values reach the final fallback.
    ''' </summary>
    Private Shared Function GetErrorMessage(errorInfo As Object) As String
        Dim errorMessage As String = String.Empty

        ' The three excluded types are Exceptions too, so without this exclusion they would get
        ' message plus stack trace here and never reach their own branches below.
        If TypeOf errorInfo Is Exception AndAlso Not (TypeOf errorInfo Is WebException OrElse TypeOf errorInfo Is JavaScriptException OrElse TypeOf errorInfo Is JsonException) Then
            Dim exc As Exception = DirectCast(errorInfo, Exception)
            errorMessage = $"{exc.Message}{Environment.NewLine}Stack Trace: {exc.StackTrace}"
        ElseIf TypeOf errorInfo Is String Then
            errorMessage = DirectCast(errorInfo, String)
        ElseIf TypeOf errorInfo Is WebException Then
            Dim webExc As WebException = DirectCast(errorInfo, WebException)
            ' Status is the WebExceptionStatus name, for example "Timeout" or "ConnectFailure".
            errorMessage = $"{webExc.Message}{Environment.NewLine}Status: {webExc.Status}"
        ElseIf TypeOf errorInfo Is DictionaryEntry Then
            Dim dictEntry As DictionaryEntry = DirectCast(errorInfo, DictionaryEntry)
            errorMessage = $"Key: {dictEntry.Key}, Value: {dictEntry.Value}"
        ElseIf TypeOf errorInfo Is JavaScriptException Then
            Dim jsExc As JavaScriptException = DirectCast(errorInfo, JavaScriptException)
            ' Prints the LineNumber set by whoever threw; it is 0 if it was never set.
            errorMessage = $"{jsExc.Message}{Environment.NewLine}Line Number: {jsExc.LineNumber}"
        ElseIf TypeOf errorInfo Is JsonException Then
            Dim jsonExc As JsonException = DirectCast(errorInfo, JsonException)
            ' Path is the property declared on the JsonException class in this file, and it is
            ' empty when the thrower didn't set it.
            errorMessage = $"{jsonExc.Message}{Environment.NewLine}Path: {jsonExc.Path}"
        ElseIf TypeOf errorInfo Is DataValidationException Then
            errorMessage = DirectCast(errorInfo, DataValidationException).Message
        ElseIf TypeOf errorInfo Is EmailException Then
            errorMessage = DirectCast(errorInfo, EmailException).Message
        ElseIf TypeOf errorInfo Is LinkException Then
            errorMessage = DirectCast(errorInfo, LinkException).Message
        ElseIf TypeOf errorInfo Is InstanceException Then
            errorMessage = DirectCast(errorInfo, InstanceException).Message
        ElseIf TypeOf errorInfo Is ControlException Then
            errorMessage = DirectCast(errorInfo, ControlException).Message
        Else
            ' Fallback for values no branch recognises, such as an Integer 42, which is logged as
            ' "Unknown error type: 42".
            errorMessage = $"Unknown error type: {errorInfo.ToString()}"
        End If

        Return errorMessage
    End Function
End Class

''' <summary>
''' Adds LineNumber, which GetErrorMessage writes into the log entry.
''' </summary>
Public Class JavaScriptException
    Inherits Exception
    Public Property LineNumber As Integer
End Class

''' <summary>
''' Adds Path, which GetErrorMessage writes into the log entry.
''' </summary>
Public Class JsonException
    Inherits Exception
    Public Property Path As String
End Class

''' <summary>
''' These exception types add no members, so they can be thrown and caught by type while carrying
''' only a message. LogError logs them like any other Exception, with message and stack trace.
''' </summary>
Public Class DataValidationException
    Inherits Exception
End Class

Public Class EmailException
    Inherits Exception
End Class

Public Class LinkException
    Inherits Exception
End Class

Public Class InstanceException
    Inherits Exception
End Class

Public Class ControlException
    Inherits Exception
End Class
