Namespace Models
    ''' <summary>
    ''' Filled from config.php's JSON; ServiceClient's snake-case naming maps each property to a key
    ''' such as minimum_version.
    ''' </summary>
    Public NotInheritable Class ClientConfig
        Public Property LatestVersion As String
        Public Property MinimumVersion As String
        Public Property DownloadUrl As String
        Public Property FileSha256 As String
        Public Property MandatoryUpdate As Boolean
        Public Property BlockedProcesses As List(Of String)
    End Class
End Namespace
