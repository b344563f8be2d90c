Imports System.Drawing
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>
''' Formatting.UploadImage as a user meets it: a multipart upload to the example site that
''' example/start runs on 127.0.0.1:8080.
''' </summary>
Public Class ExampleTests
    Private Shared ReadOnly Site As New Uri("http://127.0.0.1:8080/Default.aspx")

    ''' <summary>
    ''' Hosted runs before every test so that the DataUtil query in the first test reads its
    ''' settings the way the web application itself would.
    ''' </summary>
    Public Sub New()
        Hosted()
    End Sub

    Private Shared Function Served(ByVal path As String) As HttpResponseMessage
        Using client As New HttpClient()
            ' The call blocks on Result and hands back the response unread, so a caller can check
            ' its status code or read its content.
            Return client.GetAsync(New Uri(Site, path)).Result
        End Using
    End Function

    Private Shared Function ServedImageSize(ByVal path As String) As Size
        ' The image is decoded from the response body, so the size compared is that of the file
        ' the server actually serves.
        Using img As Image = Image.FromStream(Served(path).Content.ReadAsStreamAsync().Result)
            Return img.Size
        End Using
    End Function

    Private Shared Function Upload(ByVal fileName As String, ByVal content As Byte()) As String
        Using client As New HttpClient()
            Dim form As New MultipartFormDataContent()
            Dim page As String = client.GetStringAsync(Site).Result
            ' Posting back needs the page's hidden fields, so the page is fetched first and each
            ' hidden input is copied into the form as a name/value pair; the pattern matches only
            ' inputs whose attributes come in the order type, name, id, value.
            For Each field As Match In Regex.Matches(page, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
                form.Add(New StringContent(field.Groups(2).Value), field.Groups(1).Value)
            Next
            ' This field names the button that was pressed, with its caption as the value.
            form.Add(New StringContent("Upload"), "btnUpload")
            form.Add(New ByteArrayContent(content), "fileUpload", fileName)
            ' The HTML of the page after the postback is returned, and the assertions search it
            ' for messages and links.
            Return client.PostAsync(Site, form).Result.Content.ReadAsStringAsync().Result
        End Using
    End Function

    <Fact>
    Public Sub UploadSavesTheImageItsThumbnailAndALogEntry()
        ' A fresh stamp keeps the file name, and so its log row, apart from earlier runs.
        Dim stamp As String = Guid.NewGuid().ToString("N")
        Dim jpeg As String = SaveImage(Path.Combine(NewFolder(), "a.jpg"), 300, 200, Color.Orange, Imaging.ImageFormat.Jpeg)
        Dim page As String = Upload("my photo " & stamp & ".jpg", File.ReadAllBytes(jpeg))

        ' The site is expected to turn the space into an underscore: "my photo X.jpg" is saved as
        ' "my_photo_X.jpg".
        Dim saved As String = "my_photo_" & stamp & ".jpg"
        Assert.Contains("/upload/thumbnails/" & saved, page)
        Assert.Contains("Original width: 300 px", page)
        Assert.Equal(New Size(300, 200), ServedImageSize("/upload/" & saved))
        ' The 300x200 original gives a 150x100 thumbnail, which keeps its 3:2 ratio.
        Assert.Equal(New Size(150, 100), ServedImageSize("/upload/thumbnails/" & saved))
        ' The log row is found by its issue text; Rows(0) throws if the upload wrote no row.
        Dim logs As DataSet = New DataUtil().GetDataSetQry("SELECT location FROM Logs WHERE issue = 'uploaded " & saved & "'", "logs")
        Assert.Equal("/Default.aspx", logs.Tables("logs").Rows(0)("location"))
    End Sub

    <Fact>
    Public Sub UploadOfTextIsRefused()
        Dim page As String = Upload("notes.txt", System.Text.Encoding.ASCII.GetBytes("no image"))
        Assert.Contains("Unable to upload the file", page)
        ' A refused file must not be saved at all, so requesting it gives 404.
        Assert.Equal(Net.HttpStatusCode.NotFound, Served("/upload/notes.txt").StatusCode)
    End Sub
End Class
