Namespace Models
    ''' <summary>
    ''' Posted to login.php as JSON with snake-case keys, so DeviceId travels as device_id and
    ''' Detections as detections.
    ''' </summary>
    Public NotInheritable Class LoginRequest
        Public Property Login As String
        Public Property Password As String
        Public Property DeviceId As String
        Public Property MachineName As String
        Public Property ClientType As String
        Public Property ClientVersion As String
        Public Property Detections As List(Of String)
    End Class
End Namespace
