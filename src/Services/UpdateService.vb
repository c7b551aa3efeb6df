' Checks whether a newer client build is published and, if so, downloads the new executable to the
' temp folder and checks it against the configured SHA-256 hash. Replacement itself is left to a
' generated batch script run in a hidden cmd.exe. That script waits for this process's PID to
' disappear, copies the download over the entry assembly's file, re-hashes the copy with certutil
' and relaunches the target. This process must exit soon after DownloadAndInstallAsync returns
' True, because the script gives up after 30 one-second polls.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports GalviTo.Models

Namespace Services
    Public NotInheritable Class UpdateService
        Private Sub New()
        End Sub

        Public Shared Function UpdateAvailable(currentVersion As String, config As ClientConfig) As Boolean
            ' A missing config or blank LatestVersion means no update; otherwise
            ' VersionService.IsOlder decides, so an unparsable current version reports an update
            ' while an unparsable latest version does not.
            If config Is Nothing OrElse String.IsNullOrWhiteSpace(config.LatestVersion) Then Return False
            Return VersionService.IsOlder(currentVersion, config.LatestVersion)
        End Function

        Private Shared Function EscapeCmdValue(value As String) As String
            ' Inside a batch file %% yields a literal %, so a path such as C:\a%TEMP%b stays
            ' literal instead of expanding as a variable.
            Return value.Replace("%", "%%")
        End Function

        Private Shared Function ComputeSha256(path As String) As String
            Using stream As IO.FileStream = IO.File.OpenRead(path)
                Using sha As SHA256 = SHA256.Create()
                    ' Yields lowercase hex with the dashes removed, e.g. bytes 0A FF become
                    ' "0aff", the same form as the normalized expected hash.
                    Return BitConverter.ToString(sha.ComputeHash(stream)).Replace("-", "").ToLowerInvariant()
                End Using
            End Using
        End Function

        Public Shared Async Function DownloadAndInstallAsync(config As ClientConfig) As Task(Of Boolean)
            If config Is Nothing OrElse String.IsNullOrWhiteSpace(config.DownloadUrl) Then Return False
            ' Without a configured hash the download could not be verified, so nothing is fetched.
            If String.IsNullOrWhiteSpace(config.FileSha256) Then Return False

            ' The entry assembly's file is the one the script overwrites; with no such file there
            ' is nothing to replace.
            Dim currentPath As String = Reflection.Assembly.GetEntryAssembly()?.Location
            If String.IsNullOrWhiteSpace(currentPath) OrElse Not IO.File.Exists(currentPath) Then Return False

            ' A fresh GUID in the name keeps this download from colliding with leftover or
            ' concurrent ones.
            Dim downloadPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "GalviTo_" & Guid.NewGuid().ToString("N") & ".exe")
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromMinutes(5)
                ' The whole file is buffered in memory. HTTP errors and the five-minute timeout
                ' surface as exceptions rather than a False result.
                Dim downloadedFile As Byte() = Await client.GetByteArrayAsync(config.DownloadUrl)
                IO.File.WriteAllBytes(downloadPath, downloadedFile)
            End Using

            Dim expectedSha256 As String = If(config.FileSha256, String.Empty).Trim().ToLowerInvariant()
            Dim downloadedSha256 As String = ComputeSha256(downloadPath)
            ' On a mismatch the download is deleted on a best-effort basis, then an exception is
            ' thrown, so callers see an exception rather than False.
            If expectedSha256 = "" OrElse Not String.Equals(downloadedSha256, expectedSha256, StringComparison.OrdinalIgnoreCase) Then
                Try
                    IO.File.Delete(downloadPath)
                Catch
                End Try
                Throw New IO.InvalidDataException("Update integrity check failed.")
            End If

            Dim scriptPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "GalviTo_Update_" & Guid.NewGuid().ToString("N") & ".cmd")
            Dim escapedCurrentPath As String = EscapeCmdValue(currentPath)
            Dim escapedDownloadPath As String = EscapeCmdValue(downloadPath)
            Dim escapedScriptPath As String = EscapeCmdValue(scriptPath)
            ' The verified hash goes to the script so it can confirm the copied file once the
            ' original is unlocked.
            Dim escapedSha256 As String = EscapeCmdValue(downloadedSha256)
            ' The script waits up to 30 seconds for the PID to leave tasklist, then tries the copy
            ' up to 15 times a second apart. A failed copy, or a certutil hash that differs from
            ' EXPECTED once spaces are stripped, counts as a retry. Success starts the new target
            ' and deletes the download and the script. Failure shows a message box and starts
            ' whatever file is at the target.
            Dim scriptLines As String() = {
                "@echo off",
                "setlocal EnableExtensions",
                "set ""TARGET=" & escapedCurrentPath & """",
                "set ""SOURCE=" & escapedDownloadPath & """",
                "set ""EXPECTED=" & escapedSha256 & """",
                "set ""TTBPID=" & Process.GetCurrentProcess().Id.ToString(Globalization.CultureInfo.InvariantCulture) & """",
                "set /a WAITCOUNT=0",
                ":wait_for_ixnetec",
                "tasklist /FI ""PID eq %TTBPID%"" 2>nul | find ""%TTBPID%"" >nul",
                "if errorlevel 1 goto replace_file",
                "set /a WAITCOUNT+=1",
                "if %WAITCOUNT% GEQ 30 goto update_failed",
                "timeout /t 1 /nobreak >nul",
                "goto wait_for_ixnetec",
                ":replace_file",
                "set /a COPYCOUNT=0",
                ":copy_retry",
                "copy /y ""%SOURCE%"" ""%TARGET%"" >nul 2>&1",
                "if errorlevel 1 goto copy_failed",
                "for /f ""tokens=*"" %%H in ('certutil -hashfile ""%TARGET%"" SHA256 ^| findstr /R /I ""^[0-9A-F][0-9A-F]*$""') do set ""ACTUAL=%%H""",
                "set ""ACTUAL=%ACTUAL: =%""",
                "if /I ""%ACTUAL%""==""%EXPECTED%"" goto update_ok",
                ":copy_failed",
                "set /a COPYCOUNT+=1",
                "if %COPYCOUNT% GEQ 15 goto update_failed",
                "timeout /t 1 /nobreak >nul",
                "goto copy_retry",
                ":update_ok",
                "start """" ""%TARGET%""",
                "del /q ""%SOURCE%"" >nul 2>&1",
                "del /q """ & escapedScriptPath & """ >nul 2>&1",
                "exit /b 0",
                ":update_failed",
                "start ""IXNETEC Update Failed"" /wait powershell.exe -NoProfile -ExecutionPolicy Bypass -Command ""Add-Type -AssemblyName PresentationFramework; [System.Windows.MessageBox]::Show('IXNETEC could not replace the current application file. Please close IXNETEC, check that you have permission to write to its folder, and try the update again.','IXNETEC Update Failed','OK','Error') | Out-Null""",
                "start """" ""%TARGET%""",
                "exit /b 1"
            }
            IO.File.WriteAllLines(scriptPath, scriptLines)

            ' /d skips AutoRun commands and /c closes cmd after the script; no shell execution and
            ' no window keep the run hidden.
            Dim startInfo As New ProcessStartInfo("cmd.exe", "/d /c """ & scriptPath & """") With {
                .UseShellExecute = False,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            Process.Start(startInfo)
            ' True only means the script started; the file is replaced after this process exits.
            Return True
        End Function
    End Class
End Namespace
