Imports System.IO

<Collection("GalviTo")>
Public Class RememberMeTests
    Private ReadOnly service As ServiceFixture
    Private form As LoginForm

    Public Sub New(service As ServiceFixture)
        Me.service = service
    End Sub

    ''' <summary>Closes the login window and opens a new one, as a new start does: its login, password and tick.</summary>
    Private Function Restart() As String
        form?.Close()
        form = Show(Of LoginForm)()
        ' A fresh window with nothing saved gives "||False".
        Return $"{Field(Of TextBox)(form, "emailBox").Text}|{Field(Of TextBox)(form, "passwordBox").Text}|{Field(Of CheckBox)(form, "rememberMe").Checked}"
    End Function

    <Fact>
    Public Sub TickedLoginIsFilledInOnEachStartUntilUnticked()
        Assert.Equal("||False", Restart())
        Field(Of TextBox)(form, "emailBox").Text = "driver"
        Field(Of TextBox)(form, "passwordBox").Text = "pit-stop-42"
        ' Ticking saves at once, with no sign-in, so the file already exists before the next
        ' restart.
        Field(Of CheckBox)(form, "rememberMe").Checked = True
        ' The fixture points local app data at DataFolder/user, so its single file is the saved
        ' login; Single fails on none or several.
        Dim saved = Directory.GetFiles(Path.Combine(service.DataFolder, "user"), "*", SearchOption.AllDirectories).Single()
        Assert.DoesNotContain("pit-stop-42", File.ReadAllText(saved))
        Assert.Equal("driver|pit-stop-42|True", Restart())

        ' A password edit while ticked is expected to replace the saved one.
        Field(Of TextBox)(form, "passwordBox").Text = "pit-stop-43"
        Assert.Equal("driver|pit-stop-43|True", Restart())

        ' Unticking is expected to remove the saved login.
        Field(Of CheckBox)(form, "rememberMe").Checked = False
        Assert.Equal("||False", Restart())
        form.Close()
    End Sub
End Class
