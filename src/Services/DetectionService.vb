Imports GalviTo.Models

Namespace Services
    Public NotInheritable Class DetectionService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The names from the config's blocked list that are running on this computer, compared
        ''' case-insensitively. Empty when none is running or the list is missing.
        ''' </summary>
        Public Shared Function Detect(config As ClientConfig) As List(Of String)
            Dim detected As New List(Of String)
            If config?.BlockedProcesses Is Nothing Then Return detected

            Dim running As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each process In Diagnostics.Process.GetProcesses()
                Using process
                    Try
                        running.Add(process.ProcessName)
                    Catch ex As InvalidOperationException
                        ' The process ended after it was listed.
                    End Try
                End Using
            Next

            For Each name In config.BlockedProcesses
                If Not String.IsNullOrWhiteSpace(name) AndAlso running.Contains(name) Then detected.Add(name)
            Next
            Return detected
        End Function
    End Class
End Namespace
