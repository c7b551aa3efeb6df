' Downloads a remote login background, scales it to the requested size and applies it to the login
' form. LoadBackgroundAsync returns Nothing on any failure, so a caller can keep the existing
' look, and Apply installs whatever image it is given.
Imports System.Drawing.Drawing2D
Imports System.Net.Http

Friend Enum PremiumGlyph
    None
    WhatsApp
    Website
End Enum

Friend Module VisualBootstrap
    Private Const RemoteBackgroundUrl As String = "https://downloads.example/Images/MainLoginV2Image.png?v=2.0.11-single"

    Public Sub Apply(form As LoginForm, background As Image)
        form.BackgroundImage = background
        form.BackgroundImageLayout = ImageLayout.Stretch
        form.BackColor = Color.Black
        ' Passing True also repaints child controls, so they redraw over the new background.
        form.Invalidate(True)
    End Sub

    Private Function CreateBackground(source As Image, target As Size) As Image
        ' A non-positive size would make an empty bitmap invalid, so an unscaled copy is returned
        ' instead.
        If target.Width <= 0 OrElse target.Height <= 0 Then Return New Bitmap(source)

        ' A separate bitmap is needed because the source image is disposed as soon as this
        ' returns.
        Dim resizedImage As New Bitmap(target.Width, target.Height)
        Using g As Graphics = Graphics.FromImage(resizedImage)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.SmoothingMode = SmoothingMode.HighQuality
            g.DrawImage(source, New Rectangle(0, 0, target.Width, target.Height))
        End Using
        Return resizedImage
    End Function

    Public Async Function LoadBackgroundAsync(target As Size) As Task(Of Image)
        Try
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(10)
                client.DefaultRequestHeaders.UserAgent.ParseAdd("GalviTo/2.0.11")
                ' no-cache and no-store ask caches along the way to serve a fresh image each time.
                client.DefaultRequestHeaders.CacheControl = New Headers.CacheControlHeaderValue() With {
                    .NoCache = True,
                    .NoStore = True
                }

                Dim imageBytes As Byte() = Await client.GetByteArrayAsync(RemoteBackgroundUrl)
                ' Responses under 1024 bytes are not treated as a usable image.
                If imageBytes Is Nothing OrElse imageBytes.Length < 1024 Then Return Nothing

                Using stream As New IO.MemoryStream(imageBytes)
                    Using sourceImage As Image = Image.FromStream(stream)
                        Return CreateBackground(sourceImage, target)
                    End Using
                End Using
            End Using
        Catch
            ' Timeouts, HTTP errors and undecodable data all end here as Nothing rather than an
            ' exception.
            Return Nothing
        End Try
    End Function
End Module
