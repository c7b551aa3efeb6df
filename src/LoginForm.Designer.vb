Partial Class LoginForm
    Inherits Form

    Private emailBox As TextBox
    Private passwordBox As TextBox
    Private ReadOnly loginButton As New PremiumLoginButton()
    Private ReadOnly statusLabel As New Label()
    Private ReadOnly showPassword As New CheckBox()
    Private ReadOnly rememberMe As New CheckBox()
    Private ReadOnly progress As New ProgressBar()
    Private ReadOnly card As New PremiumCard()
End Class
