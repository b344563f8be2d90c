' Generates thumbnail images for a web application with System.Drawing, optionally rotating the
' source first and stamping a semi-transparent watermark image; it also rotates image files in
' place and matches thumbnail names to originals. An instance is set up through its properties
' (size, watermark flag, watermark file path, suffix) before GenerateThumbNail is called. That
' method reads the ThumbNailSize field and passes the finished bitmap to OverlayImage, which
' centres the watermark against the same field. Progress and errors go to the ASP.NET request
' trace, so GenerateThumbNail, and isThumbnailFolder with a relative path, need a current
' HttpContext. The Shared members work on paths and names alone and touch no instance state.
Imports System.Drawing
Imports System.Web

Public Class ImageResize
    Private bWatermark As Boolean
    Private ThumbNail_watermark As String
    Private WatermarkImage As String
    Private ThumbNailSuffix As String
    ''' <summary>
    ''' Width and Height of the thumbnail; a Height of zero or less makes GenerateThumbNail prorate
    ''' the height from the width. OverlayImage and OverlayText place their drawing against this
    ''' size, not the size of the image they draw on.
    ''' </summary>
    Private ThumbNailSize As Size

    Public Property UseWatermark() As Boolean
        Get
            Return bWatermark
        End Get
        Set(ByVal value As Boolean)
            bWatermark = value
        End Set
    End Property

    Public Property Thumbnailwatermark() As String
        Get
            Return ThumbNail_watermark
        End Get
        Set(ByVal value As String)
            ThumbNail_watermark = value
        End Set
    End Property

    Public Property Thumbnail_suffix() As String
        Get
            Return ThumbNailSuffix
        End Get
        Set(ByVal value As String)
            ThumbNailSuffix = value
        End Set
    End Property

    Public Property Thumbnail_size() As Size
        Get
            Return ThumbNailSize
        End Get
        Set(ByVal value As Size)
            ThumbNailSize = value
        End Set
    End Property


    Public Property Watermark_Image() As String
        Get
            Return WatermarkImage
        End Get
        Set(ByVal value As String)
            WatermarkImage = value
        End Set
    End Property

    ''' <summary>
    ''' Tests for existence of a sub-folder (named 'thumbnails')
    ''' </summary>
    ''' <param name="FolderName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function isThumbnailFolder(ByVal FolderName As String, Optional ByVal full_path As Boolean = False) As Boolean
        ' Returns True when any direct sub-folder's name contains "thumbnails" as a case-sensitive
        ' substring, so "old_thumbnails" also matches; the folder itself is not tested. A relative
        ' or virtual FolderName is mapped through the current request's server unless full_path is
        ' True. A missing or unreadable folder makes GetDirectories throw, which is swallowed, so
        ' the result is then False.
        Dim bOK As Boolean = False
        'see if thumbnil folder exists
        Dim sFolder As String = ""
        If full_path = False Then
            sFolder = System.Web.HttpContext.Current.Server.MapPath(FolderName)
        Else
            sFolder = FolderName
        End If

        'see if thumbnail directory exists
        Dim di As New IO.DirectoryInfo(sFolder)
        Try
            Dim aryDi As IO.DirectoryInfo() = di.GetDirectories
            Dim Dir As IO.DirectoryInfo
            For Each Dir In aryDi
                If Dir.Name.IndexOf("thumbnails") >= 0 Then
                    bOK = True
                End If
            Next
        Catch ex As Exception
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' THUMBNAIL GENERATION
    ''' </summary>
    ''' <param name="sPhysicalPath_orig"></param>
    ''' <param name="sPhysicalPath_thumb"></param>
    ''' <param name="sOrgFileName"></param>
    ''' <param name="sThumbNailFileName"></param>
    ''' <param name="oFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GenerateThumbNail(ByVal sPhysicalPath_orig As String, ByVal sPhysicalPath_thumb As String, ByVal sOrgFileName As String, ByVal sThumbNailFileName As String, ByVal oFormat As System.Drawing.Imaging.ImageFormat, Optional ByVal rotateClockwise As Boolean = False, Optional ByVal rotateCounterClockwise As Boolean = False, Optional ByVal rotateFlipVertical As Boolean = False) As Boolean
        ' The source is opened before the Try, so a missing or unreadable original throws to the
        ' caller instead of returning False. setHeight keeps the configured height so the Finally
        ' block can restore it after proration.
        Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(IO.Path.Combine(sPhysicalPath_orig, sOrgFileName))
        Dim setHeight As Integer = ThumbNailSize.Height
        Try
            'check for image rotation
            If rotateFlipVertical = True Then
                ' Only one rotation is applied: flip-vertical (a 180-degree turn) wins over
                ' clockwise, which wins over counter-clockwise. Rotation happens before the ratio
                ' below, so proration uses the turned width; a 600x400 original turned clockwise
                ' becomes 400x600, and Width 150 then gives a ratio of 0.375 and a height of 225.
                img.RotateFlip(System.Drawing.RotateFlipType.Rotate180FlipNone)
                HttpContext.Current.Trace.Write("rotating image flip-vertical: " & sPhysicalPath_thumb & "\" & sThumbNailFileName)
            ElseIf rotateClockwise = True Then
                img.RotateFlip(System.Drawing.RotateFlipType.Rotate90FlipNone)
                HttpContext.Current.Trace.Write("rotating image clockwise: " & sPhysicalPath_thumb & "\" & sThumbNailFileName)
            ElseIf rotateCounterClockwise = True Then
                img.RotateFlip(System.Drawing.RotateFlipType.Rotate270FlipNone)
                HttpContext.Current.Trace.Write("rotating image counter-clock: " & sPhysicalPath_thumb & "\" & sThumbNailFileName)
            End If
            '300 - get ratio to shrink image  
            Dim height As Integer = ThumbNailSize.Height 'default to square - set to 0 to prorate
            ' A configured height above zero stretches the whole image to exactly Width x Height,
            ' ignoring its aspect ratio.
            If height <= 0 Then
                Dim prct As Double = ThumbNailSize.Width / img.Width
                HttpContext.Current.Trace.Write("generateThumbnail", "widthpct=" & prct)
                height = CInt(img.Height * prct)
                ' Writes the prorated height into the field for the drawing, the watermark and the
                ' fallback below; Finally puts the set height back, so the next image is prorated
                ' again. For example, Width 150 and a 600x400 original give a ratio of 0.25 and a
                ' height of 100.
                ThumbNailSize.Height = height
            End If
            HttpContext.Current.Trace.Write("generateThumbnail", "width=" & ThumbNailSize.Width & ", height=" & height)
            ' The thumbnail keeps the source pixel format, and the rotated source is scaled into
            ' the full rectangle using fast rather than high-quality settings.
            Dim newImg As System.Drawing.Image = New System.Drawing.Bitmap(ThumbNailSize.Width, ThumbNailSize.Height, img.PixelFormat)
            Dim oGraphic As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(newImg)
            '400 - draw with specified quality
            oGraphic.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighSpeed
            oGraphic.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighSpeed
            oGraphic.InterpolationMode = Drawing2D.InterpolationMode.Default

            Dim oRect As New System.Drawing.Rectangle(0, 0, ThumbNailSize.Width, ThumbNailSize.Height)
            oGraphic.DrawImage(img, oRect)

            '500 - apply watermark logo / text
            If Me.bWatermark = True Then OverlayImage(newImg)

            '600 - save and dispose
            newImg.Save(IO.Path.Combine(sPhysicalPath_thumb, sThumbNailFileName), oFormat)
            ' Disposal here happens only on the success path; img is set to Nothing so the Finally
            ' block does not dispose it a second time.
            newImg.Dispose()
            newImg = Nothing
            img.Dispose()
            img = Nothing
            oGraphic.Dispose()
            oGraphic = Nothing
            oRect = Nothing
            Return True
        Catch ex As Exception
            ' Any failure in drawing, watermarking or saving lands here and falls back to GDI+
            ' GetThumbnailImage at the current ThumbNailSize, without a watermark. The Finally
            ' block has not yet run, so a prorated height is still in the field. If the failure
            ' came after img was released on the success path, img is Nothing, the fallback is
            ' skipped and the method returns False.
            HttpContext.Current.Trace.Warn("GenerateThumbNail", "Error: " & ex.Message & "; file=" & sOrgFileName & "; " & ex.StackTrace)
            If Not img Is Nothing Then
                Try
                    '200
                    Dim thumbnail As System.Drawing.Image
                    thumbnail = img.GetThumbnailImage(Me.ThumbNailSize.Width, Me.ThumbNailSize.Height, Nothing, Nothing)
                    thumbnail.Save(IO.Path.Combine(sPhysicalPath_thumb, sThumbNailFileName), oFormat)
                    thumbnail.Dispose()
                    Return True
                Catch ex2 As Exception
                    HttpContext.Current.Trace.Warn("GenerateThumbNail", "Error2: " & ex2.Message & "; file=" & sOrgFileName & "; " & ex2.StackTrace)
                    Return False
                End Try
            End If
        Finally
            ' Also runs after the Returns in the Try and Catch blocks; on the fallback path this
            ' is where img gets disposed.
            ThumbNailSize.Height = setHeight
            If Not img Is Nothing Then img.Dispose()
        End Try
        Return False
    End Function

    ''' <summary>
    ''' CREATE A DIRECTORY STRUCTURE
    ''' </summary>
    ''' <param name="sPhysicalPath_thumb"></param>
    ''' <remarks></remarks>
    Public Sub createFolder(ByVal sPhysicalPath_thumb As String)
        ' DirectoryInfo.Create also creates any missing parent folders; an existing folder is left
        ' as it is.
        Dim fi As New System.IO.DirectoryInfo(sPhysicalPath_thumb)
        If fi.Exists = False Then
            fi.Create()
        End If
        fi = Nothing
    End Sub

