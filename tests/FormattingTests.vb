Imports System.Drawing
Imports System.Web.UI.WebControls

Public Class FormattingTests
    ''' <summary>
    ''' Only the application-domain values are set here; no HttpContext is created for these tests.
    ''' </summary>
    Public Sub New()
        Hosted()
    End Sub

    <Fact>
    Public Sub ValuesForTheDatabase()
        Assert.Equal("x", Formatting.NotNull(DBNull.Value, "x"))
        ' An empty string falls back to the default just as DBNull does, and other values come
        ' back as text.
        Assert.Equal("d", Formatting.NotNull("", "d"))
        Assert.Equal("5", Formatting.NotNull(5))
        Assert.True(Formatting.NullBoolean(DBNull.Value, True))
        Assert.False(Formatting.NullBoolean(0))
        Assert.Equal(12, Formatting.getDbIntNull("12"))
        Assert.Equal(DBNull.Value, Formatting.getDbIntNull("abc"))
        ' Text that parses gives a number, unparseable text gives DBNull, and DBNull itself gives
        ' the supplied default.
        Assert.Equal(7, Formatting.getDbIntNull(DBNull.Value, 7))
        Assert.Equal(1.5, Formatting.getDbDblNull("1.5"))
        Assert.Equal(DBNull.Value, Formatting.getDbDblNull(""))
        Assert.Equal(1, Formatting.getDbBit(True))
        ' Only a true Boolean counts: the text "1" still gives 0.
        Assert.Equal(0, Formatting.getDbBit("1"))
        ' The "$ " prefix is stripped before parsing, and unparseable text gives 0.0 instead of
        ' DBNull.
        Assert.Equal(12.5, Formatting.getMoneyValue("$ 12.50"))
        Assert.Equal(0.0, Formatting.getMoneyValue("abc"))
        Assert.Equal(DBNull.Value, Formatting.getDbStringNull(""))
        Assert.Equal("a", Formatting.getDbStringNull("a"))
        Assert.Equal(1, Formatting.getBitValue("true"))
        Assert.Equal(0, Formatting.getBitValue("junk"))
        ' ISO date text parses to a Date, while junk gives DBNull.
        Assert.Equal(New Date(2024, 2, 3), Formatting.getDbDate("2024-02-03"))
        Assert.Equal(DBNull.Value, Formatting.getDbDate("junk"))
    End Sub

    <Fact>
    Public Sub ListControlsReadForTheDatabase()
        Dim drp As New DropDownList
        ' A list with no items has no selection, so both readers return DBNull.
        Assert.Equal(DBNull.Value, Formatting.getDbIntNull(drp))
        Assert.Equal(DBNull.Value, Formatting.getDbStringNull(drp))
        drp.Items.Add(New ListItem("-- Please Select --", ""))
        drp.Items.Add(New ListItem("Two", "2"))
        ' Adding items selects the first one, whose value is empty: the integer reader returns the
        ' default 9, while the string reader returns "" and not DBNull.
        Assert.Equal(9, Formatting.getDbIntNull(drp, 9))
        Assert.Equal("", Formatting.getDbStringNull(drp))
        drp.SelectedIndex = 1
        Assert.Equal(2, Formatting.getDbIntNull(drp))
        Assert.Equal("2", Formatting.getDbStringNull(drp))

        Dim rbl As New RadioButtonList
        ' With no items the result is 0; with a selection, "0" gives 0 and "2" gives 1, so any
        ' nonzero value counts as set.
        Assert.Equal(0, Formatting.getDbBit(rbl))
        rbl.Items.Add("0")
        rbl.Items.Add("2")
        rbl.SelectedIndex = 0
        Assert.Equal(0, Formatting.getDbBit(rbl))
        rbl.SelectedIndex = 1
        Assert.Equal(1, Formatting.getDbBit(rbl))
    End Sub

    <Fact>
    Public Sub EnterKeyWiring()
        Dim form As New Panel, direct As New TextBox, nested As New TextBox, deep As New TextBox
        Dim inner As New Panel, holder As New PlaceHolder
        form.Controls.Add(direct)
        form.Controls.Add(inner)
        inner.Controls.Add(nested)
        inner.Controls.Add(holder)
        holder.Controls.Add(deep)

        Formatting.setEnterKeyAll(form, "btnGo")
        ' By default only direct children are wired, so the TextBox inside the nested Panel keeps
        ' no handler.
        Assert.Equal("return setEnterBox('btnGo',event)", direct.Attributes("OnKeyPress"))
        Assert.Null(nested.Attributes("OnKeyPress"))

        ' With True the wiring recurses through the Panel and the PlaceHolder, and the last
        ' argument replaces the script function name setEnterBox.
        Formatting.setEnterKeyAll(form, "btnGo", True, "go")
        Assert.Equal("return go('btnGo',event)", nested.Attributes("OnKeyPress"))
        Assert.Equal("return go('btnGo',event)", deep.Attributes("OnKeyPress"))

        Dim lone As New TextBox
        ' A TextBox passed as the root is wired itself.
        Formatting.setEnterKeyAll(lone, "b")
        Assert.Equal("return setEnterBox('b',event)", lone.Attributes("OnKeyPress"))
    End Sub

    <Fact>
    Public Sub FileHelpers()
        Dim folder As String = NewFolder()
        File.WriteAllBytes(Path.Combine(folder, "a.txt"), New Byte(1535) {})
        File.WriteAllText(Path.Combine(folder, "b.txt"), "b")
        ' 1536 zero bytes divided by 1024 gives "1.5 KB".
        Assert.Equal("1.5 KB", Formatting.FileSize(Path.Combine(folder, "a.txt")))

        ' With False the existing b.txt is not overwritten; the call still returns True and a.txt
        ' stays in place.
        Assert.True(Formatting.FileRename(folder, "a.txt", "b.txt", False))
        Assert.True(Formatting.FileExists(Path.Combine(folder, "a.txt")))
        ' By default b.txt is replaced, so it now holds a.txt's 1536 bytes and a.txt is gone.
        Assert.True(Formatting.FileRename(folder, "a.txt", "b.txt"))
        Assert.False(Formatting.FileExists(Path.Combine(folder, "a.txt")))
        Assert.Equal(1536, New FileInfo(Path.Combine(folder, "b.txt")).Length)
        Assert.True(Formatting.FileRename(folder, "b.txt", "c.txt"))
        ' A missing source gives False instead of throwing.
        Assert.False(Formatting.FileRename(folder, "missing.txt", "d.txt"))

        Formatting.FileDelete(Path.Combine(folder, "c.txt"))
        ' Deleting a file that no longer exists must not throw.
        Formatting.FileDelete(Path.Combine(folder, "c.txt"))
        Assert.False(Formatting.FileExists(Path.Combine(folder, "c.txt")))
        ' A missing file gives an empty size string.
        Assert.Equal("", Formatting.FileSize(Path.Combine(folder, "c.txt")))
    End Sub

    <Fact>
    Public Sub ImageWidthOfImagesOnly()
        Dim folder As String = NewFolder()
        Dim png As String = SaveImage(Path.Combine(folder, "a.png"), 40, 30, Color.Blue, Imaging.ImageFormat.Png)
        Assert.Equal(40, Formatting.ImageWidth(png))
        File.Delete(png)
        ' Both a missing file and a .jpg that holds no image give -1 instead of throwing.
        Assert.Equal(-1, Formatting.ImageWidth(png))
        File.WriteAllText(Path.Combine(folder, "b.jpg"), "no image")
        Assert.Equal(-1, Formatting.ImageWidth(Path.Combine(folder, "b.jpg")))
    End Sub
End Class
