' Drives the Gmail web pages as a browser would: it logs in by posting the account form, carries
' session cookies by hand between HTTP requests, scrapes the thread list into Message values,
' fetches raw message source, posts read, unread and delete commands, and sends mail by repacking
' a MIME message as a multipart form. Every HTTP exchange goes through MakeWebRequest, which sends
' the shared mCookies collection and merges each response's cookies back into it, so GetCookies
' must seed that collection first. GetCookies also stores the thread-list page in
' mDataPackResponse, and the public operations call Login whenever that is empty.
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Net
Imports System.Text
Imports System.IO

''' <summary>
''' Holds one session's state: the cookie collection, the action token from the GMAIL_AT cookie, the
''' script version and the last thread-list page. The request methods below all read this state, and
''' the events report each send attempt by recipient.
''' </summary>
Public Class clsMailHandler

    ''' <summary>
    ''' One mail thread as parsed from the list page, or one outgoing message as decoded from MIME
    ''' text. ParseMessageArray fills the ID, read state, time, sender, subject and preview;
    ''' MimeDecoder fills the recipients, CC, subject, body text and attachments.
    ''' </summary>
    Public Structure Message
        Private m_sMailID As String
        Private m_bRead As Boolean
        Private m_sTime As String
        Private m_sFromEmail As String
        Private m_sFromName As String
        Private m_sToEmail As String
        Private m_sToCC As String
        Private m_sToName As String
        Private m_sSubject As String
        Private m_sMessagePreview As String
        Private m_sMessageText As String
        Private m_mSubMessages As Message()
        Private m_iSubMsgCount As Short
        Private m_aAttachments As Attachment()
        Private m_iAttachCount As Short

        Property MailID() As String
            Get
                Return m_sMailID
            End Get

            Set(ByVal Value As String)
                m_sMailID = Value
            End Set
        End Property

        ''' <summary>
        ''' Typed as String over a Boolean field, so VB converts in both directions:
        ''' ParseMessageArray's True or False is read back as "True" or "False", and assigning any
        ''' other string than those throws an InvalidCastException.
        ''' </summary>
        Property Read() As String
            Get
                Return m_bRead
            End Get

            Set(ByVal Value As String)
                m_bRead = Value
            End Set
        End Property

        Property Time() As String
            Get
                Return m_sTime
            End Get

            Set(ByVal Value As String)
                m_sTime = Value
            End Set
        End Property

        Property FromEmail() As String
            Get
                Return m_sFromEmail
            End Get

            Set(ByVal Value As String)
                m_sFromEmail = Value
            End Set
        End Property

        Property FromName() As String
            Get
                Return m_sFromName
            End Get

            Set(ByVal Value As String)
                m_sFromName = Value
            End Set
        End Property

        Property ToEmail() As String
            Get
                Return m_sToEmail
            End Get

            Set(ByVal Value As String)
                m_sToEmail = Value
            End Set
        End Property

        Property ToCC() As String
            Get
                Return m_sToCC
            End Get

            Set(ByVal Value As String)
                m_sToCC = Value
            End Set
        End Property

        Property ToName() As String
            Get
                Return m_sToName
            End Get

            Set(ByVal Value As String)
                m_sToName = Value
            End Set
        End Property

        Property Subject() As String
            Get
                Return m_sSubject
            End Get

            Set(ByVal Value As String)
                m_sSubject = Value
            End Set
        End Property

        Property MessagePreview() As String
            Get
                Return m_sMessagePreview
            End Get

            Set(ByVal Value As String)
                m_sMessagePreview = Value
            End Set
        End Property

        Property MessageText() As String
            Get
                Return m_sMessageText
            End Get

            Set(ByVal Value As String)
                m_sMessageText = Value
            End Set
        End Property

        Property SubMessages() As Message()
            Get
                Return m_mSubMessages
            End Get

            Set(ByVal Value As Message())
                m_mSubMessages = Value
            End Set
        End Property

        Property SubMsgCount() As Short
            Get
                Return m_iSubMsgCount
            End Get

            Set(ByVal Value As Short)
                m_iSubMsgCount = Value
            End Set
        End Property

        Property Attachments() As Attachment()
            Get
                Return m_aAttachments
            End Get

            Set(ByVal Value As Attachment())
                m_aAttachments = Value
            End Set
        End Property

        ''' <summary>
        ''' MimeDecoder keeps this equal to the length of Attachments, and MessageBuilder loops over
        ''' attachments only when it is above zero.
        ''' </summary>
        Property AttachCount() As Short
            Get
                Return m_iAttachCount
            End Get

            Set(ByVal Value As Short)
                m_iAttachCount = Value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' One decoded attachment: the file name and type as read from its part headers, and the bytes
    ''' produced by base64 decoding of the part body.
    ''' </summary>
    Public Structure Attachment
        Private m_sFilename As String
        Private m_bBinData As Byte()
        Private m_sFileType As String

        Property Filename() As String
            Get
                Return m_sFilename
            End Get

            Set(ByVal Value As String)
                m_sFilename = Value
            End Set
        End Property

        Property FileData() As Byte()
            Get
                Return m_bBinData
            End Get

            Set(ByVal Value As Byte())
                m_bBinData = Value
            End Set
        End Property

        Property FileType() As String
            Get
                Return m_sFileType
            End Get

            Set(ByVal Value As String)
                m_sFileType = Value
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' SendEmail raises SendingMessage before each attempt and then one of SendSuccess or
    ''' SendFailed, unless an exception is caught first, in which case neither of the last two is
    ''' raised.
    ''' </summary>
    Public Event SendingMessage(ByVal sTo As String)
    Public Event SendFailed(ByVal sTo As String)
    Public Event SendSuccess(ByVal sTo As String)

    Const GOOGLE_DOMAIN As String = "www.google.com"

    Const GMAIL_DOMAIN As String = "gmail.google.com"
    ''' <summary>
    ''' Target of the credential post in GetCookies, and also the referrer of the request that
    ''' follows the _sgh link.
    ''' </summary>
    Const GOOGLE_LOGIN_URL As String = "https://www.google.com/accounts/ServiceLoginBoxAuth"
    Const GOOGLE_LOGIN_REFERRER_URL As String = "https://www.google.com/accounts/ServiceLoginBox?service=mail&continue=https%3A%2F%2Fgmail.google.com%2Fgmail"
    ''' <summary>
    ''' Base of every mail page URL built in this class.
    ''' </summary>
    Const GMAIL_HOST_URL As String = "https://" & GMAIL_DOMAIN
    ' ISO-8859-1 maps each byte to one character below 256 and back, so the bytes that the mail
    ' client sent reach the site as they came. The SMTP server reads with it too.
    Friend Shared ReadOnly LATIN1 As Encoding = Encoding.GetEncoding(28591)
    Private iFailCount As Short = 0
    ''' <summary>
    ''' Form body of the last post made by ExecMessageCommand or SendEmail.
    ''' </summary>
    Private sPostData As String
    ''' <summary>
    ''' Scratch fields overwritten by OpenMessage, ExecMessageCommand, RefreshMessageList and
    ''' SendEmail; rawResponse holds the body of the last request any of them made.
    ''' </summary>
    Private location As Uri
    Private referrer, rawResponse As String
    ''' <summary>
    ''' List behind Messages. The parameterless RefreshMessageList replaces it, the paged overload
    ''' appends to it, and it becomes Nothing when a refresh finds no rows.
    ''' </summary>
    Private m_mMessageArray As Message()

    ''' <summary>
    ''' Read only by GetCookies, where it chooses whether the first list page is the inbox or an
    ''' unread-mail search; the refresh methods always ask for the inbox.
    ''' </summary>
    Private eThreadFetchMode As ThreadFetchType = ThreadFetchType.Inbox
    Enum ThreadFetchType
        Inbox
        AllUnread
    End Enum

    ''' <summary>
    ''' ExecMessageCommand turns these into the act codes rd, ur and tr.
    ''' </summary>
    Enum MessageCommands
        Read
        Unread
        Delete
    End Enum

    ''' <summary>
    ''' Version string found as "&amp;ver=" on the page reached after login; it prefixes every zx
    ''' value from MakeUniqueUrl and appears in the referrer that SendEmail sends.
    ''' </summary>
    Private sJSVersion As String

    ''' <summary>
    ''' Body of the list page fetched at the end of GetCookies. While it is empty, OpenMessage,
    ''' ExecMessageCommand, SendEmail and the paged refresh treat the session as not logged in and
    ''' call Login.
    ''' </summary>
    Private sDataPackResponse As String
    Private sDataPackTimeStamp As Date

    ''' <summary>
    ''' Set by any failed step of GetCookies and cleared at its start; when set, the message list is
    ''' not refreshed after login.
    ''' </summary>
    Private bCookieResponseError As Boolean
    ''' <summary>
    ''' Value of the GMAIL_AT cookie, sent as the "at" field with each command post and each
    ''' outgoing message.
    ''' </summary>
    Private sGatCookie As String = ""

    'Cookies
    Private cCookies As New CookieCollection

    ''' <summary>
    ''' Raw HTTP request text with the placeholders [CLEN], [USERNAME] and [PASSWORD], which
    ''' GetLoginRequest fills.
    ''' </summary>
    Const sLoginRequest As String = "POST /accounts/ServiceLoginBoxAuth HTTP/1.1" & vbCrLf & _
                       "Host: www.google.com" & vbCrLf & _
                       "User-Agent: PopGoesTheGMAIL" & vbCrLf & _
                       "Accept: */*" & vbCrLf & _
                       "Accept-Language: en-us,en;q=0.5" & vbCrLf & _
                       "Accept-Charset: ISO-8859-1,utf-8;q=0.7,*;q=0.7" & vbCrLf & _
                       "Keep-Alive: 300" & vbCrLf & _
                       "Connection: keep-alive" & vbCrLf & _
                       "Referer: https://www.google.com/accounts/ServiceLoginBox?service=mail&continue=http%3A%2F%2Fgmail.google.com%2Fgmail" & vbCrLf & _
                       "Cookie: Session=en_GB; en_GB" & vbCrLf & _
                       "Content-Type: application/x-www-form-urlencoded" & vbCrLf & _
                       "Content-Length: [CLEN]" & vbCrLf & vbCrLf & _
                       "continue=http%3A%2F%2Fgmail.google.com%2Fgmail&service=mail&Email=[USERNAME]%40gmail.com&Passwd=[PASSWORD]&null=Sign+in" & vbCrLf & vbCrLf


    ''' <summary>
    ''' Builds the raw login request text from sLoginRequest. The user name goes in unencoded and
    ''' "%40gmail.com" follows it, so pass only the part before the @.
    ''' </summary>
    Public Function GetLoginRequest(ByVal sUser As String, ByVal sPass As String) As String
        Dim sRequest As String

        sRequest = sLoginRequest

        sRequest = sRequest.Replace("[USERNAME]", sUser)
        sRequest = sRequest.Replace("[PASSWORD]", sPass)

        ' The Substring starts four characters past the first blank line, which is where the body
        ' begins, and the body itself ends with another CRLF CRLF, so four is subtracted to leave
        ' only the form text; a password one character longer raises the value by one.
        Dim iLength As Short = sRequest.Substring(sRequest.IndexOf(vbCrLf & vbCrLf) + 4).Length
        iLength -= 4
        ' The Short is turned into text by the implicit conversion that Replace needs.
        sRequest = sRequest.Replace("[CLEN]", iLength)

        Return sRequest
    End Function

    ''' <summary>
    ''' Returns before any request when either setting is empty. Exceptions from GetCookies are
    ''' logged and not rethrown, so callers can tell a failed login only from mDataPackResponse
    ''' staying empty or from mCookieResponseError.
    ''' </summary>
    Friend Sub Login()
        cDebug.WriteLine("& Login was called")

        If (Settings.Username().Length = 0) Then
            cDebug.WriteLine("No username specified.  Aborting login.")
            Exit Sub
        End If

        If (Settings.Password().Length = 0) Then
            cDebug.WriteLine("No password specified.  Aborting login.")
            Exit Sub
        End If

        Try
            GetCookies(Settings.Username(), Settings.Password())
        Catch ex As Exception
            cDebug.WriteLine("!! Login caused error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one request and returns the response body, or String.Empty when sending or reading
    ''' fails, with the error logged. Only the exact text "POST" makes a post; any other method
    ''' string gives a GET. The optional sExtraHeaders is used only as the Content-Type of a post.
    ''' Cookies go out from mCookies, and those in the reply are merged back into it, by hand from
    ''' the Set-Cookie header and from the cookies the framework parsed.
    ''' </summary>
    Friend Function MakeWebRequest(ByVal location As Uri, ByVal method As String, ByVal referrer As String, ByVal postData As String, ByVal allowAutoRedirect As Boolean, Optional ByVal sExtraHeaders As String = "") As String
        'create request object
        Dim req As HttpWebRequest = WebRequest.Create(location)
        ' Placeholder that is used only by the POST branch, where the encoded body replaces it.
        Dim postDataArray As Byte() = New Byte(0) {}
        Dim returnText As String

        ' check for post
        If method = "POST" Then
            Dim encoding As Encoding = LATIN1
            ' Latin-1 turns each character below 256 into one byte; a character above 255 becomes
            ' "?" under the encoding's default fallback.
            postDataArray = encoding.GetBytes(postData)

            req.Method = "POST"

            If sExtraHeaders.Length > 0 Then
                ' Used as the whole Content-Type value, as SendEmail does when it passes the
                ' multipart type together with its boundary.
                req.ContentType = sExtraHeaders
            Else
                req.ContentType = "application/x-www-form-urlencoded"
            End If

            ' Must equal the number of bytes written to the request stream below, or the request
            ' fails.
            req.ContentLength = postDataArray.Length
        Else
            req.Method = "GET"
            req.ContentType = "text/html"
        End If

        'Set preferred language
        req.Headers("Accept-Language") = "en-us,en;q=0.5"

        ' set charset
        req.Headers("Accept-Charset") = "ISO-8859-1,utf-8;q=0.7,*;q=0.7"

        ' set the protocol version
        req.ProtocolVersion = HttpVersion.Version11

        ' Set some reasonable limits on resources used by this request
        req.AllowAutoRedirect = allowAutoRedirect
        req.KeepAlive = True

        'Set referrer
        req.Referer = referrer

        'Send through the configured proxy
        If Settings.UseProxy Then
            ' Built from the settings on every request; GetCookies switches UseProxy off for the
            ' steps after the credential post.
            req.Proxy = New WebProxy(Settings.ProxyAddress, Settings.ProxyPort)
            If Settings.ProxyName <> "" Then
                req.Proxy.Credentials = New NetworkCredential(Settings.ProxyName, Settings.ProxyPass)
            End If
        End If

        'add cookies
        Try
            ' A new container is built for each request, so mCookies is the only cookie state kept
            ' between requests.
            req.CookieContainer = New CookieContainer
            ' The container scopes cookies to the host of location; those built with the domain
            ' .google.com match both the www and the gmail hosts. If Add throws, the error is
            ' logged and the request goes out with whatever cookies were added.
            req.CookieContainer.Add(location, mCookies)
        Catch ex As Exception
            cDebug.WriteLine("Unable to add cookies to container: " & ex.Message)
        End Try

        ' A fixed browser user-agent string replaces the framework default.
        req.UserAgent = "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.7) Gecko/20040626 Firefox/0.8"
        req.Accept = "application/x-shockwave-flash,text/xml,application/xml,application/xhtml+xml,text/html;q=0.9,text/plain;q=0.8,video/x-mng,image/png,image/jpeg,image/gif;q=0.2,*/*;q=0.1"

        ' set stream for post
        If method = "POST" Then
            ' The stream is closed in Finally so that a failed write does not leave it open; a
            ' write error is only logged, and GetResponse below is still attempted.
            Dim Stream As IO.Stream = Nothing
            Try
                Stream = req.GetRequestStream()
                Stream.Write(postDataArray, 0, postDataArray.Length)
            Catch ex As Exception
                cDebug.WriteLine(ex.Message)
            Finally
                If Not Stream Is Nothing Then Stream.Close()
            End Try
        End If

        ' get response and put response stream into stream reader
        Dim response As System.Net.HttpWebResponse = Nothing
        ' Stays empty and is returned as is when anything in the Try below throws.
        returnText = String.Empty
        Try
            ' GetResponse throws a WebException for error statuses, so those requests return an
            ' empty string.
            response = req.GetResponse()

            Dim sHeaderList As String = String.Empty
            Dim sHeaderName As String

            For Each sHeaderName In response.Headers.Keys
                sHeaderList = sHeaderList & sHeaderName & "=" & response.Headers(sHeaderName) & " | "
            Next

            '*** Extract all cookies 
            If (response.Headers("Set-Cookie") <> String.Empty) Then

                Dim iValueStart As Integer
                Dim iValueEnd As Integer
                Dim sValue As String

                Dim gv As Cookie
                Dim SID As Cookie
                Dim GMAIL_AT As Cookie

                'Update Cookie: GV
                iValueStart = response.Headers("Set-Cookie").IndexOf("GV=")
                ' Example: for the header "GV=abc; path=/", iValueStart is 0 and the ";" is at 6,
                ' so Substring(3, 3) gives "abc". If no ";" follows, the length goes negative and
                ' the exception goes to the outer Catch, so the body is not read.
                If (iValueStart > -1) Then '
                    iValueEnd = response.Headers("Set-Cookie").IndexOf(";", iValueStart)
                    sValue = (response.Headers("Set-Cookie").Substring(iValueStart + 3, iValueEnd - iValueStart - 3))
                    gv = New Cookie("GV", sValue, "/", ".google.com")
                    mCookies.Add(gv)
                End If

                'Update Cookie: SID
                iValueStart = response.Headers("Set-Cookie").IndexOf("SID=")
                If (iValueStart > -1) Then
                    iValueEnd = response.Headers("Set-Cookie").IndexOf(";", iValueStart)
                    sValue = (response.Headers("Set-Cookie").Substring(iValueStart + 4, iValueEnd - iValueStart - 5))
                    SID = New Cookie("SID", sValue, "/", ".google.com")
                    mCookies.Add(SID)
                End If

                'Update Cookie: GMAIL_AT
                iValueStart = response.Headers("Set-Cookie").IndexOf("GMAIL_AT")
                If (iValueStart > -1) Then
                    iValueEnd = response.Headers("Set-Cookie").IndexOf(";", iValueStart)
                    sValue = (response.Headers("Set-Cookie").Substring(iValueStart + 9, iValueEnd - iValueStart - 9))
                    GMAIL_AT = New Cookie("GMAIL_AT", sValue, "/", ".google.com")
                    mCookies.Add(GMAIL_AT)
                    ' The token is also kept apart from the cookie, because ExecMessageCommand and
                    ' MessageBuilder send it as the "at" form field.
                    mGatCookie = sValue
                End If

            End If

            'add new cookies
            mCookies.Add(response.Cookies)
            Dim c1 As Cookie
            For Each c1 In response.Cookies

            Next

            '*** Extract the response stream.
            Dim receiveStream As System.IO.Stream = response.GetResponseStream()
            ' A StreamReader built without an encoding reads UTF-8 unless a byte-order mark says
            ' otherwise.
            Dim readStream As New System.IO.StreamReader(receiveStream)

            '*** Extract the data.
            returnText = readStream.ReadToEnd()
            readStream.Close()
            receiveStream.Close()

        Catch ex As Exception
            cDebug.WriteLine(ex.Message)
        Finally
            ' Closing the response here releases the connection on both the success and the
            ' failure paths.
            If Not response Is Nothing Then response.Close()
        End Try

        Return returnText

    End Function

    ''' <summary>
    ''' Each input string is one thread row from the list page, whose fields are read by position:
    ''' the first quoted text is the ID, a flag digit follows, then a quoted time, then a sender
    ''' span holding "_user_" and the address, then the subject and the preview. The returned array
    ''' always has one slot per row; when a row fails, the loop stops there and later slots keep
    ''' default values.
    ''' </summary>
    Private Function ParseMessageArray(ByVal sMessageArray As String()) As Message()
        cDebug.WriteLine("& ParseMessageArray was called")

        Dim sTarget As String
        ' These positions are Short, so a row longer than 32767 characters throws an
        ' OverflowException and is handled like any other parse failure.
        Dim iStart As Short
        Dim iPos As Short
        Dim iEnd As Short

        Dim mnCurMessage As Message
        Dim iCount As Short

        ' Sized to the input before parsing, so a failure partway still returns an array of the
        ' full length.
        Dim mReturnArray(sMessageArray.GetUpperBound(0)) As Message

        Try
            For iCount = 0 To sMessageArray.GetUpperBound(0)
                'Break apart Message
                sTarget = sMessageArray(iCount)

                'Get ID
                iStart = sTarget.IndexOf(Chr(34)) + 1
                iPos = sTarget.IndexOf(Chr(34), iStart)
                mnCurMessage.MailID = sTarget.Substring(iStart, iPos - iStart)

                'Get Read state:
                If sTarget.Substring(iPos + 2, 1) = "0" Then
                    mnCurMessage.Read = True
                Else
                    mnCurMessage.Read = False
                End If

                'Get Time
                iPos = sTarget.IndexOf(Chr(34), iPos + 2)
                ' iEnd is one before the closing quote, so a length of iEnd - iPos covers exactly
                ' the quoted text. With quotes at 10 and 16, iEnd is 15 and Substring(11, 5) takes
                ' characters 11 to 15. Escaped bold tags are then removed.
                iEnd = sTarget.IndexOf(Chr(34), iPos + 1) - 1
                mnCurMessage.Time = sTarget.Substring(iPos + 1, iEnd - iPos).Replace("\<b\>", "").Replace("\</b\>", "")

                'Get From Email
                iPos = sTarget.IndexOf("_user_") + "_user_".Length
                iEnd = sTarget.IndexOf(Chr(92), iPos)
                mnCurMessage.FromEmail = sTarget.Substring(iPos, iEnd - iPos)

                'Get From Name
                iPos = sTarget.IndexOf(">", iEnd) + ">".Length
                iEnd = sTarget.IndexOf(Chr(92) & "</span" & Chr(92) & ">", iPos)
                mnCurMessage.FromName = sTarget.Substring(iPos, iEnd - iPos).Replace("\<b\>", "").Replace("\</b\>", "")

                'Get Subject
                iPos = sTarget.IndexOf(Chr(34), iEnd) + 3
                iPos = sTarget.IndexOf(Chr(34), iPos) + 3
                iEnd = sTarget.IndexOf(Chr(34), iPos)
                mnCurMessage.Subject = sTarget.Substring(iPos, iEnd - iPos).Replace("\<b\>", "").Replace("\</b\>", "")

                'Get Message Preview
                iPos = sTarget.IndexOf(Chr(34), iEnd + 3)
                mnCurMessage.MessagePreview = sTarget.Substring(iEnd + 3, (iPos - iEnd) - 3)

                mReturnArray(iCount) = mnCurMessage

            Next
        Catch ex As Exception
            ' Logs the row that failed; the array returned below still holds every row parsed
            ' before it.
            cDebug.WriteLine("!! ParseMessageArray caused error: " & ex.Message & " with: " & sMessageArray(iCount))
        End Try

        Return mReturnArray
    End Function

    ''' <summary>
    ''' Logs in step by step: it seeds fresh cookies, posts the credentials, follows the _sgh link
    ''' with the proxy off, reads the script version, fetches the first list page into
    ''' mDataPackResponse, and refreshes the message list only when no step set
    ''' mCookieResponseError. Exceptions from the block that starts at the proxy switch are not
    ''' caught here; they pass to Login's Catch once Finally has restored the proxy setting.
    ''' </summary>
    Private Sub GetCookies(ByVal sUser As String, ByVal sPass As String)
        cDebug.WriteLine("& GetCookies was called: " & sUser)

        mCookieResponseError = False

        'reset all the cookies
        Try
            ' A new collection drops every cookie from an earlier session before the login cookies
            ' are added.
            mCookies = New CookieCollection
            Dim jStartTime As Date = #1/1/1970#
            Dim stsCur As TimeSpan = Now.Subtract(jStartTime)
            ' Milliseconds between the local 1970 start date and the local clock, rounded.
            Dim iCurTimeStamp As Double = Math.Round(stsCur.TotalMilliseconds)
            ' Example: with iCurTimeStamp at 1000000, the value is "T988299/988575/1000000".
            Dim sCurTimeUnique As String = "T" & (iCurTimeStamp - 11701) & "/" & (iCurTimeStamp - 11425) & "/" & iCurTimeStamp
            Dim cCookie As Cookie
            cCookie = New Cookie("GMAIL_LOGIN", sCurTimeUnique, "/", ".google.com")
            mCookies.Add(cCookie)

            Dim stsDiff As TimeSpan = TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now)
            ' Math.Abs drops the sign of the offset, so UTC-5 and UTC+5 both give "300".
            Dim iMinDiff As Double = Math.Abs(stsDiff.TotalMinutes)

            Dim sDiffString As String = iMinDiff.ToString
            Dim TimeZoneCookie As Cookie
            TimeZoneCookie = New Cookie("TZ", sDiffString, "/", ".google.com")
            mCookies.Add(TimeZoneCookie)
        Catch ex As Exception
            cDebug.WriteLine("Unable to set initial cookies: " & ex.Message)
            mCookieResponseError = True
        End Try

        If (mCookies Is Nothing) Then

        End If

        Dim sSource As String
        ' Unlike GetLoginRequest, every value here is URL-encoded, and the Email field carries the
        ' Username setting as it is. HttpUtility.UrlEncode writes lowercase hex, so the start
        ' reads "continue=https%3a%2f%2fgmail.google.com%2Fgmail".
        sSource = "continue=" &
                  HttpUtility.UrlEncode(GMAIL_HOST_URL) &
                  "%2Fgmail&service=mail" &
                  "&Email=" &
                  HttpUtility.UrlEncode(Settings.Username()) &
                  "&Passwd=" &
                  HttpUtility.UrlEncode(Settings.Password()) &
                  "&null=Sign+in"

        Dim uLocation As New Uri(GOOGLE_LOGIN_URL)
        Dim sResponse As String
        Try
            ' Redirects are not followed, so the login reply, in which the _sgh value is looked
            ' for, comes back itself.
            sResponse = MakeWebRequest(uLocation, "POST", GOOGLE_LOGIN_REFERRER_URL, sSource, False)
        Catch ex As Exception
            cDebug.WriteLine("Unable to log in to Google Accounts: " & ex.Message)
            mCookieResponseError = True
        End Try

        'Verify sResponse
        If sResponse = Nothing Or sResponse = "" Then
            cDebug.WriteLine("Unable to log in to Google Accounts: empty response document!")

        'Check for password incorrect
        ElseIf (Regex.Match(sResponse, "password.+not.+match", RegexOptions.Multiline).Success) Then
            cDebug.WriteLine("Unable to login to Google Accounts: " & Settings.Username() & " and password do not match.")
            mCookieResponseError = True
        End If

        ' Proxy use is off for the rest of login and restored at the end, even when a step throws.
        Dim bOldUseProxy As Boolean = Settings.UseProxy
        Settings.UseProxy = False
        Try
            Dim sSGH As String = ""

            'Extract _sgh variable
            Dim iSGHstart As Integer = sResponse.IndexOf("_sgh")
            ' "_sgh%3D" is "_sgh=" URL-encoded. The value ends at the first "&" searched in a
            ' 40-character window that starts five past the value. Example: a value "abc123" at
            ' 100 with "&" at 106 gives sSGH "abc123"; with no "&" in the window the length goes
            ' negative and the exception leaves this method.
            If (iSGHstart > -1) Then
                Dim iValueStart As Integer = sResponse.IndexOf("_sgh%3D", iSGHstart) + 7
                Dim iValueEnd As Integer = sResponse.IndexOf("&", iValueStart + 5, 40)
                sSGH = sResponse.Substring(iValueStart, iValueEnd - iValueStart)
            Else
                cDebug.WriteLine("Unable to find _sgh GET variable.")
                mCookieResponseError = True
            End If

            ' When no _sgh value was found, the request still goes out with an empty value.
            uLocation = New Uri(GMAIL_HOST_URL & "/gmail?_sgh=" & sSGH)

            sResponse = MakeWebRequest(uLocation, "GET", GOOGLE_LOGIN_URL, Nothing, False)

            'Set default JS version
            mJSVersion = "jsVersionNotFound"

            ' Case-sensitive, so only a version of lowercase letters and digits is taken, and only
            ' the first match counts.
            Dim mJSVerMatch As Match = Regex.Match(sResponse, "\&ver=([a-z0-9]+)", RegexOptions.Multiline)
            If (mJSVerMatch.Success) Then
                mJSVersion = mJSVerMatch.Groups(1).Value
            Else
                cDebug.WriteLine("Unabled to find JS Gmail engine version.")
                mCookieResponseError = True
            End If

            'determine which request to send
            Select Case mThreadFetchMode
                Case ThreadFetchType.AllUnread
                    uLocation = New Uri(GMAIL_HOST_URL & "/gmail?search=query&q=is%3Aunread&view=tl&start=0&init=1&zx=" & MakeUniqueUrl())

                Case ThreadFetchType.Inbox
                    uLocation = New Uri(GMAIL_HOST_URL & "/gmail?search=inbox&view=tl&start=0&init=1&zx=" & MakeUniqueUrl())
            End Select

            Try
                sResponse = MakeWebRequest(uLocation, "GET", Nothing, Nothing, False)
            Catch ex As Exception
                cDebug.WriteLine("Unable to retrieve initial DataPack document: " & ex.Message)
                mCookieResponseError = True
            End Try

            If sResponse = String.Empty Or sResponse Is Nothing Then
                cDebug.WriteLine("Initial DataPack document did not contain any data.")
                mCookieResponseError = True
            End If

            ' Stored even when empty; an empty value makes the next public call log in again.
            mDataPackResponse = sResponse
            mDataPackTimeStamp = Date.Now
        Finally
            'RestoreSDKSettings
            Settings.UseProxy = bOldUseProxy
        End Try

        ' The list is refreshed only when no step above set the flag.
        If Not mCookieResponseError Then
            RefreshMessageList()
        Else
            cDebug.WriteLine("Gmail may be having problems or may have changed something.  Try again in a few minutes.")
        End If
    End Sub

    ''' <summary>
    ''' Fetches the raw source of one thread and returns it with a line holding a single dot
    ''' appended, the form that ends a POP3 multi-line reply. After a caught error the function
    ''' falls off its end and returns Nothing.
    ''' </summary>
    Public Function OpenMessage(ByVal sMessageID As String, ByVal bAppendMenu As Boolean, ByVal bMarkAsRead As Boolean) As String
        cDebug.WriteLine("& OpenMessage was called: " & sMessageID)
        Try

            ' If Login fails, the request below is still sent without a session.
            If mDataPackResponse = String.Empty Then
                Login()
            End If

            'Prepare for download of final message page
            location = New Uri(GMAIL_HOST_URL & "/gmail?view=om&th=" & sMessageID)
            referrer = "https://gmail.google.com/gmail?search=inbox&view=tl&start=0&init=1&init=1"
            rawResponse = MakeWebRequest(location, "GET", referrer, Nothing, False)

            '*** Modify eMail
            Dim sModEmail As String
            sModEmail = rawResponse

            ' Appends command lines whose mailto addresses start with del|, unr| or rea| and end
            ' with the message ID. MimeDecoder cuts outgoing text at the banner line, so a reply
            ' that quotes this message does not send the menu back.
            If bAppendMenu Then
                sModEmail = sModEmail & vbCrLf & vbCrLf
                sModEmail = sModEmail & "#================== gPopper Menu ===================#" & vbCrLf
                sModEmail = sModEmail & "Delete from Gmail inbox:   mailto:del|" & sMessageID & "@gPopper" & vbCrLf
                sModEmail = sModEmail & "Mark message as unread:    mailto:unr|" & sMessageID & "@gPopper" & vbCrLf
                sModEmail = sModEmail & "Mark message as read:      mailto:rea|" & sMessageID & "@gPopper" & vbCrLf
            End If

            ' Marking read is a separate post made after the message has been fetched.
            If bMarkAsRead Then
                ' Mark email as read
                ExecMessageCommand(sMessageID, MessageCommands.Read)
            End If

            '*** Return Email.
            Return sModEmail & vbCrLf & "." & vbCrLf

        Catch ex As Exception
            cDebug.WriteLine("!! OpenMessage caused error: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Posts a single action for one thread: the act code, the token from the GMAIL_AT cookie and
    ''' the thread ID. The reply is kept in rawResponse only, and errors are logged and not
    ''' rethrown.
    ''' </summary>
    Public Sub ExecMessageCommand(ByVal sMessageID As String, ByVal eCommand As MessageCommands)
        cDebug.WriteLine("& ExecMessageCommand was called: " & sMessageID)

        Dim sCommand As String
        Try
            If mDataPackResponse = String.Empty Then
                Login()
            End If

            Select Case eCommand
                Case MessageCommands.Read
                    sCommand = "rd"
                Case MessageCommands.Unread
                    sCommand = "ur"
                Case MessageCommands.Delete
                    sCommand = "tr"
            End Select

            ' Example: Read on thread "f1" with token "tok" posts "act=rd&at=tok&t=f1". The ID and
            ' token are not URL-encoded.
            Me.sPostData = "act=" & sCommand & "&at=" & Me.mGatCookie & "&t=" & sMessageID
            location = New Uri(GMAIL_HOST_URL & "/gmail?search=inbox&view=tl&start=0")
            referrer = "https://gmail.google.com/gmail?search=inbox&view=tl&start=0&init=1&zx=" & MakeUniqueUrl()
            rawResponse = MakeWebRequest(location, "POST", referrer, Me.sPostData, False)

        Catch ex As Exception
            cDebug.WriteLine("!! ExecMessageCommand caused error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches the first inbox page and replaces the list. The page is split at each D(["t",[
    ''' marker, each chunk is cut at its closing "]" newline ");", the even-numbered lines of each
    ''' chunk are kept, and these rows go to ParseMessageArray. A full page leads to the paged
    ''' overload for the rest.
    ''' </summary>
    Public Sub RefreshMessageList()
        cDebug.WriteLine("& RefreshMessageList was called")

        location = New Uri(GMAIL_HOST_URL & "/gmail?search=inbox&view=tl&start=0&init=1")

        referrer = "https://gmail.google.com/gmail/html/hist2.html"

        rawResponse = MakeWebRequest(location, "GET", referrer, Nothing, False)

        Dim i As Short
        Dim sMailArray As String()
        ' Element 0 holds the text before the first marker, so both loops below start at 1.
        sMailArray = Split(rawResponse, "D([" & Chr(34) & "t" & Chr(34) & ",[")

        'Trim up array
        For i = 1 To sMailArray.GetUpperBound(0)
            ' A chunk without the closing text makes IndexOf return -1 and Substring throw; this
            ' loop is outside the Try, so the exception leaves this method.
            sMailArray(i) = sMailArray(i).Substring(0, sMailArray(i).IndexOf("]" & vbLf & ");"))
        Next

        'Check for a DataPack.
        If mDataPackResponse = String.Empty Then
            Throw New WebException("Empty DataPack. Gmail login procedure may have changed or Gmail may be temporarily down.  Try again in a few minutes.")
        End If

        Try

            Dim j As Short
            Dim sInnerMailArray As String()
            Dim sFinalArray As String

            sFinalArray = ""
            For i = 1 To sMailArray.GetUpperBound(0)
                sInnerMailArray = sMailArray(i).Split(vbLf)
                For j = 0 To sInnerMailArray.GetUpperBound(0) - 1
                    If (j Mod 2) = 0 Then
                        sFinalArray = sFinalArray & sInnerMailArray(j) & vbLf
                    End If
                Next
            Next

            If sFinalArray.Length > 0 Then
                ' Removing the trailing line feed stops Split from producing an empty last row.
                sFinalArray = sFinalArray.Substring(0, sFinalArray.Length - 1)
                m_mMessageArray = ParseMessageArray(sFinalArray.Split(vbLf))

                'Check all pages
                If (Settings.CheckAllPages()) Then
                    ' A list of exactly 25, 50 or 100 rows is taken as a full page, so the count
                    ' doubles as the start offset of the next page.
                    If m_mMessageArray.Length = 25 Or m_mMessageArray.Length = 50 Or m_mMessageArray.Length = 100 Then
                        RefreshMessageList(m_mMessageArray.Length)
                    End If
                End If
            Else
                ' No rows makes Messages return Nothing.
                m_mMessageArray = Nothing
            End If

        Catch ex As Exception
            cDebug.WriteLine("!! RefreshMessageList caused error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fetches the page that starts at iMessageStart and appends its rows to the list. Without a
    ''' data pack it only logs in, which refreshes from the first page, and returns.
    ''' </summary>
    Public Sub RefreshMessageList(ByVal iMessageStart As Integer)
        cDebug.WriteLine("& RefreshMessageList was called: " & iMessageStart)

        If mDataPackResponse = String.Empty Then
            Login()
            Exit Sub
        End If

        location = New Uri(GMAIL_HOST_URL & "/gmail?search=inbox&view=tl&start=" & iMessageStart & "&init=1")

        referrer = "https://gmail.google.com/gmail/html/hist2.html"

        rawResponse = MakeWebRequest(location, "GET", referrer, Nothing, False)

        'Should contain response

        Dim i As Short
        Dim sMailArray As String()

        sMailArray = Split(rawResponse, "D([" & Chr(34) & "t" & Chr(34) & ",[")

        'trim up array
        For i = 1 To sMailArray.GetUpperBound(0)
            sMailArray(i) = sMailArray(i).Substring(0, sMailArray(i).IndexOf("]" & vbLf & ");"))
        Next

        'collect cookies
        Dim sCookieArray As WebClient

        Try

        Catch ex As Exception
            If iFailCount < 2 Then
                iFailCount += 1
                RefreshMessageList()
                Exit Sub
            Else
                cDebug.WriteLine("!! RefreshMessageList->Dim sCookieArray caused error: " & ex.Message)
                Throw New WebException("An error occured while obtaining the cookies. Additional Information: " & vbCrLf & vbCrLf & sCookieArray.ResponseHeaders.ToString)
            End If
        End Try

        'Clean fail count
        iFailCount = 0

        'Check for a DataPack.
        If mDataPackResponse = String.Empty Then
            Throw New WebException("Could not obtain cookie at stage #2. Gmail login procedure may have changed")
        End If

        Try
            Dim j As Short
            Dim sInnerMailArray As String()
            Dim sFinalArray As String

            sFinalArray = ""
            For i = 1 To sMailArray.GetUpperBound(0)
                sInnerMailArray = sMailArray(i).Split(vbLf)
                For j = 0 To sInnerMailArray.GetUpperBound(0) - 1
                    If (j Mod 2) = 0 Then
                        sFinalArray = sFinalArray & sInnerMailArray(j) & vbLf
                    End If
                Next
            Next

            ' The rows are built as in the parameterless overload; an empty page appends nothing
            ' and ends the paging.
            If sFinalArray.Length > 0 Then
                sFinalArray = sFinalArray.Substring(0, sFinalArray.Length - 1)
                Dim aMessageArray As Message()
                aMessageArray = ParseMessageArray(sFinalArray.Split(vbLf))

                ' The list is non-Nothing here when this overload is reached from the other one,
                ' which calls it only after a full page.
                Dim iPrevLength As Integer = m_mMessageArray.Length

                'Add this array to the existing list
                ReDim Preserve m_mMessageArray(m_mMessageArray.Length + aMessageArray.Length - 1)
                aMessageArray.CopyTo(m_mMessageArray, iPrevLength)

                'Check all pages
                If (aMessageArray.Length = 25 Or aMessageArray.Length = 50 Or aMessageArray.Length = 100) Then
                    RefreshMessageList(m_mMessageArray.Length)
                End If
            End If

        Catch ex As Exception
            cDebug.WriteLine("!! RefreshMessageList caused error: " & ex.Message)
        End Try
    End Sub

#Region "Sending Email"


    ''' <summary>
    ''' Repacks the raw message text from the mail client as the compose form and posts it with the
    ''' session cookies. The result is True only when the reply page holds the English confirmation
    ''' text. After a caught exception the function returns False, the Boolean default, without
    ''' raising SendFailed.
    ''' </summary>
    Public Function SendEmail(ByVal sTo As String, ByVal sData As String) As Boolean
        cDebug.WriteLine("& SendEmail was called: " & sTo)
        Try

            'Fire off event
            RaiseEvent SendingMessage(sTo)

            'create web client that supports cookies
            Dim cFinishCookie As New WebClient
            Dim rRandom As New Random
            ' Random.Next excludes its upper bound, so the suffix is a seven-digit number from
            ' 1000000 to 9999998.
            Dim sBoundry As String = "---------------------------29656216" & rRandom.Next(1000000, 9999999)

            'Ensure cookies are loaded
            If mDataPackResponse = String.Empty Then
                Login()
            End If

            'Email data is not sent with standard carriage returns (ASCII 13), it is in the quoted-printable format
            'strip out all ASCII 13 references like =0D and then rebuild to MIME text
            sData = Replace(sData, "=0D", String.Empty)

            ' The multipart rule makes each delimiter line "--" plus the boundary, so
            ' MessageBuilder gets that form while the Content-Type header below gets the bare
            ' boundary.
            sPostData = MessageBuilder("--" & sBoundry, sData)
            location = New Uri(GMAIL_HOST_URL & "/gmail")
            referrer = "http://gmail.google.com/gmail?view=page&name=js&ver=" & mJSVersion & "&view=cm&zx=" & MakeUniqueUrl()
            ' Redirects are followed here, so the confirmation text is looked for in the final
            ' page.
            rawResponse = MakeWebRequest(location, "POST", referrer, sPostData, True, "multipart/form-data; boundary=" & sBoundry)

            'Look for success message
            If (rawResponse.IndexOf("Your message has been sent.") > -1) Then
                RaiseEvent SendSuccess(sTo)
                Return True
            Else
                RaiseEvent SendFailed(sTo)
                Return False
            End If

        Catch ex As Exception
            cDebug.WriteLine("!! SendEmail caused error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Decodes the client's MIME text with MimeDecoder and writes the compose-form fields in a
    ''' fixed order: view, rm, th, draft, cmid, at, to, cc, bcc, subject, msgbody, then one file
    ''' field per attachment, and finally the closing delimiter. sBoundry must already hold the
    ''' leading "--". After a caught error the function returns Nothing.
    ''' </summary>
    Private Function MessageBuilder(ByVal sBoundry As String, ByVal sMimeData As String) As String
        cDebug.WriteLine("& MessageBuilder was called")
        Try

            Dim mnOutgoingMessage As Message
            Dim sMimeOutgoing As String

            'Decode the MIME message into a message structure
            mnOutgoingMessage = MimeDecoder(sBoundry, sMimeData)

            'Re-Encode the message structure into a format Gmail accepts
            Dim i As Short
            sMimeOutgoing = sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "view" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "sm" & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            ' The rm, th and draft fields are sent with empty values.
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "rm" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "th" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "draft" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "cmid" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "1:" & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            ' The action token taken from the GMAIL_AT cookie goes into the "at" field, as in
            ' ExecMessageCommand.
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "at" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & mGatCookie & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "to" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & mnOutgoingMessage.ToEmail & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "cc" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & mnOutgoingMessage.ToCC & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            ' The bcc field is always sent empty; MimeDecoder does not read a Bcc header.
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "bcc" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "subject" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & mnOutgoingMessage.Subject & vbCrLf
            sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
            sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "msgbody" & Chr(34) & vbCrLf & vbCrLf
            sMimeOutgoing = sMimeOutgoing & mnOutgoingMessage.MessageText & vbCrLf
            If mnOutgoingMessage.AttachCount > 0 Then
                For i = 0 To mnOutgoingMessage.Attachments.GetUpperBound(0)
                    sMimeOutgoing = sMimeOutgoing & sBoundry & vbCrLf
                    sMimeOutgoing = sMimeOutgoing & "Content-Disposition: form-data; name=" & Chr(34) & "file" & CStr(i) & Chr(34) & "; filename=" & Chr(34) & mnOutgoingMessage.Attachments(i).Filename & Chr(34) & vbCrLf
                    sMimeOutgoing = sMimeOutgoing & "Content-Type: " & mnOutgoingMessage.Attachments(i).FileType & vbCrLf & vbCrLf
                    ' Latin-1 maps each byte to one character, and MakeWebRequest encodes the body
                    ' back with the same encoding, so the attachment bytes go out unchanged.
                    sMimeOutgoing = sMimeOutgoing & LATIN1.GetString(mnOutgoingMessage.Attachments(i).FileData) & vbCrLf
                Next
            End If
            ' The closing delimiter is the usual one plus a trailing "--".
            sMimeOutgoing = sMimeOutgoing & sBoundry & "--" & vbCrLf

            Return sMimeOutgoing

        Catch ex As Exception
            cDebug.WriteLine("!! MessageBuilder caused error: " & ex.Message)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the value of one header from a header block, matched without regard to case, or
    ''' Nothing when the header is missing or an error is caught. The name must start a line, or be
    ''' at position 0. The value runs to the end of its line; on the last line without a CRLF it
    ''' runs to the first ";" inclusive, or to the end. To and CC also collect continuation lines
    ''' while the value ends with a comma.
    ''' </summary>
    Public Function ReadMimeHeader(ByVal sMimeHeader As String, ByVal sAllMimeHeaders As String) As String
        cDebug.WriteLine("& MessageBuilder was called")
        Try

            sMimeHeader = sMimeHeader.ToLower
            ' Example: in "Subject: Hi" CRLF "To: a@b" the search for "to" finds the CRLF at 11,
            ' so the value starts at 11 + 2 + 4 = 17; with no CRLF after it and no ";", it ends at
            ' the length 20, giving "a@b".
            Dim iValueStart As Short = sAllMimeHeaders.ToLower.IndexOf(vbCrLf & sMimeHeader & ": ", 0)

            'If condition is met, the header is the first line of the header
            If iValueStart = -1 Then
                iValueStart = sAllMimeHeaders.ToLower.IndexOf(sMimeHeader & ": ", 0)
                ' A name found anywhere but position 0 is rejected, so "to: " inside "reply-to: "
                ' does not count as the To header.
                If iValueStart = 0 Then
                    'Set start of value position
                    iValueStart = iValueStart + (sMimeHeader & ": ").Length
                Else
                    Exit Function
                End If
            Else
                'Set start of value position
                iValueStart = iValueStart + (vbCrLf.Length + (sMimeHeader & ": ").Length)
            End If

            ' Positions are Short, so a header block longer than 32767 characters overflows and
            ' the Catch returns Nothing.
            Dim iValueEnd As Short = sAllMimeHeaders.IndexOf(vbCrLf, iValueStart)

            If iValueEnd = -1 Then
                'NOTE: Eliminate "; boundary..." types of headers.  Only strings with Greater Than ( > ) less than ( < ) are counted
                iValueEnd = sAllMimeHeaders.IndexOf(";", iValueStart) + 1
                If iValueEnd = 0 Then
                    'Without a ";" the value runs to the end of the last line
                    iValueEnd = sAllMimeHeaders.Length
                End If
            End If

            Dim sValue As String
            sValue = sAllMimeHeaders.Substring(iValueStart, iValueEnd - iValueStart)

            'Return full To line
            Select Case sMimeHeader.ToUpper
                Case "TO"
                    'Strip any training commas or tabs
                    sValue = sValue.Trim(Chr(9), " ")

                    'Look for multiple lines
                    While sValue.Substring(sValue.Length - 1, 1) = ","
                        sValue = sValue.Trim(Chr(9), ",", " ")

                        'Find next line
                        iValueStart = iValueEnd + vbCrLf.Length

                        iValueEnd = sAllMimeHeaders.IndexOf(vbCrLf, iValueStart)

                        sValue = sValue & ", " & sAllMimeHeaders.Substring(iValueStart, iValueEnd - iValueStart).Trim(Chr(9), " ")
                    End While

                Case "FROM"

                Case "CC"
                    'Strip any training commas or tabs
                    sValue = sValue.Trim(Chr(9), " ", "<", ">")

                    'Look for multiple lines
                    While sValue.Substring(sValue.Length - 1, 1) = ","
                        sValue = sValue.Trim(",")

                        'Find next line
                        iValueStart = iValueEnd + vbCrLf.Length

                        iValueEnd = sAllMimeHeaders.IndexOf(vbCrLf, iValueStart)

                        sValue = sValue & ", " & sAllMimeHeaders.Substring(iValueStart, iValueEnd - iValueStart).Trim(Chr(9), ",", " ", "<", ">")
                    End While

                Case "SUBJECT"

                Case "CONTENT-TYPE"
                    ' Drops parameters such as charset, and also the ";" that the last-line rule
                    ' keeps, so "text/plain; charset=x" becomes "text/plain".
                    If sValue.IndexOf(";") > -1 Then
                        sValue = sValue.Substring(0, sValue.IndexOf(";"))
                    End If

                Case Else

            End Select

            Return sValue

        Catch ex As Exception
            cDebug.WriteLine("!! ReadMimeHeader caused error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Splits the message at its first blank line, reads To, CC, Subject and Content-Type, and then
    ''' fills the body text by content type: plain text whole, the text/plain part of an alternative
    ''' or related body, and for a mixed body the text part, any nested alternative text and every
    ''' base64 attachment. Boundaries are found only in the quoted form boundary="...". After a
    ''' caught error the function falls off its end, which for this structure yields a Message with
    ''' every field at its default.
    ''' </summary>
    Public Function MimeDecoder(ByVal sBoundry As String, ByVal sMimeData As String) As Message
        cDebug.WriteLine("& MimeDecoder was called")
        Try

            Dim mnMessage As Message
            Dim i As Short

            Dim sArray() As String
            Dim sHeaders As String
            Dim sMessage As String
            Dim sHeaderArray() As String
            Dim sMIME_Boundry As String
            Dim sXMailer As String
            Dim sHeaderBlock As String
            Dim sContentType As String '//This is the initial content type
            Dim sAltContentSection As String
            Dim sAltMessageContent As String
            Dim sRelatedContentSection As String
            Dim sRelatedMessageContent As String
            Dim mAttachmentArray() As Attachment
            Dim iAttachmentArrayCount As Short
            Dim sMixedMessageBoundry As String
            Dim sInnerArray() As String
            Dim sMixedContentHeader As String
            Dim sMixedContentMessage As String
            Dim j As Short

            mnMessage = New Message

            'Separate sMimeData into like components
            sHeaders = sMimeData.Substring(0, sMimeData.IndexOf(vbCrLf & vbCrLf))
            sMessage = sMimeData.Substring(sMimeData.IndexOf(vbCrLf & vbCrLf) + 4)

            'Cut into headers into String Array
            sHeaderArray = Split(sHeaders, vbCrLf)

            'Check XMailer
            sXMailer = sHeaders.Substring(sHeaders.ToLower.IndexOf("X-Mailer:".ToLower) + "X-Mailer:".Length)

            sHeaderBlock = sMimeData.Substring(0, sMimeData.IndexOf(vbCrLf & vbCrLf))
            mnMessage.ToEmail = ReadMimeHeader("to", sHeaderBlock)
            mnMessage.ToCC = ReadMimeHeader("cc", sHeaderBlock)
            mnMessage.Subject = ReadMimeHeader("subject", sHeaderBlock)

            sContentType = ReadMimeHeader("content-type", sHeaderBlock)
            If Not sContentType Is Nothing Then

                ' Only these four types are handled; any other, such as text/html alone, leaves
                ' MessageText Nothing.
                If sContentType.ToLower = "text/plain" Then
                    mnMessage.MessageText = sMessage
                ElseIf sContentType.ToLower = "multipart/alternative" Then
                    'Get boundry
                    sMIME_Boundry = sHeaders.Substring(sHeaders.ToLower.IndexOf("boundary=" & Chr(34)) + ("boundary=" & Chr(34)).Length)
                    sMIME_Boundry = "--" & sMIME_Boundry.Substring(0, sMIME_Boundry.IndexOf(Chr(34)))

                    'Split into sections separated by the boundry
                    sArray = Split(sMessage, sMIME_Boundry)

                    'Cycle through sArray and process it
                    For i = 1 To sArray.GetUpperBound(0) - 1

                        'Find Type and Message
                        sAltContentSection = sArray(i).Substring(0, sArray(i).IndexOf(vbCrLf & vbCrLf))
                        sAltMessageContent = sArray(i).Substring(sArray(i).IndexOf(vbCrLf & vbCrLf) + 4)
                        ' When several parts are text/plain, the last one wins; the CRLF before
                        ' the next delimiter stays in the text.
                        If sAltContentSection.ToLower.IndexOf("text/plain") > -1 Then
                            mnMessage.MessageText = sAltMessageContent
                        End If
                    Next

                ElseIf sContentType.ToLower = "multipart/related" Then
                    'get boundry - The section header for this content type is stored in a random ALT header
                    If InStr(sXMailer, "IncrediMail") > 0 Then
                        sMIME_Boundry = sMessage.Substring(sMessage.ToLower.IndexOf("content-type" & Chr(34)) + ("Content-Type" & Chr(34)).Length)
                        sMIME_Boundry = sMIME_Boundry.Substring(sMIME_Boundry.ToLower.IndexOf("boundary=" & Chr(34)) + ("boundary=" & Chr(34)).Length)
                    Else
                        sMIME_Boundry = sHeaders.Substring(sHeaders.ToLower.IndexOf("boundary=" & Chr(34)) + ("boundary=" & Chr(34)).Length)
                    End If
                    sMIME_Boundry = "--" & sMIME_Boundry.Substring(0, sMIME_Boundry.IndexOf(Chr(34)))

                    'Split into sections separated by the boundry
                    sArray = Split(sMessage, sMIME_Boundry)

                    'Cycle through sArray and process it
                    For i = 1 To sArray.GetUpperBound(0) - 1

                        'Find Type and Message
                        sRelatedContentSection = sArray(i).Substring(0, sArray(i).IndexOf(vbCrLf & vbCrLf))
                        sRelatedMessageContent = sArray(i).Substring(sArray(i).IndexOf(vbCrLf & vbCrLf) + 4)
                        If sRelatedContentSection.ToLower.IndexOf("text/plain") > -1 Then
                            mnMessage.MessageText = sRelatedMessageContent
                        End If
                    Next

                ElseIf sContentType.ToLower = "multipart/mixed" Then

                    'Get boundry
                    sMIME_Boundry = sHeaders.Substring(sHeaders.ToLower.IndexOf("boundary=" & Chr(34)) + ("boundary=" & Chr(34)).Length)
                    sMIME_Boundry = "--" & sMIME_Boundry.Substring(0, sMIME_Boundry.IndexOf(Chr(34)))

                    'Split into sections separated by the boundry
                    sArray = Split(sMessage, sMIME_Boundry)

                    'Cycle through sArray and process it
                    sMixedMessageBoundry = ""
                    iAttachmentArrayCount = 0
                    ' One slot per part, as any part may be an attachment. Three parts give upper
                    ' bound 2 (three slots).
                    ReDim mAttachmentArray(sArray.GetUpperBound(0) - 2) 'Prepare for the max of theoretical attachments

                    'Cycle through sArray and process it
                    'This is a tricky situation because the section belongs to another multipart cycle
                    For i = 1 To sArray.GetUpperBound(0) - 1

                        'Find Type and Message
                        sMixedContentHeader = sArray(i).Substring(0, sArray(i).IndexOf(vbCrLf & vbCrLf))
                        sMixedContentMessage = sArray(i).Substring(sArray(i).IndexOf(vbCrLf & vbCrLf) + 4)

                        'If the condition is met, then the following data consists of another multipart cycle
                        If sMixedContentHeader.ToLower.IndexOf("multipart/alternative") > -1 Then

                            ' MIME: Set boundry for the MULTIPART section
                            sMixedMessageBoundry = sMixedContentHeader.Substring(sMixedContentHeader.ToLower.IndexOf("boundary=" & Chr(34)) + ("boundary=" & Chr(34)).Length)
                            sMixedMessageBoundry = "--" & sMixedMessageBoundry.Substring(0, sMixedMessageBoundry.IndexOf(Chr(34)))

                            'Split into sections separated by the boundry
                            sInnerArray = Split(sMixedContentMessage, sMixedMessageBoundry)

                            'Cycle through sArrayInner and process it
                            For j = 1 To sInnerArray.GetUpperBound(0) - 1
                                'Find Type and Message
                                sAltContentSection = sInnerArray(j).Substring(0, sInnerArray(j).IndexOf(vbCrLf & vbCrLf))
                                sAltMessageContent = sInnerArray(j).Substring(sInnerArray(j).IndexOf(vbCrLf & vbCrLf) + 4)
                                If sAltContentSection.ToLower.IndexOf("text/plain") > -1 Then
                                    mnMessage.MessageText = sAltMessageContent
                                End If
                            Next

                        ElseIf sMixedContentHeader.ToLower.IndexOf("text/plain") > -1 And sMixedContentHeader.ToLower.IndexOf("attachment") = -1 Then
                            'Extract the message text
                            sMixedContentMessage = sArray(i).Substring(sArray(i).IndexOf(vbCrLf & vbCrLf) + 4)
                            mnMessage.MessageText = sMixedContentMessage
                        ElseIf sMixedContentHeader.ToLower.IndexOf("base64") > -1 And sMixedContentHeader.ToLower.IndexOf("attachment") > -1 Then
                            'Extract attachment

                            'Extract Header
                            Dim sAttachHeader As String
                            sAttachHeader = sArray(i).Substring(0, sArray(i).IndexOf(vbCrLf & vbCrLf))

                            'Extract File
                            Dim sAttachFile As String
                            sAttachFile = sArray(i).Substring(sArray(i).IndexOf(vbCrLf & vbCrLf) + 4)

                            'Trim header
                            Dim sAttachHeaders As String()
                            sAttachHeaders = Split(sAttachHeader, vbCrLf)

                            'Loop and extract the attributes -- strip "; name=" part of attachment header
                            For j = 0 To sAttachHeaders.GetUpperBound(0)
                                If sAttachHeaders(j).ToLower.IndexOf("content-type:") > -1 Then
                                    ' Fourteen is the length of "Content-Type: ", so the line must
                                    ' start with it and hold a ";". Example: "Content-Type:
                                    ' image/png; name=..." has the ";" at 23, so Substring(14, 9)
                                    ' gives "image/png".
                                    mAttachmentArray(iAttachmentArrayCount).FileType = sAttachHeaders(j).Substring(14, sAttachHeaders(j).IndexOf(";") - 14)

                                ElseIf sAttachHeaders(j).ToLower.IndexOf("filename=" & Chr(34)) > -1 Then
                                    ' The file name is the text between the quote after filename="
                                    ' and the next quote.
                                    mAttachmentArray(iAttachmentArrayCount).Filename = sAttachHeaders(j).Substring(sAttachHeaders(j).ToLower.IndexOf("filename=" & Chr(34)) + ("filename=" & Chr(34)).Length)
                                    mAttachmentArray(iAttachmentArrayCount).Filename = mAttachmentArray(iAttachmentArrayCount).Filename.Substring(0, mAttachmentArray(iAttachmentArrayCount).Filename.IndexOf(Chr(34)))

                                End If
                            Next

                            'Trim file of the header data
                            If sAttachFile.IndexOf(vbCrLf & vbCrLf) > -1 Then sAttachFile = sAttachFile.Substring(0, sAttachFile.IndexOf(vbCrLf & vbCrLf))
                            ' The base64 text is cut at a blank line if one comes before the next
                            ' delimiter; the decoder skips the line breaks that are left.
                            mAttachmentArray(iAttachmentArrayCount).FileData = Convert.FromBase64String(sAttachFile)

                            'Increment the attachment array
                            iAttachmentArrayCount += 1
                        End If
                    Next

                    ' Only the filled slots are kept, so the count is the number of attachments read.
                    ReDim Preserve mAttachmentArray(iAttachmentArrayCount - 1)
                    ' With no attachment parts, the ReDim to -1 above gives an empty array, so
                    ' AttachCount is 0 and MessageBuilder writes no file fields.
                    mnMessage.Attachments = mAttachmentArray
                    mnMessage.AttachCount = mnMessage.Attachments.GetUpperBound(0) + 1
                End If
            Else
                'No content type
                cDebug.WriteLine("MimeDecoder: Unable to determine content type of email.")
            End If

            If Not mnMessage.MessageText Is Nothing Then
                ' Cuts the text at the menu banner that OpenMessage appends, dropping the banner
                ' and all that follows, so quoted command lines are not sent back.
                If (mnMessage.MessageText.IndexOf("#================== gPopper Menu ===================#") > -1) Then
                    'Remove menue
                    mnMessage.MessageText = mnMessage.MessageText.Substring(0, mnMessage.MessageText.IndexOf("#================== gPopper Menu ===================#"))
                End If
            End If


            Return mnMessage

        Catch ex As Exception
            cDebug.WriteLine("!! MimeDecoder caused error: " & ex.Message)
        End Try

    End Function

#Region "Properties"

    ''' <summary>
    ''' Nothing before the first refresh and after a refresh that found no rows.
    ''' </summary>
    Public ReadOnly Property Messages() As Message()
        Get
            Return m_mMessageArray
        End Get
    End Property

    Public Property mThreadFetchMode() As ThreadFetchType
        Get
            Return eThreadFetchMode
        End Get
        Set(ByVal Value As ThreadFetchType)
            eThreadFetchMode = Value
        End Set
    End Property

    Public Property mJSVersion() As String
        Get
            Return sJSVersion
        End Get
        Set(ByVal Value As String)
            sJSVersion = Value
        End Set
    End Property

    Public Property mGatCookie() As String
        Get
            Return sGatCookie
        End Get
        Set(ByVal Value As String)
            sGatCookie = Value
        End Set
    End Property

    Public Property mDataPackResponse() As String
        Get
            Return sDataPackResponse
        End Get
        Set(ByVal Value As String)
            sDataPackResponse = Value
        End Set
    End Property

    Public Property mDataPackTimeStamp() As Date
        Get
            Return sDataPackTimeStamp
        End Get
        Set(ByVal Value As Date)
            sDataPackTimeStamp = Value
        End Set
    End Property

    Public Property mCookieResponseError() As Boolean
        Get
            Return bCookieResponseError
        End Get
        Set(ByVal Value As Boolean)
            bCookieResponseError = Value
        End Set
    End Property

    ''' <summary>
    ''' MakeWebRequest reads from and merges into this collection on every request, and GetCookies
    ''' replaces it at the start of each login.
    ''' </summary>
    Public Property mCookies() As CookieCollection
        Get
            Return cCookies
        End Get
        Set(ByVal Value As CookieCollection)
            cCookies = Value
        End Set
    End Property

#End Region


#Region "Locals"

    ''' <summary>
    ''' Returns the script version followed by a whole number. Example: with version "abc" and a
    ''' draw of 500, 500 * 2147483.648 = 1073741824, giving "abc1073741824". Next(1, 999) draws from
    ''' 1 to 998.
    ''' </summary>
    Private Function MakeUniqueUrl() As String
        Dim rRandom As New Random
        MakeUniqueUrl = mJSVersion & Convert.ToString(Math.Round(rRandom.Next(1, 999) * 2147483.648))
    End Function

#End Region

End Class
