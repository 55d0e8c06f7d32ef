Public Class frmSplash

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        lblgPopperLoad.Text = "Loading gPopper v" & GPOPPER_VERSION & "..."
    End Sub

    ''' <summary>
    ''' Shows the status text and moves the bar to iStep (0 to 8). Main calls this outside a
    ''' message loop, so the form repaints at once.
    ''' </summary>
    Public Sub UpdateStatus(ByVal sStatus As String, ByVal iStep As Integer)
        lblStatus.Text = sStatus
        pbStatus.Value = iStep
        Me.Refresh()
    End Sub

End Class
