Imports System.Drawing

''' <summary>
''' A request context for the code that traces through HttpContext.Current, and a scratch folder.
''' </summary>
Module TestSupport
    ' Once System.Web starts, Mono reads settings as a web application would: from Web.config (a
    ' copy of App.config) in the application's folder, which these values name.
    Sub Hosted()
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory & "/")
    End Sub

    Function NewContext() As Web.HttpContext
        Hosted()
        Web.HttpContext.Current = New Web.HttpContext(New Web.Hosting.SimpleWorkerRequest("default.aspx", "", New StringWriter()))
        Return Web.HttpContext.Current
    End Function

    Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "welraria-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Function SaveImage(ByVal file As String, ByVal width As Integer, ByVal height As Integer, ByVal fill As Color, ByVal format As Imaging.ImageFormat) As String
        Using bmp As New Bitmap(width, height)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(fill)
            End Using
            bmp.Save(file, format)
        End Using
        Return file
    End Function
End Module
