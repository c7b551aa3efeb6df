Namespace Models
    ''' <summary>
    ''' Returned by RememberMeService.Load with the password already unprotected.
    ''' </summary>
    Public NotInheritable Class RememberedLogin
        Public Property Login As String
        Public Property Password As String
    End Class
End Namespace
