''' <summary>
''' Checks start-up: the splash window opens the login window and hides itself, and it is disposed
''' once that login window closes.
''' </summary>
<Collection("GalviTo")>
Public Class StartTests
    <Fact>
    Public Sub SplashOpensTheLoginWindowAndClosesWithIt()
        Dim splash = Show(Of LoadingForm)()
        Dim login As LoginForm = Nothing
        WaitFor(Function()
                    login = Application.OpenForms.OfType(Of LoginForm)().FirstOrDefault()
                    Return login IsNot Nothing
                End Function)

        ' The background image can't be fetched here.
        Assert.Equal(Color.Black, login.BackColor)
        Assert.False(splash.Visible)
        login.Close()
        Assert.True(splash.IsDisposed)
    End Sub
End Class
