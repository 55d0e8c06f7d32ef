''' <summary>
''' Drives the program's settings store, port dialog, tray form and executable through xUnit facts,
''' each starting with a clsTestSite. SettingsSurviveSaveAndLoad compares public RegSettings
''' properties by reflection across a save, a replacement and a load. The dialog and tray tests run
''' real Windows Forms loops and end them from event handlers or timers so that Application.Run
''' returns. ProgramStartsItsServers writes ports to the registry, launches gPopper.exe under mono
''' and polls until all three listeners answer. Every test reads and writes the shared Settings
''' global, so a value set in one step carries into later calls in the same test.
''' </summary>
Public Class FormsTests

    <Fact>
    Public Sub SettingsSurviveSaveAndLoad()
        Dim cTest As New clsTestSite
        Settings.Password = "pä$$ word"
        Settings.CheckForNewMail = False
        Settings.CheckMail = 7
        Settings.AllowExternalClients = True
        Settings.AppendMenuToEmails = False
        Settings.XMLOutput = True
        Settings.XMLPath = "/tmp/gPopper.xml"
        Settings.ConfirmExit = False
        Settings.CheckAllPages = True
        Settings.DisableStartupBT = True
        Settings.DisableAllBT = True
        Settings.CheckForUpdates = False
        Settings.StartWithWindows = True
        Settings.UseProxy = True
        Settings.ProxyAddress = "127.0.0.1"
        Settings.ProxyPort = 3128
        Settings.ProxyName = "proxyuser"
        Settings.ProxyPass = "proxypass"
        ' sSaved holds the filled-in settings. Settings is then pointed at a new RegSettings, so
        ' the loop below compares what was saved with what LoadSettings read back.
        Dim sSaved As RegSettings = Settings

        Settings.SaveSettings()
        Settings = New RegSettings
        Settings.LoadSettings()

        ' BrowserPath and LogMessages are skipped. Every other public property must round-trip,
        ' including a password with non-ASCII and symbol characters.
        For Each pSetting As Reflection.PropertyInfo In GetType(RegSettings).GetProperties
            If pSetting.Name <> "BrowserPath" And pSetting.Name <> "LogMessages" Then
                Assert.Equal(pSetting.GetValue(sSaved), pSetting.GetValue(Settings))
            End If
        Next
        Assert.DoesNotContain("!! SaveSettings", cDebug.DebugText)
    End Sub

    <Fact>
    Public Sub PortDialogStoresAFreePortAndRefusesATakenOne()
        Dim cTest As New clsTestSite
        Dim fError As New frmPortError
        Dim sRefused As String = ""
        ' These steps run on the dialog's own loop once it shows. The test site's SMTP port is
        ' tried first and the error label is captured. A free port is entered next, and CreateForm
        ' returns only after that second OK.
        AddHandler fError.Shown, Sub()
                                     fError.nudPort.Value = clsTestSite.SMTP_PORT
                                     fError.btnOK.PerformClick()
                                     sRefused = fError.lblError.Text
                                     fError.nudPort.Value = 12110
                                     fError.btnOK.PerformClick()
                                 End Sub

        Assert.Equal(DialogResult.OK, fError.CreateForm(frmPortError.ServerType.POPServer))
        Assert.Contains(CStr(clsTestSite.SMTP_PORT), sRefused)
        Assert.Equal(12110S, Settings.POPPort)
    End Sub

    <Fact>
    Public Sub TrayTipsWhenUnreadMailRose()
        Dim cTest As New clsTestSite
        Settings.DisableStartupBT = True
        Settings.CheckForNewMail = True
        Settings.CheckMail = 1
        Dim fTray As New frmTray
        ' A 500 ms check interval lets the mail check fire well within the five seconds before
        ' tExit clicks Exit. The threading timer fires off the UI thread, so BeginInvoke moves the
        ' click onto the form's thread, where it ends Application.Run.
        fTray.tmrCheckMail.Interval = 500
        Dim tExit As New Threading.Timer(Sub() fTray.BeginInvoke(New MethodInvoker(AddressOf fTray.mnuExit.PerformClick)), Nothing, 5000, Threading.Timeout.Infinite)

        Application.Run(fTray)
        tExit.Dispose()
        ' The balloon reports the test inbox's three unread messages. Calling CheckNewMail again
        ' with no change in unread mail must leave the cleared text empty.
        Assert.Equal("You have 3 unread messages.", fTray.niTray.BalloonTipText)

        fTray.niTray.BalloonTipText = ""
        fTray.CheckNewMail()
        Assert.Equal("", fTray.niTray.BalloonTipText)
    End Sub

    <Fact>
    Public Sub TrayExitEndsTheProgramsRun()
        Dim cTest As New clsTestSite
        Dim fAbout As New frmAbout
        Assert.Equal(GPOPPER_VERSION, fAbout.lblVersion.Text)
        Assert.NotEqual("", fAbout.lblBuildDate.Text)

        Dim fTray As New frmTray
        Assert.Contains("POP3 port: " & clsTestSite.POP_PORT, fTray.niTray.BalloonTipText)
        ' The handler removes itself before clicking Exit, so it acts on the first idle only. Exit
        ' must end the loop and hide the tray icon.
        Dim hExit As EventHandler = Sub()
                                        RemoveHandler Application.Idle, hExit
                                        fTray.mnuExit.PerformClick()
                                    End Sub
        AddHandler Application.Idle, hExit
        Application.Run(fTray)
        Assert.False(fTray.niTray.Visible)
    End Sub

    <Fact>
    Public Sub ProgramStartsItsServers()
        Dim cTest As New clsTestSite
        ' Deleting the gPopper key first means LoadSettings reads no values left by earlier tests,
        ' before the ports and update flag are set.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\\gPopper", False)
        Settings.LoadSettings()
        Settings.POPPort = 12111
        Settings.SMTPPort = 12025
        Settings.IMAPPort = 12143
        Settings.CheckForUpdates = False
        Settings.SaveSettings()
        ' Flush writes the key out before a separate process reads it.
        Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\\gPopper").Flush()

        Dim pProgram As Process = Process.Start("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "gPopper.exe"))
        Try
            ' Up to 150 polls, 200 ms apart, give the process about 30 seconds to open all three
            ' ports.
            For i As Integer = 1 To 150
                If CheckPort(12111) And CheckPort(12025) And CheckPort(12143) Then Exit For
                Threading.Thread.Sleep(200)
            Next
            Assert.True(CheckPort(12111) And CheckPort(12025) And CheckPort(12143))
            Assert.False(pProgram.HasExited)
        Finally
            ' Kill runs whether or not the asserts pass, so the started program does not keep the
            ' ports bound.
            pProgram.Kill()
        End Try
    End Sub

End Class
