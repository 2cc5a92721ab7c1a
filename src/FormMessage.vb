''' <summary>
''' A window that shows a short message while a slow device step runs.
''' </summary>
Public Class FormMessage
    Inherits Form

    Private ReadOnly messageLabel As New Label

    Public Sub New()
        messageLabel.Dock = DockStyle.Fill
        messageLabel.TextAlign = Drawing.ContentAlignment.MiddleCenter
        Controls.Add(messageLabel)
        StartPosition = FormStartPosition.CenterScreen
    End Sub

    ''' <summary>
    ''' Shows text for the given number of seconds, then returns; the caller closes the form.
    ''' </summary>
    Public Sub ShowMessage(ByVal text As String, ByVal seconds As Integer)
        messageLabel.Text = text
        Show()
        Dim endTime As Date = Now.AddSeconds(seconds)
        Do While Now < endTime
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

End Class
