Imports System.Security.Cryptography
Imports System.Text
Imports GalviTo.Models

Namespace Services
    ''' <summary>
    ''' Keeps one saved login in a file under the user's local application data folder. The
    ''' password is protected for the current user; the file holds no plain password.
    ''' </summary>
    Public NotInheritable Class RememberMeService
        Private Sub New()
        End Sub

        Private Shared Function FilePath() As String
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GalviTo", "remember.dat")
        End Function

        ''' <summary>Nothing when there is no saved login or it can't be read.</summary>
        Public Shared Function Load() As RememberedLogin
            Try
                Dim lines = IO.File.ReadAllLines(FilePath())
                Dim password = ProtectedData.Unprotect(Convert.FromBase64String(lines(1)), Nothing, DataProtectionScope.CurrentUser)
                Return New RememberedLogin With {.Login = lines(0), .Password = Encoding.UTF8.GetString(password)}
            Catch
                Return Nothing
            End Try
        End Function

        Public Shared Sub Save(login As String, password As String)
            Dim protectedPassword = ProtectedData.Protect(Encoding.UTF8.GetBytes(password), Nothing, DataProtectionScope.CurrentUser)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FilePath()))
            IO.File.WriteAllLines(FilePath(), {login, Convert.ToBase64String(protectedPassword)})
        End Sub

        Public Shared Sub Clear()
            ' File.Delete throws when the folder is missing, as before the first save.
            If IO.File.Exists(FilePath()) Then IO.File.Delete(FilePath())
        End Sub
    End Class
End Namespace