#Region "image overlay methods"
    ''' <summary>
    ''' OVERLAY A WATERMARK IMAGE ON TO THE PASSED IN IMAGE
    ''' </summary>
    ''' <param name="imgPhoto">image being overlayed</param>
    ''' <remarks></remarks>
    Public Sub OverlayImage(ByRef imgPhoto As Image)
        Dim objGraphic As Graphics
        Dim objImageAppr As Imaging.ImageAttributes
        Dim objMapColor As Imaging.ColorMap
        Dim mapColor() As Imaging.ColorMap

        ' The watermark file is read from WatermarkImage on every call and disposed at the end.
        ' The passed image is drawn on in place, so its caller keeps ownership of it.
        Dim oWatermark As System.Drawing.Image = System.Drawing.Image.FromFile(Me.WatermarkImage)
        Dim iWmWidth As Integer = oWatermark.Width
        Dim iWmHeight As Integer = oWatermark.Height

        objGraphic = Graphics.FromImage(imgPhoto)
        objImageAppr = New Imaging.ImageAttributes()
        objMapColor = New Imaging.ColorMap()
        ' Watermark pixels that are exactly opaque pure green are remapped to fully transparent,
        ' so that colour acts as a cut-out key.
        objMapColor.OldColor = Color.FromArgb(255, 0, 255, 0)
        objMapColor.NewColor = Color.FromArgb(0, 0, 0, 0)
        mapColor = New Imaging.ColorMap() {objMapColor}

        objImageAppr.SetRemapTable(mapColor, Imaging.ColorAdjustType.Bitmap)
        Dim colorMatrixElements(4)() As Single
        colorMatrixElements(0) = New Single() {1.0F, 0.0F, 0.0F, 0.0F, 0.0F}
        colorMatrixElements(1) = New Single() {0.0F, 1.0F, 0.0F, 0.0F, 0.0F}
        colorMatrixElements(2) = New Single() {0.0F, 0.0F, 1.0F, 0.0F, 0.0F}
        ' Scales each watermark pixel's alpha by 0.35 while leaving red, green and blue unchanged,
        ' so the logo shows at 35 percent of its own opacity.
        colorMatrixElements(3) = New Single() {0.0F, 0.0F, 0.0F, 0.35F, 0.0F} '.35 = transparency 
        colorMatrixElements(4) = New Single() {0.0F, 0.0F, 0.0F, 0.0F, 1.0F}

        Dim wmColorMatrix As New Imaging.ColorMatrix(colorMatrixElements)
        objImageAppr.SetColorMatrix(wmColorMatrix, Imaging.ColorMatrixFlag.Default, Imaging.ColorAdjustType.Bitmap)

        ' Centres the watermark at its natural size against ThumbNailSize, clamping to the
        ' top-left edge when the watermark is larger. For a 150x100 thumbnail and a 200x50
        ' watermark, x is -25 and is clamped to 0, y is 25, and the 50 overhanging pixels on the
        ' right are cut off by the image edge.
        Dim x As Integer = CInt((ThumbNailSize.Width - iWmWidth) / 2)
        Dim y As Integer = CInt((ThumbNailSize.Height - iWmHeight) / 2)
        If x < 0 Then x = 0
        If y < 0 Then y = 0

        objGraphic.DrawImage(oWatermark, New Rectangle(x, y, iWmWidth, iWmHeight), 0, 0, iWmWidth, iWmHeight, GraphicsUnit.Pixel, objImageAppr)

        objGraphic.Dispose()
        oWatermark.Dispose()
    End Sub

    ''' <summary>
    ''' OVERLAY THE PASSED IN TEXT ONTO THE GRAPPHIC OBJECT
    ''' </summary>
    ''' <param name="oGraphic">graphic object to be overlayed</param>
    ''' <param name="OverlayText">text to be overlayed</param>
    ''' <param name="OverlayFont">font used for the text overlay</param>
    ''' <param name="OverlayColor">color for text overlay</param>
    ''' <remarks></remarks>
    Public Sub OverlayText(ByRef oGraphic As Graphics, ByVal OverlayText As String, ByVal OverlayFont As Font, ByVal OverlayColor As Color, ByVal AddAlpha As Boolean, ByVal AddShadow As Boolean, ByVal Position As ContentAlignment)
        Dim oText As SolidBrush

        'create brush and fill in color
        If AddAlpha = True Then
            ' Alpha 150 of 255 makes the text roughly 59 percent opaque; otherwise the colour's
            ' own alpha is used.
            oText = New SolidBrush(Color.FromArgb(150, OverlayColor))
        Else
            oText = New SolidBrush(OverlayColor)
        End If

        ' Text runs vertically downward from y = 10 in a column hugging the right edge of
        ' ThumbNailSize; for Width 150 and a font height of 12, x is 136.
        Dim x As Single = ThumbNailSize.Width - OverlayFont.Height - 2
        Dim y As Single = 10
        Dim strFormat As New StringFormat(StringFormatFlags.DirectionVertical)

        If AddShadow Then
            'darkgray looks horrible. black has too much contrast
            Dim shadowBrush As SolidBrush
            ' The shadow is drawn first, one pixel up and left, so the main text covers it; with
            ' AddAlpha it is black at alpha 200, otherwise opaque dark gray.
            If AddAlpha = True Then
                shadowBrush = New SolidBrush(Color.FromArgb(200, Color.Black))
            Else
                shadowBrush = New SolidBrush(Color.DarkGray)
            End If
            'shadow the text slightly
            oGraphic.DrawString(OverlayText, OverlayFont, shadowBrush, x - 1, y - 1, strFormat)
            shadowBrush.Dispose()
        End If

        'write text out to graphic object
        oGraphic.DrawString(OverlayText, OverlayFont, oText, x, y, strFormat)
        oText.Dispose()
        strFormat.Dispose()
    End Sub
#End Region

#Region "rotate a picture"
    Public Shared Function rotateImage(ByVal full_imagename As String, Optional ByVal rotate_clockwise As Boolean = True, Optional ByVal rotate_flipVertical As Boolean = False) As Boolean
        ' Overwrites the file with a rotated copy and returns True; a missing file or any failure
        ' inside the Try returns False, with the error written to the request trace. With default
        ' arguments the image turns 90 degrees clockwise; flip-vertical takes precedence, and
        ' passing rotate_clockwise False turns it counter-clockwise.
        Dim bOK As Boolean = False
        If Len(full_imagename) > 0 Then
            ' Normalises forward slashes and backslashes, doubled or not, to single directory
            ' separators of this system before the existence check.
            full_imagename = Replace(Replace(full_imagename, "/", "\"), "\", IO.Path.DirectorySeparatorChar)
            full_imagename = Replace(full_imagename, IO.Path.DirectorySeparatorChar & IO.Path.DirectorySeparatorChar, IO.Path.DirectorySeparatorChar)
        End If
        Dim image_info As New IO.FileInfo(full_imagename)
        If image_info.Exists Then
            Dim imgOld As System.Drawing.Image = Nothing
            Try
                '1 - set up
                imgOld = System.Drawing.Image.FromFile(full_imagename)
                If rotate_flipVertical = True Then
                    imgOld.RotateFlip(Drawing.RotateFlipType.Rotate180FlipNone)
                ElseIf rotate_clockwise Then
                    imgOld.RotateFlip(Drawing.RotateFlipType.Rotate90FlipNone)
                Else
                    imgOld.RotateFlip(Drawing.RotateFlipType.Rotate270FlipNone)
                End If
                ' Image.FromFile keeps the file locked until the image is disposed, so the rotated
                ' picture is copied into a separate bitmap of the turned dimensions, drawn at high
                ' quality, which can still be saved after imgOld is gone.
                Dim imgNew As System.Drawing.Image = New System.Drawing.Bitmap(imgOld.Width, imgOld.Height, imgOld.PixelFormat)
                Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(imgNew)

                '2 -  draw with quality
                g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

                Dim oRect As New System.Drawing.Rectangle(0, 0, imgOld.Width, imgOld.Height)
                g.DrawImage(imgOld, oRect)

                '4 - save and dispose
                Dim oFormat As Drawing.Imaging.ImageFormat = Imaging.ImageFormat.Jpeg
                ' The save format comes from a case-sensitive search of the whole path: ".gif" or
                ' ".bmp" anywhere after the first character selects that format, and everything
                ' else, PNG included, is saved as JPEG.
                If full_imagename.IndexOf(".gif") > 0 Then
                    oFormat = Imaging.ImageFormat.Gif
                ElseIf full_imagename.IndexOf(".bmp") > 0 Then
                    oFormat = Imaging.ImageFormat.Bmp
                End If
                'release the source file before overwriting it
                imgOld.Dispose()
                imgOld = Nothing
                imgNew.Save(full_imagename, oFormat)

                'clean up
                imgNew.Dispose()
                imgNew = Nothing
                g.Dispose()
                g = Nothing
                oRect = Nothing
                bOK = True
            Catch ex As Exception
                HttpContext.Current.Trace.Warn("rotateImage", "file=" & full_imagename & ", ERROR: " & ex.Message & "; " & ex.StackTrace)
                ' If the failure came after imgOld was released, it is already Nothing and nothing
                ' is disposed here.
                If Not imgOld Is Nothing Then imgOld.Dispose()
            End Try
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Tests for a thumbnail & related original image
    ''' </summary>
    ''' <param name="thumbName">thumb image name</param>
    ''' <param name="aOrig">arraylist of images</param>
    ''' <returns></returns>
    ''' <remarks>Note: passed arraylist of original images that have 'suffix' removed</remarks>
    Public Shared Function thumb_matchOrig(ByVal thumbName As String, ByVal aOrig As ArrayList, ByVal thumb_suffix As String) As Boolean
        ' The suffix is inserted before every dot of each original name and the result is compared
        ' case-insensitively with thumbName. For "photo.jpg" and suffix "_t" the candidate is
        ' "photo_t.jpg"; "a.b.jpg" would become "a_t.b_t.jpg". An empty list, or no match, returns
        ' False.
        Dim bOK As Boolean = False
        Dim sOrgImage_withSuffix As String

        For ip As Integer = 0 To aOrig.Count - 1
            sOrgImage_withSuffix = Replace(aOrig(ip), ".", thumb_suffix & ".")
            If LCase(thumbName) = LCase(sOrgImage_withSuffix) Then
                'thumbnail matches at least 1 original image
                Return True
            End If
        Next
        Return bOK
    End Function
#End Region
End Class
