Imports System.Drawing

Public Class ImageResizeTests
    Public Sub New()
        ' Each test gets a current HttpContext, which the ImageResize code reaches through
        ' HttpContext.Current.
        NewContext()
    End Sub

    Private Shared Function SizeOf(ByVal file As String) As Size
        ' Disposing the image on return closes the file, so later steps can overwrite or delete
        ' it.
        Using img As Image = Image.FromFile(file)
            Return img.Size
        End Using
    End Function

    <Fact>
    Public Sub Thumbnails()
        Dim folder As String = NewFolder()
        Dim thumbs As String = Path.Combine(folder, "thumbnails")
        SaveImage(Path.Combine(folder, "a.jpg"), 600, 400, Color.Blue, Imaging.ImageFormat.Jpeg)
        Dim resizer As New ImageResize
        ' The check is false until the thumbnails subfolder exists.
        Assert.False(resizer.isThumbnailFolder(folder, True))
        resizer.createFolder(thumbs)
        Assert.True(resizer.isThumbnailFolder(folder, True))

        ' With both sides nonzero the thumbnail is exactly 60x60, whatever the source's 3:2 ratio.
        resizer.Thumbnail_size = New Size(60, 60)
        Assert.True(resizer.GenerateThumbNail(folder, thumbs, "a.jpg", "fixed.jpg", Imaging.ImageFormat.Jpeg))
        Assert.Equal(New Size(60, 60), SizeOf(Path.Combine(thumbs, "fixed.jpg")))

        ' A zero height means prorate: the 600x400 source scaled to width 150 gives 400*150/600 =
        ' 100.
        resizer = New ImageResize With {.Thumbnail_size = New Size(150, 0)}
        Assert.True(resizer.GenerateThumbNail(folder, thumbs, "a.jpg", "prorated.jpg", Imaging.ImageFormat.Jpeg))
        Assert.Equal(New Size(150, 100), SizeOf(Path.Combine(thumbs, "prorated.jpg")))

        ' The same resizer prorates the next image again, here turned to portrait.
        Assert.True(resizer.GenerateThumbNail(folder, thumbs, "a.jpg", "turned.jpg", Imaging.ImageFormat.Jpeg, True))
        ' With the last argument True the source becomes 400x600, so width 150 gives height
        ' 600*150/400 = 225.
        Assert.Equal(New Size(150, 225), SizeOf(Path.Combine(thumbs, "turned.jpg")))

        Dim logo As String = SaveImage(Path.Combine(folder, "logo.png"), 20, 20, Color.Red, Imaging.ImageFormat.Png)
        resizer = New ImageResize With {.Thumbnail_size = New Size(60, 60), .UseWatermark = True, .Watermark_Image = logo}
        ' PNG output keeps the pixel values exact, where JPEG would shift them.
        Assert.True(resizer.GenerateThumbNail(folder, thumbs, "a.jpg", "marked.png", Imaging.ImageFormat.Png))
        Using marked As New Bitmap(Path.Combine(thumbs, "marked.png"))
            ' Over the pure blue background, whose red value is 0, the centre must show a partial
            ' red from a blended logo while the corner stays free of it.
            Assert.InRange(CInt(marked.GetPixel(30, 30).R), 60, 120)
            Assert.InRange(CInt(marked.GetPixel(5, 5).R), 0, 20)
        End Using

        ' A missing source makes GenerateThumbNail throw rather than return False.
        Assert.ThrowsAny(Of Exception)(Function() resizer.GenerateThumbNail(folder, thumbs, "missing.jpg", "x.jpg", Imaging.ImageFormat.Jpeg))
    End Sub

    Private Shared Function BrightestRed(ByVal addAlpha As Boolean) As Integer
        Dim resizer As New ImageResize With {.Thumbnail_size = New Size(150, 100)}
        ' The whole 400x400 bitmap is scanned for its largest red value; on the black background
        ' only the drawn text can raise it.
        Dim brightest As Integer = 0
        Using bmp As New Bitmap(400, 400), font As New Font(FontFamily.GenericSansSerif, 12)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(Color.Black)
                ' libgdiplus turns vertical text about another point than GDI+ does, so the
                ' Graphics is shifted to keep the text on the bitmap; only its colour is checked.
                g.TranslateTransform(200, 200)
                resizer.OverlayText(g, "WelraRia", font, Color.White, addAlpha, False, ContentAlignment.TopRight)
            End Using
            For x As Integer = 0 To 399
                For y As Integer = 0 To 399
                    brightest = Math.Max(brightest, CInt(bmp.GetPixel(x, y).R))
                Next
            Next
        End Using
        Return brightest
    End Function

    <Fact>
    Public Sub OverlayTextDrawsWhiteOrTranslucentText()
        ' Plain white text reaches about 255, while with alpha it stays near half of that.
        Assert.InRange(BrightestRed(False), 250, 255)
        Assert.InRange(BrightestRed(True), 120, 160)
    End Sub

    <Fact>
    Public Sub RotateImageInPlace()
        Dim folder As String = NewFolder()
        SaveImage(Path.Combine(folder, "a.jpg"), 60, 40, Color.Green, Imaging.ImageFormat.Jpeg)
        ' The 60x40 file is rotated and rewritten in place, so it reads back as 40x60.
        Assert.True(ImageResize.rotateImage(folder & "\\a.jpg"))
        Assert.Equal(New Size(40, 60), SizeOf(Path.Combine(folder, "a.jpg")))
        ' Unlike GenerateThumbNail, a missing file gives False.
        Assert.False(ImageResize.rotateImage(Path.Combine(folder, "missing.jpg")))
    End Sub

    <Fact>
    Public Sub ThumbnailMatchesItsOriginal()
        Dim originals As New ArrayList From {"a.png", "Photo.jpg"}
        ' The "_t" suffix is removed and case is ignored, so "photo_t.jpg" matches "Photo.jpg"; a
        ' name without the suffix, or an empty list, does not match.
        Assert.True(ImageResize.thumb_matchOrig("photo_t.jpg", originals, "_t"))
        Assert.False(ImageResize.thumb_matchOrig("photo.jpg", originals, "_t"))
        Assert.False(ImageResize.thumb_matchOrig("photo_t.jpg", New ArrayList, "_t"))
    End Sub
End Class
