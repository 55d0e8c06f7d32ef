<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.tabAbout = New System.Windows.Forms.TabControl()
        Me.tbpAbout = New System.Windows.Forms.TabPage()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lnklblEmail = New System.Windows.Forms.LinkLabel()
        Me.lblBuildDate = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.picHelp = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblAbout = New System.Windows.Forms.Label()
        Me.tabClient = New System.Windows.Forms.TabPage()
        Me.txtClientSetup = New System.Windows.Forms.TextBox()
        Me.lblAddClient = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblCopyright = New System.Windows.Forms.Label()
        Me.tabAbout.SuspendLayout()
        Me.tbpAbout.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.tabClient.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabAbout
        '
        Me.tabAbout.Alignment = System.Windows.Forms.TabAlignment.Left
        Me.tabAbout.Controls.Add(Me.tbpAbout)
        Me.tabAbout.Controls.Add(Me.tabClient)
        Me.tabAbout.Location = New System.Drawing.Point(4, 4)
        Me.tabAbout.Multiline = True
        Me.tabAbout.Name = "tabAbout"
        Me.tabAbout.SelectedIndex = 0
        Me.tabAbout.Size = New System.Drawing.Size(320, 260)
        Me.tabAbout.TabIndex = 0
        '
        'tbpAbout
        '
        Me.tbpAbout.Controls.Add(Me.GroupBox1)
        Me.tbpAbout.Controls.Add(Me.GroupBox2)
        Me.tbpAbout.Controls.Add(Me.lblAbout)
        Me.tbpAbout.Location = New System.Drawing.Point(24, 4)
        Me.tbpAbout.Name = "tbpAbout"
        Me.tbpAbout.Size = New System.Drawing.Size(292, 252)
        Me.tbpAbout.TabIndex = 0
        Me.tbpAbout.Text = "About"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.lblVersion)
        Me.GroupBox1.Controls.Add(Me.lnklblEmail)
        Me.GroupBox1.Controls.Add(Me.lblBuildDate)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 100)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(280, 72)
        Me.GroupBox1.TabIndex = 14
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Additional Information"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 48)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(80, 16)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Author:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(104, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(64, 16)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "J. Sample"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(16, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(80, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Version:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(80, 16)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Build Date:"
        '
        'lblVersion
        '
        Me.lblVersion.Location = New System.Drawing.Point(104, 16)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(168, 16)
        Me.lblVersion.TabIndex = 3
        '
        'lnklblEmail
        '
        Me.lnklblEmail.Location = New System.Drawing.Point(168, 48)
        Me.lnklblEmail.Name = "lnklblEmail"
        Me.lnklblEmail.Size = New System.Drawing.Size(104, 16)
        Me.lnklblEmail.TabIndex = 8
        Me.lnklblEmail.TabStop = True
        Me.lnklblEmail.Text = "author@mail.example"
        '
        'lblBuildDate
        '
        Me.lblBuildDate.Location = New System.Drawing.Point(104, 32)
        Me.lblBuildDate.Name = "lblBuildDate"
        Me.lblBuildDate.Size = New System.Drawing.Size(168, 16)
        Me.lblBuildDate.TabIndex = 5
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.picHelp)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(280, 88)
        Me.GroupBox2.TabIndex = 15
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Description"
        '
        'picHelp
        '
        Me.picHelp.Location = New System.Drawing.Point(16, 16)
        Me.picHelp.Name = "picHelp"
        Me.picHelp.Size = New System.Drawing.Size(32, 32)
        Me.picHelp.TabIndex = 12
        Me.picHelp.TabStop = False
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(64, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(208, 64)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "gPopper is a POP3 / SMTP server for use with the Gmail Google Email Service.  gP" & _
        "opper runs in the systray and allows your email client to send and receive Gmail" & _
        " through it."
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblAbout
        '
        Me.lblAbout.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAbout.Location = New System.Drawing.Point(12, 180)
        Me.lblAbout.Name = "lblAbout"
        Me.lblAbout.Size = New System.Drawing.Size(276, 68)
        Me.lblAbout.TabIndex = 13
        Me.lblAbout.Text = "Special thanks to Sam Porter, the creator of Pop Goes The Gmail.  Sam stopped de" & _
        "velopment of PGtGM and released the source code which I modified and enhanced an" & _
        "d turned into gPopper."
        '
        'tabClient
        '
        Me.tabClient.Controls.Add(Me.txtClientSetup)
        Me.tabClient.Controls.Add(Me.lblAddClient)
        Me.tabClient.Location = New System.Drawing.Point(24, 4)
        Me.tabClient.Name = "tabClient"
        Me.tabClient.Size = New System.Drawing.Size(292, 252)
        Me.tabClient.TabIndex = 2
        Me.tabClient.Text = "E-mail Client Setup"
        '
        'txtClientSetup
        '
        Me.txtClientSetup.Location = New System.Drawing.Point(8, 48)
        Me.txtClientSetup.Multiline = True
        Me.txtClientSetup.Name = "txtClientSetup"
        Me.txtClientSetup.ReadOnly = True
        Me.txtClientSetup.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtClientSetup.Size = New System.Drawing.Size(280, 200)
        Me.txtClientSetup.TabIndex = 1
        Me.txtClientSetup.Text = "Email address:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  [Your full gmail email address]" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Incoming mail server (POP3):" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  localhost" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Outgoing mail server (SMTP):" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  localhost" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Username:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  [Your gmail username]" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Password:" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "  [Your gmail account password]"
        '
        'lblAddClient
        '
        Me.lblAddClient.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAddClient.Location = New System.Drawing.Point(8, 8)
        Me.lblAddClient.Name = "lblAddClient"
        Me.lblAddClient.Size = New System.Drawing.Size(264, 32)
        Me.lblAddClient.TabIndex = 0
        Me.lblAddClient.Text = "Add an account to your email client with the following settings:"
        '
        'btnClose
        '
        Me.btnClose.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnClose.Location = New System.Drawing.Point(236, 272)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(88, 24)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Close"
        '
        'lblCopyright
        '
        Me.lblCopyright.Enabled = False
        Me.lblCopyright.Location = New System.Drawing.Point(8, 276)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(200, 16)
        Me.lblCopyright.TabIndex = 6
        Me.lblCopyright.Text = "Copyright © 2004, author-site.example."
        Me.lblCopyright.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'frmAbout
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.ClientSize = New System.Drawing.Size(330, 303)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.tabAbout)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "About gPopper"
        Me.tabAbout.ResumeLayout(False)
        Me.tbpAbout.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.tabClient.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tabAbout As System.Windows.Forms.TabControl
    Friend WithEvents tbpAbout As System.Windows.Forms.TabPage
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblAbout As System.Windows.Forms.Label
    Friend WithEvents tabClient As System.Windows.Forms.TabPage
    Friend WithEvents lblAddClient As System.Windows.Forms.Label
    Friend WithEvents txtClientSetup As System.Windows.Forms.TextBox
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lnklblEmail As System.Windows.Forms.LinkLabel
    Friend WithEvents lblBuildDate As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents picHelp As System.Windows.Forms.PictureBox
End Class
