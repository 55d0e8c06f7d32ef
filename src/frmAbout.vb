''' <summary>
''' About dialog that sets its version and build-date labels once when constructed, then opens links
''' in an external browser or mail client and closes on the button.
''' </summary>
Public Class frmAbout

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        lblVersion.Text = GPOPPER_VERSION
        ' The build date is the executable's last write time, so copying or touching the file
        ' changes what is shown.
        lblBuildDate.Text = IO.File.GetLastWriteTime(Application.ExecutablePath).ToShortDateString

    End Sub

    Private Sub lnkgPopper_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        ' Starts the configured browser with the address as its argument, not the shell's default
        ' handler.
        System.Diagnostics.Process.Start(Settings.BrowserPath, "http://www.author-site.example/")
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub lnkDonate_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        System.Diagnostics.Process.Start(Settings.BrowserPath, "http://www.author-site.example/donate.asp")
    End Sub

    Private Sub lnklblEmail_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lnklblEmail.LinkClicked
        ' Hands only the mailto address to the shell, which picks the default mail handler.
        System.Diagnostics.Process.Start("mailto:author@mail.example")
    End Sub

End Class
