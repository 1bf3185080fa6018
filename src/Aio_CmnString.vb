''' <summary>
''' Holds shared user-facing message strings and a detected install path, all set once in the
''' constructor. The default indexed property turns a Boolean-keyed result into a status sentence.
''' The True key is checked before False. A null dictionary, or one with neither key, throws inside
''' its own Try and is caught. That read returns an empty string and leaves _idmStatus unchanged. A
''' successful read overwrites _idmStatus, so any value stored through the setter lasts only until
''' the next good read.
''' </summary>
Public Class Aio_CmnString
    Private _idmpath As String
    Property idmpath() As String
        Get
            Return _idmpath
        End Get
        Set(ByVal value As String)
            _idmpath = value
        End Set
    End Property

    Private _idmStatus As String
    Default Public Property idmStatus(ByVal statusDict As Dictionary(Of Boolean, String)) As String
        Get
            Dim result As String = String.Empty
            Try
                If statusDict IsNot Nothing AndAlso statusDict.ContainsKey(True) Then
                    _idmStatus = $"IDM is installed in {statusDict(True)}"
                ElseIf statusDict IsNot Nothing AndAlso statusDict.ContainsKey(False) Then
                    _idmStatus = $"IDM is not installed in {statusDict(False)}"
                Else
                    Throw New ArgumentException("Invalid dictionary provided.")
                End If

                result = _idmStatus
            Catch ex As Exception
                ' Handle unexpected exceptions
                result = String.Empty
            End Try

            Return result
        End Get
        Set(value As String)
            _idmStatus = value
        End Set
    End Property


    Public Property _NotValidLink As String
    Public Property _NotValidInput As String
    Public Property _NotEmail As String
    Public Property _NoPassword As String
    Public Property _NoJson As String
    Public Property _SeedrRefLink As String
    Public Property _masalaseenTitleClean As String


    Public Sub New()
        ' Is_IDM_Installed is called on two separate Aio_CmnFunc instances, once to test for the
        ' True key and once to read it; without a True entry the path is an empty string.
        idmpath = If(New Aio_CmnFunc().Is_IDM_Installed().ContainsKey(True), New Aio_CmnFunc().Is_IDM_Installed()(True), "")
        _NotValidLink = "This is not a valid Link. Please check it."
        _NotValidInput = "This is not a valid String. Please check it."
        _NotEmail = "This is not a valid email. Please check it."
        _NoPassword = "There have no password charecter found in TextBox. Please type your Password."
        _NoJson = "This is not JSon data. Please check it or contact Developer"
        _SeedrRefLink = "https://rebrand.ly/TorSeedrRef"
        ' The value is a regular-expression alternation in which each | separates a phrase or a
        ' single character; metacharacters such as $ ^ * ( ) + ? . [ ] { } are backslash-escaped
        ' so they match literally.
        _masalaseenTitleClean = "â€|First On Net|Today Exclusive|-|–|~|!|@|#|\$|%|\^|&|\*|\(|\)|_|\+|=|;|:|'|\{|\}|\[|\]|\?|/|>|<|,|\.|`"
    End Sub
End Class
