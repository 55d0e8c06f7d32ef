Public Class MailHandlerTests

    <Fact>
    Public Sub LoginReadsTheInbox()
        Dim cTest As New clsTestSite
        cGmail.Login()

        Assert.False(cGmail.mCookieResponseError)
        Assert.Equal(3, cGmail.Messages.Length)
        For i As Integer = 0 To 2
            Dim mSite As clsMailSite.clsSiteMessage = cTest.cSite.Inbox(i)
            Assert.Equal(mSite.sID, cGmail.Messages(i).MailID)
            Assert.Equal(mSite.sFromEmail, cGmail.Messages(i).FromEmail)
            Assert.Equal(mSite.sFromName, cGmail.Messages(i).FromName)
            Assert.False(CBool(cGmail.Messages(i).Read))
        Next
        Assert.Equal("Weekly report", cGmail.Messages(0).Subject)
        Assert.Equal("Meeting on &quot;Thursday&quot;", cGmail.Messages(1).Subject)

        Dim sText As String = cGmail.OpenMessage(cTest.cSite.Inbox(2).sID, True, False)
        Assert.StartsWith("From: Mail Team <team@mail.example>", sText)
        Assert.Contains("mailto:del|" & cTest.cSite.Inbox(2).sID & "@gPopper", sText)
        Assert.EndsWith(vbCrLf & "." & vbCrLf, sText)
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesNoDataPack()
        Dim cTest As New clsTestSite
        Settings.Password = "wrong"
        cGmail.Login()

        Assert.True(cGmail.mDataPackResponse = String.Empty)
        Assert.True(cGmail.mCookieResponseError)
        Assert.Null(cGmail.Messages)
    End Sub

    <Fact>
    Public Sub VersionCheckGoesOnWhenCurrent()
        Dim cTest As New clsTestSite("1.2")
        CheckLatestVer()

        Assert.Contains("Downloading latest ver file", cDebug.DebugText)
        Assert.DoesNotContain("Newer version available", cDebug.DebugText)
        Assert.DoesNotContain("!! CheckLatestVer", cDebug.DebugText)
    End Sub

    <Fact>
    Public Sub VersionCheckAsksWhenNewerIsServed()
        Dim cTest As New clsTestSite("1.3")
        fSplash = New frmSplash
        fSplash.Show()
        Dim tCheck As New Threading.Thread(AddressOf CheckLatestVer)
        tCheck.IsBackground = True
        tCheck.Start()

        ' Answer the question with No as soon as it shows, the splash's thread running as Main's
        Dim fQuestion As Form = Nothing
        For i As Integer = 1 To 100
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            For Each fOpen As Form In Application.OpenForms
                If fOpen.Text = "New Version Alert" Then fQuestion = fOpen
            Next
            If fQuestion IsNot Nothing Then Exit For
        Next
        Assert.NotNull(fQuestion)
        Assert.False(fSplash.Visible)
        fQuestion.Invoke(Sub() fQuestion.DialogResult = DialogResult.No)

        While tCheck.IsAlive
            Application.DoEvents()
        End While
        Assert.True(fSplash.Visible)
        fSplash.Close()
        Assert.Contains("Newer version available", cDebug.DebugText)
    End Sub

    <Fact>
    Public Sub RequestsGoThroughTheProxy()
        Dim cTest As New clsTestSite
        Dim uVersion As New Uri(VERSION_FILE)
        Settings.UseProxy = True
        Settings.ProxyAddress = "127.0.0.1"

        Settings.ProxyPort = clsTestSite.PROXY_PORT
        Assert.Equal("9.9", cGmail.MakeWebRequest(uVersion, "GET", Nothing, Nothing, False))

        Settings.ProxyPort = clsTestSite.PROXY_PORT + 1
        Assert.Equal("", cGmail.MakeWebRequest(uVersion, "GET", Nothing, Nothing, False))
    End Sub

End Class
