''' <summary>
''' Runs POP3 sessions against the server and checks them against the test site's inbox.
''' ClientDownloadsUnreadMail walks a full download, checking that STAT, UIDL, LIST and RETR agree
''' with one another. It also checks that a retrieved message is marked read, so the next session
''' lists one fewer. SessionRules checks which commands are allowed before login, a command split
''' over two sends, and that RSET undoes DELE without changing the site.
''' </summary>
Public Class PopServerTests

    <Fact>
    Public Sub ClientDownloadsUnreadMail()
        Dim cTest As New clsTestSite
        Dim aSizes As New List(Of String)

        Using cClient As New clsLineClient(clsTestSite.POP_PORT)
            Assert.StartsWith("+OK", cClient.ReadLine)
            Assert.StartsWith("+OK", cClient.Command("USER tester@gmail.com"))
            Assert.StartsWith("+OK", cClient.Command("PASS secret"))
            ' Logging in with the full address stores only the part before @ as the username.
            Assert.Equal("tester", Settings.Username)

            Dim sStat As String = cClient.Command("STAT")
            Assert.StartsWith("+OK 3 ", sStat)

            ' UIDL and LIST answer with a bare +OK line, and ReadLines collects the numbered lines
            ' that follow.
            Assert.Equal("+OK", cClient.Command("UIDL"))
            Dim aUIDs As List(Of String) = cClient.ReadLines
            For i As Integer = 0 To 2
                ' Each UIDL line is the 1-based message number followed by the site's message ID,
                ' in inbox order.
                Assert.Equal((i + 1) & " " & cTest.cSite.Inbox(i).sID, aUIDs(i))
            Next

            Assert.Equal("+OK", cClient.Command("LIST"))
            Dim iTotal As Integer = 0
            For Each sLine As String In cClient.ReadLines
                aSizes.Add(sLine.Split(" "c)(1))
                iTotal += CInt(aSizes(aSizes.Count - 1))
            Next
            ' The STAT octet total must equal the sum of the LIST sizes. For example, sizes 100,
            ' 200 and 300 would require "+OK 3 600".
            Assert.Equal("+OK 3 " & iTotal, sStat)

            ' Message 2 has a line that starts with a dot
            Assert.StartsWith("+OK " & aSizes(1), cClient.Command("RETR 2"))
            Dim iOctets As Integer = 0
            Dim sText As String = ""
            For Each sLine As String In cClient.ReadLines
                ' Undoing the byte-stuffed leading dot and rejoining lines with CRLF rebuilds the
                ' text. Its UTF-8 byte count must match LIST's size for message 2.
                If sLine.StartsWith(".") Then sLine = sLine.Substring(1)
                sText &= sLine & vbCrLf
            Next
            Assert.Equal(CInt(aSizes(1)), System.Text.Encoding.UTF8.GetByteCount(sText))
            Assert.Contains(vbCrLf & ".A line that starts with a dot." & vbCrLf, sText)
            Assert.Contains("mailto:rea|" & cTest.cSite.Inbox(1).sID & "@gPopper", sText)
            Assert.StartsWith("+OK", cClient.Command("QUIT"))
        End Using
        ' Retrieving message 2 in the session leaves it marked read on the site.
        Assert.False(cTest.cSite.Inbox(1).bUnread)

        ' The message read is no longer in the maildrop
        Using cClient As New clsLineClient(clsTestSite.POP_PORT)
            cClient.ReadLine()
            cClient.Command("USER tester")
            cClient.Command("PASS secret")
            Assert.StartsWith("+OK 2 ", cClient.Command("STAT"))
        End Using
    End Sub

    <Fact>
    Public Sub SessionRules()
        Dim cTest As New clsTestSite

        Using cClient As New clsLineClient(clsTestSite.POP_PORT)
            cClient.ReadLine()
            ' Before login, STAT and a lone PASS are refused, and after USER a wrong password is
            ' refused. USER is sent again before the correct password.
            Assert.StartsWith("-ERR", cClient.Command("STAT"))
            Assert.StartsWith("-ERR", cClient.Command("PASS secret"))
            cClient.Command("USER tester")
            Assert.StartsWith("-ERR", cClient.Command("PASS wrong"))

            cClient.Command("USER tester")
            Assert.StartsWith("+OK", cClient.Command("PASS secret"))

            ' A command split over two receives
            cClient.Send("ST")
            Threading.Thread.Sleep(200)
            Assert.StartsWith("+OK 3 ", cClient.Command("AT"))

            Assert.StartsWith("+OK", cClient.Command("DELE 1"))
            ' A deleted message can no longer be retrieved and drops out of the count. Message 4
            ' never existed.
            Assert.StartsWith("-ERR", cClient.Command("RETR 1"))
            Assert.StartsWith("-ERR", cClient.Command("LIST 4"))
            Assert.StartsWith("+OK 2 ", cClient.Command("STAT"))
            Assert.StartsWith("+OK", cClient.Command("RSET"))
            Assert.StartsWith("+OK 3 ", cClient.Command("STAT"))
            ' TOP is refused even for an existing message.
            Assert.StartsWith("-ERR", cClient.Command("TOP 1 5"))
        End Using
        ' DELE followed by RSET and a closed connection leaves the first message unread on the
        ' site.
        Assert.True(cTest.cSite.Inbox(0).bUnread)
    End Sub

End Class
