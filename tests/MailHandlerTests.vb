''' <summary>
''' Tests the mail handler cGmail, the version check and proxy use against the test site. Login
''' fills cGmail.Messages from the site's inbox, and OpenMessage renders one message as text that
''' ends in the dot line. CheckLatestVer writes its progress to cDebug. When it shows dialogs, it
''' runs on a background thread, and this thread pumps messages and answers each dialog once
''' WaitForForm finds it. The splash form must be hidden while the question shows and visible again
''' afterwards.
''' </summary>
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
        ' Subjects stay HTML-escaped: the quotes arrive as &quot; entities and are not decoded.
        Assert.Equal("Meeting on &quot;Thursday&quot;", cGmail.Messages(1).Subject)

        ' The result starts with a From header, carries a del| mailto link built from the message
        ' ID, and ends with CRLF, dot, CRLF.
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

        ' A wrong password must leave the data pack empty, set the cookie error flag, and leave
        ' Messages as Nothing rather than an empty array.
        Assert.True(cGmail.mDataPackResponse = String.Empty)
        Assert.True(cGmail.mCookieResponseError)
        Assert.Null(cGmail.Messages)
    End Sub

    <Fact>
    Public Sub VersionCheckGoesOnWhenCurrent()
        Dim cTest As New clsTestSite("1.2")
        CheckLatestVer()

        ' With "1.2" passed to the site, the download is logged, but neither a newer-version line
        ' nor the error marker may appear.
        Assert.Contains("Downloading latest ver file", cDebug.DebugText)
        Assert.DoesNotContain("Newer version available", cDebug.DebugText)
        Assert.DoesNotContain("!! CheckLatestVer", cDebug.DebugText)
    End Sub

    <Fact>
    Public Sub VersionCheckAsksWhenNewerIsServed()
        Dim cTest As New clsTestSite("1.3")
        fSplash = New frmSplash
        fSplash.Show()
        ' CheckLatestVer blocks on its question, so it runs on a background thread while this
        ' thread pumps messages and answers the dialog.
        Dim tCheck As New Threading.Thread(AddressOf CheckLatestVer)
        tCheck.IsBackground = True
        tCheck.Start()

        ' Answer the question with No as soon as it shows, the splash's thread running as Main's
        Dim fQuestion As Form = WaitForForm("New Version Alert")
        Assert.NotNull(fQuestion)
        Assert.False(fSplash.Visible)
        ' Setting DialogResult on the modal dialog's own thread closes it with No.
        fQuestion.Invoke(Sub() fQuestion.DialogResult = DialogResult.No)

        ' Join would block this thread, which owns the splash. DoEvents lets any calls onto it run
        ' until the check thread ends.
        While tCheck.IsAlive
            Application.DoEvents()
        End While
        Assert.True(fSplash.Visible)
        fSplash.Close()
        Assert.Contains("Newer version available", cDebug.DebugText)
    End Sub

    <Fact>
    Public Sub DownloadsTheNewerVersion()
        Dim cTest As New clsTestSite("1.3")
        Dim sZip As String = Path.Combine(Path.GetTempPath, "gPopper-test-download.zip")
        ' Deleting the file first ensures the archive opened at the end is the one just
        ' downloaded.
        File.Delete(sZip)
        fSplash = New frmSplash
        fSplash.Show()
        Dim tCheck As New Threading.Thread(AddressOf CheckLatestVer)
        tCheck.IsBackground = True
        tCheck.Start()

        ' Yes, then the file name in the save dialog, then OK
        Dim fQuestion As Form = WaitForForm("New Version Alert")
        fQuestion.Invoke(Sub() fQuestion.DialogResult = DialogResult.Yes)
        Dim fSave As Form = WaitForForm("Save gPopper zip file as...")
        fSave.Invoke(Sub()
                         ' The save dialog is walked as a form. The file name goes into its
                         ' DropDown-style combo box, and then its button captioned Save is
                         ' clicked.
                         For Each cControl As Control In fSave.Controls
                             If TypeOf cControl Is ComboBox AndAlso CType(cControl, ComboBox).DropDownStyle = ComboBoxStyle.DropDown Then cControl.Text = sZip
                         Next
                         For Each cControl As Control In fSave.Controls
                             If cControl.Text = "Save" Then CType(cControl, Button).PerformClick()
                         Next
                     End Sub)
        Dim fSaved As Form = WaitForForm("New Version")
        fSaved.Invoke(Sub() fSaved.DialogResult = DialogResult.OK)
        ' Join waits up to ten seconds for the check thread to finish after the last dialog.
        tCheck.Join(10000)
        fSplash.Close()

        Using zArchive As Compression.ZipArchive = Compression.ZipFile.OpenRead(sZip)
            Using rEntry As New StreamReader(zArchive.Entries(0).Open)
                Assert.Equal("gPopper 1.3", rEntry.ReadToEnd)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs this thread's loop until a form with the title shows, and returns it.
    ''' </summary>
    Private Function WaitForForm(ByVal sText As String) As Form
        ' Up to 100 tries, 100 ms apart, give about ten seconds. Each try runs this thread's
        ' queued messages so forms it owns can show. Nothing is returned if no matching visible
        ' form appears.
        For i As Integer = 1 To 100
            Application.DoEvents()
            Threading.Thread.Sleep(100)
            For Each fOpen As Form In Application.OpenForms
                If fOpen.Text = sText And fOpen.Visible Then Return fOpen
            Next
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub RequestsGoThroughTheProxy()
        Dim cTest As New clsTestSite
        Dim uVersion As New Uri(VERSION_FILE)
        Settings.UseProxy = True
        Settings.ProxyAddress = "127.0.0.1"

        ' Through the proxy port the version file reads "9.9". One port higher, where the proxy is
        ' not, the request must yield an empty string rather than throw.
        Settings.ProxyPort = clsTestSite.PROXY_PORT
        Assert.Equal("9.9", cGmail.MakeWebRequest(uVersion, "GET", Nothing, Nothing, False))

        Settings.ProxyPort = clsTestSite.PROXY_PORT + 1
        Assert.Equal("", cGmail.MakeWebRequest(uVersion, "GET", Nothing, Nothing, False))
    End Sub

End Class
