''' <summary>
''' Accepts outgoing mail over SMTP and hands it to the web mail account. The listener and the
''' asynchronous accept-and-receive loop work as in the POP server, with one clsSMTPSession per
''' connection. SMTPData switches between command lines, which go to SMTPCommand, and message text,
''' which it gathers up to a lone "." line while bInData is set. SMTPCommand enforces MAIL, then
''' RCPT, then DATA through bMailFrom and aRecipients. DeliverMessage turns specially formed
''' recipients into read, unread or delete commands on site messages and sends the message to the
''' rest through cGmail.SendEmail. Nothing here signs in; it uses cGmail as it stands.
''' </summary>
Public Class clsSMTPServer

    Private m_bRunning As Boolean
    Private sSMTPListen As Socket

    Private Const SMTP_START As String = "220 localhost gPopper SMTP server ready"
    Private Const SMTP_OK As String = "250 OK"
    Private Const SMTP_DATA As String = "354 End data with <CR><LF>.<CR><LF>"
    Private Const SMTP_QUIT As String = "221 localhost closing connection"
    Private Const SMTP_UNKNOWN As String = "500 Command not recognized"
    Private Const SMTP_ORDER As String = "503 Bad sequence of commands"
    Private Const SMTP_FAILED As String = "554 Gmail did not accept the message"

    ''' <summary>
    ''' One mail client's connection: the text received so far, the envelope and whether the
    ''' message text is being read.
    ''' </summary>
    Private Class clsSMTPSession
        Public wsock As Socket
        ''' <summary>
        ''' The upper bound is declared, so this holds 1025 bytes and is reused for every receive.
        ''' </summary>
        Public bDataArray(1024) As Byte
        Public sBuffer As String = ""
        ''' <summary>
        ''' Set by MAIL and cleared by RSET and after each delivery; RCPT is refused while it is
        ''' False.
        ''' </summary>
        Public bMailFrom As Boolean
        ''' <summary>
        ''' While True, SMTPData treats incoming text as message body, not commands.
        ''' </summary>
        Public bInData As Boolean
        Public aRecipients As New List(Of String)
    End Class

#Region "SMTP Server"

    Public ReadOnly Property Running() As Boolean
        Get
            Return Me.m_bRunning
        End Get
    End Property

    Public Sub StartServer()
        If Not m_bRunning Then
            Try

                'Setup the port and listen for clients
                Dim xAddress As IPAddress
                If Settings.AllowExternalClients Then
                    xAddress = IPAddress.Any
                Else
                    xAddress = IPAddress.Loopback
                End If

                Dim lPort As New IPEndPoint(xAddress, Settings.SMTPPort)

                sSMTPListen = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                sSMTPListen.Bind(lPort)
                sSMTPListen.Listen(10)
                m_bRunning = True

                'Begin the async process to get connections
                sSMTPListen.BeginAccept(New AsyncCallback(AddressOf SMTPAccept), sSMTPListen)

            Catch ex As Exception
                cDebug.WriteLine("!! StartServerSMTP caused error: " & ex.Message)
                Throw New WebException("Could not start SMTP server. There may already be an application using port " & Settings.SMTPPort)
            End Try
        End If
    End Sub

    Public Sub StopServer()
        If m_bRunning Then
            ' Closing makes the pending accept's EndAccept throw inside SMTPAccept; open sessions
            ' are left running.
            sSMTPListen.Close()
            m_bRunning = False
        End If
    End Sub

    Public Function GetSMTPCommand(ByVal sMessage As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(sMessage & vbCrLf)
    End Function

    Public Sub SMTPAccept(ByVal iAR As System.IAsyncResult)
        Try
            'Setup sockets and accept the incoming connections
            Dim WSock As Socket = CType(iAR.AsyncState, Socket)
            Dim cSession As New clsSMTPSession
            cSession.wsock = WSock.EndAccept(iAR)

            'Begin accepting the connections again, whatever becomes of this one
            WSock.BeginAccept(New AsyncCallback(AddressOf SMTPAccept), WSock)

            'Tell the client the server is ready to receive instructions
            cSession.wsock.Send(Me.GetSMTPCommand(SMTP_START))

            'Ready to accept data from the client
            cSession.wsock.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length, SocketFlags.None, New AsyncCallback(AddressOf SMTPData), cSession)

        Catch ex As Exception
            cDebug.WriteLine("!! SMTPAccept caused error: " & ex.Message)
        End Try
    End Sub

    Public Sub SMTPData(ByVal iar As IAsyncResult)
        Dim cSession As clsSMTPSession = CType(iar.AsyncState, clsSMTPSession)
        Try
            Dim iBytesTransferred As Integer = cSession.wsock.EndReceive(iar)

            If iBytesTransferred = 0 Then
                cSession.wsock.Close()
                Exit Sub
            End If

            ' Text is decoded with clsMailHandler.LATIN1, while replies are encoded with
            ' Encoding.Default.
            cSession.sBuffer &= clsMailHandler.LATIN1.GetString(cSession.bDataArray, 0, iBytesTransferred)

            Dim iPos As Integer
            ' One read can hold several commands, or DATA and its whole message, so the loop keeps
            ' going until the buffer has no complete line or message left. Whatever remains waits
            ' for the next read.
            Do
                If cSession.bInData Then
                    ' The message ends at a line holding a lone "."
                    iPos = (vbCrLf & cSession.sBuffer).IndexOf(vbCrLf & "." & vbCrLf)
                    If iPos = -1 Then Exit Do

                    Dim sMessage As String = cSession.sBuffer.Substring(0, iPos)
                    cSession.sBuffer = cSession.sBuffer.Substring(iPos + 3)
                    ' Undoes the client's dot-stuffing: an extra leading dot is removed at the
                    ' start and after every CRLF.
                    If sMessage.StartsWith("..") Then sMessage = sMessage.Substring(1)
                    sMessage = sMessage.Replace(vbCrLf & "..", vbCrLf & ".")

                    ' The reply waits until delivery returns, so this callback is held up for the
                    ' whole site call.
                    cSession.wsock.Send(Me.GetSMTPCommand(DeliverMessage(cSession.aRecipients, sMessage)))
                    ' After each message the envelope starts over, so the next message needs MAIL
                    ' again.
                    cSession.bInData = False
                    cSession.bMailFrom = False
                    cSession.aRecipients.Clear()
                Else
                    iPos = cSession.sBuffer.IndexOf(vbCrLf)
                    If iPos = -1 Then Exit Do

                    Dim sData As String = cSession.sBuffer.Substring(0, iPos)
                    cSession.sBuffer = cSession.sBuffer.Substring(iPos + 2)
                    ' SMTPCommand returns False only for QUIT; exiting posts no new receive.
                    If Not SMTPCommand(cSession, sData) Then
                        cSession.wsock.Close()
                        Exit Sub
                    End If
                End If
            Loop

            'loop back with a new async read
            cSession.wsock.BeginReceive(cSession.bDataArray, 0, cSession.bDataArray.Length, SocketFlags.None, New AsyncCallback(AddressOf SMTPData), cSession)

        Catch ex As Exception
            cDebug.WriteLine("!! SMTPData caused error: " & ex.Message)
            cSession.wsock.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Answers one command line. Returns False when the connection is to close.
    ''' </summary>
    Private Function SMTPCommand(ByVal cSession As clsSMTPSession, ByVal sData As String) As Boolean
        ' Only the first four characters count, upper-cased: "mail from:<a@b>" becomes "MAIL".
        ' Lines shorter than that fall through to Case Else.
        Dim sCommand As String = sData.ToUpper
        If sCommand.Length > 4 Then sCommand = sCommand.Substring(0, 4)

        Select Case sCommand
            Case "HELO", "EHLO"
                cSession.wsock.Send(Me.GetSMTPCommand("250 localhost"))

            Case "MAIL"
                ' The sender address is not kept. MAIL also drops any recipients from an earlier
                ' envelope.
                cSession.bMailFrom = True
                cSession.aRecipients.Clear()
                cSession.wsock.Send(Me.GetSMTPCommand(SMTP_OK))

            Case "RCPT"
                If Not cSession.bMailFrom Then
                    cSession.wsock.Send(Me.GetSMTPCommand(SMTP_ORDER))
                Else
                    ' RCPT TO:<address>
                    Dim sAddress As String = sData.Substring(sData.IndexOf(":") + 1).Trim
                    If sAddress.IndexOf(">") > -1 Then sAddress = sAddress.Substring(0, sAddress.IndexOf(">"))
                    cSession.aRecipients.Add(sAddress.TrimStart("<"c))
                    cSession.wsock.Send(Me.GetSMTPCommand(SMTP_OK))
                End If

            Case "DATA"
                ' A recipient can exist only after MAIL, so this check also enforces the
                ' MAIL-RCPT-DATA order.
                If cSession.aRecipients.Count = 0 Then
                    cSession.wsock.Send(Me.GetSMTPCommand(SMTP_ORDER))
                Else
                    cSession.bInData = True
                    cSession.wsock.Send(Me.GetSMTPCommand(SMTP_DATA))
                End If

            Case "RSET"
                cSession.bMailFrom = False
                cSession.aRecipients.Clear()
                cSession.wsock.Send(Me.GetSMTPCommand(SMTP_OK))

            Case "NOOP"
                cSession.wsock.Send(Me.GetSMTPCommand(SMTP_OK))

            Case "QUIT"
                cSession.wsock.Send(Me.GetSMTPCommand(SMTP_QUIT))
                Return False

            Case Else
                cSession.wsock.Send(Me.GetSMTPCommand(SMTP_UNKNOWN))
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Runs the menu commands (del|, unr| and rea| addresses at gPopper) and sends the message to
    ''' the other recipients through the site. Returns the reply to the client.
    ''' </summary>
    Private Function DeliverMessage(ByVal aRecipients As List(Of String), ByVal sMessage As String) As String
        Dim aOthers As New List(Of String)

        For Each sRecipient As String In aRecipients
            Dim iAt As Integer = sRecipient.ToLower.IndexOf("@gpopper")
            If iAt > 4 And sRecipient.IndexOf("|") = 3 Then
                Dim sID As String = sRecipient.Substring(4, iAt - 4)
                Select Case sRecipient.Substring(0, 3).ToLower
                    Case "del"
                        cGmail.ExecMessageCommand(sID, clsMailHandler.MessageCommands.Delete)
                    Case "unr"
                        cGmail.ExecMessageCommand(sID, clsMailHandler.MessageCommands.Unread)
                    Case "rea"
                        cGmail.ExecMessageCommand(sID, clsMailHandler.MessageCommands.Read)
                    Case Else
                        aOthers.Add(sRecipient)
                End Select
            Else
                aOthers.Add(sRecipient)
            End If
        Next

        ' When every recipient was a command, the client gets 250 without anything being sent.
        If aOthers.Count = 0 Then Return SMTP_OK

        ' The remaining addresses become one comma-separated value, and the text goes out as
        ' received, headers included.
        If cGmail.SendEmail(String.Join(", ", aOthers.ToArray), sMessage) Then
            Return SMTP_OK
        End If
        Return SMTP_FAILED
    End Function

#End Region

End Class
