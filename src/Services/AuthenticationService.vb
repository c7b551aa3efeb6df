Imports GalviTo.Models

Namespace Services
    Public NotInheritable Class AuthenticationService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' POSTs the request as snake-case JSON to login.php; failed requests and non-success
        ''' statuses surface as ServiceClient's exceptions.
        ''' </summary>
        Public Shared Function LoginAsync(request As LoginRequest) As Task(Of LoginResponse)
            Return ServiceClient.SendAsync(Of LoginResponse)("login.php", request)
        End Function
    End Class
End Namespace
