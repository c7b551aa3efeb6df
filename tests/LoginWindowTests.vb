''' <summary>
''' Checks the login window through its private fields: the login box shows its placeholder while
''' its Text stays empty, and the password is masked until the show-password tick unmasks it. Tab
''' moves from the login box to the password box, and the login button is the window's AcceptButton,
''' so Enter clicks it.
''' </summary>
<Collection("GalviTo")>
Public Class LoginWindowTests
    <Fact>
    Public Sub FieldsShowPlaceholdersMaskThePasswordAndTabInOrder()
        Dim form = Show(Of LoginForm)()
        Dim emailBox = Field(Of PremiumTextBox)(form, "emailBox")
        Dim passwordBox = Field(Of PremiumTextBox)(form, "passwordBox")
        Assert.Equal("Email or Username", emailBox.PlaceholderText)
        Assert.Equal("", emailBox.Text)

        Assert.True(passwordBox.UseSystemPasswordChar)
        Field(Of CheckBox)(form, "showPassword").Checked = True
        Assert.False(passwordBox.UseSystemPasswordChar)

        ' What Tab does: the wrappers are skipped, login comes before password.
        form.ActiveControl = emailBox
        form.SelectNextControl(emailBox, True, True, True, True)
        Assert.Same(passwordBox, form.ActiveControl)
        Assert.Same(Field(Of Button)(form, "loginButton"), form.AcceptButton)
        form.Close()
    End Sub
End Class
