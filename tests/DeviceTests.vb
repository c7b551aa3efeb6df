Imports GalviTo.Models
Imports GalviTo.Services

<Collection("GalviTo")>
Public Class DeviceTests
    <Fact>
    Public Sub DeviceIdIsTheSameSha256EveryTime()
        Dim id = DeviceService.GetDeviceId()
        ' Sixty-four lowercase hex digits are the 32 SHA-256 bytes with BitConverter's dashes
        ' removed.
        Assert.Matches("^[0-9a-f]{64}$", id)
        Assert.Equal(id, DeviceService.GetDeviceId())
    End Sub

    <Fact>
    Public Sub DetectsOnlyBlockedProcessesThatRun()
        Using sleeper = Process.Start("sleep", "30")
            Try
                Dim blocked As New List(Of String) From {"SLEEP", "no-such-process"}
                ' Matching ignores case, and the result keeps the config's spelling; the name that
                ' isn't running is dropped.
                Assert.Equal({"SLEEP"}, DetectionService.Detect(New ClientConfig With {.BlockedProcesses = blocked}))
                ' A config with no blocked list gives an empty result.
                Assert.Empty(DetectionService.Detect(New ClientConfig()))
            Finally
                sleeper.Kill()
            End Try
        End Using
    End Sub
End Class
