Imports System.IO
Imports Xunit

''' <summary>Debian's aiosmtpd on 127.0.0.1:25, the port EmailHelper's SmtpClient uses, keeps each mail in a maildir.</summary>
Public Class EmailHelperTests
    Inherits TestFolder

    ''' <summary>
    ''' The Mailbox handler stores each message it accepts as one file in the "new" subfolder of
    ''' Folder. Received reads that subfolder. xUnit builds a new instance for each test, so every
    ''' test gets its own server and its own empty mailbox.
    ''' </summary>
    Private ReadOnly _server As LoopbackServer = New LoopbackServer(25, "-m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox " & Folder)

    ''' <summary>
    ''' The server is stopped and waited for before MyBase.Dispose deletes Folder. This way the
    ''' process is gone before its mailbox is removed.
    ''' </summary>
    Public Overrides Sub Dispose()
        _server.Dispose()
        MyBase.Dispose()
    End Sub

    Private Function Received() As String()
        Return Directory.GetFiles(Path.Combine(Folder, "new")).Select(AddressOf File.ReadAllText).ToArray()
    End Function

    <Fact>
    Public Sub SendsToEveryListedAddressWithAttachment()
        Dim attachment As String = Path.Combine(Folder, "report.txt")
        File.WriteAllText(attachment, "report body")

        ' The attachment list holds one real file and one path that does not exist. The test
        ' expects the send to still return True, with the missing file left out of the message.
        Assert.True(New EmailHelper("127.0.0.1").SendEmail("sender@example.com", "Sales Desk", "ann@example.com; bob@example.com", "carl@example.com", "dora@example.com",
            "Monthly report", "<b>Totals</b>", True, New List(Of String) From {attachment, Path.Combine(Folder, "missing.txt")}, ReplyTo:="reply@example.com"))
        ' Rewriting the attachment right after sending checks that SendEmail no longer holds the
        ' file open once it returns.
        File.WriteAllText(attachment, "the attachment is released once sent")

        Dim mail As String = Received().Single()
        ' The quotes around the display name are optional in the pattern, so either header form
        ' passes.
        Assert.Matches("(?m)^From: ""?Sales Desk""? <sender@example.com>", mail)
        Assert.Matches("(?m)^To: ann@example.com, ?bob@example.com", mail)
        Assert.Matches("(?m)^Cc: carl@example.com", mail)
        Assert.Matches("(?m)^Reply-To: reply@example.com", mail)
        ' The Mailbox handler adds X-RcptTo from the envelope recipients. dora, passed as the
        ' fifth argument, appears only here and in no header, which shows she was still delivered
        ' to.
        Assert.Matches("(?m)^X-RcptTo: ann@example.com, bob@example.com, carl@example.com, dora@example.com", mail)
        Assert.Contains("text/html", mail)
        Assert.Contains("report.txt", mail)
        Assert.DoesNotContain("missing.txt", mail)
    End Sub

    <Fact>
    Public Sub SendsOnceHostIsSetAndRefusesMalformedAddress()
        ' A helper without a host is expected to return False rather than throw. The same instance
        ' then sends once EmailHost is set, so the host is read at send time.
        Dim helper As New EmailHelper()
        Assert.False(helper.SendEmail("sender@example.com", "", "ann@example.com", Nothing, Nothing, "Plain", "plain text", False))

        helper.EmailHost = "127.0.0.1"
        ' The malformed sender must send nothing, because Received().Single() below demands
        ' exactly one mail.
        Assert.False(helper.SendEmail("not an address", "", "ann@example.com", Nothing, Nothing, "Plain", "plain text", False))
        Assert.True(helper.SendEmail("sender@example.com", "", "ann@example.com", Nothing, Nothing, "Plain", "plain text", False))

        Dim mail As String = Received().Single()
        Assert.Contains("text/plain", mail)
        Assert.Contains("plain text", mail)
    End Sub

End Class
