''' <summary>
''' Exercises the IMAP server over real TCP connections, and checks that the POP3, SMTP and IMAP
''' listeners survive reset connections. Each test creates a clsTestSite and talks through
''' clsLineClient. Command is used for the first reply line and ReadLine for each line after it, so
''' the reads must match the number of lines every answer has. The last test runs its own
''' clsIMAPServer on a separate port to check that stopping it releases the listener.
''' </summary>
Public Class IMAPServerTests

    <Fact>
    Public Sub SelectReportsTheMailbox()
        Dim cTest As New clsTestSite
        ' Marking the first message read makes SELECT report 3 EXISTS but only 2 RECENT.
        cTest.cSite.Inbox(0).bUnread = False

        Using cClient As New clsLineClient(clsTestSite.IMAP_PORT)
            Assert.StartsWith("* OK", cClient.ReadLine)
            Assert.StartsWith("* CAPABILITY IMAP4", cClient.Command("a001 CAPABILITY"))
            Assert.StartsWith("a001 OK", cClient.ReadLine)
            ' The first LOGIN fails on its password. The second succeeds with a full address whose
            ' user part differs in case.
            Assert.StartsWith("a002 NO", cClient.Command("a002 LOGIN ""tester"" ""wrong"""))
            Assert.StartsWith("a003 OK", cClient.Command("a003 LOGIN ""Tester@gmail.com"" ""secret"""))
            Assert.StartsWith("* LIST", cClient.Command("a004 LIST """" ""*"""))
            Assert.StartsWith("a004 OK", cClient.ReadLine)

            Assert.StartsWith("* FLAGS", cClient.Command("a005 SELECT INBOX"))
            ' The line between FLAGS and EXISTS is read but not checked.
            cClient.ReadLine()
            Assert.Equal("* 3 EXISTS", cClient.ReadLine)
            Assert.Equal("* 2 RECENT", cClient.ReadLine)
            Assert.StartsWith("a005 OK", cClient.ReadLine)

            ' Tags of other lengths, and a line with no command
            Assert.StartsWith("* LIST", cClient.Command("ABCD1 LIST """" ""*"""))
            Assert.StartsWith("ABCD1 OK", cClient.ReadLine)
            ' A bare tag with no command is answered BAD under that same tag.
            Assert.Equal("7 BAD Unknown Command", cClient.Command("7"))
        End Using
    End Sub

    <Fact>
    Public Sub EachConnectionKeepsItsOwnState()
        Dim cTest As New clsTestSite

        Using cFirst As New clsLineClient(clsTestSite.IMAP_PORT), cSecond As New clsLineClient(clsTestSite.IMAP_PORT)
            cFirst.ReadLine()
            cSecond.ReadLine()
            ' LOGIN on the first connection must not authenticate the second, whose LIST is
            ' refused with BAD.
            Assert.StartsWith("a001 OK", cFirst.Command("a001 LOGIN ""tester"" ""secret"""))
            Assert.StartsWith("b001 BAD", cSecond.Command("b001 LIST """" ""*"""))

            ' Commands from both at once are each answered on their own connection
            For i As Integer = 1 To 50
                ' Each round sends on both sockets before reading either, so replies for the two
                ' connections are in flight together. The tags carry the round number, which
                ' catches answers arriving on the wrong connection or out of order.
                cFirst.Send("a" & i & " LIST """" ""*""" & vbCrLf)
                cSecond.Send("b" & i & " CAPABILITY" & vbCrLf)
                Assert.StartsWith("* LIST", cFirst.ReadLine)
                Assert.StartsWith("a" & i & " OK", cFirst.ReadLine)
                Assert.StartsWith("* CAPABILITY", cSecond.ReadLine)
                Assert.StartsWith("b" & i & " OK", cSecond.ReadLine)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ServersGoOnAcceptingAfterAClientResets()
        Dim cTest As New clsTestSite

        For Each iPort As Integer In {clsTestSite.POP_PORT, clsTestSite.SMTP_PORT, clsTestSite.IMAP_PORT}
            For i As Integer = 1 To 10
                Dim cReset As New TcpClient("127.0.0.1", iPort)
                ' A zero linger time makes Close reset the connection rather than shut it down
                ' normally. Ten such resets per port come before a normal client, which must still
                ' get a greeting.
                cReset.LingerState = New LingerOption(True, 0)
                cReset.Close()
            Next
            Using cClient As New clsLineClient(iPort)
                Assert.NotNull(cClient.ReadLine)
            End Using
        Next
    End Sub

    <Fact>
    Public Sub StopServerFreesThePort()
        Dim cTest As New clsTestSite
        ' A separate port keeps this server apart from those the test site started. After
        ' StopServer, nothing may accept on it.
        Settings.IMAPPort = 11144
        Dim cServer As New clsIMAPServer

        cServer.StartServer()
        Assert.True(CheckPort(11144))
        cServer.StopServer()
        Assert.False(CheckPort(11144))
    End Sub

End Class
