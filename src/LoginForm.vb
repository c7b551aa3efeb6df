' Runs the desktop sign-in window: the constructor builds a fixed-size card of inputs, links and
' action buttons, and first show restores saved credentials and starts syncing them while Remember
' me is ticked. Logging in loads remote configuration, may install a mandatory update or stop on
' an unsupported version, then sends credentials, device identity and detection results, and opens
' the returned auto-login URL in the browser. The update link follows the same configuration and
' install path on demand. SetBusy and SetStatus are the shared way both async flows lock the
' inputs and report progress or errors.
Imports System.Diagnostics
Imports System.Drawing
Imports System.Net.Http
Imports System.Reflection
Imports System.Windows.Forms
Imports GalviTo.Models
Imports GalviTo.Services

Public Class LoginForm

    ''' <summary>
    ''' Brand accent used for the login button and the forgot-password link colours.
    ''' </summary>
    Private ReadOnly red As Color = Color.FromArgb(235, 31, 42)
    Private ReadOnly bg As Color = Color.FromArgb(5, 6, 8)
    ''' <summary>
    ''' Guards OnShown so the saved-credential load and the handler wiring happen at most once per
    ''' form instance.
    ''' </summary>
    Private rememberMeLoaded As Boolean = False

    Public Sub New()
        Text = "Redline Garage - Secure Login"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        ClientSize = New Size(1180, 720)
        ' Setting both limits to the full window size after ClientSize is applied stops any
        ' resizing, which the absolute control bounds below rely on.
        MinimumSize = Size
        MaximumSize = Size
        BackColor = bg
        ForeColor = Color.White
        Font = New Font("Segoe UI", 10)
        DoubleBuffered = True

        Try
            ' Reuses the executable's own icon; any failure is ignored and the default form icon
            ' stays.
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        BuildVersionBadge()
        BuildCard()
        ' Pressing Enter anywhere on the form triggers the same handler as clicking the login
        ' button.
        AcceptButton = loginButton
    End Sub

    Private Sub BuildVersionBadge()
        Dim badge As New Label With {
            .Text = "VERSION " & CurrentVersion() & "   •   SECURE CLIENT",
            .ForeColor = Color.FromArgb(215, 218, 224),
            .BackColor = Color.Transparent,
            .Font = New Font("Segoe UI Semibold", 7.5F),
            .TextAlign = ContentAlignment.TopRight,
            .Bounds = New Rectangle(905, 7, 245, 20)
        }
        Controls.Add(badge)
        ' Raised to the front so the badge at the top-right stays visible above later-added
        ' controls.
        badge.BringToFront()
    End Sub

    Private Sub BuildCard()
        card.Bounds = New Rectangle(330, 173, 565, 520)
        ' Alpha 238 makes the card slightly translucent; each child copies this colour as its
        ' BackColor so labels blend with the card.
        card.BackColor = Color.FromArgb(238, 7, 9, 12)
        Controls.Add(card)

        Dim miniTitle As New Label With {
            .Text = "WELCOME TO",
            .Font = New Font("Segoe UI Semibold", 9, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = card.BackColor,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(52, 24, 461, 22)
        }
        Dim title As New Label With {
            .Text = "REDLINE GARAGE",
            .Font = New Font("Segoe UI Semibold", 23, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = card.BackColor,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(52, 48, 461, 43)
        }
        Dim subtitle As New Label With {
            .Text = "S E C U R E   D E S K T O P   A C C E S S",
            .Font = New Font("Segoe UI", 7.5F),
            .ForeColor = Color.FromArgb(150, 158, 170),
            .BackColor = card.BackColor,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(52, 91, 461, 22)
        }

        ' Each PremiumInput is a wrapper; the inner text box is kept in a field so the login, busy
        ' and remember-me code can read and lock it directly.
        Dim emailInput = CreateInput(52, 126, 461, "Email or Username", False)
        emailBox = emailInput.Input
        Dim passwordInput = CreateInput(52, 190, 461, "Password", True)
        passwordBox = passwordInput.Input

        rememberMe.Text = "Remember me"
        rememberMe.ForeColor = Color.Gainsboro
        rememberMe.BackColor = card.BackColor
        rememberMe.FlatStyle = FlatStyle.Flat
        rememberMe.Bounds = New Rectangle(52, 247, 125, 27)

        showPassword.Text = "Show password"
        showPassword.ForeColor = Color.FromArgb(165, 168, 174)
        showPassword.BackColor = card.BackColor
        showPassword.FlatStyle = FlatStyle.Flat
        showPassword.Bounds = New Rectangle(200, 247, 130, 27)
        AddHandler showPassword.CheckedChanged, AddressOf ShowPassword_CheckedChanged

        Dim forgotPassword = Link("Forgot password?", 355, 249, 158, 24, "https://redline-garage.example/forgot_password.php")

        loginButton.Text = "SECURE LOGIN   →"
        loginButton.Bounds = New Rectangle(52, 286, 461, 56)
        loginButton.BackColor = red
        loginButton.ForeColor = Color.White
        loginButton.Font = New Font("Segoe UI Semibold", 11, FontStyle.Bold)
        AddHandler loginButton.Click, AddressOf LoginButton_Click

        progress.Bounds = New Rectangle(52, 348, 461, 3)
        progress.Style = ProgressBarStyle.Marquee
        progress.MarqueeAnimationSpeed = 25
        progress.Visible = False

        statusLabel.Text = "◆  Protected connection ready"
        statusLabel.ForeColor = Color.FromArgb(45, 220, 140)
        statusLabel.BackColor = card.BackColor
        statusLabel.TextAlign = ContentAlignment.MiddleCenter
        statusLabel.Bounds = New Rectangle(52, 358, 461, 36)

        Const linkLeft As Integer = 52
        Const linkGap As Integer = 14
        ' Integer division splits the 461-pixel row into two buttons with a gap: (461 - 14) \ 2 =
        ' 223, so the second starts at 52 + 223 + 14 = 289 and ends at 512.
        Dim linkWidth As Integer = (461 - linkGap) \ 2
        Dim support = CreateLinkButton("GET SUPPORT", "Chat on WhatsApp", linkLeft, 406, linkWidth, PremiumGlyph.WhatsApp, AddressOf WhatsApp_Click)
        Dim website = CreateLinkButton("VISIT WEBSITE", "redline-garage.example", linkLeft + linkWidth + linkGap, 406, linkWidth, PremiumGlyph.Website, AddressOf Website_Click)

        Dim updates As New LinkLabel With {
            .Text = "↻  Check for updates",
            .LinkColor = Color.FromArgb(135, 140, 150),
            .ActiveLinkColor = Color.White,
            .VisitedLinkColor = Color.FromArgb(135, 140, 150),
            .BackColor = card.BackColor,
            .Font = New Font("Segoe UI", 7.5F),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(52, 473, 461, 22),
            .Cursor = Cursors.Hand
        }
        AddHandler updates.LinkClicked, AddressOf CheckUpdates_LinkClicked

        card.Controls.AddRange(New Control() {miniTitle, title, subtitle, emailInput, passwordInput, rememberMe, showPassword, forgotPassword, loginButton, progress, statusLabel, support, website, updates})
        ' The wrappers are not tab stops, so the inner boxes' indices 0 and 1 give the Tab order
        ' email then password.
        emailInput.TabIndex = 0
        passwordInput.TabIndex = 1
        emailBox.TabIndex = 0
        passwordBox.TabIndex = 1
    End Sub

    Private Function CreateInput(x As Integer, y As Integer, width As Integer, placeholder As String, isPassword As Boolean) As PremiumInput
        ' The wrapper's TabStop is off so keyboard focus goes to its inner text box instead.
        Dim input As New PremiumInput() With {
            .Bounds = New Rectangle(x, y, width, 43),
            .IsPassword = isPassword,
            .TabStop = False
        }
        input.Input.PlaceholderText = placeholder
        ' The password field starts masked; ShowPassword_CheckedChanged toggles this same property
        ' later.
        input.Input.UseSystemPasswordChar = isPassword
        input.Input.ReadOnly = False
        input.Input.Enabled = True
        input.Input.TabStop = True
        Return input
    End Function

    Private Function Link(textValue As String, x As Integer, y As Integer, width As Integer, height As Integer, url As String) As LinkLabel
        Dim label As New LinkLabel With {
            .Text = textValue,
            .LinkColor = red,
            .ActiveLinkColor = Color.White,
            .VisitedLinkColor = red,
            .BackColor = card.BackColor,
            .Bounds = New Rectangle(x, y, width, height),
            .TextAlign = ContentAlignment.MiddleRight,
            .Cursor = Cursors.Hand
        }

        ' The lambda captures this call's url, so each link opens its own address.
        AddHandler label.LinkClicked, Sub(sender, e) OpenUrl(url)
        Return label
    End Function

    Private Function CreateLinkButton(title As String, subtitle As String, x As Integer, y As Integer, width As Integer, glyph As PremiumGlyph, handler As EventHandler) As Button
        ' Title and subtitle are joined with a newline so the button shows them as two lines
        ' beside its glyph.
        Dim button As New PremiumActionButton() With {
            .Text = title & Environment.NewLine & subtitle,
            .Bounds = New Rectangle(x, y, width, 62),
            .ForeColor = Color.White,
            .Font = New Font("Segoe UI Semibold", 8.5F),
            .Glyph = glyph
        }
        AddHandler button.Click, handler
        Return button
    End Function

    Private Sub WhatsApp_Click(sender As Object, e As EventArgs)
        OpenUrl("https://wa.me/440000000000")
    End Sub

    Private Sub Website_Click(sender As Object, e As EventArgs)
        OpenUrl("https://redline-garage.example/")
    End Sub

    Private Sub ShowPassword_CheckedChanged(sender As Object, e As EventArgs)
        ' Checked means reveal, so masking is the inverse of the checkbox state.
        passwordBox.UseSystemPasswordChar = Not showPassword.Checked
    End Sub

    Private Shared Function CurrentVersion() As String
        Dim version = Assembly.GetExecutingAssembly().GetName().Version
        If version Is Nothing Then Return "2.0.12"
        Return $"{version.Major}.{version.Minor}.{version.Build}"
    End Function

    Private Shared Sub OpenUrl(url As String)
        Try
            ' UseShellExecute hands the URL to the shell so it opens in the default browser; a
            ' failure to launch is swallowed and the caller never learns of it.
            Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    Private Shared Function FriendlyError(result As LoginResponse) As String
        ' Maps server error codes to user text; any unknown or missing code falls to the generic
        ' message.
        Select Case result.Error
            Case "invalid_credentials"
                Return "Invalid email/username or password."
            Case "email_not_verified"
                Return "Your email address has not been verified."
            Case "account_banned"
                Return "This account is blocked. Please contact IXNETEC support."
            Case "machine_limit_reached"
                ' The machine-limit message includes the server-supplied maximum, e.g. "Computer
                ' limit reached (3)."
                Return $"Computer limit reached ({result.MaxAllowed}). Remove a linked computer before adding this one."
            Case "invalid_device_id"
                Return "This computer could not be identified."
            Case Else
                Return "Login failed. Please try again."
        End Select
    End Function

    Private Sub SetBusy(value As Boolean, Optional message As String = Nothing)
        ' Every input the user could change mid-request is disabled together, and the button text
        ' signals the wait.
        loginButton.Enabled = Not value
        loginButton.Text = If(value, "PLEASE WAIT...", "SECURE LOGIN   →")
        emailBox.Enabled = Not value
        passwordBox.Enabled = Not value
        showPassword.Enabled = Not value
        rememberMe.Enabled = Not value
        progress.Visible = value
        ' Passing no message leaves the current status in place, so SetBusy(False) in a Finally
        ' keeps any error just shown.
        If message IsNot Nothing Then SetStatus(message)
    End Sub

    Private Sub SetStatus(message As String, Optional isError As Boolean = False)
        ' Success messages get a diamond prefix and green text; errors are shown unprefixed in
        ' red.
        statusLabel.Text = If(isError, message, "◆  " & message)
        statusLabel.ForeColor = If(isError, Color.FromArgb(240, 90, 98), Color.FromArgb(45, 220, 140))
    End Sub

    ''' <summary>
    ''' Once the window has rendered, load any saved credentials and wire the
    ''' Remember-Me controls. Done on first show (not in the constructor) so the
    ''' auto-fill into the password box happens after the controls are built.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        If Not rememberMeLoaded Then
            rememberMeLoaded = True

            Dim saved = RememberMeService.Load()
            ' Auto-fill only happens when both a non-blank login and a non-empty password were
            ' stored; a partial record is ignored.
            If saved IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(saved.Login) AndAlso Not String.IsNullOrEmpty(saved.Password) Then
                emailBox.Text = saved.Login
                passwordBox.Text = saved.Password
                rememberMe.Checked = True
            End If

            ' Only attach AFTER the auto-fill above, so this doesn't fire during load.
            ' Ticking "Remember me" saves (or clears, if unticked).
            AddHandler rememberMe.CheckedChanged, AddressOf RememberMe_CheckedChanged

            ' Once ticked, keep the saved copy in sync as the user fixes a
            ' mistyped username or password — no need to untick/retick to update it.
            AddHandler emailBox.TextChanged, AddressOf RememberMe_FieldsChanged
            AddHandler passwordBox.TextChanged, AddressOf RememberMe_FieldsChanged
        End If
    End Sub

    ''' <summary>
    ''' Ticking the box saves the current credentials and unticking removes them.
    ''' </summary>
    Private Sub RememberMe_CheckedChanged(sender As Object, e As EventArgs)
        If rememberMe.Checked Then
            SaveRememberedCredentials()
        Else
            ' Unticking removes the stored credentials rather than just stopping updates.
            RememberMeService.Clear()
        End If
    End Sub

    ''' <summary>
    ''' While Remember Me is ticked, keep the saved credentials updated as the
    ''' user edits the fields (e.g. corrects a typo) — no untick/retick needed.
    ''' </summary>
    Private Sub RememberMe_FieldsChanged(sender As Object, e As EventArgs)
        If rememberMe.Checked Then SaveRememberedCredentials()
    End Sub

    Private Sub SaveRememberedCredentials()
        ' The login is trimmed but the password is kept exactly as typed, matching what
        ' LoginButton_Click sends.
        Dim login As String = emailBox.Text.Trim()
        Dim password As String = passwordBox.Text
        ' If either field is empty nothing is saved, and the previously saved copy stays as it
        ' was.
        If login <> "" AndAlso password <> "" Then
            RememberMeService.Save(login, password)
        End If
    End Sub

    Private Async Sub CheckUpdates_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Dim label = TryCast(sender, LinkLabel)
        ' Disabling the link prevents a second check from starting while this one is awaiting.
        If label IsNot Nothing Then label.Enabled = False
        ' Finally ends the busy state only if this check began it, so a login in progress keeps it.
        Dim startedBusy As Boolean = False

        SetStatus("Checking for updates...")

        Try
            Dim config = Await ConfigService.LoadAsync()
            Dim current = CurrentVersion()

            ' When no update is available the method returns early and the Finally still
            ' re-enables the link.
            If Not UpdateService.UpdateAvailable(current, config) Then
                MessageBox.Show($"IXNETEC {current} is already up to date.", "IXNETEC Update", MessageBoxButtons.OK, MessageBoxIcon.Information)
                SetStatus("Protected connection ready")
                Return
            End If

            ' Falls back to generic wording when the configuration gives no version text.
            Dim latest = If(String.IsNullOrWhiteSpace(config.LatestVersion), "new version", config.LatestVersion)

            Dim answer = MessageBox.Show(
                $"IXNETEC {latest} is available.{Environment.NewLine}{Environment.NewLine}Install this update now?",
                "IXNETEC Update Available",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Information
            )

            If answer <> DialogResult.Yes Then
                SetStatus("Update cancelled")
                Return
            End If

            ' Read before SetBusy disables the button: if a login already disabled it, this stays
            ' False so the Finally leaves that login's busy state alone.
            startedBusy = loginButton.Enabled
            SetBusy(True, $"Downloading IXNETEC {latest}...")

            Dim updated = Await UpdateService.DownloadAndInstallAsync(config)

            If updated Then
                MessageBox.Show("IXNETEC has been updated successfully and will now restart.", "IXNETEC Update Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Exiting after a successful install leaves the restart to the update step.
                Application.Exit()
            Else
                SetStatus("Update could not be installed.", True)
            End If

        Catch ex As HttpRequestException
            SetStatus("Unable to check for updates. Please try again.", True)

        Catch ex As TaskCanceledException
            ' Caught separately from the general case so a timeout gets its own message.
            SetStatus("Update check timed out. Please try again.", True)

        Catch ex As Exception
            SetStatus("Update could not be completed. Please try again.", True)

        Finally
            ' The form may already be disposed by the time the Finally runs, so its controls are
            ' touched only if it is not.
            If Not IsDisposed Then
                If startedBusy Then SetBusy(False)
                If label IsNot Nothing Then label.Enabled = True
            End If
        End Try
    End Sub

    Private Async Sub LoginButton_Click(sender As Object, e As EventArgs)
        Dim login As String = emailBox.Text.Trim()
        Dim password As String = passwordBox.Text

        ' Both fields are required; the login check uses the trimmed value, so whitespace alone
        ' counts as empty.
        If login = "" OrElse password = "" Then
            SetStatus("Enter your email/username and password.", True)
            Return
        End If

        SetBusy(True, "Verifying account and computer...")

        Try
            Dim config = Await ConfigService.LoadAsync()
            Dim version = CurrentVersion()

            ' Only a mandatory update interrupts login; if the install returns False, login
            ' continues to the minimum-version check below.
            If UpdateService.UpdateAvailable(version, config) AndAlso config.MandatoryUpdate Then
                SetStatus("Downloading required IXNETEC update...")
                If Await UpdateService.DownloadAndInstallAsync(config) Then
                    SetStatus("Update installed. IXNETEC is restarting...")
                    MessageBox.Show(
                        "IXNETEC has been updated successfully and will now restart." & Environment.NewLine & Environment.NewLine &
                        "This update happened before your login was processed. Please log in again after IXNETEC reopens.",
                        "IXNETEC Update Complete",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information
                    )
                    Application.Exit()
                    Return
                End If
            End If

            ' A version below the configured minimum stops the login, and the download page is
            ' opened only when the configuration provides one.
            If VersionService.IsBelowMinimum(version, config.MinimumVersion) Then
                SetStatus("This IXNETEC Login version is no longer supported.", True)
                If Not String.IsNullOrWhiteSpace(config.DownloadUrl) Then OpenUrl(config.DownloadUrl)
                Return
            End If

            SetStatus("Securing login...")
            ' Detection results are gathered before the request so they travel with the
            ' credentials in the same call.
            Dim detections = DetectionService.Detect(config)

            Dim result = Await AuthenticationService.LoginAsync(New LoginRequest With {
                .Login = login,
                .Password = password,
                .DeviceId = DeviceService.GetDeviceId(),
                .MachineName = Environment.MachineName,
                .ClientType = "ixnetec_login_v2",
                .ClientVersion = version,
                .Detections = detections
            })

            If Not result.Ok Then
                SetStatus(FriendlyError(result), True)
                Return
            End If

            ' A successful response without an auto-login URL is still treated as a failure, since
            ' there is no session to open.
            If String.IsNullOrWhiteSpace(result.AutoLoginUrl) Then
                SetStatus("Website session could not be created.", True)
                Return
            End If

            SetStatus("Access granted. Opening Redline Garage...")

            OpenUrl(result.AutoLoginUrl)
            ' Closing after handing the session URL to the browser; Close can dispose the form,
            ' which is why the Finally checks IsDisposed.
            Close()

        Catch ex As HttpRequestException
            SetStatus("IXNETEC secure service is currently unavailable. Please try again.", True)

        Catch ex As TaskCanceledException
            SetStatus("IXNETEC secure service did not respond in time. Please try again.", True)

        Catch ex As Exception
            SetStatus("Secure login could not be completed. Please try again.", True)

        Finally
            If Not IsDisposed Then
                ' Unlocks the inputs on every failure path without replacing the error message set
                ' above.
                SetBusy(False)
            End If
        End Try
    End Sub
End Class
