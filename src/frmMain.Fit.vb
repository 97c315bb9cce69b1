Imports System.IO

''' <summary>
''' Measurements > Import from watch: the current user's new weigh-ins from a watch's FIT files (TLFit).
''' </summary>
Partial Public Class frmMain

    ''' <summary>
    ''' Imports the weigh-ins that the user's watch (or one chosen from the unassigned watches) holds
    ''' beyond the user's last import, then stores the watch, last record date and last file in the
    ''' user's row so the next import starts after them.
    ''' </summary>
    Public Sub ImportFromWatch()
        Dim watchID As String = ""
        Dim lastDate As Date = #1/1/1990#
        Dim lastFile As String = ""
        Dim count As Integer

        If gdCurrentUserID <= 0 Then Exit Sub
        If Not FITFillWatches(UserUnits(), gdDatabaseFilename) Then
            MsgBox("No " & WATCH_CALLED_LOWERCASE & " was found.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Using conn = NewConnection(gdDatabaseFilename)
            conn.Open()
            Dim cmd = NewCommand("SELECT FITWatchID,FITLastRecordDate,FITLastFileName FROM Users WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@id", gdCurrentUserID)
            Using rdr = cmd.ExecuteReader()
                If rdr.Read() Then
                    watchID = Trim(rdr("FITWatchID").ToString)
                    If Not IsDBNull(rdr("FITLastRecordDate")) Then lastDate = rdr("FITLastRecordDate")
                    lastFile = rdr("FITLastFileName").ToString
                End If
            End Using
        End Using
        ' A watch new to the user is read from its first file.
        If Not gfWatches.ContainsKey(watchID) Then
            If Not FITAvailableWatches() Then
                MsgBox("Every " & WATCH_CALLED_LOWERCASE & " found belongs to another user.", MsgBoxStyle.Information)
                Exit Sub
            End If
            watchID = ChooseWatch()
            If Len(watchID) = 0 Then Exit Sub
            lastDate = #1/1/1990#
            lastFile = ""
        End If

        Dim theWatch As clsWatch = gfWatches(watchID)
        If Not FITNewRecordsPresent(theWatch, lastDate, lastFile) Then
            MsgBox("No new weigh-ins on " & FITWatchName(watchID) & ".", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim tempFile As String = Path.GetTempFileName()
        Using status As New frmFITImportStatus
            status.Show(Me)
            count = FITGetAllRecords(theWatch, lastDate, lastFile, tempFile, TLConstants.FitRecordTypes.Scale, status)
            status.Close()
        End Using
        If count > 0 Then
            ' The rows are filled in a set of their own, apart from the grid's, unsorted so that a row
            ' keeps its place when FITFillMeasurement changes its date.
            Using fitMeasurements As New clsMeasurements
                fitMeasurements.InitMeasurementsDataset()
                fitMeasurements.BindingSource.RemoveSort()
                For Each aLine As String In File.ReadAllLines(tempFile)
                    Dim newID As Long = CreateNewMeasurement(gdCurrentUserID, TLConstants.MeasurementSource.FITWatch)
                    If newID > 0 Then
                        fitMeasurements.RefreshMeasurementsDataset(TLConstants.MeasurementSource.All, "", "", False)
                        fitMeasurements.BindingSource.Position = fitMeasurements.BindingSource.Find("MeasID", newID)
                        FITFillMeasurement(aLine, fitMeasurements.BindingSource)
                        fitMeasurements.Update()
                    End If
                Next
            End Using
            Using conn = NewConnection(gdDatabaseFilename)
                conn.Open()
                Dim cmd = NewCommand("UPDATE Users SET FITWatchID=@w,FITLastRecordDate=@d,FITLastFileName=@f WHERE UserID=@id", conn)
                cmd.Parameters.AddWithValue("@w", watchID)
                cmd.Parameters.AddWithValue("@d", lastDate)
                cmd.Parameters.AddWithValue("@f", lastFile)
                cmd.Parameters.AddWithValue("@id", gdCurrentUserID)
                cmd.ExecuteNonQuery()
            End Using
            ' The users are reloaded so their rows carry the new values (and row versions).
            RefreshUsers()
        End If
        File.Delete(tempFile)
        MsgBox(count & " weigh-ins imported from " & FITWatchName(watchID) & ".", MsgBoxStyle.Information)
    End Sub

    ''' <summary>
    ''' The key of the unassigned watch the user picks from a list of their names, "" on Cancel.
    ''' </summary>
    Private Function ChooseWatch() As String
        Dim keys = gfWatches.Where(Function(w) w.Value.UserID < 0).Select(Function(w) w.Key).ToList()
        Using dlg As New Form With {.Text = "Choose a " & WATCH_CALLED_LOWERCASE, .ClientSize = New Size(300, 160), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                    .StartPosition = FormStartPosition.CenterParent, .MinimizeBox = False, .MaximizeBox = False}
            Dim list As New ListBox With {.Location = New Point(10, 10), .Size = New Size(280, 105)}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(134, 125)}
            Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(215, 125)}
            list.Items.AddRange(keys.Select(Function(k) FITWatchName(k)).ToArray())
            list.SelectedIndex = 0
            dlg.Controls.AddRange({list, ok, cancel})
            dlg.AcceptButton = ok
            dlg.CancelButton = cancel
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso list.SelectedIndex >= 0 Then Return keys(list.SelectedIndex)
        End Using
        Return ""
    End Function

End Class
