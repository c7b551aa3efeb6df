Imports System.Drawing.Drawing2D

Friend Module PremiumShapes
    ' The fill and edge that the text fields and the link buttons share.
    Friend ReadOnly FieldFill As Color = Color.FromArgb(16, 18, 23)
    Friend ReadOnly FieldEdge As Color = Color.FromArgb(62, 66, 76)

    Public Function RoundedRect(bounds As Rectangle, radius As Integer) As GraphicsPath
        Dim diameter = Math.Max(1, Math.Min(radius * 2, Math.Min(bounds.Width, bounds.Height)))
        Dim path As New GraphicsPath()
        path.AddArc(bounds.X, bounds.Y, diameter, diameter, 180, 90)
        path.AddArc(bounds.Right - diameter, bounds.Y, diameter, diameter, 270, 90)
        path.AddArc(bounds.Right - diameter, bounds.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(bounds.X, bounds.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ' Clips a control to rounded corners, as LoadingForm does for itself.
    Friend Sub ClipRounded(target As Control, radius As Integer)
        Using path = RoundedRect(New Rectangle(0, 0, target.Width, target.Height), radius)
            target.Region = New Region(path)
        End Using
    End Sub

    ' Draws a control's thin rounded border inside that clip.
    Friend Sub DrawBorder(g As Graphics, target As Control, radius As Integer, color As Color)
        g.SmoothingMode = SmoothingMode.AntiAlias
        Using path = RoundedRect(New Rectangle(0, 0, target.Width - 1, target.Height - 1), radius),
              pen As New Pen(color)
            g.DrawPath(pen, path)
        End Using
    End Sub
End Module

''' <summary>The panel holding the login fields: its BackColor as a rounded card with a thin red border.</summary>
Friend Class PremiumCard
    Inherits Panel

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ClipRounded(Me, 18)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        DrawBorder(e.Graphics, Me, 18, Color.FromArgb(170, 235, 31, 42))
    End Sub
End Class

''' <summary>A TextBox that shows PlaceholderText, dimmed, while it is empty. Its Text stays empty meanwhile.</summary>
Friend Class PremiumTextBox
    Inherits TextBox

    Public Property PlaceholderText As String = ""

    Protected Overrides Sub OnTextChanged(e As EventArgs)
        MyBase.OnTextChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        ' WM_PAINT: the placeholder is drawn over the box the base has just painted.
        If m.Msg = &HF AndAlso TextLength = 0 AndAlso PlaceholderText <> "" Then
            Using g = CreateGraphics()
                TextRenderer.DrawText(g, PlaceholderText, Font, ClientRectangle, Color.FromArgb(120, 126, 136), TextFormatFlags.NoPadding Or TextFormatFlags.VerticalCenter)
            End Using
        End If
    End Sub
End Class

''' <summary>A rounded frame around one borderless text box, Input.</summary>
Friend Class PremiumInput
    Inherits Panel

    Public ReadOnly Property Input As New PremiumTextBox() With {
        .BorderStyle = BorderStyle.None,
        .BackColor = FieldFill,
        .ForeColor = Color.White
    }

    Public Sub New()
        Controls.Add(Input)
    End Sub

    Public Property IsPassword As Boolean
        Get
            Return Input.UseSystemPasswordChar
        End Get
        Set(value As Boolean)
            Input.UseSystemPasswordChar = value
        End Set
    End Property

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ClipRounded(Me, 10)
    End Sub

    Protected Overrides Sub OnLayout(e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' The box's height follows its font, so it is centred again whenever that changes.
        Input.SetBounds(14, (Height - Input.Height) \ 2, Width - 28, Input.Height)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(Input.BackColor)
        DrawBorder(e.Graphics, Me, 10, FieldEdge)
    End Sub
End Class

''' <summary>The login button: a rounded fill in its BackColor with its Text centred, dimmed while disabled.</summary>
Friend Class PremiumLoginButton
    Inherits Button

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ClipRounded(Me, 10)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        e.Graphics.Clear(If(Enabled, BackColor, ControlPaint.Dark(BackColor)))
        TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, If(Enabled, ForeColor, Color.Silver), TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub
End Class

''' <summary>A link button: its Glyph at the left, then its Text's two lines, title and subtitle.</summary>
Friend Class PremiumActionButton
    Inherits Button

    Public Property Glyph As PremiumGlyph

    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ClipRounded(Me, 10)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.Clear(FieldFill)
        DrawBorder(g, Me, 10, FieldEdge)

        Dim icon As New Rectangle(16, (Height - 28) \ 2, 28, 28)
        Select Case Glyph
            Case PremiumGlyph.WhatsApp
                Using badge As New SolidBrush(Color.FromArgb(37, 211, 102)), pen As New Pen(Color.White, 2.0F)
                    g.FillEllipse(badge, icon)
                    icon.Inflate(-7, -7)
                    g.DrawEllipse(pen, icon)
                End Using
            Case PremiumGlyph.Website
                Using pen As New Pen(ForeColor, 1.6F)
                    g.DrawEllipse(pen, icon)
                    g.DrawEllipse(pen, icon.X + 8, icon.Y, icon.Width - 16, icon.Height)
                    g.DrawLine(pen, icon.X, icon.Y + icon.Height \ 2, icon.Right, icon.Y + icon.Height \ 2)
                End Using
        End Select

        Dim textLeft = If(Glyph = PremiumGlyph.None, 16, 56)
        Dim lines = Text.Split({Environment.NewLine}, 2, StringSplitOptions.None)
        Dim half As New Rectangle(textLeft, 0, Width - textLeft - 8, Height \ 2)
        TextRenderer.DrawText(g, lines(0), Font, half, ForeColor, TextFormatFlags.Bottom)
        If lines.Length > 1 Then
            half.Y = Height \ 2
            TextRenderer.DrawText(g, lines(1), Font, half, Color.FromArgb(150, 158, 170), TextFormatFlags.Top)
        End If
    End Sub
End Class
