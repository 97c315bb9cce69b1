Imports HealthyEdgeLite.My.Resources

''' <summary>
''' The File menu's import and export (frmMain.NewImport / ExportTo, then clsImport and clsExport), on
''' databases and text files made in a fresh folder; master.sdf is the main window's database.
''' </summary>
Public Class ImportExportTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh folder for each instance; Dispose deletes it.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ieTest" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Master As String

    Public Sub New()
        Directory.CreateDirectory(Dir)
        Master = NewDb("master")
        gdDatabaseFilename = Master
        ' 0 until a test picks the user that export-one writes.
        gdCurrentUserID = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    Private Function NewDb(ByVal name As String) As String
        Dim file = Path.Combine(Dir, name & ".sdf")
        Assert.True(CreateDatabase(file))
        Return file
    End Function

    Private Shared Function Sql(ByVal file As String, ByVal text As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using conn = NewConnection(file)
            conn.Open()
            Dim cmd = NewCommand(text, conn)
            For i As Integer = 0 To values.Length - 1
                ' Values bind to @p0, @p1 and so on, by position.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            If text.StartsWith("SELECT") Then table.Load(cmd.ExecuteReader()) Else cmd.ExecuteNonQuery()
        End Using
        Return table
    End Function

    Private Shared Function AddClass(ByVal file As String, ByVal name As String) As Long
        Dim id = CreateNewClass(file)
        Sql(file, "UPDATE Classes SET ClassName=@p0 WHERE ClassID=@p1", name, id)
        Return id
    End Function

    ''' <summary>A user with a public ID and names, in a class (0 for none), with readings of the given weights a day apart.</summary>
    Private Shared Function AddUser(ByVal file As String, ByVal publicID As String, ByVal first As String, ByVal last As String,
                                    ByVal classID As Long, ParamArray weights() As Single) As Long
        Dim id = CreateNewUser(1, file)
        Sql(file, "UPDATE Users SET PublicUserID=@p0,NameFirst=@p1,NameLast=@p2 WHERE UserID=@p3", publicID, first, last, id)
        ' A class id of 0 leaves the user without a class.
        If classID > 0 Then Sql(file, "UPDATE Users SET UserClassID=@p0 WHERE UserID=@p1", classID, id)
        For i As Integer = 0 To weights.Length - 1
            Dim measID = CreateNewMeasurement(id, TLConstants.MeasurementSource.Manual, True, file)
            ' Readings start at a fixed time and fall one day apart, in the order given.
            Sql(file, "UPDATE Measurements SET MeasDateTime=@p0,Weight=@p1 WHERE MeasID=@p2", #3/1/2024 7:30:00 AM#.AddDays(i), weights(i), measID)
        Next
        Return id
    End Function

    Private Function Import(ByVal file As String, Optional ByVal extra As clsImport.ImportFormat = clsImport.ImportFormat.None) As clsImport
        ' NewImport chooses the format from the file, and any extra flags are added to it.
        Dim imp = frmMain.NewImport(file, TLConstants.Units.Kg)
        imp.Format = imp.Format Or extra
        Assert.Equal(clsImport.ImportFileStatus.Good, imp.CheckFileFormat(file))
        ' The label and progress bar are throwaway controls for the import to report into.
        Assert.True(imp.ImportData(file, New Label, New ProgressBar))
        Return imp
    End Function

    <Fact>
    Public Sub DatabaseImportAddsUserClassAndReadingsOnceWithBackupAndLog()
        ' Red exists in Master before the import, so the backup should hold only that class.
        AddClass(Master, "Red")
        Dim source = NewDb("source")
        AddUser(source, "P1", "Ann", "Lee", AddClass(source, "Blue"), 70.5F, 71.0F)
        ' Clearing the first reading's class; only the second reading's class is asserted below.
        Sql(source, "UPDATE Measurements SET MeasClassID=NULL WHERE Weight=70.5") ' taken before Ann joined the class

        Dim imp = Import(source)
        Assert.True(File.Exists(imp.LastBackupFilename))
        Assert.Contains(Format(Now, "yyyy-MM-dd"), imp.LastBackupFilename)
        Assert.Contains(ResStrings.ImportLog, File.ReadAllText(imp.LastLogFilename))
        ' One class in the backup, Red, so it was taken before Blue arrived.
        Assert.Equal(1, Sql(imp.LastBackupFilename, "SELECT ClassID FROM Classes").Rows.Count)
        ' Blue gets a new id in Master, and the user and second reading point to that id rather
        ' than the source's.
        Dim blue = CLng(Sql(Master, "SELECT ClassID FROM Classes WHERE ClassName='Blue'").Rows(0)(0))
        Dim users = Sql(Master, "SELECT UserID,NameFirst,UserClassID FROM Users WHERE PublicUserID='P1'")
        Assert.Equal("Ann", users.Rows(0)("NameFirst"))
        Assert.Equal(blue, CLng(users.Rows(0)("UserClassID")))
        Dim readings = Sql(Master, "SELECT Weight,MeasClassID FROM Measurements WHERE MeasUserID=@p0 ORDER BY MeasDateTime", users.Rows(0)("UserID"))
        Assert.Equal({70.5F, 71.0F}, readings.Rows.Cast(Of DataRow).Select(Function(r) CSng(r("Weight"))))
        Assert.Equal(blue, CLng(readings.Rows(1)("MeasClassID")))

        ' The same file again, the user's birthday empty in both: the user is matched and every
        ' reading is already there.
        Sql(source, "UPDATE Users SET Birthday=NULL")
        Sql(Master, "UPDATE Users SET Birthday=NULL")
        imp = Import(source)
        ' The second run adds no user and no reading.
        Assert.Contains(ResStrings.UsersAdded & 0, imp.ImportSummary)
        Assert.Contains(ResStrings.MeasurementsAdded & 0, imp.ImportSummary)
        Assert.Equal(1, Sql(Master, "SELECT UserID FROM Users").Rows.Count)
        Assert.Equal(2, Sql(Master, "SELECT MeasID FROM Measurements").Rows.Count)
    End Sub

    <Fact>
    Public Sub DatabaseImportReportsAUserWithoutAnIDAndTakesTheOthers()
        Dim source = NewDb("source")
        ' A user with no public ID, which is counted as an error while the rest still import.
        CreateNewUser(1, source)
        AddUser(source, "P2", "Bo", "Ek", 0, 80.0F)

        Dim imp = Import(source)
        Assert.Contains(ResStrings.UserErrors & 1, imp.ImportSummary)
        Assert.Contains(ResStrings.Missing & ID_CALLED, File.ReadAllText(imp.LastLogFilename))
        Dim readings = Sql(Master, "SELECT Users.PublicUserID,Measurements.Weight FROM Users,Measurements WHERE Measurements.MeasUserID=Users.UserID")
        ' Only P2's single reading arrives.
        Assert.Equal({"P2:80"}, readings.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)))
    End Sub

    <Fact>
    Public Sub AProfileSavedInTheMainWindowReplacesAnOlderOneOnlyWhenAsked()
        AddUser(Master, "P1", "Ann", "Lee", 0)
        ' Master's copy has height 160 and an older modified date.
        Sql(Master, "UPDATE Users SET Height=160,LastModifiedDate=@p0", #1/1/2024#)
        Dim source = NewDb("source")
        AddUser(source, "P1", "Ann", "Lee", 0)
        ' The main window opens this global's database, so the save below changes the source copy.
        gdDatabaseFilename = source
        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            main.Users.BindingSource.Current("Height") = 170
            MainWindowTests.Click(main, "Save users")
            main.Close()
        End Using
        ' Back to Master for the imports.
        gdDatabaseFilename = Master

        Import(source)
        ' A plain import keeps Master's 160 over the source's 170.
        Assert.Equal(160.0, Sql(Master, "SELECT Height FROM Users").Rows(0)(0))
        Import(source, clsImport.ImportFormat.UpdateProfile)
        ' With UpdateProfile, the source's profile replaces it.
        Assert.Equal(170.0, Sql(Master, "SELECT Height FROM Users").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TextImportCreatesUsersAndClassAndReportsRowWithoutName()
        Dim text = Path.Combine(Dir, "users.txt")
        ' Tab-separated with a header; UserClassID holds the class name. T3 has no first name and
        ' T4 lacks the class cell.
        File.WriteAllLines(text, {"PublicUserID" & vbTab & "NameFirst" & vbTab & "NameLast" & vbTab & "UserClassID",
                                  "T1" & vbTab & "Bob" & vbTab & "Day" & vbTab & "Green",
                                  "T2" & vbTab & "Cy" & vbTab & "Eve" & vbTab & "Green",
                                  "T3" & vbTab & "" & vbTab & "Nameless" & vbTab & "Green",
                                  "T4" & vbTab & "Dan" & vbTab & "Fox"})

        Dim imp = Import(text)
        ' T1, T2 and T4 are added; T3 is the error.
        Assert.Contains(ResStrings.UsersAdded & 3, imp.ImportSummary)
        Assert.Contains(ResStrings.UserErrors & 1, imp.ImportSummary)
        ' The log numbers data rows from 1 under the header, so T3 is row 3.
        Assert.Contains(ResStrings.Row & "3: " & ResStrings.Missing & ID_CALLED & ResStrings.OrName, File.ReadAllText(imp.LastLogFilename))
        Dim green = Sql(Master, "SELECT ClassID FROM Classes WHERE ClassName='Green'")
        ' One Green class, though three rows name it.
        Assert.Equal(1, green.Rows.Count)
        Dim users = Sql(Master, "SELECT PublicUserID,NameFirst,UserClassID FROM Users WHERE PublicUserID<>'T4' ORDER BY PublicUserID")
        Assert.Equal({"T1:Bob", "T2:Cy"}, users.Rows.Cast(Of DataRow).Select(Function(r) r("PublicUserID") & ":" & r("NameFirst")))
        ' T4 is added despite its shorter row.
        Assert.Equal("Fox", Sql(Master, "SELECT NameLast FROM Users WHERE PublicUserID='T4'").Rows(0)(0))
        ' T4 is left out of users, so only T1 and T2 are checked for Green.
        Assert.All(users.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(CLng(green.Rows(0)(0)), CLng(r("UserClassID"))))
    End Sub

    <Fact>
    Public Sub CheckFileFormatRefusesShortHeaderNonDatabaseAndUnreadableFiles()
        Dim csv = Path.Combine(Dir, "short.csv")
        File.WriteAllLines(csv, {"PublicUserID,NameFirst", "T1,Bob"})
        ' Two columns are too few for a text import.
        Assert.Equal(clsImport.ImportFileStatus.TextNotEnoughFields, frmMain.NewImport(csv, TLConstants.Units.Kg).CheckFileFormat(csv))

        Dim notDb = Path.Combine(Dir, "text.sdf")
        File.WriteAllText(notDb, "not a database")
        ' An .sdf name with text inside gives DatabaseNotValid.
        Assert.Equal(clsImport.ImportFileStatus.DatabaseNotValid, frmMain.NewImport(notDb, TLConstants.Units.Kg).CheckFileFormat(notDb))

        Dim noPublicID = NewDb("nopublic")
        Sql(noPublicID, "ALTER TABLE Users DROP COLUMN PublicUserID")
        ' A database whose Users table lacks PublicUserID.
        Assert.Equal(clsImport.ImportFileStatus.DatabaseNoPublicUserID, frmMain.NewImport(noPublicID, TLConstants.Units.Kg).CheckFileFormat(noPublicID))

        Dim missing As New clsImport(theFormat:=clsImport.ImportFormat.CommaDelimited)
        ' A file that does not exist gives UnrecognizedFormat.
        Assert.Equal(clsImport.ImportFileStatus.UnrecognizedFormat, missing.CheckFileFormat(Path.Combine(Dir, "missing.csv")))
    End Sub

    <Fact>
    Public Sub ExportWritesOneOrAllUsersAndHidesPasswordProtectedReadings()
        gdCurrentUserID = AddUser(Master, "P1", "Ann", "Lee", 0, 70.5F)
        Dim bob = AddUser(Master, "P2", "Bob", "Day", 0, 88.25F)
        ' Bob's password is stored encrypted under the USER_PASSWORD key.
        Sql(Master, "UPDATE Users SET Password=@p0 WHERE UserID=@p1", New clsEncrypt(USER_PASSWORD).EncryptData("secret", False), bob)

        Dim one = Path.Combine(Dir, "one.csv")
        ' False exports only the current user.
        Assert.True(frmMain.ExportTo(one, False, TLConstants.Units.Kg))
        Dim lines = File.ReadAllLines(one)
        Assert.Equal(2, lines.Length)
        ' The header line begins with a space, then the field captions.
        Assert.StartsWith(" " & gUserFieldInfo("NameFirst") & "," & gUserFieldInfo("NameLast") & ",", lines(0))
        Assert.StartsWith("Ann,Lee,", lines(1))
        Assert.Contains(",70.5,", lines(1))
        ' A date range ending on the reading's day takes it.
        Dim fields = "Users:NameFirst,Measurements:Weight"
        Dim fmt = clsExport.ExportFormat.MeasurementExport Or clsExport.ExportFormat.CommaDelimited
        ' Start and end on the reading's day still include its 07:30 reading. Append is False, so
        ' one.csv is overwritten.
        Assert.True(New clsExport(fields, #3/1/2024#, #3/1/2024#, "", TLConstants.Units.Kg, fmt).ExportData(gdCurrentUserID, one, False))
        Assert.Equal({"Ann,70.5,"}, File.ReadAllLines(one))

        Dim all = Path.Combine(Dir, "all.txt")
        Assert.True(frmMain.ExportTo(all, True, TLConstants.Units.Kg))
        lines = File.ReadAllLines(all)
        ' A header, then Ann and Bob, separated by tabs.
        Assert.Equal(3, lines.Length)
        Assert.Contains(lines, Function(l) l.StartsWith("Ann" & vbTab & "Lee" & vbTab) AndAlso l.Contains(vbTab & "70.5" & vbTab))
        ' Bob's password is not his default: only his names show, then one "<password>" cell.
        Dim bobLine = lines.Single(Function(l) l.StartsWith("Bob" & vbTab & "Day" & vbTab))
        ' Trailing tabs are trimmed before comparing.
        Assert.Equal("Bob" & vbTab & "Day" & vbTab & "<password>", bobLine.TrimEnd(ControlChars.Tab))
    End Sub

    <Fact>
    Public Sub ExportOfUserWithoutReadingsReturnsFalseAndDeletesTheFile()
        gdCurrentUserID = AddUser(Master, "P1", "Ann", "Lee", 0)
        Dim file = Path.Combine(Dir, "empty.csv")
        ' With no readings, the export fails and leaves no file.
        Assert.False(frmMain.ExportTo(file, False, TLConstants.Units.Kg))
        Assert.False(IO.File.Exists(file))
        ' Appending nothing to an earlier export keeps that export.
        IO.File.WriteAllText(file, "earlier" & vbCrLf)
        ' Append is True but there is nothing to add, so the call returns False.
        Assert.False(New clsExport("Users:NameFirst,Measurements:Weight", theFormat:=clsExport.ExportFormat.MeasurementExport).ExportData(gdCurrentUserID, file, True))
        ' The earlier line survives.
        Assert.Equal("earlier", IO.File.ReadLines(file).First())
    End Sub

End Class
