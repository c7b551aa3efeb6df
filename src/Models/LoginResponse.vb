Namespace Models
    Public NotInheritable Class LoginResponse
        Public Property Ok As Boolean
        ''' <summary>
        ''' The brackets let the keyword Error serve as a name; it maps to the key error.
        ''' </summary>
        Public Property [Error] As String
        Public Property MaxAllowed As Integer
        Public Property AutoLoginUrl As String
    End Class
End Namespace
