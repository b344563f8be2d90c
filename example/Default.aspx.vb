''' <summary>
''' Uploads an image into /upload, shows its thumbnail and the original's width, logs the upload,
''' and lists the log entries.
''' </summary>
Public Class DefaultPage
    Inherits System.Web.UI.Page

    Protected fileUpload As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents btnUpload As Button
    Protected litError As Literal
    Protected pnlImage As Panel
    Protected imgThumb As Image
    Protected lblWidth As Label
    Protected drpLogs As DropDownList

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' Runs before btnUpload_Click on a postback, so the entry logged by an upload shows in the
        ' list only from the next request on.
        Formatting.populate_generic(drpLogs, "Logs", "id", "issue")
    End Sub

    Private Sub btnUpload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpload.Click
        Dim saved As String = New Formatting().UploadImage(fileUpload, "/upload", litError, imgThumb, pnlImage)
        ' Either value means no file was saved; any other result is the saved file's name, used
        ' below for the source, the thumbnail and the log.
        If saved = "" OrElse saved = "**error**" Then Return

        Dim folder As String = Server.MapPath("/upload")
        Dim thumbs As String = IO.Path.Combine(folder, "thumbnails")
        Dim resizer As New ImageResize With {.Thumbnail_size = New System.Drawing.Size(150, 0)}
        resizer.createFolder(thumbs)
        ' The thumbnail keeps the original's file name inside the thumbnails folder, and the
        ' thumbnail URL set next relies on that.
        resizer.GenerateThumbNail(folder, thumbs, saved, saved, System.Drawing.Imaging.ImageFormat.Jpeg)
        imgThumb.ImageUrl = "/upload/thumbnails/" & saved
        lblWidth.Text = "Original width: " & Formatting.ImageWidth(IO.Path.Combine(folder, saved)) & " px"
        DataUtil.writeLog("uploaded " & saved, Request.Path)
    End Sub
End Class
