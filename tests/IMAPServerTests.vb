Public Class IMAPServerTests

    <Fact>
    Public Sub SelectReportsTheMailbox()
        Dim cTest As New clsTestSite
        cTest.cSite.Inbox(0).bUnread = False

        Using cClient As New clsLineClient(clsTestSite.IMAP_PORT)
            Assert.StartsWith("* OK", cClient.ReadLine)
            Assert.StartsWith("* CAPABILITY IMAP4", cClient.Command("a001 CAPABILITY"))
            Assert.StartsWith("a001 OK", cClient.ReadLine)
            Assert.StartsWith("a002 NO", cClient.Command("a002 LOGIN ""tester"" ""wrong"""))
            Assert.StartsWith("a003 OK", cClient.Command("a003 LOGIN ""Tester@gmail.com"" ""secret"""))
            Assert.StartsWith("* LIST", cClient.Command("a004 LIST """" ""*"""))
            Assert.StartsWith("a004 OK", cClient.ReadLine)

            Assert.StartsWith("* FLAGS", cClient.Command("a005 SELECT INBOX"))
            cClient.ReadLine()
            Assert.Equal("* 3 EXISTS", cClient.ReadLine)
            Assert.Equal("* 2 RECENT", cClient.ReadLine)
            Assert.StartsWith("a005 OK", cClient.ReadLine)
        End Using
    End Sub

End Class
