Public Class SMTPServerTests

    ''' <summary>
    ''' Sends one message and returns the server's answer to its end.
    ''' </summary>
    Private Function SendMessage(ByVal sRecipient As String, ByVal sMessage As String) As String
        Using cClient As New clsLineClient(clsTestSite.SMTP_PORT)
            Assert.StartsWith("220", cClient.ReadLine)
            Assert.StartsWith("250", cClient.Command("EHLO client.example"))
            Assert.StartsWith("250", cClient.Command("MAIL FROM:<tester@gmail.com>"))
            Assert.StartsWith("250", cClient.Command("RCPT TO:<" & sRecipient & ">"))
            Assert.StartsWith("354", cClient.Command("DATA"))
            Dim sAnswer As String = cClient.Command(sMessage.Replace(vbCrLf & ".", vbCrLf & "..") & ".")
            Assert.StartsWith("221", cClient.Command("QUIT"))
            Return sAnswer
        End Using
    End Function

    <Fact>
    Public Sub SendsTextAndMultipartMail()
        Dim cTest As New clsTestSite

        Assert.StartsWith("250", SendMessage("alice@example.org",
            "To: Alice <alice@example.org>" & vbCrLf & "Subject: Lunch" & vbCrLf &
            "Content-Type: text/plain; charset=us-ascii" & vbCrLf & vbCrLf & "Noon?" & vbCrLf & ".done" & vbCrLf))

        Assert.StartsWith("250", SendMessage("tester@gmail.com",
            "To: tester@gmail.com" & vbCrLf & "Subject: Notes" & vbCrLf &
            "Content-Type: multipart/mixed;" & vbCrLf & " boundary=""xyz""" & vbCrLf & vbCrLf &
            "--xyz" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "See the notes." & vbCrLf &
            "--xyz" & vbCrLf & "Content-Type: application/octet-stream; name=""notes.txt""" & vbCrLf &
            "Content-Disposition: attachment; filename=""notes.txt""" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "bm90ZXM=" & vbCrLf & vbCrLf & "--xyz--" & vbCrLf))

        Assert.Equal(2, cTest.cSite.Sent.Count)
        Assert.Equal("Alice <alice@example.org>", cTest.cSite.Sent(0).sTo)
        Assert.Equal("Lunch", cTest.cSite.Sent(0).sSubject)
        Assert.Equal("Noon?" & vbCrLf & ".done" & vbCrLf, cTest.cSite.Sent(0).sBody)
        Assert.Equal("Notes", cTest.cSite.Sent(1).sSubject)
        Assert.Equal("See the notes." & vbCrLf, cTest.cSite.Sent(1).sBody)
        Assert.Equal("notes.txt (5 bytes)", cTest.cSite.Sent(1).aAttachments(0))

        ' The message to the account itself is in the POP3 listing
        Using cClient As New clsLineClient(clsTestSite.POP_PORT)
            cClient.ReadLine()
            cClient.Command("USER tester")
            cClient.Command("PASS secret")
            Assert.StartsWith("+OK 4 ", cClient.Command("STAT"))
        End Using
    End Sub

    <Fact>
    Public Sub MenuCommandsChangeTheInbox()
        Dim cTest As New clsTestSite
        Dim sDeleted As String = cTest.cSite.Inbox(0).sID
        Dim sUnread As String = cTest.cSite.Inbox(1).sID
        cTest.cSite.Inbox(1).bUnread = False

        Assert.StartsWith("250", SendMessage("del|" & sDeleted & "@gPopper", "To: del|" & sDeleted & "@gPopper" & vbCrLf & vbCrLf))
        Assert.StartsWith("250", SendMessage("unr|" & sUnread & "@gPopper", "To: unr|" & sUnread & "@gPopper" & vbCrLf & vbCrLf))

        Assert.Null(cTest.cSite.Inbox.Find(Function(m) m.sID = sDeleted))
        Assert.True(cTest.cSite.Inbox.Find(Function(m) m.sID = sUnread).bUnread)
        Assert.Empty(cTest.cSite.Sent)
    End Sub

    <Fact>
    Public Sub RefusesWhatItCannotSend()
        Dim cTest As New clsTestSite

        ' No To header: the site sends nothing
        Assert.StartsWith("554", SendMessage("alice@example.org",
            "Subject: Lost" & vbCrLf & "Content-Type: text/plain; charset=us-ascii" & vbCrLf & vbCrLf & "Hello" & vbCrLf))
        Assert.Empty(cTest.cSite.Sent)

        Using cClient As New clsLineClient(clsTestSite.SMTP_PORT)
            cClient.ReadLine()
            Assert.StartsWith("503", cClient.Command("RCPT TO:<alice@example.org>"))
            Assert.StartsWith("503", cClient.Command("DATA"))
            Assert.StartsWith("500", cClient.Command("VRFY alice"))
        End Using
    End Sub

End Class
