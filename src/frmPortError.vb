''' <summary>
''' Dialog that asks for a new port when a server's port is already taken. CreateForm records which
''' server it is for, fills the message and the port box from Settings, and shows itself modally.
''' btnOK_Click tests the chosen port with CheckPort and, if it is free, stores it in the matching
''' Settings field and closes with OK.
''' </summary>
Public Class frmPortError

    Enum ServerType
        POPServer
        SMTPServer
        IMAPServer
    End Enum

    Private m_eType As ServerType

    ''' <summary>
    ''' Shows the dialog for the server whose port is taken. OK stores the new port in Settings;
    ''' Cancel leaves the settings as they are.
    ''' </summary>
    Public Function CreateForm(ByVal eType As ServerType) As DialogResult
        Dim sServer As String
        Dim iPort As Short

        m_eType = eType
        Select Case eType
            Case ServerType.POPServer
                sServer = "POP3"
                iPort = Settings.POPPort
            Case ServerType.SMTPServer
                sServer = "SMTP"
                iPort = Settings.SMTPPort
            ' Case Else covers IMAPServer.
            Case Else
                sServer = "IMAP"
                iPort = Settings.IMAPPort
        End Select

        lblMessage.Text = "Another application is already using port " & iPort & ", so the " & sServer & " server cannot start. Enter another port for it:"
        nudPort.Value = iPort
        Return Me.ShowDialog()
    End Function

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim iPort As Short = CShort(nudPort.Value)

        ' A True result keeps the dialog open with an error shown, and Settings is left unchanged.
        If CheckPort(iPort) Then
            lblError.Text = "Port " & iPort & " is in use too. Choose another."
            Exit Sub
        End If

        Select Case m_eType
            Case ServerType.POPServer
                Settings.POPPort = iPort
            Case ServerType.SMTPServer
                Settings.SMTPPort = iPort
            Case ServerType.IMAPServer
                Settings.IMAPPort = iPort
        End Select

        cDebug.WriteLine("Port changed to " & iPort)
        ' Setting DialogResult closes the modal form, so ShowDialog in CreateForm returns OK.
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
