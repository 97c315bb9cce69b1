''' <summary>
''' The status window FITGetAllRecords reports to while it reads a watch's files. Cancel sets
''' DialogResult, which FITGetAllRecords tests after each line and file.
''' </summary>
Public Class frmFITImportStatus
    Inherits Form

    Private barStatus As New ProgressBar With {.Location = New Point(12, 36), .Size = New Size(316, 20)}
    Private lblStatus As New Label With {.Location = New Point(12, 10), .Size = New Size(316, 20), .AutoEllipsis = True}
    Private WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(253, 66)}

    Public Sub New()
        Text = "Import from watch"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ControlBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(340, 100)
        Controls.AddRange({lblStatus, barStatus, btnCancel})
        CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Starts the bar at 0 of maxSteps; the caption shows title, the label the first detail.
    ''' </summary>
    Public Sub InitStatus(ByVal maxSteps As Integer, ByVal stepSize As Integer, ByVal title As String, ByVal detail As String)
        Text = title
        barStatus.Maximum = maxSteps
        barStatus.Step = stepSize
        barStatus.Value = 0
        lblStatus.Text = detail
        Refresh()
    End Sub

    ''' <summary>
    ''' Moves the bar one step and shows detail (the file being read).
    ''' </summary>
    Public Sub NextStep(ByVal detail As String)
        barStatus.PerformStep()
        lblStatus.Text = detail
        Refresh()
    End Sub

    ''' <summary>
    ''' Fills the bar, shows detail and, when closeNow is True, closes the window.
    ''' </summary>
    Public Sub MaxOut(ByVal detail As String, ByVal closeNow As Boolean)
        barStatus.Value = barStatus.Maximum
        lblStatus.Text = detail
        Refresh()
        If closeNow Then Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
