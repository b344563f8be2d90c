' Converts form input and raw values into values a database command can take: empty or unparseable
' input becomes DBNull or a caller-supplied default. The file also holds file, list-binding and
' upload helpers for pages. The getDb* overloads take either a raw object or a
' DropDownList/RadioButtonList and follow one pattern: try a conversion, flag a failure, then fall
' back. FileRename relies on FileExists and FileDelete before it moves a file. UploadImage saves a
' posted file under a mapped folder, reports problems through an optional Literal, and returns the
' saved name or the marker "**error**".
Imports System.IO.File
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web


Public Class Formatting
    ''' <summary>
    ''' Doubles every single quote and wraps the result in quotes, so O'Neil becomes 'O''Neil'.
    ''' </summary>
    Private Function ConvertQuotes(ByVal strWork) As String
        strWork = Strings.Replace(strWork, "'", "''")
        Return "'" & strWork & "'"
    End Function
    ''' <summary>
    ''' Gives DefaultIfNull for DBNull or zero-length input; Len(Nothing) is 0, so Nothing also gets
    ''' the default. Any other value is returned through implicit conversion to String.
    ''' </summary>
    Public Shared Function NotNull(ByVal Value As Object, Optional ByVal DefaultIfNull As Object = "") As String
        If Not IsDBNull(Value) Then
            If Len(Value) = 0 Then
                Return DefaultIfNull
            ElseIf Len(Value) = 0 Then
                Return DefaultIfNull
            Else
                Return Value
            End If
        Else
            Return DefaultIfNull
        End If
    End Function
    ''' <summary>
    ''' Only DBNull takes the default; any other value is judged by its own Boolean conversion.
    ''' </summary>
    Public Shared Function NullBoolean(ByVal Value As Object, Optional ByVal DefaultValue As Boolean = False) As Boolean
        If Not IsDBNull(Value) Then
            If Value Then
                Return True
            Else
                Return False
            End If
        Else
            Return DefaultValue
        End If
    End Function
    ''' <summary>
    ''' Nothing in defaultval means "no default", so a failed conversion then yields DBNull; callers
    ''' cannot get Nothing back. A string such as "12.7" fails Int32 parsing and falls back. A
    ''' Double 12.7 is rounded to 13.
    ''' </summary>
    Public Shared Function getDbIntNull(ByVal tmp As Object, Optional ByVal defaultval As Object = Nothing) As Object
        Dim i As Integer = 0
        Dim err_detected As Boolean = False
        Try
            i = Convert.ToInt32(tmp)
        Catch exc As System.Exception
            err_detected = True
        End Try
        If err_detected Then
            If Not defaultval Is Nothing Then
                Return (defaultval)
            End If
            Return System.DBNull.Value
        End If
        Return i
    End Function
    ''' <summary>
    ''' SelectedIndex of -1 means no selection and is treated like a failed conversion. A Nothing
    ''' list throws and is caught the same way.
    ''' </summary>
    Public Shared Function getDbIntNull(ByVal drp As System.Web.UI.WebControls.DropDownList, Optional ByVal defaultval As Object = Nothing) As Object
        Dim i As Integer = 0
        Dim err_detected As Boolean = False
        Try
            If drp.SelectedIndex > -1 Then
                ' The "-- Please Select --" item added by populate_generic has an empty value, so
                ' selecting it fails here and yields DBNull or the default.
                i = Convert.ToInt32(drp.SelectedItem.Value)
            Else
                err_detected = True
            End If
        Catch exc As System.Exception
            err_detected = True
        End Try
        If err_detected Then
            If Not defaultval Is Nothing Then
                Return (defaultval)
            End If
            Return System.DBNull.Value
        End If
        Return i
    End Function
    ''' <summary>
    ''' Same fallback rules as getDbIntNull. Strings are parsed with the current culture, so "3.5"
    ''' gives 3.5 under a culture that uses a dot separator.
    ''' </summary>
    Public Shared Function getDbDblNull(ByVal tmp As Object, Optional ByVal defaultval As Object = Nothing) As Object
        Dim i As Double = 0
        Dim err_detected As Boolean = False
        Try
            i = Convert.ToDouble(tmp)
        Catch exc As System.Exception
            err_detected = True
        End Try
        If err_detected Then
            If Not defaultval Is Nothing Then
                Return (defaultval)
            End If
            Return System.DBNull.Value
        End If
        Return i
    End Function

    ''' <summary>
    ''' Returns 1 or 0 and never DBNull; any failure gives 0. Text must be "True" or "False" to
    ''' parse, so "1" as a string gives 0, while a numeric 5 gives 1.
    ''' </summary>
    Public Shared Function getDbBit(ByVal tmp As Object) As Integer
        Dim yesno As Boolean = False
        Dim bit As Integer = 0

        Try
            yesno = Convert.ToBoolean(tmp)
            If yesno Then bit = 1
        Catch ex As Exception
            Return bit
        End Try
        Return bit
    End Function

    ''' <summary>
    ''' Goes through CInt first so numeric item values work: "1" or "2" give 1, "0" gives 0, and an
    ''' empty selection fails CInt and gives 0.
    ''' </summary>
    Public Shared Function getDbBit(ByVal rbl As System.Web.UI.WebControls.RadioButtonList) As Integer
        Dim yesno As Boolean = False
        Dim bit As Integer = 0

        Try
            Dim tmpint As Integer
            Dim tmp As String = rbl.SelectedValue
            tmpint = CInt(tmp)
            yesno = Convert.ToBoolean(tmpint)
            If yesno Then bit = 1
        Catch ex As Exception
            Return bit
        End Try
        Return bit
    End Function
    ''' <summary>
    ''' Only a dollar sign in the very first position is removed before trimming, so "$ 12.50"
    ''' becomes "12.50" and then 12.5. Anything that fails the implicit conversion leaves 0.
    ''' </summary>
    Public Shared Function getMoneyValue(ByVal tmp As String) As Double
        Dim val As Double = 0
        Try
            If InStr(tmp, "$") = 1 Then
                tmp = Mid(tmp, 2)
            End If
            tmp = Trim(tmp)
            val = tmp

        Catch ex As Exception

        End Try
        Return val
    End Function
    ''' <summary>
    ''' Wires each TextBox's OnKeyPress to call the named script function with the button name.
    ''' Matching is by type name containing ".TextBox", not by type. Without recursive, only the
    ''' direct children are touched.
    ''' </summary>
    Public Shared Sub setEnterKeyAll(ByVal tmpctl As System.Web.UI.Control, ByVal btn_name As String, Optional ByVal recursive As Boolean = False, Optional ByVal jsFunctionName As String = "setEnterBox")
        Dim ctl As System.Web.UI.Control
        Dim tmp_type As String = ""
        ' A control without children is itself checked, so the routine also works when pointed
        ' straight at a single TextBox.
        If Not tmpctl.HasControls Then
            tmp_type = tmpctl.GetType.ToString
            If InStr(tmp_type, ".TextBox") > 0 Then
                DirectCast(tmpctl, System.Web.UI.WebControls.TextBox).Attributes("OnKeyPress") = "return " & jsFunctionName & "('" & btn_name & "',event)"
            End If
        End If
        For Each ctl In tmpctl.Controls
            tmp_type = ""
            ' A matched type name whose control cannot be cast to TextBox throws here and is
            ' skipped without stopping the loop.
            Try
                tmp_type = ctl.GetType.ToString
                If InStr(tmp_type, ".TextBox") > 0 Then
                    DirectCast(ctl, System.Web.UI.WebControls.TextBox).Attributes("OnKeyPress") = "return " & jsFunctionName & "('" & btn_name & "',event)"
                End If
            Catch err As Exception

            End Try
            If recursive Then
                ' Descends into any child that has controls, and into Panels or PlaceHolders even
                ' while they are empty.
                If ctl.HasControls Or InStr(tmp_type, ".Panel") > 0 Or InStr(LCase(tmp_type), ".placeholder") > 0 Then
                    setEnterKeyAll(ctl, btn_name, recursive, jsFunctionName)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns False when the source is missing or any step throws. True is also returned when the
    ''' target exists and overwrite is False, in which case nothing is moved.
    ''' </summary>
    Public Shared Function FileRename(ByVal path As String, ByVal oldfilename As String, ByVal newFileName As String, Optional ByVal overwrite As Boolean = True) As Boolean
        Try
            If Not path.EndsWith("/") Or Not path.EndsWith("\") Then path = path & "\"
            Dim f As New FileInfo(path & oldfilename)
            If Not f.Exists Then
                Return False
            Else
                If FileExists(path & newFileName) Then
                    If overwrite Then
                        ' The existing target is deleted first because FileInfo.MoveTo throws when
                        ' the destination already exists.
                        FileDelete(path & newFileName)
                        f.MoveTo(path & newFileName)
                    End If
                Else
                    f.MoveTo(path & newFileName)
                End If
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An invalid path throws inside FileInfo and is reported as False.
    ''' </summary>
    Public Shared Function FileExists(ByVal fullpath_of_file As String) As Boolean
        Try
            Dim f As New FileInfo(fullpath_of_file)
            If Not f.Exists Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Divides by 1000, not 1024, with one decimal and a leading zero: 2,560 bytes gives "2.6 KB"
    ''' and 500 bytes "0.5 KB". A missing file gives an empty string.
    ''' </summary>
    Public Shared Function FileSize(ByVal fullpath_of_file As String) As String
        Dim f As New FileInfo(fullpath_of_file)
        If Not f.Exists Then
            Return ""
        End If
        Dim bytes As Long = f.Length
        Return FormatNumber(bytes / 1000, 1, TriState.True) & " KB"
    End Function

    ''' <summary>
    ''' A missing file is ignored rather than raising an error.
    ''' </summary>
    Public Shared Sub FileDelete(ByVal fullpath_of_file As String)
        Dim f As New FileInfo(fullpath_of_file)
        If Not f.Exists Then
            Return
        End If
        f.Delete()
    End Sub

    ''' <summary>
    ''' Returns -1 both for a missing file and for any failure while reading the image.
    ''' </summary>
    Public Shared Function ImageWidth(ByVal fullpath_of_file As String) As Integer
        Dim f As New FileInfo(fullpath_of_file)
        If Not f.Exists Then
            Return -1
        End If
        Try
            Dim iminfo As New ImageInfo()
            iminfo.Load(fullpath_of_file)
            Return iminfo.Width
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs the query even when drp is Nothing, so the reader and connection are still opened and
    ''' closed.
    ''' </summary>
    Public Shared Sub populate_generic(ByVal drp As System.Web.UI.WebControls.DropDownList, ByVal table As String, ByVal idfield As String, ByVal txtfield As String)
        Dim dr As SqlDataReader
        Dim du As New DataUtil
        Dim sql As String = ""

        sql = "Select " & idfield & ", " & txtfield & " from " & table & " Order by " & txtfield
        dr = du.GetDataReader(sql, "")

        If drp Is Nothing Then
        Else
            drp.DataTextField = txtfield
            drp.DataValueField = idfield
            drp.DataSource = dr
            drp.DataBind()

            ' Inserted after DataBind because binding replaces the list's items. Its empty value
            ' is what the getDb* dropdown overloads see when nothing real is chosen.
            drp.Items.Insert(0, New System.Web.UI.WebControls.ListItem("-- Please Select --", ""))
        End If

        ' The reader is closed before the connection it reads from.
        dr.Close()

        du.CloseConnection()
        du = Nothing

    End Sub
    ''' <summary>
    ''' Any selection is returned as is, including the empty placeholder value "", which does not
    ''' become DBNull here.
    ''' </summary>
    Public Shared Function getDbStringNull(ByVal drp As System.Web.UI.WebControls.DropDownList) As Object
        Try
            If drp.SelectedIndex >= 0 Then
                Return drp.SelectedItem.Value
            Else
                Return System.DBNull.Value
            End If
        Catch ex As Exception
            Return System.DBNull.Value
        End Try
    End Function
    ''' <summary>
    ''' In VB, Nothing = "" is True, so both Nothing and "" give DBNull.
    ''' </summary>
    Public Shared Function getDbStringNull(ByVal str As String) As Object
        Try
            If Not str = "" Then
                Return str
            Else
                Return System.DBNull.Value
            End If
        Catch ex As Exception
            Return System.DBNull.Value
        End Try
    End Function

    ''' <summary>
    ''' Any input that cannot convert to Boolean gives 0.
    ''' </summary>
    Public Shared Function getBitValue(ByVal objBool As Object) As Integer
        Try
            objBool = Convert.ToBoolean(objBool)
            If objBool Then
                Return 1
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function getDbDate(ByVal tmp As Object) As Object
        Try
            ' IsDate screens the input first, so text that is not a date gives DBNull rather than
            ' an exception.
            If IsDate(tmp) Then
                Return Convert.ToDateTime(tmp)
            Else
                Return System.DBNull.Value
            End If
        Catch exc As System.Exception
            Return System.DBNull.Value
        End Try

    End Function

    ''' <summary>
    ''' The Literal, Image and Panel arguments are each optional and touched only when supplied.
    ''' </summary>
    Public Function UploadImage(ByVal uploadField As System.Web.UI.HtmlControls.HtmlInputFile, Optional ByVal uploadPath As String = "/upload", _
                                Optional ByVal litError As System.Web.UI.WebControls.Literal = Nothing, Optional ByVal imgName As System.Web.UI.WebControls.Image = Nothing, _
                                Optional ByVal pnl As System.Web.UI.WebControls.Panel = Nothing, Optional ByVal filename_start As String = "") As String
        'Arguments
        '   uploadField - name of the file field on the form
        '   uploadPath - folder where file will be saved to
        '   litError - used to display any errors
        '   imgName - the web control to show the result in
        '   pnl - Panel that contains the image as well, so the panel's visible property can be set to true/false depending on result

        'This function will  handle the uploading of images on behalf of the ADD and EDIT pages.
        Dim filename As String = ""
        ' With an empty file field no upload happens, and the routine falls through to return an
        ' empty filename.
        If Len(uploadField.Value) > 0 Then
            If uploadField.PostedFile Is Nothing = False Then
                Dim htmlFile As Object
                Dim ftype As String
                Dim fsize As Integer
                Dim savepath As String

                Try
                    savepath = HttpContext.Current.Server.MapPath(uploadPath)
                    htmlFile = uploadField.PostedFile

                    filename = Path.GetFileName(htmlFile.FileName)
                    ' The prefix is added and spaces become underscores, so "my photo.png" with
                    ' prefix "a_" becomes "a_my_photo.png".
                    filename = filename_start & filename.Replace(" ", "_")
                    ftype = htmlFile.ContentType
                    fsize = htmlFile.ContentLength

                    ' The accept test uses the MIME type mapped from the file extension, not the
                    ' posted ContentType or the bytes.
                    If Not MimeMapping.GetMimeMapping(filename).StartsWith("image/", StringComparison.OrdinalIgnoreCase) Then
                        If Not litError Is Nothing Then
                            litError.Text = "<span class=error>Unable to upload the file</span><br>"
                            litError.Visible = True
                        End If
                        HttpContext.Current.Trace.Warn("rejected filename", filename)
                        Return "**error**"
                    End If


                    ' The target is the physical folder mapped from uploadPath, joined with a
                    ' backslash.
                    HttpContext.Current.Trace.Warn("full filename", savepath & "\" & filename)
                    htmlFile.SaveAs(savepath & "\" & filename)
                Catch ex As Exception
                    If Not litError Is Nothing Then
                        litError.Text = "<span class=error>Unable to upload the file</span><br>"
                        litError.Visible = True
                    End If
                    HttpContext.Current.Trace.Warn(ex.ToString)
                    Return "**error**"
                End Try
            Else
                If Not litError Is Nothing Then
                    litError.Text = "<span class=error>Nothing was uploaded.</span><br>"
                    litError.Visible = True
                End If
                Return "**error**"

            End If
        End If

        ' A slash is added only if uploadPath lacks one, so "/upload" gives
        ' "/upload/a_my_photo.png".
        If Not imgName Is Nothing Then
            imgName.ImageUrl = uploadPath & If(Right(uploadPath, 1) = "/", "", "/") & filename
            imgName.Visible = True
        End If
        If Not pnl Is Nothing Then pnl.Visible = True

        Return filename

    End Function

End Class
