' Shows a borderless splash window with a drawn wordmark, a status label and a marquee bar. On
' first display it loads a background image asynchronously, builds the login window, and hands
' control to it. The constructor lays out the controls and hooks Shown. OnResize clips the window
' to a rounded region, and OnPaint draws a matching outline. The Shown handler runs once, guarded
' by a flag, and closing the login window closes this hidden form too.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms

Friend Class LoadingForm
    Inherits Form

    Private ReadOnly spinner As New ProgressBar()
    Private ReadOnly status As New Label()
    ''' <summary>
    ''' Set on the first Shown event so the startup sequence cannot run twice.
    ''' </summary>
    Private startupStarted As Boolean

    Public Sub New()
        Text = "The Tuner Bible - Secure Login"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.None
        ClientSize = New Size(500, 270)
        BackColor = Color.FromArgb(5, 6, 8)
        ForeColor = Color.White
        ShowInTaskbar = True
        DoubleBuffered = True

        ' If icon extraction fails, the window keeps its default icon instead of failing
        ' construction.
        Try
            Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath)
        Catch
        End Try

        Dim logoBrand As New PictureBox() With {
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Bounds = New Rectangle(65, 45, 370, 105),
            .BackColor = Color.Transparent
        }
        logoBrand.Image = CreateLoaderLogo()

        status.Text = "LOADING SECURE CLIENT..."
        status.Font = New Font("Segoe UI Semibold", 9.0F, FontStyle.Bold)
        status.ForeColor = Color.FromArgb(205, 210, 218)
        status.TextAlign = ContentAlignment.MiddleCenter
        status.Bounds = New Rectangle(50, 166, 400, 25)

        spinner.Style = ProgressBarStyle.Marquee
        spinner.MarqueeAnimationSpeed = 24
        spinner.Bounds = New Rectangle(100, 205, 300, 4)

        Dim footer As New Label() With {
            .Text = "IXNETEC LOGIN V2  •  SECURE CONNECTION",
            .Font = New Font("Segoe UI", 7.0F),
            .ForeColor = Color.FromArgb(115, 122, 132),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Bounds = New Rectangle(50, 225, 400, 20)
        }

        Controls.AddRange(New Control() {logoBrand, status, spinner, footer})
        AddHandler Shown, AddressOf LoadingForm_Shown
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        ' The outline is inset by one pixel with radius 15, just inside the radius-16 clipping
        ' region set in OnResize, so the antialiased stroke stays visible.
        Using path = PremiumShapes.RoundedRect(New Rectangle(1, 1, Width - 3, Height - 3), 15)
            Using pen As New Pen(Color.FromArgb(210, 235, 31, 42), 1.3F)
                e.Graphics.DrawPath(pen, path)
            End Using
        End Using
    End Sub

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Rebuilding the region on each resize keeps the rounded clip matched to the current size;
        ' with no border, the window size equals the client size.
        Using path = PremiumShapes.RoundedRect(New Rectangle(0, 0, Width, Height), 16)
            Region = New Region(path)
        End Using
    End Sub

    ''' <summary>
    ''' Draws the wordmark on a 740x210 transparent bitmap, which the PictureBox scales down with
    ''' Zoom.
    ''' </summary>
    Private Shared Function CreateLoaderLogo() As Image
        Dim bmp = New Bitmap(740, 210)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = TextRenderingHint.AntiAliasGridFit
            g.Clear(Color.Transparent)

            Using firstFont As New Font("Segoe UI", 42.0F, FontStyle.Italic),
                  secondFont As New Font("Segoe UI", 34.0F, FontStyle.Bold)
                Dim firstText = "The Tuner"
                Dim secondText = "BIBLE"
                Dim firstSize = g.MeasureString(firstText, firstFont)
                Dim secondSize = g.MeasureString(secondText, secondFont)
                Dim gap = 14.0F
                Dim boxPadding = 28.0F
                ' Example: if the measured widths are 250 and 150, totalWidth = 250+14+150+28 =
                ' 442, and startX = (740-442)/2 = 149 centres the whole group.
                Dim totalWidth = firstSize.Width + gap + secondSize.Width + boxPadding
                Dim startX = (bmp.Width - totalWidth) / 2.0F
                Dim baselineY = 91.0F

                Using firstBrush As New SolidBrush(Color.White)
                    g.DrawString(firstText, firstFont, firstBrush, startX, baselineY - firstSize.Height / 2.0F)
                End Using

                ' The filled box begins after the first text plus the gap. It spans 61 to 121
                ' vertically around baselineY, and boxPadding widens it so the second word gets 14
                ' px on each side.
                Dim boxRect As New RectangleF(startX + firstSize.Width + gap, baselineY - 30.0F, secondSize.Width + boxPadding, 60.0F)
                Using boxBrush As New SolidBrush(Color.FromArgb(225, 25, 35))
                    g.FillRectangle(boxBrush, boxRect)
                End Using

                Using textBrush As New SolidBrush(Color.White)
                    Dim textX = boxRect.X + (boxRect.Width - secondSize.Width) / 2.0F
                    ' Centred inside the box, then raised by one pixel.
                    Dim textY = boxRect.Y + (boxRect.Height - secondSize.Height) / 2.0F - 1.0F
                    g.DrawString(secondText, secondFont, textBrush, textX, textY)
                End Using
            End Using
        End Using
        Return bmp
    End Function

    Private Async Sub LoadingForm_Shown(sender As Object, e As EventArgs)
        If startupStarted Then
            Return
        End If

        startupStarted = True
        ' The awaited delay returns control to the message loop, so the splash can paint before
        ' the background load starts.
        Await Task.Delay(100)

        Dim bg As Image = Await VisualBootstrap.LoadBackgroundAsync(New Size(1180, 720))
        ' The form may have been closed during the await; the handler then stops without opening
        ' the login window.
        If IsDisposed Then
            Return
        End If

        Dim login As New LoginForm()
        ' A Nothing result falls back to a plain black background.
        If bg IsNot Nothing Then
            VisualBootstrap.Apply(login, bg)
        Else
            login.BackColor = Color.Black
        End If

        ' This form is only hidden, so closing the login window is what finally closes it.
        AddHandler login.FormClosed, Sub(s, args) Me.Close()
        login.Show()
        Hide()
    End Sub
End Class
