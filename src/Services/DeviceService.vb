Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace Services
    Public NotInheritable Class DeviceService
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The lowercase hex SHA-256 of Windows' MachineGuid, or of the machine name where there
        ''' is none (as under Mono), so it stays the same on every call and every start.
        ''' </summary>
        Public Shared Function GetDeviceId() As String
            Dim machineGuid = TryCast(Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", Nothing), String)
            Dim source = If(String.IsNullOrWhiteSpace(machineGuid), Environment.MachineName, machineGuid)
            Using sha As SHA256 = SHA256.Create()
                Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(source))).Replace("-", "").ToLowerInvariant()
            End Using
        End Function
    End Class
End Namespace
