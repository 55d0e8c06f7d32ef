''' <summary>
''' Lets POP3 mail clients read the web mail account's unread inbox. StartServer binds a listener,
''' on loopback unless Settings allows external clients, and POPAccept and POPData run as
''' asynchronous socket callbacks, each connection with its own clsPopSession. POPData cuts the
''' received text into CRLF-ended lines and passes each to POPCommand. POPCommand handles QUIT, USER
''' and PASS itself and hands every other command to POPTransaction once the session is logged in.
''' POPLogin writes the client's name and password into the shared Settings, logs cGmail in and
''' copies the unread messages into the session, and POPTransaction then answers from that copy.
''' Several sessions can run at once and all share Settings and cGmail.
''' </summary>
Public Class clsPopServer

    Private m_bRunning As Boolean
    Private sPOPListen As Socket

    Private Const POP_START As String = "+OK gPopper POP3 server ready"
    Private Const POP_OK As String = "+OK"
    Private Const POP_ERROR As String = "-ERR"

    ''' <summary>
    ''' One mail client's connection: the text received so far and, after PASS, its maildrop.
    ''' </summary>
    Private Class clsPopSession
        Public wsock As Socket
        ''' <summary>
        ''' VB declares the upper bound, so this is 1025 bytes; every receive reuses it, and text
        ''' not yet ended by CRLF waits in sBuffer.
        ''' </summary>
        Public bDataArray(1024) As Byte
        Public sBuffer As String = ""
        Public sUser As String = ""
        Public bLoggedIn As Boolean
        ''' <summary>
        ''' Parallel lists: index i refers to the same message in all three, and the client's
        ''' message number is i + 1. Only POPLogin fills them.
        ''' </summary>
        Public aIDs As New List(Of String)
        Public aTexts As New List(Of String)
        Public aDeleted As New List(Of Boolean)
    End Class

#Region "POP Server"

    Public ReadOnly Property Running() As Boolean
        Get
            Return Me.m_bRunning
        End Get
    End Property

    Public Sub StartServer()
        ' A second call while running does nothing.
        If Not m_bRunning Then
            Try

                'Setup the port and listen for clients
                Dim xAddress As IPAddress
                If Settings.AllowExternalClients Then
                    xAddress = IPAddress.Any
                Else
                    xAddress = IPAddress.Loopback
                End If

                Dim lPort As New IPEndPoint(xAddress, Settings.POPPort)

                ' InterNetwork accepts IPv4 connections only.
                sPOPListen = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                sPOPListen.Bind(lPort)
                sPOPListen.Listen(10)
                m_bRunning = True

                'Begin the async process to get connections
                sPOPListen.BeginAccept(New AsyncCallback(AddressOf POPAccept), sPOPListen)

            Catch ex As Exception
                ' Only the exception's message is logged; callers get a WebException instead of
                ' the socket error.
                cDebug.WriteLine("!! StartServerPOP caused error: " & ex.Message)
                Throw New WebException("Could not start POP server. There may already be an application using port 110")
            End Try
        End If
    End Sub

    Public Sub StopServer()
        If m_bRunning Then
            ' Closing the listener completes the pending BeginAccept, so POPAccept's EndAccept
            ' throws and its catch logs it. Sessions that are already open keep their own sockets
            ' and stay open.
            sPOPListen.Close()
            m_bRunning = False
        End If
    End Sub

    Public Function GetPOPCommand(ByVal sMessage As String) As Byte()
        ' Received bytes are decoded and message sizes counted with this same Encoding.Default, so
        ' replies, input and sizes share one encoding.
        Return System.Text.Encoding.Default.GetBytes(sMessage & vbCrLf)
    End Function

    Public Sub POPAccept(ByVal iAR As System.IAsyncResult)
        Try
            'Setup sockets and accept the incoming connections
            Dim WSock As Socket = CType(iAR.AsyncState, Socket)
            Dim cSession As New clsPopSession
            ' AsyncState carries the listening socket, and EndAccept returns the new client's
            ' socket.
            cSession.wsock = WSock.EndAccept(iAR)

            'Begin accepting the connections again, whatever becomes of this one
            WSock.BeginAccept(New AsyncCallback(AddressOf POPAccept), WSock)

            'Tell the client the server is ready to receive instructions
            cSession.wsock.Send(Me.GetPOPCommand(POP_START))

            'Ready to accept data from the client
            cSession.wsock.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length, SocketFlags.None, New AsyncCallback(AddressOf POPData), cSession)

        Catch ex As Exception
            cDebug.WriteLine("!! POPAccept caused error: " & ex.Message)
        End Try
    End Sub

    Public Sub POPData(ByVal iar As IAsyncResult)
        Dim cSession As clsPopSession = CType(iar.AsyncState, clsPopSession)
        Try
            ' A count of zero means the client closed its side of the connection gracefully.
            Dim iBytesTransferred As Integer = cSession.wsock.EndReceive(iar)

            If iBytesTransferred = 0 Then
                cSession.wsock.Close()
                Exit Sub
            End If

            ' Appending rather than replacing keeps a command that was split across two reads.
            cSession.sBuffer &= System.Text.Encoding.Default.GetString(cSession.bDataArray, 0, iBytesTransferred)

            ' A command is handled once its CRLF has arrived
            Dim iPos As Integer = cSession.sBuffer.IndexOf(vbCrLf)
            ' For example, a buffer of "USER bob" CRLF "PASS x" CRLF "ST" runs two commands and
            ' leaves "ST" for the next read.
            While iPos > -1
                Dim sData As String = cSession.sBuffer.Substring(0, iPos)
                cSession.sBuffer = cSession.sBuffer.Substring(iPos + 2)
                ' POPCommand returns False only for QUIT. Exiting here posts no new receive, which
                ' ends the session.
                If Not POPCommand(cSession, sData) Then
                    cSession.wsock.Close()
                    Exit Sub
                End If
                iPos = cSession.sBuffer.IndexOf(vbCrLf)
            End While

            'loop back with a new async read
            cSession.wsock.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length, SocketFlags.None, New AsyncCallback(AddressOf POPData), cSession)

        Catch ex As Exception
            cDebug.WriteLine("!! POPData caused error: " & ex.Message)
            ' EndReceive throws when the client resets the connection or the socket is already
            ' closed; either way the session ends.
            cSession.wsock.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Answers one command line. Returns False when the connection is to close.
    ''' </summary>
    Private Function POPCommand(ByVal cSession As clsPopSession, ByVal sData As String) As Boolean
        ' Splitting at the first space: "RETR 2" gives "RETR" and "2", while "STAT" gives the
        ' whole line and an empty argument.
        Dim sCommand As String = sData
        Dim sArgument As String = ""
        Dim iPos As Integer = sData.IndexOf(" ")
        If iPos > -1 Then
            sCommand = sData.Substring(0, iPos)
            sArgument = sData.Substring(iPos + 1).Trim
        End If

        Try
            ' Commands are matched case-insensitively.
            Select Case sCommand.ToUpper
                Case "QUIT"
                    cSession.wsock.Send(Me.GetPOPCommand(POP_OK & " gPopper signing off"))
                    ' No message flagged by DELE is removed anywhere when the session ends.
                    Return False

                Case "USER"
                    ' A second USER before PASS replaces the name; USER is refused after login or
                    ' without a name.
                    If cSession.bLoggedIn Or sArgument.Length = 0 Then
                        cSession.wsock.Send(Me.GetPOPCommand(POP_ERROR))
                    Else
                        cSession.sUser = sArgument
                        cSession.wsock.Send(Me.GetPOPCommand(POP_OK & " send your password"))
                    End If

                Case "PASS"
                    ' PASS needs an earlier USER. An empty password is still passed on to
                    ' POPLogin.
                    If cSession.bLoggedIn Or cSession.sUser.Length = 0 Then
                        cSession.wsock.Send(Me.GetPOPCommand(POP_ERROR & " USER first"))
                    ElseIf POPLogin(cSession, sArgument) Then
                        cSession.wsock.Send(Me.GetPOPCommand(POP_OK & " maildrop has " & cSession.aIDs.Count & " messages"))
                    Else
                        cSession.wsock.Send(Me.GetPOPCommand(POP_ERROR & " Bad gmail username or password"))
                    End If

                Case Else
                    If cSession.bLoggedIn Then
                        ' POPTransaction may return several CRLF-joined lines; GetPOPCommand adds
                        ' only the final CRLF.
                        cSession.wsock.Send(Me.GetPOPCommand(POPTransaction(cSession, sCommand.ToUpper, sArgument)))
                    Else
                        cSession.wsock.Send(Me.GetPOPCommand(POP_ERROR & " Not logged in"))
                    End If
            End Select

        Catch ex As Exception
            cDebug.WriteLine("!! POPCommand caused error: " & ex.Message)
            ' The client gets the exception text after "-ERR", and the connection stays open
            ' because True is returned below.
            cSession.wsock.Send(Me.GetPOPCommand(POP_ERROR & " " & ex.Message))
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Logs in to the site with the client's name and password and reads the unread inbox
    ''' messages into the session's maildrop.
    ''' </summary>
    Private Function POPLogin(ByVal cSession As clsPopSession, ByVal sPass As String) As Boolean
        Settings.Username = Replace(cSession.sUser, "@gmail.com", "", , , CompareMethod.Text)
        Settings.Password = sPass
        cGmail.Login()

        ' Login counts as failed when no data pack came back or a cookie error was flagged.
        If cGmail.mDataPackResponse = String.Empty Or cGmail.mCookieResponseError Then
            Return False
        End If

        If Not cGmail.Messages Is Nothing Then
            For Each mMessage As clsMailHandler.Message In cGmail.Messages
                ' Messages already read on the site are not offered to the client.
                If Not CBool(mMessage.Read) Then
                    ' The message without OpenMessage's end line, which RETR sends again
                    Dim sText As String = cGmail.OpenMessage(mMessage.MailID, Settings.AppendMenuToEmails, False)
                    ' All three lists grow together here, which keeps their indexes aligned.
                    cSession.aIDs.Add(mMessage.MailID)
                    cSession.aTexts.Add(sText.Substring(0, sText.Length - 3))
                    cSession.aDeleted.Add(False)
                End If
            Next
        End If

        ' The maildrop is fixed from here on. USER and PASS are refused once logged in, so new
        ' mail appears only on a new connection.
        cSession.bLoggedIn = True
        Return True
    End Function

    ''' <summary>
    ''' Answers a mailbox command after login. Multi-line answers are returned whole, their lines
    ''' joined with CRLF and the last line a lone ".".
    ''' </summary>
    Private Function POPTransaction(ByVal cSession As clsPopSession, ByVal sCommand As String, ByVal sArgument As String) As String
        Dim i As Integer
        Dim iMessage As Integer = -1
        Dim sReply As String

        ' These checks run for every command that has an argument, including NOOP, STAT and RSET,
        ' which then ignore it. For example, "2" becomes index 1, while "0" or a number above the
        ' count gives "No such message".
        If sArgument.Length > 0 Then
            If Not IsNumeric(sArgument) Then Return POP_ERROR & " No such message"
            iMessage = CInt(sArgument) - 1
            If iMessage < 0 Or iMessage >= cSession.aIDs.Count Then Return POP_ERROR & " No such message"
            If cSession.aDeleted(iMessage) Then Return POP_ERROR & " Message deleted"
        End If

        Select Case sCommand
            Case "NOOP"
                Return POP_OK

            Case "STAT"
                Dim iCount As Integer = 0
                Dim iSize As Integer = 0
                For i = 0 To cSession.aIDs.Count - 1
                    If Not cSession.aDeleted(i) Then
                        iCount += 1
                        ' Sizes are byte counts of the stored text (see MessageSize), counted
                        ' before any dot-stuffing.
                        iSize += MessageSize(cSession, i)
                    End If
                Next
                ' For example, three messages with the second deleted and sizes of 100 and 250
                ' bytes give "+OK 2 350".
                Return POP_OK & " " & iCount & " " & iSize

            Case "LIST", "UIDL"
                ' With a number the answer is one line, such as "+OK 2 1234". Without one, deleted
                ' messages are skipped but the others keep their numbers, so 1 and 3 are listed
                ' when 2 is deleted.
                If iMessage > -1 Then
                    Return POP_OK & " " & (iMessage + 1) & " " & ListValue(cSession, sCommand, iMessage)
                End If
                sReply = POP_OK
                For i = 0 To cSession.aIDs.Count - 1
                    If Not cSession.aDeleted(i) Then
                        sReply &= vbCrLf & (i + 1) & " " & ListValue(cSession, sCommand, i)
                    End If
                Next
                Return sReply & vbCrLf & "."

            Case "RETR"
                If iMessage = -1 Then Return POP_ERROR & " Message number required"
                sReply = cSession.aTexts(iMessage)
                ' Dot-stuffing keeps the client from reading a text line as the end marker. The
                ' first line has no CRLF before it, so it is handled separately. For example, "a"
                ' CRLF ".b" becomes "a" CRLF "..b".
                If sReply.StartsWith(".") Then sReply = "." & sReply
                sReply = sReply.Replace(vbCrLf & ".", vbCrLf & "..")

                If Settings.MarkDownloadedAsRead Then
                    ' The message is marked read on the site when it is downloaded, before the
                    ' reply is sent.
                    cGmail.ExecMessageCommand(cSession.aIDs(iMessage), clsMailHandler.MessageCommands.Read)
                End If
                ' The reply is the status line, CRLF, the stuffed text and then ".", and
                ' GetPOPCommand adds the CRLF after the dot.
                Return POP_OK & " " & MessageSize(cSession, iMessage) & " octets" & vbCrLf & sReply & "."

            Case "DELE"
                If iMessage = -1 Then Return POP_ERROR & " Message number required"
                ' This only sets the session flag; RSET clears it again, and nothing is sent to
                ' the site.
                cSession.aDeleted(iMessage) = True
                Return POP_OK & " Message deleted"

            Case "RSET"
                For i = 0 To cSession.aIDs.Count - 1
                    cSession.aDeleted(i) = False
                Next
                Return POP_OK

            Case Else
                Return POP_ERROR & " Unknown command"
        End Select
    End Function

    Private Function ListValue(ByVal cSession As clsPopSession, ByVal sCommand As String, ByVal iMessage As Integer) As String
        ' UIDL reports the site's message ID as the unique ID, and LIST reports the size.
        If sCommand = "UIDL" Then
            Return cSession.aIDs(iMessage)
        End If
        Return CStr(MessageSize(cSession, iMessage))
    End Function

    Private Function MessageSize(ByVal cSession As clsPopSession, ByVal iMessage As Integer) As Integer
        ' The size is counted in the same encoding that GetPOPCommand uses to send the text.
        Return System.Text.Encoding.Default.GetByteCount(cSession.aTexts(iMessage))
    End Function

#End Region

End Class
