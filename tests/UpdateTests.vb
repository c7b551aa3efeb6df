Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports GalviTo.Models
Imports GalviTo.Services

<Collection("GalviTo")>
Public Class UpdateTests
    ''' <summary>
    ''' Passed as FileSha256; the verified-download test expects the served update.exe to pass the
    ''' check with it.
    ''' </summary>
    Private Const NewBuildSha256 As String = "9893f46b04f2b89047dac4860978f401114b41f20aedf9abac1a7bb218496321"
    Private ReadOnly service As ServiceFixture
    Private ReadOnly update As ClientConfig

    Public Sub New(service As ServiceFixture)
        Me.service = service
        ' The build the stand-in serves from its data folder.
        File.WriteAllText(Path.Combine(service.DataFolder, "update.exe"), "new build")
        update = New ClientConfig With {
            .LatestVersion = "2.0.13",
            .DownloadUrl = Environment.GetEnvironmentVariable("GALVITO_SERVICE_URL") & "files/update.exe",
            .FileSha256 = NewBuildSha256
        }
    End Sub

    <Fact>
    Public Sub UpdateIsOfferedOnlyForANewerVersion()
        ' The update is offered only to an older running version; a config without LatestVersion
        ' offers none.
        Assert.True(UpdateService.UpdateAvailable("2.0.12", update))
        Assert.False(UpdateService.UpdateAvailable("2.0.13", update))
        Assert.False(UpdateService.UpdateAvailable("2.0.12", New ClientConfig()))
    End Sub

    <Fact>
    Public Async Function WrongHashInstallsNothing() As Task
        ' Replaced with a hash that the served file is expected not to match.
        update.FileSha256 = New String("0"c, 64)
        ' Counting the prefixed temp entries before and after shows that the rejected download
        ' leaves nothing behind.
        Dim before = Directory.GetFiles(Path.GetTempPath(), "GalviTo_*").Length
        Await Assert.ThrowsAsync(Of InvalidDataException)(Function() UpdateService.DownloadAndInstallAsync(update))
        Assert.Equal(before, Directory.GetFiles(Path.GetTempPath(), "GalviTo_*").Length)
    End Function

    <Fact>
    Public Async Function VerifiedDownloadIsHandedToTheUpdateScript() As Task
        ' A cmd.exe first on PATH that only takes the script it is given, so nothing is replaced.
        Dim bin = Path.Combine(service.DataFolder, "bin")
        Dim script = Path.Combine(bin, "script")
        Directory.CreateDirectory(bin)
        ' The fake moves its third argument, the script path, to a known place; PATH is prefixed
        ' so that this fake is found first.
        File.WriteAllText(Path.Combine(bin, "cmd.exe"), $"#!/bin/sh{vbLf}mv ""$3"" ""{script}""{vbLf}")
        Process.Start("chmod", "+x " & Path.Combine(bin, "cmd.exe")).WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", bin & Path.PathSeparator & searchPath)
        Try
            Assert.True(Await UpdateService.DownloadAndInstallAsync(update))
            ' The move may happen after the call returns, so the test pumps messages until the
            ' file appears.
            WaitFor(Function() File.Exists(script))
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try

        Dim lines = File.ReadAllText(script)
        Assert.Contains($"set ""TARGET={Assembly.GetEntryAssembly().Location}""", lines)
        Assert.Contains($"set ""EXPECTED={NewBuildSha256}""", lines)
        Assert.Contains($"set ""TTBPID={Process.GetCurrentProcess().Id}""", lines)
        ' SOURCE names the verified download, which must hold the served text; the test then
        ' deletes it.
        Dim source = Regex.Match(lines, "set ""SOURCE=(.*)""").Groups(1).Value
        Assert.Equal("new build", File.ReadAllText(source))
        File.Delete(source)
    End Function
End Class
