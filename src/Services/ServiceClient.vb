Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

Namespace Services
    ''' <summary>
    ''' The one place that reads the service address, and the JSON exchange that ConfigService and
    ''' AuthenticationService share. GALVITO_SERVICE_URL, where set, replaces the product's address.
    ''' </summary>
    Friend NotInheritable Class ServiceClient
        Private Const DefaultServiceUrl As String = "https://redline-garage.example/api/"
        Private Shared ReadOnly JsonSettings As New JsonSerializerSettings With {
            .ContractResolver = New DefaultContractResolver With {.NamingStrategy = New SnakeCaseNamingStrategy()}
        }

        Private Sub New()
        End Sub

        Private Shared Function Address(page As String) As String
            Dim serviceUrl = Environment.GetEnvironmentVariable("GALVITO_SERVICE_URL")
            If String.IsNullOrWhiteSpace(serviceUrl) Then serviceUrl = DefaultServiceUrl
            Return serviceUrl.TrimEnd("/"c) & "/" & page
        End Function

        ''' <summary>
        ''' GETs the page, or POSTs body as JSON when one is given. A failed request or a
        ''' non-success status throws HttpRequestException; a timeout throws TaskCanceledException.
        ''' </summary>
        Public Shared Async Function SendAsync(Of T)(page As String, Optional body As Object = Nothing) As Task(Of T)
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(15)
                Using response = If(body Is Nothing,
                        Await client.GetAsync(Address(page)),
                        Await client.PostAsync(Address(page), New StringContent(JsonConvert.SerializeObject(body, JsonSettings), Encoding.UTF8, "application/json")))
                    response.EnsureSuccessStatusCode()
                    Return JsonConvert.DeserializeObject(Of T)(Await response.Content.ReadAsStringAsync(), JsonSettings)
                End Using
            End Using
        End Function
    End Class
End Namespace
