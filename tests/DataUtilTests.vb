Imports System.Security.Cryptography

Public Class DataUtilTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every one of them.
    ''' </summary>
    Public Sub New()
        Hosted()
    End Sub

    <Fact>
    Public Sub ValuesForTheDatabase()
        Dim du As New DataUtil
        ' NotNull is called on the class and the test expects text back: the default for Nothing,
        ' "" for DBNull when no default is passed, and the value's string otherwise.
        Assert.Equal("d", DataUtil.NotNull(Nothing, "d"))
        Assert.Equal("", DataUtil.NotNull(DBNull.Value))
        Assert.Equal("3", DataUtil.NotNull(3))
        Assert.Equal("x", du.Nz(DBNull.Value, "x"))
        Assert.Equal("y", du.Nz("", "y"))
        Assert.Equal("a", du.Nz("a"))
        Assert.True(du.GetBoolean(DBNull.Value, True))
        Assert.False(du.GetBoolean("False"))
        Assert.True(du.GetBoolean(1))
    End Sub

    <Fact>
    Public Sub EmailAndCardChecks()
        Dim du As New DataUtil
        Assert.True(du.ValidateEmail("someone@example.org"))
        Assert.False(du.ValidateEmail("nobody"))
        ' Spaces and dashes between the digit groups are expected to be accepted.
        Assert.Equal("Visa", du.ValidateCCNumber("4111 1111 1111 1111"))
        Assert.Equal("MasterCard", du.ValidateCCNumber("5555-5555-5555-4444"))
        Assert.Equal("American Express", du.ValidateCCNumber("378282246310005"))
        Assert.Equal("Discover", du.ValidateCCNumber("6011111111111117"))
        ' This number differs from the Visa one above only in its last digit, so a matching prefix
        ' alone is not expected to pass.
        Assert.Null(du.ValidateCCNumber("4111111111111112"))
        Assert.Null(du.ValidateCCNumber("not a card"))
    End Sub

    <Fact>
    Public Sub DesStringsRoundTrip()
        Dim du As New DataUtil
        Dim secret As String = du.EncryptString("card 4111, it's ok")
        Assert.NotEqual("card 4111, it's ok", secret)
        Assert.Equal("card 4111, it's ok", du.DecryptString(secret))

        Dim des As New DESCryptoServiceProvider
        Dim plain As Byte() = Text.Encoding.UTF8.GetBytes("card 4111, it's ok")
        ' A DES ciphertext made under another key has the right form but cannot decrypt back; the
        ' test only requires DecryptString not to return the plaintext, so any other returned
        ' value passes.
        Dim otherKey As Byte() = des.CreateEncryptor(Text.Encoding.UTF8.GetBytes("wrongkey"), Text.Encoding.UTF8.GetBytes("iv#Vec12")).TransformFinalBlock(plain, 0, plain.Length)
        Assert.NotEqual("card 4111, it's ok", du.DecryptString(Convert.ToBase64String(otherKey)))
    End Sub

    <Fact>
    Public Sub AlertBoxRegistersItsStartupScript()
        Dim page As New Web.UI.Page
        Dim du As New DataUtil
        ' An empty message is expected to register nothing under the "Alert" key, which the next
        ' assertion checks.
        du.showAlertBox(page, "")
        Assert.False(page.ClientScript.IsStartupScriptRegistered(GetType(String), "Alert"))
        du.showAlertBox(page, "it's saved")
        Assert.True(page.ClientScript.IsStartupScriptRegistered(GetType(String), "Alert"))
    End Sub

    <Fact>
    Public Sub ParametersGoToTheTrace()
        Dim context As Web.HttpContext = NewContext()
        context.Trace.IsEnabled = True
        Dim du As New DataUtil
        du.paramsAdd("issue", SqlDbType.VarChar, "disk full")
        ' This in/out parameter with value 4 is what the "4  - IN/OUT" text asserted below is
        ' expected to come from.
        du.paramsAdd("total", SqlDbType.Int, 4, True, 4)
        du.showParameters("usp_updateLogs")
        du.paramsClear()
        du.showParameters("usp_list", New ArrayList From {"first value"})

        Dim html As New StringWriter
        ' Render is non-public, so it is invoked by reflection to write the trace as HTML; &nbsp;
        ' is then replaced so the plain-text assertions can match the spacing.
        GetType(Web.TraceContext).GetMethod("Render", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(context.Trace, {New Web.UI.HtmlTextWriter(html)})
        Dim written As String = html.ToString().Replace("&nbsp;", " ")
        Assert.Contains("usp_updateLogs: PARAMETERS", written)
        Assert.Contains("disk full", written)
        Assert.Contains("4  - IN/OUT", written)
        Assert.Contains("first value", written)
    End Sub
End Class
