Imports GalviTo.Models

Namespace Services
    Public NotInheritable Class ConfigService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' GETs config.php, since no body is passed, and parses the JSON into a ClientConfig.
        ''' </summary>
        Public Shared Function LoadAsync() As Task(Of ClientConfig)
            Return ServiceClient.SendAsync(Of ClientConfig)("config.php")
        End Function
    End Class
End Namespace
