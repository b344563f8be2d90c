''' <summary>
''' SendMail against the SMTP server that .ci/run starts: aiosmtpd on port 2525, which keeps each
''' message in the maildir /tmp/welraria-mail (its envelope recipients in X-RcptTo) and refuses
''' messages over 200,000 bytes.
''' </summary>
Public Class MailTests
    ''' <summary>
    ''' Delivered messages arrive in the maildir's new subfolder.
    ''' </summary>
    Private Const MailDir As String = "/tmp/welraria-mail/new"

    Public Sub New()
        NewContext()
    End Sub

    Private Shared Function Received(ByVal subject As String) As String
        ' Every message in the folder is scanned for the unique subject, and Nothing comes back if
        ' no message has it.
        For Each file As String In Directory.GetFiles(MailDir)
            Dim text As String = IO.File.ReadAllText(file)
            If text.Contains("Subject: " & subject) Then Return text
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub SendMailReachesEveryRecipient()
        Dim subject As String = "Order " & Guid.NewGuid().ToString("N")
        Dim attachment As String = Path.Combine(NewFolder(), "invoice.txt")
        File.WriteAllText(attachment, "total 12.50")
        Dim du As New DataUtil
        ' The fifth address must reach the server as an envelope recipient yet appear in no
        ' header, as the later Bcc: check confirms.
        Assert.True(du.SendMail("shop@example.org", "ann@example.org; bo@example.org", subject, "<b>Thanks</b>", "audit@example.org", "cy@example.org", attachment, "html"))

        Dim message As String = Received(subject)
        Assert.NotNull(message)
        For Each rcpt As String In {"ann@example.org", "bo@example.org", "cy@example.org", "audit@example.org"}
            Assert.Matches("X-RcptTo: .*" & rcpt.Replace(".", "\."), message)
        Next
        Assert.Contains("From: shop@example.org", message)
        ' The semicolon-separated list is expected in the To header as comma-separated addresses.
        Assert.Contains("To: ann@example.org, bo@example.org", message)
        Assert.Contains("Cc: cy@example.org", message)
        Assert.DoesNotContain("Bcc:", message)
        Assert.Contains("text/html", message)
        Assert.Contains("<b>Thanks</b>", message)
        Assert.Contains("invoice.txt", message)
    End Sub

    <Fact>
    Public Sub RefusedMailGivesFalse()
        Dim attachment As String = Path.Combine(NewFolder(), "big.bin")
        ' New Byte(300000) holds 300,001 bytes, which is over the server's 200,000-byte limit, so
        ' the refusal must come back as False and not as an exception.
        File.WriteAllBytes(attachment, New Byte(300000) {})
        Assert.False(New DataUtil().SendMail("shop@example.org", "ann@example.org", "too big", "", strAttach:=attachment))
    End Sub
End Class
