' STAND-IN, NOT PART OF THE PROGRAM: a small working replacement for the outside servers that
' clsMailHandler and CheckLatestVer talk to, which can't be had here: the mail site
' (www.google.com and gmail.google.com, https) and the download site (downloads.example, http).
' It serves one account whose inbox is loaded from the .eml files in stubs/mail, on 127.0.0.1,
' reached through /etc/hosts and a locally made, locally trusted certificate (stubs/setup.sh).
' Its plain-HTTP side also answers absolute-URI request lines, as a proxy does.

Module modMailSite

    ''' <summary>
    ''' MailSite.exe user password [version]: serves https on 443 and http on 80 until killed.
    ''' </summary>
    Public Sub Main(ByVal sArgs() As String)
        Dim sVersion As String = "1.2"
        If sArgs.Length > 2 Then sVersion = sArgs(2)

        Dim cSite As New clsMailSite(sArgs(0), sArgs(1), sVersion)
        cSite.Start(443, True)
        cSite.Start(80, False)
        Console.WriteLine("Mail site stand-in serving " & cSite.Inbox.Count & " messages for " & sArgs(0) & ", version " & sVersion)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module

Public Class clsMailSite

    Public Class clsSiteMessage
        Public sID As String
        Public sRaw As String
        Public sFromEmail As String
        Public sFromName As String
        Public sSubject As String
        Public sTime As String
        Public bUnread As Boolean = True
    End Class

    Public Class clsSentMessage
        Public sTo As String
        Public sSubject As String
        Public sBody As String
        Public aAttachments As New List(Of String)
        Public aAttachmentData As New List(Of Byte())
    End Class

    Public ReadOnly Inbox As New List(Of clsSiteMessage)
    Public ReadOnly Sent As New List(Of clsSentMessage)
    Public Version As String

    Private m_sUser As String
    Private m_sPass As String
    Private m_sSID As String = ""
    Private m_sSGH As String = ""
    Private m_sGmailAt As String = ""
    Private m_iNextID As Integer = &H10A0
    Private m_cCert As X509Certificate2
    Private m_aListeners As New List(Of TcpListener)
    Private m_rRandom As New Random

    ''' <summary>
    ''' The stubs folder: the one beside the repository's other folders, found above this program.
    ''' </summary>
    Public Shared Function StubFolder() As String
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(sDir, "stubs", "mail"))
            sDir = Path.GetDirectoryName(sDir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return Path.Combine(sDir, "stubs")
    End Function

    Public Sub New(ByVal sUser As String, ByVal sPass As String, ByVal sVersion As String)
        m_sUser = sUser.ToLower.Replace("@gmail.com", "")
        m_sPass = sPass
        m_cCert = New X509Certificate2(Path.Combine(StubFolder, "certs", "site.pfx"), "gpopper")
        Reset(sVersion)
    End Sub

    ''' <summary>
    ''' Starts over: the sample inbox, all unread, nothing sent, no one signed in.
    ''' </summary>
    Public Sub Reset(ByVal sVersion As String)
        Version = sVersion
        Inbox.Clear()
        Sent.Clear()
        m_sSID = ""
        m_sGmailAt = ""

        Dim aFiles() As String = Directory.GetFiles(Path.Combine(StubFolder, "mail"), "*.eml")
        Array.Sort(aFiles)
        For Each sFile As String In aFiles
            AddMessage(File.ReadAllText(sFile))
        Next
    End Sub

    ''' <summary>
    ''' Puts a message into the inbox, newest first, unread. Its lines end in CRLF.
    ''' </summary>
    Public Function AddMessage(ByVal sRaw As String) As clsSiteMessage
        Dim mMessage As New clsSiteMessage
        mMessage.sRaw = sRaw.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
        mMessage.sID = Hex(m_iNextID).ToLower
        m_iNextID += 1

        Dim sHeaders As String = mMessage.sRaw.Substring(0, mMessage.sRaw.IndexOf(vbCrLf & vbCrLf))
        Dim sFrom As String = Header(sHeaders, "From")
        mMessage.sFromEmail = sFrom
        mMessage.sFromName = sFrom
        If sFrom.IndexOf("<") > -1 Then
            mMessage.sFromEmail = sFrom.Substring(sFrom.IndexOf("<") + 1).TrimEnd(">"c)
            mMessage.sFromName = sFrom.Substring(0, sFrom.IndexOf("<")).Trim
        End If
        mMessage.sSubject = Header(sHeaders, "Subject")
        mMessage.sTime = Header(sHeaders, "Date")

        Inbox.Insert(0, mMessage)
        Return mMessage
    End Function

    Private Shared Function Header(ByVal sHeaders As String, ByVal sName As String) As String
        For Each sLine As String In Split(sHeaders, vbCrLf)
            If sLine.ToLower.StartsWith(sName.ToLower & ":") Then
                Return sLine.Substring(sName.Length + 1).Trim
            End If
        Next
        Return ""
    End Function

#Region "Server"

    ''' <summary>
    ''' Listens on 127.0.0.1:iPort, with TLS or plain, until StopSite.
    ''' </summary>
    Public Sub Start(ByVal iPort As Integer, ByVal bTls As Boolean)
        Dim lListener As New TcpListener(IPAddress.Loopback, iPort)
        lListener.Start()
        m_aListeners.Add(lListener)

        Dim tAccept As New Thread(Sub()
                                      Try
                                          While True
                                              Dim cClient As TcpClient = lListener.AcceptTcpClient()
                                              ThreadPool.QueueUserWorkItem(Sub() Serve(cClient, bTls))
                                          End While
                                      Catch ex As Exception
                                          ' The listener was stopped
                                      End Try
                                  End Sub)
        tAccept.IsBackground = True
        tAccept.Start()
    End Sub

    Public Sub StopSite()
        For Each lListener As TcpListener In m_aListeners
            lListener.Stop()
        Next
        m_aListeners.Clear()
    End Sub

    Private Sub Serve(ByVal cClient As TcpClient, ByVal bTls As Boolean)
        Try
            Dim sStream As Stream = cClient.GetStream()
            If bTls Then
                Dim sSsl As New SslStream(sStream)
                sSsl.AuthenticateAsServer(m_cCert, False, SslProtocols.Tls12, False)
                sStream = sSsl
            End If

            ' Request line and headers, up to the blank line
            Dim sHead As New StringBuilder
            While Not sHead.ToString.EndsWith(vbCrLf & vbCrLf)
                Dim iByte As Integer = sStream.ReadByte()
                If iByte = -1 Then Exit Sub
                sHead.Append(ChrW(iByte))
            End While

            Dim aLines() As String = Split(sHead.ToString.TrimEnd, vbCrLf)
            Dim aRequest() As String = aLines(0).Split(" "c)
            Dim dHeaders As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For i As Integer = 1 To aLines.GetUpperBound(0)
                Dim iColon As Integer = aLines(i).IndexOf(":")
                If iColon > 0 Then dHeaders(aLines(i).Substring(0, iColon).Trim) = aLines(i).Substring(iColon + 1).Trim
            Next

            If dHeaders.ContainsKey("Expect") Then
                WriteText(sStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
            End If

            Dim sBody As String = ""
            ' Only a body with a Content-Length header is read. A request sent with
            ' Transfer-Encoding: chunked gets an empty body here, whereas an HTTP/1.1 server has
            ' to accept chunked request bodies.
            If dHeaders.ContainsKey("Content-Length") Then
                Dim bBody(CInt(dHeaders("Content-Length")) - 1) As Byte
                Dim iRead As Integer = 0
                While iRead < bBody.Length
                    Dim iCount As Integer = sStream.Read(bBody, iRead, bBody.Length - iRead)
                    If iCount = 0 Then Exit While
                    iRead += iCount
                End While
                sBody = Encoding.GetEncoding(28591).GetString(bBody, 0, iRead)
            End If

            ' A proxy request names the whole URI; a direct one names the path and the Host header
            Dim uTarget As Uri
            If aRequest(1).StartsWith("http://") Then
                uTarget = New Uri(aRequest(1))
            Else
                uTarget = New Uri("http://" & dHeaders("Host") & aRequest(1))
            End If

            Dim iStatus As Integer = 200
            Dim sExtraHeaders As String = ""
            Dim bResponse() As Byte
            SyncLock Me
                bResponse = Answer(aRequest(0), uTarget, dHeaders, sBody, iStatus, sExtraHeaders)
            End SyncLock

            ' The reason phrase is the name of the HttpStatusCode enum member, so 404 goes out as
            ' "NotFound" instead of the standard "Not Found". Every answer also carries
            ' Connection: close, so each connection serves only one request, where HTTP/1.1 keeps
            ' connections open by default.
            WriteText(sStream, "HTTP/1.1 " & iStatus & " " & CType(iStatus, HttpStatusCode).ToString & vbCrLf &
                      "Content-Type: text/html; charset=utf-8" & vbCrLf &
                      "Content-Length: " & bResponse.Length & vbCrLf &
                      "Connection: close" & vbCrLf & sExtraHeaders & vbCrLf)
            sStream.Write(bResponse, 0, bResponse.Length)
            sStream.Flush()

            ' The client closes first, so that the port is free again as soon as the stand-in stops
            cClient.Client.Shutdown(SocketShutdown.Send)
            cClient.ReceiveTimeout = 2000
            While cClient.Client.Receive(New Byte(1023) {}) > 0
            End While
        Catch ex As Exception
            Console.WriteLine("stand-in: request failed: " & ex.Message)
        Finally
            cClient.Close()
        End Try
    End Sub

    Private Shared Sub WriteText(ByVal sStream As Stream, ByVal sText As String)
        Dim bText() As Byte = Encoding.ASCII.GetBytes(sText)
        sStream.Write(bText, 0, bText.Length)
    End Sub

    Private Function RandomValue() As String
        Return Hex(m_rRandom.Next()).ToLower & Hex(m_rRandom.Next()).ToLower
    End Function

#End Region

#Region "Pages"

    ''' <summary>
    ''' Answers one request: the body to send, with the status and any Set-Cookie lines set.
    ''' </summary>
    Private Function Answer(ByVal sMethod As String, ByVal uTarget As Uri, ByVal dHeaders As Dictionary(Of String, String), ByVal sBody As String, ByRef iStatus As Integer, ByRef sExtraHeaders As String) As Byte()
        Dim qQuery As Specialized.NameValueCollection = HttpUtility.ParseQueryString(uTarget.Query)

        Select Case uTarget.Host
            Case "downloads.example"
                If uTarget.AbsolutePath = "/gPopper/getversion.asp" Then
                    Return Encoding.ASCII.GetBytes(Version)
                ElseIf uTarget.AbsolutePath.StartsWith("/downloads/gPopper_v") And uTarget.AbsolutePath.EndsWith(".zip") Then
                    ' Every version's package, named after its version
                    Return MakeZip(uTarget.AbsolutePath.Substring(20, uTarget.AbsolutePath.Length - 24))
                End If

            Case "www.google.com"
                If sMethod = "POST" And uTarget.AbsolutePath = "/accounts/ServiceLoginBoxAuth" Then
                    Dim qForm As Specialized.NameValueCollection = HttpUtility.ParseQueryString(sBody)
                    If (qForm("Email") & "").ToLower.Replace("@gmail.com", "") = m_sUser And qForm("Passwd") = m_sPass Then
                        m_sSID = RandomValue()
                        sExtraHeaders = "Set-Cookie: SID=" & m_sSID & "; Domain=.google.com; Path=/" & vbCrLf
                        ' The browser goes on to the continue address; only the mail page's gets a session handle
                        If qForm("continue") <> "https://gmail.google.com/gmail" Then
                            Return Page("<script>location.replace(""" & qForm("continue") & """);</script>")
                        End If
                        m_sSGH = RandomValue()
                        Return Page("<script>location.replace(""https://gmail.google.com/gmail?_sgh%3D" & m_sSGH & "&service=mail&continue=https%3A%2F%2Fgmail.google.com%2Fgmail"");</script>")
                    End If
                    Return Page("Username and password do not match. Please try again.")
                End If

            Case "gmail.google.com"
                If m_sSID = "" Or Array.IndexOf(Cookies(dHeaders), "SID=" & m_sSID) = -1 Then
                    iStatus = 401
                    Return Page("Sign in first.")
                End If
                Return GmailPage(sMethod, qQuery, dHeaders, sBody, iStatus, sExtraHeaders)
        End Select

        iStatus = 404
        Return Page("Not found")
    End Function

    Private Function GmailPage(ByVal sMethod As String, ByVal qQuery As Specialized.NameValueCollection, ByVal dHeaders As Dictionary(Of String, String), ByVal sBody As String, ByRef iStatus As Integer, ByRef sExtraHeaders As String) As Byte()
        If qQuery("_sgh") IsNot Nothing Then
            m_sGmailAt = RandomValue()
            sExtraHeaders = "Set-Cookie: GMAIL_AT=" & m_sGmailAt & "; Domain=.google.com; Path=/" & vbCrLf
            Return Page("<script src=""/gmail?view=page&name=js&ver=a1b2c3d4"" ></script>")
        End If

        If sMethod = "POST" And dHeaders("Content-Type").StartsWith("multipart/form-data") Then
            Return ComposeMessage(dHeaders("Content-Type"), sBody)
        End If

        If sMethod = "POST" Then
            Dim qForm As Specialized.NameValueCollection = HttpUtility.ParseQueryString(sBody)
            Dim mMessage As clsSiteMessage = Inbox.Find(Function(m) m.sID = qForm("t"))
            If qForm("at") = m_sGmailAt And mMessage IsNot Nothing Then
                Select Case qForm("act")
                    Case "rd"
                        mMessage.bUnread = False
                    Case "ur"
                        mMessage.bUnread = True
                    Case "tr"
                        Inbox.Remove(mMessage)
                End Select
            End If
        End If

        If qQuery("view") = "om" Then
            Dim mMessage As clsSiteMessage = Inbox.Find(Function(m) m.sID = qQuery("th"))
            If mMessage Is Nothing Then
                iStatus = 404
                Return Page("No such message")
            End If
            Return Encoding.UTF8.GetBytes(mMessage.sRaw)
        End If

        Return ListPage(CInt(Val(qQuery("start"))))
    End Function

    ''' <summary>
    ''' The inbox list from iStart, 25 rows a page: the rows of a D(["t",[ block on every other
    ''' line, the lines between them a lone ",".
    ''' </summary>
    Private Function ListPage(ByVal iStart As Integer) As Byte()
        Dim aRows As New List(Of String)
        For i As Integer = iStart To Math.Min(Inbox.Count, iStart + 25) - 1
            Dim mMessage As clsSiteMessage = Inbox(i)
            Dim sPreview As String = mMessage.sRaw.Substring(mMessage.sRaw.IndexOf(vbCrLf & vbCrLf) + 4)
            If sPreview.Length > 60 Then sPreview = sPreview.Substring(0, 60)

            aRows.Add("[""" & mMessage.sID & """," & IIf(mMessage.bUnread, 1, 0) & ",""" & Quote(mMessage.sTime) &
                      """,""\<span id=\""_user_" & Quote(mMessage.sFromEmail) & "\""\>" & Quote(mMessage.sFromName) & "\</span\>"",""" &
                      """,""" & Quote(mMessage.sSubject) & """,""" & Quote(sPreview) & """,[],"""",""" & mMessage.sID & """,0]")
        Next

        Dim sPage As String = "<html><head><script>" & vbLf & "D([""v"",""a1b2c3d4""]" & vbLf & ");" & vbLf
        If aRows.Count > 0 Then
            sPage &= "D([""t"",[" & String.Join(vbLf & "," & vbLf, aRows.ToArray) & vbLf & "]" & vbLf & ");" & vbLf
        End If
        Return Encoding.UTF8.GetBytes(sPage & "</script></head></html>")
    End Function

    ''' <summary>
    ''' A row value on one line, its quotes escaped so that none ends the field.
    ''' </summary>
    Private Shared Function Quote(ByVal sValue As String) As String
        Return sValue.Replace("""", "&quot;").Replace(vbCr, " ").Replace(vbLf, " ")
    End Function

    ''' <summary>
    ''' The compose form: sends when its "at" is right and it names a recipient. A message to the
    ''' account's own address lands in the inbox.
    ''' </summary>
    Private Function ComposeMessage(ByVal sContentType As String, ByVal sBody As String) As Byte()
        Dim sBoundary As String = "--" & sContentType.Substring(sContentType.IndexOf("boundary=") + 9)
        Dim dFields As New Dictionary(Of String, String)
        Dim mSent As New clsSentMessage

        For Each sPart As String In Split(sBody, sBoundary)
            Dim iBlank As Integer = sPart.IndexOf(vbCrLf & vbCrLf)
            If iBlank = -1 Then Continue For
            Dim sPartHeaders As String = sPart.Substring(0, iBlank)
            Dim sValue As String = sPart.Substring(iBlank + 4)
            If sValue.EndsWith(vbCrLf) Then sValue = sValue.Substring(0, sValue.Length - 2)

            ' The body came one character a byte: files stay bytes, fields are the page's UTF-8
            Dim bValue() As Byte = Encoding.GetEncoding(28591).GetBytes(sValue)
            Dim sName As String = Between(sPartHeaders, "name=""")
            dFields(sName) = Encoding.UTF8.GetString(bValue)
            If sPartHeaders.IndexOf("filename=""") > -1 Then
                mSent.aAttachments.Add(Between(sPartHeaders, "filename=""") & " (" & bValue.Length & " bytes)")
                mSent.aAttachmentData.Add(bValue)
            End If
        Next

        mSent.sTo = (dFields("to") & "").Trim
        mSent.sSubject = (dFields("subject") & "").Trim
        mSent.sBody = dFields("msgbody") & ""
        If dFields("at") <> m_sGmailAt Or mSent.sTo = "" Then
            Return Page("Message not sent.")
        End If

        Sent.Add(mSent)
        Console.WriteLine("stand-in: sent to " & mSent.sTo & ", subject """ & mSent.sSubject & """, body " & mSent.sBody.Length & " characters, attachments: " & String.Join(", ", mSent.aAttachments.ToArray))

        If mSent.sTo.ToLower.IndexOf(m_sUser & "@gmail.com") > -1 Then
            AddMessage("From: <" & m_sUser & "@gmail.com>" & vbCrLf & "To: " & mSent.sTo & vbCrLf & "Subject: " & mSent.sSubject & vbCrLf &
                       "Date: " & DateTime.UtcNow.ToString("r") & vbCrLf & vbCrLf & mSent.sBody)
        End If
        Return Page("Your message has been sent.")
    End Function

    Private Shared Function Between(ByVal sText As String, ByVal sStart As String) As String
        Dim iStart As Integer = sText.IndexOf(sStart) + sStart.Length
        Return sText.Substring(iStart, sText.IndexOf("""", iStart) - iStart)
    End Function

    Private Shared Function Cookies(ByVal dHeaders As Dictionary(Of String, String)) As String()
        If Not dHeaders.ContainsKey("Cookie") Then Return New String() {}
        Return Array.ConvertAll(dHeaders("Cookie").Split(";"c), Function(s) s.Trim)
    End Function

    Private Shared Function Page(ByVal sContent As String) As Byte()
        Return Encoding.UTF8.GetBytes("<html><body>" & sContent & "</body></html>")
    End Function

    Private Function MakeZip(ByVal sVersion As String) As Byte()
        Dim msZip As New MemoryStream
        Using zArchive As New Compression.ZipArchive(msZip, Compression.ZipArchiveMode.Create, True)
            Using wEntry As New StreamWriter(zArchive.CreateEntry("readme.txt").Open())
                wEntry.Write("gPopper " & sVersion)
            End Using
        End Using
        Return msZip.ToArray
    End Function

#End Region

End Class
