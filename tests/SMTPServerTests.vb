''' <summary>
''' Sends mail into the SMTP server and checks what reaches the test site's sent list and inbox.
''' SendMessage runs one complete session, asserting each reply code along the way, and returns the
''' reply to the message data. Tests then inspect cSite.Sent for the parsed recipient, subject, body
''' and attachments. Recipients made of del| or unr| plus a message ID at gPopper change the inbox
''' instead of sending. A message the server cannot send draws 554, and commands out of order draw
''' 503.
''' </summary>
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
            ' Every line that starts with a dot gets a second dot, and a final "." after the
            ' message's own CRLF ends the data. For example, ".done" goes out as "..done" and must
            ' come back as ".done".
            Dim sAnswer As String = cClient.Command(sMessage.Replace(vbCrLf & ".", vbCrLf & "..") & ".")
            ' QUIT is asserted before the data reply is returned, so a session whose close fails
            ' counts as a failed send.
            Assert.StartsWith("221", cClient.Command("QUIT"))
            Return sAnswer
        End Using
    End Function

    <Fact>
    Public Sub SendsTextAndMultipartMail()
        Dim cTest As New clsTestSite

        ' To as the last header, and an 8-bit UTF-8 body
        Assert.StartsWith("250", SendMessage("alice@example.org",
            "Subject: Lunch" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf &
            "To: Alice <alice@example.org>" & vbCrLf & vbCrLf & "Noon? Grüße" & vbCrLf & ".done" & vbCrLf))

        ' A body, an html part and two attachments, each with one line break before the next delimiter
        Assert.StartsWith("250", SendMessage("tester@gmail.com",
            "To: tester@gmail.com" & vbCrLf & "Subject: Notes" & vbCrLf &
            "Content-Type: multipart/mixed;" & vbCrLf & " boundary=""xyz""" & vbCrLf & vbCrLf &
            "--xyz" & vbCrLf & "Content-Type: text/plain" & vbCrLf & vbCrLf & "See the notes." & vbCrLf &
            "--xyz" & vbCrLf & "Content-Type: text/html" & vbCrLf & vbCrLf & "<p>See the notes.</p>" & vbCrLf &
            "--xyz" & vbCrLf & "Content-Type: text/plain; name=""notes.txt""" & vbCrLf &
            "Content-Disposition: attachment; filename=""notes.txt""" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "bm90ZXM=" & vbCrLf &
            "--xyz" & vbCrLf & "Content-Type: application/octet-stream; name=""data.bin""" & vbCrLf &
            "Content-Disposition: attachment; filename=""data.bin""" & vbCrLf &
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & "AMj/gA==" & vbCrLf & "--xyz--" & vbCrLf))

        ' Both sends are recorded, including the one addressed to the account itself. The first
        ' keeps the To header's display name, the subject, and the 8-bit body with its dot
        ' restored.
        Assert.Equal(2, cTest.cSite.Sent.Count)
        Assert.Equal("Alice <alice@example.org>", cTest.cSite.Sent(0).sTo)
        Assert.Equal("Lunch", cTest.cSite.Sent(0).sSubject)
        Assert.Equal("Noon? Grüße" & vbCrLf & ".done" & vbCrLf, cTest.cSite.Sent(0).sBody)
        Assert.Equal("Notes", cTest.cSite.Sent(1).sSubject)
        ' The multipart body is the text/plain part only, keeping the one CRLF before the next
        ' delimiter. The html part is not in sBody.
        Assert.Equal("See the notes." & vbCrLf, cTest.cSite.Sent(1).sBody)
        ' Attachments are listed by file name and decoded size, and the decoded bytes of each are
        ' kept separately.
        Assert.Equal({"notes.txt (5 bytes)", "data.bin (4 bytes)"}, cTest.cSite.Sent(1).aAttachments)
        Assert.Equal(New Byte() {0, 200, 255, 128}, cTest.cSite.Sent(1).aAttachmentData(1))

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
        ' Message 2 is marked read first, so the unr| command has something to change.
        cTest.cSite.Inbox(1).bUnread = False

        ' Each menu address puts the command and message ID before @gPopper, in both the envelope
        ' recipient and the To header.
        Assert.StartsWith("250", SendMessage("del|" & sDeleted & "@gPopper", "To: del|" & sDeleted & "@gPopper" & vbCrLf & vbCrLf))
        Assert.StartsWith("250", SendMessage("unr|" & sUnread & "@gPopper", "To: unr|" & sUnread & "@gPopper" & vbCrLf & vbCrLf))

        ' del| removes the message from the inbox and unr| marks it unread. Neither is passed on
        ' as outgoing mail.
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
            ' Without MAIL FROM, RCPT and DATA are out of order and get 503. VRFY is not accepted
            ' and gets 500.
            Assert.StartsWith("503", cClient.Command("RCPT TO:<alice@example.org>"))
            Assert.StartsWith("503", cClient.Command("DATA"))
            Assert.StartsWith("500", cClient.Command("VRFY alice"))
        End Using
    End Sub

End Class
