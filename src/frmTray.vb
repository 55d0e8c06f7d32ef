Option Explicit On

Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32


Module modMain

    Structure RegSettings

        ''' <summary>
        ''' Saves the current settings (UN/PW) as well as local information into the registry
        ''' </summary>
        Public Sub SaveSettings()
            Try

                Registry.CurrentUser.CreateSubKey("Software\\gPopper").Close()

                Dim rRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\\gPopper", True)
                Dim Enc As New clsTripleDES

                rRegKey.SetValue("Username", m_sUsername)
                rRegKey.SetValue("Pass", Enc.Encrypt(m_sPassword))
                rRegKey.SetValue("NotifyOnNewMail", m_bCheckForNewMail)
                rRegKey.SetValue("CheckMail", m_iCheckMail)
                rRegKey.SetValue("POPPort", m_iPOPPort)
                rRegKey.SetValue("SMTPPort", m_iSMTPPort)
                rRegKey.SetValue("IMAPPort", m_iIMAPPort)
                rRegKey.SetValue("AllowExternalClients", m_bAllowExternal)
                rRegKey.SetValue("AppendMenuToEmails", m_bAppendMenu)
                rRegKey.SetValue("MarkDownloadedAsRead", m_bMarkDownloadedRead)
                rRegKey.SetValue("XMLOutput", m_bXMLOutput)
                rRegKey.SetValue("XMLPath", m_sXMLPath)
                rRegKey.SetValue("LogMessages", m_bLogMessages)
                rRegKey.SetValue("ConfirmExit", m_bConfirmExit)
                rRegKey.SetValue("CheckAllPages", m_bCheckAllPages)
                rRegKey.SetValue("DisableStartupBT", m_bDisableStartupBT)
                rRegKey.SetValue("DisableAllBT", m_bDisableAllBT)

                rRegKey.SetValue("CheckForUpdates", m_bCheckForUpdates)
                rRegKey.SetValue("StartWithWindows", m_bStartWithWin)

                Dim rWinStartKey As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Run")
                If m_bStartWithWin = True Then
                    rWinStartKey.SetValue("gPopper", Application.ExecutablePath)
                Else
                    rWinStartKey.DeleteValue("gPopper", False)
                End If
                rWinStartKey.Close()

                rRegKey.SetValue("UseProxy", m_bUseProxy)
                rRegKey.SetValue("ProxyAddress", m_sProxyAddress)
                rRegKey.SetValue("ProxyPort", m_iProxyPort)
                rRegKey.SetValue("ProxyName", m_sProxyName)
                rRegKey.SetValue("ProxyPass", m_sProxyPass)
                rRegKey.Close()

            Catch ex As Exception
                cDebug.WriteLine("!! SaveSettings caused error: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Loads settings from the registry.
        ''' </summary>
        Public Sub LoadSettings()
            Try
                ' **** GET BROWSER INFO
                Dim sBrowserCmd As String = "HTTP\shell\open\command\"
                Dim rCLR As RegistryKey = Registry.ClassesRoot.OpenSubKey(sBrowserCmd, False)
                Dim sBrowser As String = UCase(rCLR.GetValue(""))
                rCLR.Close()
                If sBrowser Is Nothing Then
                    cDebug.WriteLine("Unable to determine default browser.  Defaulting to Internet Explorer.")
                    m_sBrowserPath = "iexplore.exe"
                Else
                    Dim iEXE As Integer = InStrRev(sBrowser, ".EXE")
                    Dim iSLASH As Integer = InStrRev(sBrowser, "\")
                    sBrowser = sBrowser.Substring(iSLASH, iEXE - iSLASH + 3)
                    cDebug.WriteLine("Located default browser: " & sBrowser)
                    m_sBrowserPath = sBrowser
                End If
            Catch ex As Exception
                cDebug.WriteLine("Unable to determine default browser.  Defaulting to Internet Explorer.")
                m_sBrowserPath = "iexplore.exe"
            End Try

            Try
                Registry.CurrentUser.CreateSubKey("Software\\gPopper").Close()

                Dim rRegKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\\gPopper", False)
                Dim Enc As New clsTripleDES

                ' Account Settings
                m_sUsername = CStr(rRegKey.GetValue("Username", ""))
                Dim bEncPass() As Byte
                Try
                    bEncPass = CType(rRegKey.GetValue("Pass", New Byte() {0}), Byte())
                Catch ex As Exception
                    cDebug.WriteLine("!! LoadSettings->rSettings.GetValue('Pass') caused error: " & ex.Message)
                End Try

                m_sPassword = Enc.Decrypt(bEncPass)

                m_bCheckForNewMail = CBool(rRegKey.GetValue("NotifyOnNewMail", True))
                m_iCheckMail = CType(rRegKey.GetValue("CheckMail", 10), Short)
                m_iPOPPort = CType(rRegKey.GetValue("POPPort", 110), Short)
                m_iSMTPPort = CType(rRegKey.GetValue("SMTPPort", 25), Short)
                m_iIMAPPort = CType(rRegKey.GetValue("IMAPPort", 143), Short)
                m_bAllowExternal = CBool(rRegKey.GetValue("AllowExternalClients", False))
                m_bAppendMenu = CBool(rRegKey.GetValue("AppendMenuToEmails", True))
                m_bMarkDownloadedRead = CBool(rRegKey.GetValue("MarkDownloadedAsRead", True))

                m_bStartWithWin = CBool(rRegKey.GetValue("StartWithWindows", False))
                m_bCheckForUpdates = CBool(rRegKey.GetValue("CheckForUpdates", True))

                ' Log file settings
                m_bXMLOutput = CBool(rRegKey.GetValue("XMLOutput", False))
                m_sXMLPath = CStr(rRegKey.GetValue("XMLPath", "c:\gPopper.xml"))
                m_bLogMessages = CBool(rRegKey.GetValue("LogMessages", True))
                m_bConfirmExit = CBool(rRegKey.GetValue("ConfirmExit", True))

                ' Email downloading options
                m_bCheckAllPages = CBool(rRegKey.GetValue("CheckAllPages", False))
                m_bDisableStartupBT = CBool(rRegKey.GetValue("DisableStartupBT", False))
                m_bDisableAllBT = CBool(rRegKey.GetValue("DisableAllBT", False))

                ' Proxy Settings
                m_bUseProxy = CBool(rRegKey.GetValue("UseProxy", False))
                m_sProxyAddress = CStr(rRegKey.GetValue("ProxyAddress", ""))
                m_iProxyPort = CType(rRegKey.GetValue("ProxyPort", 8080), Short)
                m_sProxyName = CStr(rRegKey.GetValue("ProxyName", ""))
                m_sProxyPass = CStr(rRegKey.GetValue("ProxyPass", ""))
                rRegKey.Close()

            Catch ex As Exception
                cDebug.WriteLine("!! LoadSettings caused error: " & ex.Message)
            End Try
        End Sub

        Public Property Username() As String
            Get
                Return m_sUsername
            End Get
            Set(ByVal Value As String)
                m_sUsername = Value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return m_sPassword
            End Get
            Set(ByVal Value As String)
                m_sPassword = Value
            End Set
        End Property

        Public Property CheckForNewMail() As Boolean
            Get
                Return m_bCheckForNewMail
            End Get
            Set(ByVal Value As Boolean)
                m_bCheckForNewMail = Value
            End Set
        End Property

        Public Property CheckMail() As Short
            Get
                Return m_iCheckMail
            End Get
            Set(ByVal Value As Short)
                m_iCheckMail = Value
            End Set
        End Property

        Public Property POPPort() As Short
            Get
                Return m_iPOPPort
            End Get
            Set(ByVal Value As Short)
                m_iPOPPort = Value
            End Set
        End Property
        Public Property SMTPPort() As Short
            Get
                Return m_iSMTPPort
            End Get
            Set(ByVal Value As Short)
                m_iSMTPPort = Value
            End Set
        End Property
        Public Property IMAPPort() As Short
            Get
                Return m_iIMAPPort
            End Get
            Set(ByVal Value As Short)
                m_iIMAPPort = Value
            End Set
        End Property
        Public Property AllowExternalClients() As Boolean
            Get
                Return m_bAllowExternal
            End Get
            Set(ByVal Value As Boolean)
                m_bAllowExternal = Value
            End Set
        End Property
        Public Property AppendMenuToEmails() As Boolean
            Get
                Return m_bAppendMenu
            End Get
            Set(ByVal Value As Boolean)
                m_bAppendMenu = Value
            End Set
        End Property
        Public Property MarkDownloadedAsRead() As Boolean
            Get
                Return m_bMarkDownloadedRead
            End Get
            Set(ByVal Value As Boolean)
                m_bMarkDownloadedRead = Value
            End Set
        End Property
        Public Property StartWithWindows() As Boolean
            Get
                Return m_bStartWithWin
            End Get
            Set(ByVal Value As Boolean)
                m_bStartWithWin = Value
            End Set
        End Property
        Public Property CheckForUpdates() As Boolean
            Get
                Return m_bCheckForUpdates
            End Get
            Set(ByVal Value As Boolean)
                m_bCheckForUpdates = Value
            End Set
        End Property
        Public Property UseProxy() As Boolean
            Get
                Return m_bUseProxy
            End Get
            Set(ByVal Value As Boolean)
                m_bUseProxy = Value
            End Set
        End Property
        Public Property ProxyAddress() As String
            Get
                Return m_sProxyAddress
            End Get
            Set(ByVal Value As String)
                m_sProxyAddress = Value
            End Set
        End Property
        Public Property ProxyPort() As Short
            Get
                Return m_iProxyPort
            End Get
            Set(ByVal Value As Short)
                m_iProxyPort = Value
            End Set
        End Property
        Public Property ProxyName() As String
            Get
                Return m_sProxyName
            End Get
            Set(ByVal Value As String)
                m_sProxyName = Value
            End Set
        End Property
        Public Property ProxyPass() As String
            Get
                Return m_sProxyPass
            End Get
            Set(ByVal Value As String)
                m_sProxyPass = Value
            End Set
        End Property
        Public Property XMLOutput() As Boolean
            Get
                Return m_bXMLOutput
            End Get
            Set(ByVal Value As Boolean)
                m_bXMLOutput = Value
            End Set
        End Property
        Public Property XMLPath() As String
            Get
                Return m_sXMLPath
            End Get
            Set(ByVal Value As String)
                m_sXMLPath = Value
            End Set
        End Property
        Public Property LogMessages() As Boolean
            Get
                Return m_bLogMessages
            End Get
            Set(ByVal Value As Boolean)
                m_bLogMessages = Value
            End Set
        End Property
        Public Property ConfirmExit() As Boolean
            Get
                Return m_bConfirmExit
            End Get
            Set(ByVal Value As Boolean)
                m_bConfirmExit = Value
            End Set
        End Property

        Public Property CheckAllPages() As Boolean
            Get
                Return m_bCheckAllPages
            End Get
            Set(ByVal Value As Boolean)
                m_bCheckAllPages = Value
            End Set
        End Property

        Public Property BrowserPath() As String
            Get
                Return m_sBrowserPath
            End Get
            Set(ByVal Value As String)
                m_sBrowserPath = Value
            End Set
        End Property

        Public Property DisableStartupBT() As Boolean
            Get
                Return m_bDisableStartupBT
            End Get
            Set(ByVal Value As Boolean)
                m_bDisableStartupBT = Value
            End Set
        End Property

        Public Property DisableAllBT() As Boolean
            Get
                Return m_bDisableAllBT
            End Get
            Set(ByVal Value As Boolean)
                m_bDisableAllBT = Value
            End Set
        End Property

        Private m_sUsername As String
        Private m_sPassword As String
        Private m_bCheckForNewMail As Boolean
        Private m_iCheckMail As Short
        Private m_iPOPPort As Short
        Private m_iSMTPPort As Short
        Private m_iIMAPPort As Short
        Private m_bAllowExternal As Boolean
        Private m_bAppendMenu As Boolean
        Private m_bMarkDownloadedRead As Boolean
        Private m_bStartWithWin As Boolean
        Private m_bCheckForUpdates As Boolean

        Private m_bUseProxy As Boolean
        Private m_sProxyAddress As String
        Private m_iProxyPort As Short
        Private m_sProxyName As String
        Private m_sProxyPass As String

        Private m_bXMLOutput As Boolean
        Private m_sXMLPath As String
        Private m_bLogMessages As Boolean
        Private m_bConfirmExit As Boolean

        Private m_bCheckAllPages As Boolean
        Private m_sBrowserPath As String

        Private m_bDisableStartupBT As Boolean
        Private m_bDisableAllBT As Boolean

    End Structure

    Public Settings As RegSettings
    Public cGmail As clsMailHandler
    Public cTray As frmTray
    Public cPOP As clsPopServer
    Public cSMTP As clsSMTPServer
    Public cIMAP As clsIMAPServer

    Public cDebug As clsDebugLog
    Public sFakePass As String = ""

    Public Const GPOPPER_VERSION As String = "1.2"
    Public Const GPOPPER_TITLE As String = "gPopper for GMail"
    Public Const VERSION_FILE As String = "http://downloads.example/gPopper/getversion.asp"
    Public Const PROGRAM_URL As String = "http://downloads.example/downloads/gPopper_v{VER}.zip"


    Private tCheckLatest As New Threading.Thread(AddressOf CheckLatestVer)

    Public Property CheckLatestThread() As Threading.Thread
        Get
            Return tCheckLatest
        End Get
        Set(ByVal Value As Threading.Thread)
            tCheckLatest = Value
        End Set
    End Property

    Public fTray As frmTray
    Public fSplash As frmSplash

    Public Function CheckPort(ByVal iPort As Short) As Boolean
        Try
            Dim sConnect As Socket
            sConnect = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            sConnect.Connect(New IPEndPoint(IPAddress.Loopback, iPort))
            If sConnect.Connected = True Then
                sConnect.Close()
                Return True
            Else
                Return False
            End If
        Catch
            Return False
        End Try
    End Function

    Public Sub CheckLatestVer()
        Try


            cDebug.WriteLine("Downloading latest ver file")
            ' Check the latest version
            Dim dblVer As Double
            Dim rURI As Uri = New Uri(VERSION_FILE)
            dblVer = CDbl(cGmail.MakeWebRequest(rURI, "GET", Nothing, Nothing, False, ""))

            If dblVer > CDbl(GPOPPER_VERSION) Then
                cDebug.WriteLine("Newer version available")

                ' The splash belongs to Main's thread, so it is hidden and shown there
                fSplash.Invoke(New MethodInvoker(Sub() fSplash.Visible = False))
                If MessageBox.Show("Good news! A newer version of gPopper is available for download" & vbCrLf & vbCrLf & "Do you wish to download " & CStr(dblVer) & " now?", "New Version Alert", MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    Dim rFD As New SaveFileDialog
                    rFD.CheckFileExists = False
                    rFD.CheckPathExists = True
                    rFD.OverwritePrompt = False
                    rFD.Filter = "Zip Files|*.zip"
                    rFD.Title = "Save gPopper zip file as..."
                    If rFD.ShowDialog <> DialogResult.Cancel Then
                        Dim rWeb As WebClient = New WebClient()
                        cDebug.WriteLine("Downloading new ver")
                        rWeb.DownloadFile(PROGRAM_URL.Replace("{VER}", CStr(dblVer)), rFD.FileName)
                        cDebug.WriteLine("Saved new ver to disk")
                        MessageBox.Show("Saved new version to: " & vbCrLf & vbCrLf & rFD.FileName, "New Version", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Process.Start(rFD.FileName)
                        cDebug.WriteLine("Opened new ver zip file")

                    End If
                End If
                fSplash.Invoke(New MethodInvoker(Sub() fSplash.Visible = True))
            End If
        Catch ex As Exception
            cDebug.WriteLine("!! CheckLatestVer caused error: " & ex.Message)
        End Try
    End Sub

    <STAThread()> _
    Public Sub Main()

        For I As Integer = 1 To Environment.GetCommandLineArgs.GetUpperBound(0) Step 2
            Dim sToCheck As String = Environment.GetCommandLineArgs(I).ToLower

            If sToCheck = "-fakepass" Then
                sFakePass = Environment.GetCommandLineArgs(I + 1)
                sFakePass = String.Empty
            End If
        Next

        ' Ok, lets use a class for debuggin!

        cDebug = New clsDebugLog
        cDebug.WriteLine("Starting gPopper")

        ' Load the splash form
        fSplash = New frmSplash
        cDebug.WriteLine("Created splash form")
        Application.DoEvents()
        fSplash.Show()
        Application.DoEvents()

        ' Load the registry settings
        fSplash.UpdateStatus("Loading registry settings...", 1)
        Settings.LoadSettings()
        cDebug.WriteLine("Loaded reg settings")

        ' New mailhandler
        cGmail = New clsMailHandler()


        ' Wait to allow the splash screen to be seen (looks better than a quick flash of nothing)
        Thread.Sleep(150)

        ' Have we to see if theres a new version available to download?
        If Settings.CheckForUpdates = True Then

            fSplash.UpdateStatus("Checking for newer version. Current version is " & GPOPPER_VERSION, 2)


            Application.DoEvents()
            cDebug.WriteLine("Starting new version thread")
            ' Its dialogs need a single-threaded apartment
            tCheckLatest.SetApartmentState(ApartmentState.STA)
            tCheckLatest.Start()

            Do While (tCheckLatest.ThreadState = Threading.ThreadState.Running _
            Or tCheckLatest.ThreadState = Threading.ThreadState.Unstarted _
            Or tCheckLatest.ThreadState = Threading.ThreadState.WaitSleepJoin)
                cDebug.WriteLine("New version thread waiting...")
                Application.DoEvents()
                Thread.Sleep(200)
                Application.DoEvents()
            Loop

            fSplash.Visible = True
            cDebug.WriteLine("Came out of new version thread")
            Application.DoEvents()

        End If

        ' **************** START THE SERVER

        ' Create the pop/smtp/imap servers
        fSplash.UpdateStatus("Creating servers...", 3)

        cPOP = New clsPopServer
        cDebug.WriteLine("Created POP")
        cSMTP = New clsSMTPServer
        cDebug.WriteLine("Created SMTP")
        cIMAP = New clsIMAPServer
        cDebug.WriteLine("Created IMAP")

        Thread.Sleep(150)

        fSplash.UpdateStatus("Checking POP3 port...", 4)
        ' Check the ports are accepting connections first
        If CheckPort(Settings.POPPort) Then
            cDebug.WriteLine("POP port in use, asking user to change port")
            fSplash.Visible = False
            Dim fError As New frmPortError()
            If fError.CreateForm(frmPortError.ServerType.POPServer) <> DialogResult.OK Then
                End
            End If
            fSplash.Visible = True
        End If

        fSplash.UpdateStatus("Checking SMTP port...", 5)

        If CheckPort(Settings.SMTPPort) Then
            cDebug.WriteLine("SMTP port in use, asking user to change port")
            fSplash.Visible = False
            Dim fError As New frmPortError()
            If fError.CreateForm(frmPortError.ServerType.SMTPServer) <> DialogResult.OK Then
                End
            End If
            fSplash.Visible = True
        End If

        fSplash.UpdateStatus("Checking IMAP port...", 6)

        If CheckPort(Settings.IMAPPort) Then
            cDebug.WriteLine("IMAP port in use, asking user to change port")
            fSplash.Visible = False
            Dim fError As New frmPortError()
            If fError.CreateForm(frmPortError.ServerType.IMAPServer) <> DialogResult.OK Then
                End
            End If
            fSplash.Visible = True
        End If


        ' Start the mighty servers
        fSplash.UpdateStatus("Starting servers...", 7)

        cPOP.StartServer()
        cDebug.WriteLine("Starting POP")
        cSMTP.StartServer()
        cDebug.WriteLine("Starting SMTP")
        cIMAP.StartServer()
        cDebug.WriteLine("Starting IMAP")

        fSplash.UpdateStatus("Loaded successfully.", 8)
        Thread.Sleep(100)

        fSplash.Visible = False

        ' Show tray icon
        fTray = New frmTray
        cDebug.WriteLine("Starting main app")
        Application.Run(fTray)

        ' When new tray dies, so do we.

        cDebug.WriteLine("User closed main app")

        ' Unload the servers
        fSplash.lblgPopperLoad.Text = "Closing gPopper v" & GPOPPER_VERSION & "..."
        fSplash.Visible = True
        fSplash.UpdateStatus("Closing down gPopper...", 0)

        ' Thread delay to give the splash form a chance to appear
        Thread.Sleep(250)

        fSplash.UpdateStatus("Shutting down servers...", 3)
        cPOP.StopServer()
        cDebug.WriteLine("Closed POP")
        cSMTP.StopServer()
        cDebug.WriteLine("Closed SMTP")
        cIMAP.StopServer()
        cDebug.WriteLine("Closed IMAP")

        Thread.Sleep(200)

        ' **************** EXIT THE SERVER
        fSplash.UpdateStatus("Saving registry settings...", 5)
        Settings.SaveSettings()
        cDebug.WriteLine("Saved reg")
        Application.DoEvents()
        Thread.Sleep(100)
        fSplash.UpdateStatus("Exiting...", 8)
        Thread.Sleep(100)

        cDebug.WriteLine("Ending program runtime")

        End

    End Sub


End Module

Public Class clsTripleDES

    ' define the local property arrays
    Private key() As Byte
    Private iv() As Byte

    Public Sub New()
        ' this is our private key (placeholder: replace with your own 24-byte key)
        key = Encoding.ASCII.GetBytes("REPLACE_WITH_24BYTE_KEY!")

        ' initialization vector (8 bytes)
        iv = New Byte() {&H44, &H6F, &H15, &H4D, &H13, &H80, &HF5, &H1}
    End Sub

    Public Function Encrypt(ByVal plainText As String) As Byte()

        ' translate the 8-bit plain text into multi-byte unicode
        Dim utf8 As New UTF8Encoding
        Dim plainBytes() As Byte
        plainBytes = utf8.GetBytes(plainText)

        ' define the triple des provider
        Dim mb_des As TripleDESCryptoServiceProvider
        mb_des = New TripleDESCryptoServiceProvider

        ' define a variable of type cryptostream
        Dim cs As System.Security.Cryptography.CryptoStream

        ' set up the encryption objects
        Dim encryptor As System.Security.Cryptography.ICryptoTransform = _
                    mb_des.CreateEncryptor(key, iv)
        Dim ms As New System.IO.MemoryStream
        cs = New System.Security.Cryptography.CryptoStream(ms, encryptor, _
                    System.Security.Cryptography.CryptoStreamMode.Write)

        ' encrypt
        cs.Write(plainBytes, 0, plainBytes.Length)
        cs.FlushFinalBlock()

        ' define the byte array to hold the encrypted value
        Dim cipherBytes() As Byte

        ' retrieve the value from the memorystream
        ms.Position = 0
        ReDim cipherBytes(CInt(ms.Length - 1))
        ms.Read(cipherBytes, 0, CInt(ms.Length))

        ' close the cryptostream
        cs.Close()

        ' return to the calling function
        Return cipherBytes
    End Function

    Public Function Decrypt(ByVal inputInBytes As Byte()) As String
        Try
            If inputInBytes(0) <> 0 Then


                ' translate 8-bit characters into multi-byte unicode characters
                Dim utf8 As New UTF8Encoding

                ' define the triple des provider
                Dim mb_des As TripleDESCryptoServiceProvider

                ' create a new instance of the mb_des class
                mb_des = New TripleDESCryptoServiceProvider

                ' define a variable of type cryptostream
                Dim cs As CryptoStream

                ' set up the decryption objects
                Dim decryptor As ICryptoTransform = mb_des.CreateDecryptor(key, iv)
                Dim ms As New System.IO.MemoryStream
                cs = New CryptoStream(ms, decryptor, CryptoStreamMode.Write)

                ' decrypt
                cs.Write(inputInBytes, 0, inputInBytes.Length)
                cs.FlushFinalBlock()

                ' define the byte array to hold the decrypted value
                Dim plainBytes() As Byte

                ' retrieve the value from the memorystream
                ms.Position = 0
                ReDim plainBytes(CInt(ms.Length - 1))
                ms.Read(plainBytes, 0, CInt(ms.Length))

                ' close the cryptostream
                cs.Close()

                ' define the string to hold the decrypted value
                ' translate out of the multi-byte unicode and into 8-bit local charset
                Dim plainText As String
                plainText = utf8.GetString(plainBytes)

                ' return the result to the calling procedure
                Return plainText
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try

    End Function

End Class

Public Class clsDebugLog
    Private m_sDebugText As String
    Private sLogStart As String

    Public ReadOnly Property DebugText() As String
        Get
            Return m_sDebugText
        End Get
    End Property


    Public Sub New()
        sLogStart = "gPopper DEBUG LOG v" & GPOPPER_VERSION & vbCrLf & "Started " & DateTime.UtcNow.ToString & vbCrLf & "----------------------" & vbCrLf & vbCrLf
        Call Clear()
    End Sub

    Public Sub Write(ByVal sText As String)
        m_sDebugText &= sText
    End Sub

    Public Sub WriteLine(ByVal sText As String)
        m_sDebugText &= sText & vbCrLf
    End Sub

    Public Sub Clear()
        m_sDebugText = sLogStart
    End Sub
End Class

Public Class frmTray

    Private m_iLastUnread As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        niTray.Icon = SystemIcons.Application
        niTray.Text = GPOPPER_TITLE
        niTray.Visible = True

        AddHandler cGmail.SendingMessage, AddressOf cGmail_SendingMessage
        AddHandler cGmail.SendSuccess, AddressOf cGmail_SendSuccess
        AddHandler cGmail.SendFailed, AddressOf cGmail_SendFailed

        If Not (Settings.DisableStartupBT Or Settings.DisableAllBT) Then
            ShowTip("gPopper is running. POP3 port: " & Settings.POPPort & ", SMTP port: " & Settings.SMTPPort)
        End If

        If Settings.CheckForNewMail Then
            tmrCheckMail.Interval = Settings.CheckMail * 60000
            tmrCheckMail.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' The tray form itself stays out of sight: it is hidden as soon as it is shown. Being shown
    ''' once makes its handle, so that Close ends Application.Run and the send events can be passed
    ''' to this thread, and under Mono the timer only ticks in a loop whose form was shown.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(ByVal value As Boolean)
        MyBase.SetVisibleCore(value)
        If value Then MyBase.SetVisibleCore(False)
    End Sub

    Friend Sub ShowTip(ByVal sText As String)
        niTray.BalloonTipTitle = GPOPPER_TITLE
        niTray.BalloonTipText = sText
        niTray.ShowBalloonTip(5000)
    End Sub

    ''' <summary>
    ''' The send events come on the SMTP server's thread, so the tip is shown on the tray's.
    ''' </summary>
    Private Sub SendTip(ByVal sText As String)
        If Not Settings.DisableAllBT Then
            Me.BeginInvoke(New Action(Of String)(AddressOf ShowTip), sText)
        End If
    End Sub

    Private Sub cGmail_SendingMessage(ByVal sTo As String)
        SendTip("Sending message to " & sTo)
    End Sub

    Private Sub cGmail_SendSuccess(ByVal sTo As String)
        SendTip("Message sent to " & sTo)
    End Sub

    Private Sub cGmail_SendFailed(ByVal sTo As String)
        SendTip("Sending the message to " & sTo & " failed")
    End Sub

    ''' <summary>
    ''' Checks the inbox and tips the number of unread messages when it rose since the last check.
    ''' </summary>
    Friend Sub CheckNewMail()
        If Settings.Username = "" Then Exit Sub

        Try
            If cGmail.mDataPackResponse = String.Empty Then
                cGmail.Login()
            Else
                cGmail.RefreshMessageList()
            End If

            Dim iUnread As Integer = 0
            If Not cGmail.Messages Is Nothing Then
                For Each mMessage As clsMailHandler.Message In cGmail.Messages
                    If Not CBool(mMessage.Read) Then iUnread += 1
                Next
            End If

            If iUnread > m_iLastUnread And Not Settings.DisableAllBT Then
                ShowTip("You have " & iUnread & " unread messages.")
            End If
            m_iLastUnread = iUnread

        Catch ex As Exception
            cDebug.WriteLine("!! CheckNewMail caused error: " & ex.Message)
        End Try
    End Sub

    Private Sub tmrCheckMail_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrCheckMail.Tick
        CheckNewMail()
    End Sub

    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Dim fAbout As New frmAbout
        fAbout.ShowDialog()
    End Sub

    Private Sub mnuDebug_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDebug.Click
        Dim fLog As New Form
        Dim txtLog As New TextBox
        txtLog.Multiline = True
        txtLog.ReadOnly = True
        txtLog.ScrollBars = ScrollBars.Both
        txtLog.Dock = DockStyle.Fill
        txtLog.Text = cDebug.DebugText
        fLog.Text = "gPopper Debug Log"
        fLog.Size = New Size(500, 400)
        fLog.Controls.Add(txtLog)
        fLog.Show()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        If Settings.ConfirmExit Then
            If MessageBox.Show("Are you sure you want to exit gPopper?", GPOPPER_TITLE, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Exit Sub
            End If
        End If

        niTray.Visible = False
        Me.Close()
    End Sub

End Class
