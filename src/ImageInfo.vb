''' <summary>
''' Reads an image file's size for Formatting.ImageWidth; the file is released once Load returns.
''' </summary>
Public Class ImageInfo
    Private iWidth As Integer

    Public ReadOnly Property Width() As Integer
        Get
            Return iWidth
        End Get
    End Property

    Public Sub Load(ByVal fullpath As String)
        Using img As System.Drawing.Image = System.Drawing.Image.FromFile(fullpath)
            iWidth = img.Width
        End Using
    End Sub
End Class
