''' <summary>
''' Keeps one shared pair of strings, the name before a rename and the name after it, behind shared
''' properties, so every caller in the process reads and writes the same values.
''' </summary>
Public Class InputDataFormat
    Private Shared Prev_Name As String
    Private Shared After_Rename As String

    Public Shared Property _Prev_Name As String
        Get
            Return Prev_Name
        End Get
        Set(value As String)
            Prev_Name = value
        End Set
    End Property
    Public Shared Property _After_Rename As String
        Get
            Return After_Rename
        End Get
        Set(value As String)
            After_Rename = value
        End Set
    End Property

End Class
