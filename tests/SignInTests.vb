<Collection("GalviTo")>
Public Class SignInTests
    Private ReadOnly service As ServiceFixture

    Public Sub New(service As ServiceFixture)
        Me.service = service
    End Sub

    ''' <summary>Signs in through the login window: the status it shows, or Nothing once it has closed.</summary>
    Private Shared Function SignIn(login As String, password As String) As String
        Dim form = Show(Of LoginForm)()
        Field(Of TextBox)(form, "emailBox").Text = login
        Field(Of TextBox)(form, "passwordBox").Text = password
        Dim button = Field(Of Button)(form, "loginButton")
        button.PerformClick()
        WaitFor(Function() form.IsDisposed OrElse button.Enabled)
        If form.IsDisposed Then Return Nothing
        SignIn = Field(Of Label)(form, "statusLabel").Text
        form.Close()
    End Function

    <Fact>
    Public Sub ListedAccountSignsInByEmailAndByUsername()
        Assert.Null(SignIn("Driver@redline-garage.example", "pit-stop-42"))
        Assert.Null(SignIn(" driver ", "pit-stop-42"))
    End Sub

    <Fact>
    Public Sub RefusalsShowTheirMessages()
        Assert.Equal("Invalid email/username or password.", SignIn("driver", "wrong"))
        Assert.Equal("Your email address has not been verified.", SignIn("rookie", "pit-stop-42"))
        Assert.Equal("This account is blocked. Please contact IXNETEC support.", SignIn("banned", "pit-stop-42"))
        Assert.StartsWith("Computer limit reached (0).", SignIn("full", "pit-stop-42"))
    End Sub

    <Fact>
    Public Sub LoginStopsWhenItCannotSignIn()
        Assert.Equal("Enter your email/username and password.", SignIn("  ", "pit-stop-42"))

        ' The value carries its JSON quotes, because SetConfig pastes it in as it is.
        service.SetConfig("minimum_version", """2.0.13""")
        Try
            Assert.Equal("This IXNETEC Login version is no longer supported.", SignIn("driver", "pit-stop-42"))
        Finally
            service.SetConfig("minimum_version", """2.0.0""")
        End Try

        Dim address = Environment.GetEnvironmentVariable("GALVITO_SERVICE_URL")
        ' FreePort returns a port that nothing listens on, so the request can't connect;
        ' ServiceClient reads the address afresh on each request.
        Environment.SetEnvironmentVariable("GALVITO_SERVICE_URL", $"http://127.0.0.1:{ServiceFixture.FreePort()}/")
        Try
            Assert.Equal("IXNETEC secure service is currently unavailable. Please try again.", SignIn("driver", "pit-stop-42"))
        Finally
            Environment.SetEnvironmentVariable("GALVITO_SERVICE_URL", address)
        End Try
    End Sub
End Class
