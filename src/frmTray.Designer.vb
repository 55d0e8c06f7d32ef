<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTray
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
        Me.components = New System.ComponentModel.Container()
        Me.niTray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.cmTray = New System.Windows.Forms.ContextMenu()
        Me.mnuAbout = New System.Windows.Forms.MenuItem()
        Me.mnuDebug = New System.Windows.Forms.MenuItem()
        Me.mnuSeparator = New System.Windows.Forms.MenuItem()
        Me.mnuExit = New System.Windows.Forms.MenuItem()
        Me.tmrCheckMail = New System.Windows.Forms.Timer(Me.components)
        '
        'niTray
        '
        Me.niTray.ContextMenu = Me.cmTray
        '
        'cmTray
        '
        Me.cmTray.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAbout, Me.mnuDebug, Me.mnuSeparator, Me.mnuExit})
        '
        'mnuAbout
        '
        Me.mnuAbout.Index = 0
        Me.mnuAbout.Text = "About"
        '
        'mnuDebug
        '
        Me.mnuDebug.Index = 1
        Me.mnuDebug.Text = "Debug Log"
        '
        'mnuSeparator
        '
        Me.mnuSeparator.Index = 2
        Me.mnuSeparator.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 3
        Me.mnuExit.Text = "Exit"
        '
        'frmTray
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(120, 40)
        Me.Name = "frmTray"
        Me.ShowInTaskbar = False
        Me.Text = "gPopper"

    End Sub

    Friend WithEvents niTray As System.Windows.Forms.NotifyIcon
    Friend WithEvents cmTray As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDebug As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSeparator As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents tmrCheckMail As System.Windows.Forms.Timer
End Class
