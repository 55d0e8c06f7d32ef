Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Serves IMAP clients over TCP using asynchronous accept and receive callbacks. Each connection
''' carries its own clsIMAPSession through the callbacks. Before login only CAPABILITY and LOGIN are
''' answered; after login LIST and SELECT are answered.
''' </summary>
Public Class clsIMAPServer

    ''' <summary>
    ''' The user name and password from the most recent LOGIN. These are class fields, so every
    ''' session shares them.
    ''' </summary>
    Private sIMAPUser As String
    Private sIMAPPass As String
    ''' <summary>
    ''' Guards StartServer and StopServer so the listener is neither bound twice nor closed twice.
    ''' </summary>
    Private m_bRunning As Boolean
    ''' <summary>
    ''' Unread messages keyed by MailID, rebuilt by UpdateLists. Its count becomes the RECENT figure
    ''' sent on SELECT.
    ''' </summary>
    Private cUnreadMessages As New Collection
    Private sIMAPListen As Socket

    Private Const IMAP_START As String = "* OK IMAP4 gPopper Ready localhost"
    Private Const IMAP_CAPABILITY As String = "* CAPABILITY IMAP4 IMAP4rev1 ACL QUOTA NAMESPACE UIDPLUS ID NO_ATOMIC_RENAME UNSELECT CHILDREN MULTIAPPEND SORT THREAD=ORDEREDSUBJECT THREAD=REFERENCES IDLE"
    Private Const IMAP_LIST As String = "* LIST (\Noselect) ""gPopper"" """""
    Private Const IMAP_FLAGS As String = "* FLAGS (\Flagged \Deleted \Seen)"
    Private Const IMAP_PERMFLAGS As String = "* OK [PERMANENTFLAGS (\Deleted \Seen \*)]"
    ''' <summary>
    ''' The {MAILS} placeholder here and in IMAP_RECENT is replaced with a count in the SELECT
    ''' branch.
    ''' </summary>
    Private Const IMAP_EXISTS As String = "* {MAILS} EXISTS"
    Private Const IMAP_RECENT As String = "* {MAILS} RECENT"
    Private Const IMAP_READWRITE As String = "[READ-WRITE]"
    Private Const IMAP_READONLY As String = "[READ-ONLY]"

    ''' <summary>
    ''' Status words that follow the client's tag in a tagged reply.
    ''' </summary>
    Private Const IMAP_ERROR As String = "BAD"
    Private Const IMAP_OK As String = "OK"
    Private Const IMAP_NO As String = "NO"

    ''' <summary>
    ''' One mail client's connection: its receive buffer and whether it has logged in.
    ''' </summary>
    Private Class clsIMAPSession
        Public wsock As Socket
        ''' <summary>
        ''' VB declares arrays by upper bound, so this buffer holds 1025 bytes, and one receive
        ''' reads at most that many.
        ''' </summary>
        Public bDataArray(1024) As Byte
        Public bLoggedIn As Boolean
    End Class

#Region "IMAP Server"

    Public ReadOnly Property Running() As Boolean
        Get
            Return Me.m_bRunning
        End Get
    End Property

    ''' <summary>
    ''' A failed Bind or Listen is logged and rethrown as a WebException. Because m_bRunning is set
    ''' only after Listen succeeds, it stays False on failure and a later call can retry. The Listen
    ''' argument is the backlog of pending connections.
    ''' </summary>
    Public Sub StartServer()
        If Not m_bRunning Then
            Try

                'Setup the port and listen for clients
                Dim xAddress As IPAddress
                ' IPAddress.Any accepts connections on every interface; Loopback accepts them only
                ' from this machine.
                If Settings.AllowExternalClients Then
                    xAddress = IPAddress.Any
                Else
                    xAddress = IPAddress.Loopback
                End If

                Dim lPort As New IPEndPoint(xAddress, Settings.IMAPPort)

                sIMAPListen = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                sIMAPListen.Bind(lPort)
                sIMAPListen.Listen(10)
                m_bRunning = True

                'Begin the async process to get connections
                sIMAPListen.BeginAccept(New AsyncCallback(AddressOf IMAPAccept), sIMAPListen)

            Catch ex As Exception
                cDebug.writeLine("!! StartServerIMAP caused error: " & ex.Message)
                Throw New WebException("Could not start POP server. There may already be an application using port 110")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Closing the listener makes the outstanding accept complete, so IMAPAccept's EndAccept
    ''' throws, which is caught and logged there.
    ''' </summary>
    Public Sub StopServer()
        If m_bRunning Then
            sIMAPListen.Close()
            m_bRunning = False
        End If
    End Sub

    ''' <summary>
    ''' Every overload joins its parts with single spaces, appends vbNewLine (CRLF) and encodes with
    ''' the system default code page. For example, ("A1", "OK", "LIST") gives "A1 OK LIST" followed
    ''' by CRLF. Here sMessage has no declared type, so it is an Object.
    ''' </summary>
    Public Function GetIMAPCommand(ByVal sMessage) As Byte()
        Dim smsg As String = sMessage & vbNewLine
        Return System.Text.Encoding.Default.GetBytes(smsg)
    End Function

    Public Function GetIMAPCommand(ByVal sCommandID As String, ByVal sImapConst As String) As Byte()
        Dim smsg As String = sCommandID & " " & sImapConst & vbNewLine
        Return System.Text.Encoding.Default.GetBytes(smsg)
    End Function

    Public Function GetIMAPCommand(ByVal sCommandID As String, ByVal sImapConst As String, ByVal sExtraDetails As String) As Byte()
        Dim smsg As String = sCommandID & " " & sImapConst & " " & sExtraDetails & vbNewLine
        Return System.Text.Encoding.Default.GetBytes(smsg)
    End Function

    Public Function GetIMAPCommand(ByVal sCommandID As String, ByVal sIMAPConst As String, ByVal sIMAPConst2 As String, ByVal sExtraDetails As String) As Byte()
        Dim smsg As String = sCommandID & " " & sIMAPConst & " " & sIMAPConst2 & " " & sExtraDetails & vbNewLine
        Return System.Text.Encoding.Default.GetBytes(smsg)
    End Function

    Public Sub IMAPAccept(ByVal iAR As System.IAsyncResult)
        Try
            Dim cSession As New clsIMAPSession

            'Setup sockets and accept the incoming connections
            Dim WSock As System.Net.Sockets.Socket = CType(iAR.AsyncState, System.Net.Sockets.Socket)
            cSession.wsock = WSock.EndAccept(iAR)

            'Begin accepting the connections again, whatever becomes of this one
            WSock.BeginAccept(New AsyncCallback(AddressOf IMAPAccept), WSock)

            'Tell the client the server is ready to receive instructions
            cSession.wsock.Send(Me.GetIMAPCommand(IMAP_START))

            'Ready to accept data from the client
            cSession.wsock.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length(), SocketFlags.None, New System.AsyncCallback(AddressOf IMAPData), cSession)

        Catch ex As Exception
            cDebug.writeLine("!! IMAPAccept caused error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each completed receive is treated as one command line and answered with one or more Send
    ''' calls before the next read is started.
    ''' </summary>
    Public Sub IMAPData(ByVal iar As IAsyncResult)
        Dim cSession As clsIMAPSession = CType(iar.AsyncState, clsIMAPSession)
        Try

            Dim wsock As System.Net.Sockets.Socket
            Dim iBytesTransferred As Int16
            Dim sData As String
            Dim sID As String
            Dim sCommand As String

            wsock = cSession.wsock
            iBytesTransferred = wsock.EndReceive(iar)

            ' Zero bytes means the client closed the connection, so the socket is closed and no
            ' further read is started.
            If Not iBytesTransferred = 0 Then

                sData = System.Text.Encoding.Default.GetString(cSession.bDataArray, 0, iBytesTransferred)
                ' The last two characters are dropped on the expectation that the line ends in
                ' CRLF.
                sData = sData.Substring(0, sData.Length - 2)

                'The tag runs to the first space and the command to the next
                Dim sWords() As String = sData.Split(" "c)
                sID = sWords(0)
                sCommand = ""
                If sWords.Length > 1 Then sCommand = sWords(1)

                If Not cSession.bLoggedIn Then

                    Select Case sCommand.ToUpper
                        Case "CAPABILITY"
                            wsock.Send(Me.GetIMAPCommand(IMAP_CAPABILITY))
                            wsock.Send(Me.GetIMAPCommand(sID, IMAP_OK, sCommand))
                        Case "LOGIN"

                            ' For example, a LOGIN "bob" "pw" line splits on quote marks into five
                            ' parts, giving an upper bound of 4, with the user at index 1 and the
                            ' password at index 3. Unquoted arguments give a different count and
                            ' the BAD reply.
                            Dim sLoginData() As String = sData.Split(New Char() {""""c})
                            If sLoginData.GetUpperBound(0) = 4 Then
                                sIMAPUser = sLoginData(1)
                                sIMAPPass = sLoginData(3)

                                If sIMAPUser.ToLower.Replace("@gmail.com", "") = Settings.Username.ToLower And sIMAPPass = Settings.Password Then
                                    cSession.bLoggedIn = True
                                    wsock.Send(Me.GetIMAPCommand(sID, IMAP_OK, "Login to the gPopper server welcome"))
                                Else
                                    wsock.Send(Me.GetIMAPCommand(sID, IMAP_NO, "Bad gmail username or password"))
                                End If
                            Else
                                wsock.Send(Me.GetIMAPCommand(sID, IMAP_ERROR, "Bad IMAP login command"))
                            End If

                        Case Else
                            wsock.Send(Me.GetIMAPCommand(sID, IMAP_ERROR, "Unknown Command"))
                    End Select

                Else

                    Select Case sCommand.ToUpper
                        Case "LIST"
                            'just return nothing since there is no user, we only have one user
                            wsock.Send(Me.GetIMAPCommand(IMAP_LIST))
                            wsock.Send(Me.GetIMAPCommand(sID, IMAP_OK, "Completed list"))

                        Case "SELECT"
                            'select the inbox/mailbox, so send it the flags and the mail counts
                            If cGmail.mDataPackResponse = String.Empty Then cGmail.Login()
                            UpdateLists()
                            Dim iExists As Integer = 0
                            If Not cGmail.Messages Is Nothing Then iExists = cGmail.Messages.Length
                            wsock.Send(Me.GetIMAPCommand(IMAP_FLAGS))
                            wsock.Send(Me.GetIMAPCommand(IMAP_PERMFLAGS))
                            ' The Integer count is converted implicitly to a string, so 12
                            ' messages produce "* 12 EXISTS".
                            wsock.Send(Me.GetIMAPCommand(IMAP_EXISTS.Replace("{MAILS}", iExists)))
                            wsock.Send(Me.GetIMAPCommand(IMAP_RECENT.Replace("{MAILS}", cUnreadMessages.Count)))
                            wsock.Send(Me.GetIMAPCommand(sID, IMAP_OK, IMAP_READWRITE, "Completed mail list"))

                        Case Else
                            wsock.Send(Me.GetIMAPCommand(sID, IMAP_ERROR, "Unknown Command"))
                    End Select

                End If

                ' A failure to re-arm the read is only logged, so no further commands are read on
                ' this session.
                Try
                    'loop back with a new async read
                    wsock.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length(), SocketFlags.None, New AsyncCallback(AddressOf IMAPData), cSession)
                Catch ex As Exception
                    cDebug.writeLine("!! IMAPData->BeginReceive caused error: " & ex.Message)
                End Try
            Else
                wsock.Close()
            End If

        Catch ex As Exception
            ' Any other error ends this client by closing its socket.
            cDebug.writeLine("!! IMAPData caused error: " & ex.Message)
            cSession.wsock.Close()
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Refreshes the message list, then rebuilds cUnreadMessages from scratch. It adds each message
    ''' whose Read value converts to False, keyed by its MailID.
    ''' </summary>
    Public Sub UpdateLists()

        cGmail.RefreshMessageList()

        While Me.cUnreadMessages.Count <> 0
            ' A VB Collection is 1-based, so removing item 1 until the count reaches 0 empties it.
            Me.cUnreadMessages.Remove(1)
        End While

        ' When there are no messages, the collection is left empty, and SELECT then reports 0
        ' RECENT.
        If cGmail.Messages Is Nothing Then Exit Sub

        Dim iID As Short
        For iID = 0 To cGmail.Messages.GetUpperBound(0)
            If Not CBool(cGmail.Messages(iID).Read) Then
                ' Add throws if the same MailID key is already present.
                Me.cUnreadMessages.Add(cGmail.Messages(iID), cGmail.Messages(iID).MailID)
            End If
        Next

    End Sub


End Class
