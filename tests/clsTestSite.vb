<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helper: program globals set as Main sets them, with the account "tester" / "secret", and
''' the stand-in site with a fresh mailbox. The site and the program's servers start once a run,
''' as Main starts them once; PROXY_PORT is a second stand-in that serves version 9.9.
''' </summary>
Public Class clsTestSite

    Public Const POP_PORT As Short = 11110
    Public Const SMTP_PORT As Short = 11025
    Public Const IMAP_PORT As Short = 11143
    Public Const PROXY_PORT As Short = 11080

    Private Shared m_cSite As clsMailSite

    Public ReadOnly cSite As clsMailSite

    Public Sub New(Optional ByVal sVersion As String = "1.2")
        cDebug = New clsDebugLog
        Settings = New RegSettings
        Settings.Username = "tester"
        Settings.Password = "secret"
        Settings.POPPort = POP_PORT
        Settings.SMTPPort = SMTP_PORT
        Settings.IMAPPort = IMAP_PORT
        Settings.AppendMenuToEmails = True
        Settings.MarkDownloadedAsRead = True
        cGmail = New clsMailHandler

        If m_cSite Is Nothing Then
            m_cSite = New clsMailSite("tester", "secret", sVersion)
            m_cSite.Start(443, True)
            m_cSite.Start(80, False)
            Dim cProxy As New clsMailSite("tester", "secret", "9.9")
            cProxy.Start(PROXY_PORT, False)

            cPOP = New clsPopServer
            cPOP.StartServer()
            cSMTP = New clsSMTPServer
            cSMTP.StartServer()
            cIMAP = New clsIMAPServer
            cIMAP.StartServer()
        End If
        m_cSite.Reset(sVersion)
        cSite = m_cSite
    End Sub

End Class

''' <summary>
''' Test helper: a mail client's side of a line-based connection.
''' </summary>
Public Class clsLineClient
    Implements IDisposable

    Private m_cClient As TcpClient
    Private m_rReader As StreamReader
    Private m_sStream As NetworkStream

    Public Sub New(ByVal iPort As Integer)
        m_cClient = New TcpClient("127.0.0.1", iPort)
        m_cClient.ReceiveTimeout = 20000
        m_sStream = m_cClient.GetStream
        m_rReader = New StreamReader(m_sStream, System.Text.Encoding.UTF8)
    End Sub

    Public Sub Send(ByVal sText As String)
        Dim bText() As Byte = System.Text.Encoding.UTF8.GetBytes(sText)
        m_sStream.Write(bText, 0, bText.Length)
    End Sub

    Public Function ReadLine() As String
        Return m_rReader.ReadLine
    End Function

    ''' <summary>
    ''' Sends a command line and returns the first line of the answer.
    ''' </summary>
    Public Function Command(ByVal sLine As String) As String
        Send(sLine & vbCrLf)
        Return ReadLine()
    End Function

    ''' <summary>
    ''' Reads the lines of a multi-line answer up to its lone ".".
    ''' </summary>
    Public Function ReadLines() As List(Of String)
        Dim aLines As New List(Of String)
        Dim sLine As String = ReadLine()
        While sLine <> "."
            aLines.Add(sLine)
            sLine = ReadLine()
        End While
        Return aLines
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_cClient.Close()
    End Sub

End Class
