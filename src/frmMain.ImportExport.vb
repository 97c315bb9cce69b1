''' <summary>
''' The File menu's Import... and Export... items: dialogs around clsImport and clsExport.
''' </summary>
Partial Public Class frmMain

    Private Sub ExportCurrentUser()
        ExportWithDialog(False)
    End Sub

    Private Sub ExportAllUsers()
        ExportWithDialog(True)
    End Sub

    Private Sub ExportWithDialog(ByVal allUsers As Boolean)
        Using dlg As New SaveFileDialog With {.Filter = "Comma-delimited (*.csv)|*.csv|Tab-delimited (*.txt)|*.txt"}
            If dlg.ShowDialog(Me) = DialogResult.OK AndAlso Not ExportTo(dlg.FileName, allUsers, UserUnits()) Then
                MsgBox("Nothing was exported.", MsgBoxStyle.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the current user (or all users) with the user's name and every measurement column, all
    ''' dates, under a header; comma-delimited for .csv, else tab-delimited. False when nothing was
    ''' exported (the file is then removed).
    ''' </summary>
    Friend Shared Function ExportTo(ByVal fileName As String, ByVal allUsers As Boolean, ByVal units As TLConstants.Units) As Boolean
        Dim fmt = clsExport.ExportFormat.IncludeHeader Or clsExport.ExportFormat.MeasurementExport Or clsExport.ExportFormat.AllMeasurementDates
        If allUsers Then fmt = fmt Or clsExport.ExportFormat.AllUsers
        If LCase(IO.Path.GetExtension(fileName)) = ".csv" Then fmt = fmt Or clsExport.ExportFormat.CommaDelimited
        Dim fields = "Users:NameFirst,Users:NameLast" & String.Concat(gMeasurementFieldInfo.Keys.Select(Function(f) ",Measurements:" & f))
        Using exp As New clsExport(fields, theUnits:=units, theFormat:=fmt)
            Return exp.ExportData(If(allUsers, 0, gdCurrentUserID), fileName, False)
        End Using
    End Function

    Private Sub ImportFile()
        Using dlg As New OpenFileDialog With {.Filter = "Database or delimited text (*.sdf;*.csv;*.txt)|*.sdf;*.csv;*.txt|All files (*.*)|*.*"}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Using imp = NewImport(dlg.FileName, UserUnits())
                Dim status = imp.CheckFileFormat(dlg.FileName)
                If status <> clsImport.ImportFileStatus.Good Then
                    MsgBox("The file can't be imported: " & status.ToString & ".", MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
                If MsgBox("Should users already in the database take the newer profiles from the file?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                    imp.Format = imp.Format Or clsImport.ImportFormat.UpdateProfile
                End If
                imp.ImportData(dlg.FileName, lblStatus, barStatus)
                MsgBox(imp.ImportSummary & vbLf & vbLf & "Log: " & imp.LastLogFilename, MsgBoxStyle.Information)
            End Using
            OpenDatabase()
        End Using
    End Sub

    ''' <summary>
    ''' An import set up for the file: a .sdf is a database; other files are delimited text (commas for
    ''' .csv, else tabs) whose first line is the column list, which must hold the ID and both names.
    ''' </summary>
    Friend Shared Function NewImport(ByVal fileName As String, ByVal units As TLConstants.Units) As clsImport
        Dim ext = LCase(IO.Path.GetExtension(fileName))
        If ext = ".sdf" Then Return New clsImport(theUnits:=units, theFormat:=clsImport.ImportFormat.Database)
        Dim firstLine = If(IO.File.ReadLines(fileName).FirstOrDefault(), "")
        Return New clsImport(firstLine.Replace(vbTab, ","), , , "Users:PublicUserID,Users:NameFirst,Users:NameLast", units,
                             clsImport.ImportFormat.SkipFirstLine Or If(ext = ".csv", clsImport.ImportFormat.CommaDelimited, clsImport.ImportFormat.TabDelimited))
    End Function

End Class
