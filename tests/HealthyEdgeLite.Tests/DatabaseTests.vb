Imports Src = HealthyEdgeLite.TLConstants.MeasurementSource

''' <summary>
''' clsMeasurements, clsClasses and clsUsers over a fresh database made from the schema by
''' CreateDatabase in a temporary folder. Changes "by someone else" go through a second connection.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' A new folder for each test instance, holding the database and any extra files. Dispose
    ''' deletes it.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dbtest" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Measurement, user and class objects made by the helpers, disposed together with the test.
    ''' </summary>
    Private ReadOnly Owned As New List(Of IDisposable)

    Public Sub New()
        ' gdDatabaseFilename is global state read by the classes under test, so each test points
        ' it at its own new file.
        gdDatabaseFilename = Path.Combine(Dir, "db.sdf")
        Assert.True(TLDatabase.CreateDatabase(gdDatabaseFilename))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each o In Owned
            o.Dispose()
        Next
        ' Some tests set gdCurrentUserID, so it is reset to 0 for the next test.
        gdCurrentUserID = 0
        ' Errors while deleting, such as a file still held open, are ignored so they cannot fail
        ' the test.
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>Runs sql on its own connection with @p0, @p1 ... set to args.</summary>
    Private Shared Function Exec(sql As String, ParamArray args() As Object) As Integer
        Using conn = NewConnection(gdDatabaseFilename)
            conn.Open()
            Dim cmd = NewCommand(sql, conn)
            For i = 0 To args.Length - 1
                ' Nothing is sent as DBNull, so a column can be set to empty.
                cmd.Parameters.AddWithValue("@p" & i, If(args(i), DBNull.Value))
            Next
            ' Returns the number of rows changed.
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>A new reading for user dated d with weight and body fat (Nothing leaves it empty).</summary>
    Private Shared Function AddMeas(user As Long, d As Date, weight As Object, bfp As Object, Optional source As Src = Src.Manual) As Long
        ' CreateNewMeasurement stamps the row with the current time. The date and values are then
        ' overwritten on a separate connection.
        Dim id = CreateNewMeasurement(user, source)
        Exec("UPDATE Measurements SET MeasDateTime=@p0, Weight=@p1, BodyFatPercent=@p2 WHERE MeasID=@p3", d, weight, bfp, id)
        Return id
    End Function

    Private Function Meas(user As Long) As clsMeasurements
        Dim m As New clsMeasurements
        Owned.Add(m)
        Assert.True(m.InitMeasurementsDataset())
        ' Loads every source for the given user. Tests that pass -1 set gdCurrentUserID first and
        ' expect that user's readings.
        m.RefreshMeasurementsDataset(Src.All, "", "", False, user)
        Return m
    End Function

    Private Function Users() As clsUsers
        Dim u As New clsUsers
        Owned.Add(u)
        Assert.True(u.InitUsersDataset())
        Return u
    End Function

    Private Function Classes() As clsClasses
        Dim c As New clsClasses
        Owned.Add(c)
        Assert.True(c.InitClassesDataset())
        Return c
    End Function

    Private Shared Function Cur(bs As BindingSource, field As String) As Object
        Return bs.Current(field)
    End Function

    Private Shared Sub SetStartDate(d As Date)
        ' The start date is stored as text in the database's date format.
        Exec("UPDATE DatabaseInfo SET InfoValue=@p0 WHERE InfoName='SchoolYearStartDate'", FormatDateTimeForDatabase(d))
    End Sub

    <Fact>
    Public Sub CreateDatabase_MakesAnImportableFile_OnlyOnce()
        Assert.True(DatabaseFileGood(gdDatabaseFilename))
        Assert.True(DatabaseGoodForImport(gdDatabaseFilename))
        ' A newly created file starts with a start date before 2000.
        Assert.True(CDate(GetDatabaseInfo(gdDatabaseFilename, DatabaseInfo.SchoolYearStartDate)) < #1/1/2000#)
        ' An existing file is not overwritten.
        Assert.False(TLDatabase.CreateDatabase(gdDatabaseFilename))
        Dim other = Path.Combine(Dir, "text.sdf")
        File.WriteAllText(other, "not a database")
        Assert.False(DatabaseFileGood(other))
        Assert.False(DatabaseFileGood(Path.Combine(Dir, "missing.sdf")))
        ' Without this column the file still opens, but it is no longer good for import.
        Exec("ALTER TABLE Users DROP COLUMN PublicUserID")
        Assert.False(DatabaseGoodForImport(gdDatabaseFilename))
    End Sub

    <Fact>
    Public Sub Refresh_ChangesCountFromFirstReadingSinceStartDate()
        ' The second user also has readings, to show they never count as this user's first.
        Dim user = CreateNewUser(1), other = CreateNewUser(1)
        SetStartDate(#9/1/2023#)
        AddMeas(user, #6/1/2023#, 90, 30)           ' before the start date: not "first"
        AddMeas(user, #9/5/2023 8:30:15 AM#, 80, Nothing) ' first weight
        ' Weight changes are measured from the first non-zero weight, 80 on 9/5. Fat changes are
        ' measured from the first non-empty fat, 25 on 9/10.
        AddMeas(user, #9/10/2023#, 0, 25)          ' first body fat (a 0 weight does not count)
        AddMeas(user, #9/12/2023#, 77, 24)
        AddMeas(other, #9/2/2023#, 50, 10)
        Dim gone = AddMeas(user, #9/3/2023#, 60, 20)
        ' Status 0 hides the row. Its 60 and 20, dated 9/3, are neither counted nor taken as first
        ' values.
        Exec("UPDATE Measurements SET Status=0 WHERE MeasID=@p0", gone)

        Dim m = Meas(user)
        Assert.Equal(4L, m.Count)
        Assert.Equal(#9/12/2023#, m.LastMeasDateTime)
        Assert.Equal(#9/12/2023#, Cur(m.BindingSource, "MeasDateTime")) ' the latest is selected
        ' On the latest row, 9/12, the weight change is 77 - 80 = -3 and the fat change is 24 - 25
        ' = -1.
        Assert.Equal(-3.0, CDbl(Cur(m.BindingSource, "WeightChange")), 3)
        Assert.Equal(-1.0, CDbl(Cur(m.BindingSource, "BodyFatPercentChange")), 3)
        m.BindingSource.Position = 0
        ' Position 0 is the 6/1 row, dated before the start date, so its change is 90 - 80 = 10.
        Assert.Equal(10.0, CDbl(Cur(m.BindingSource, "WeightChange")), 3)

        ' With no reading since the start date the changes are 0.
        SetStartDate(#1/1/2024#)
        m.RefreshMeasurementsDataset(Src.All, "Weight,BodyFatPercent", "", False, user)
        Assert.Equal(0.0, CDbl(Cur(m.BindingSource, "WeightChange")))
        Assert.Equal(0.0, CDbl(Cur(m.BindingSource, "BodyFatPercentChange")))

        ' Source and whereExtra filter; no rows returns False.
        Assert.False(m.RefreshMeasurementsDataset(Src.ANTScale, "", "", False, user))
        ' Only the 6/1 row (90) and the 9/5 row (80) pass Weight>=80.
        Assert.True(m.RefreshMeasurementsDataset(Src.All, "", "Weight>=80", False, user))
        Assert.Equal(2L, m.Count)

        ' A fractional first weight under a culture whose decimal separator is a comma.
        AddMeas(user, #2/1/2024#, 80.5, Nothing)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.True(m.RefreshMeasurementsDataset(Src.All, "", "", False, user))
            Assert.Equal(0.0, CDbl(Cur(m.BindingSource, "WeightChange")), 3)
        Finally
            ' Restores the culture for later tests on this thread.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub Refresh_TryToMatch_KeepsTheSelectedReading()
        gdCurrentUserID = CreateNewUser(1)
        Dim a = AddMeas(gdCurrentUserID, #3/1/2024 7:00:00 AM#, 70, Nothing)
        Dim b = AddMeas(gdCurrentUserID, #3/2/2024 7:00:00 AM#, 71, Nothing)
        Dim c = AddMeas(gdCurrentUserID, #3/2/2024 9:00:00 PM#, 72, Nothing)
        Dim m = Meas(-1)
        ' Find returns the index of b, which becomes the selected row.
        m.BindingSource.Position = m.BindingSource.Find("MeasID", b)
        AddMeas(gdCurrentUserID, #3/5/2024#, 73, Nothing)

        ' With tryToMatch True, b stays selected although a later reading now sorts last.
        m.RefreshMeasurementsDataset(Src.All, "", "", True)
        Assert.Equal(4L, m.Count)
        Assert.Equal(b, CLng(Cur(m.BindingSource, "MeasID")))

        ' The selected reading is gone: the first reading left on its day is selected.
        Exec("UPDATE Measurements SET Status=0 WHERE MeasID=@p0", b)
        ' c shares b's day, 3/2, so it takes b's place. a is on 3/1 and is not chosen.
        m.RefreshMeasurementsDataset(Src.All, "", "", True)
        Assert.Equal(c, CLng(Cur(m.BindingSource, "MeasID")))

        ' Without tryToMatch the latest reading is selected.
        m.BindingSource.Position = m.BindingSource.Find("MeasID", a)
        m.RefreshMeasurementsDataset(Src.All, "", "", False)
        Assert.Equal(#3/5/2024#, Cur(m.BindingSource, "MeasDateTime"))
    End Sub

    <Fact>
    Public Sub Update_Saves_AndAStaleCopyGetsTheConcurrencyMessage()
        Dim user = CreateNewUser(1)
        Dim id = AddMeas(user, #3/1/2024#, 70, 20)
        ' Two copies loaded from the same rows, as two users would each hold them.
        Dim mine = Meas(user), theirs = Meas(user)
        Assert.False(theirs.NeedsRefresh())

        mine.BindingSource.Current("Weight") = 68.5
        mine.BindingSource.Current("Notes") = "after run"
        Assert.True(mine.Update())
        Dim fresh = Meas(user)
        Assert.Equal(68.5, CDbl(Cur(fresh.BindingSource, "Weight")))
        Assert.Equal("after run", Cur(fresh.BindingSource, "Notes"))

        ' theirs still holds the old row: its change is refused and not saved.
        Assert.True(theirs.NeedsRefresh())
        theirs.BindingSource.Current("Weight") = 99
        ' theirs was loaded before mine's write, so Update returns False and saves nothing. The
        ' next check still reads 68.5.
        Assert.False(theirs.Update())
        fresh.RefreshMeasurementsDataset(Src.All, "", "", False, user)
        Assert.Equal(68.5, CDbl(Cur(fresh.BindingSource, "Weight")))

        ' After a reload it is current again, until someone writes the row (even with the same
        ' values) or adds a reading.
        theirs.RefreshMeasurementsDataset(Src.All, "", "", False, user)
        Assert.False(theirs.NeedsRefresh())
        ' Writing the same weight back still counts as a change, so NeedsRefresh turns True
        ' although no value differs.
        Exec("UPDATE Measurements SET Weight=Weight WHERE MeasID=@p0", id)
        Assert.True(theirs.NeedsRefresh())
        theirs.RefreshMeasurementsDataset(Src.All, "", "", False, user)
        AddMeas(user, #3/2/2024#, 69, Nothing)
        Assert.True(theirs.NeedsRefresh())
        ' Counts the user's stored readings in the database, including the one theirs has not
        ' reloaded.
        Assert.Equal(2L, theirs.GetCurrentMeasurementsCount(user))
    End Sub

    <Fact>
    Public Sub FindMeasurement_EarliestOnOrAfterTheDate_ForTheCurrentUser()
        gdCurrentUserID = CreateNewUser(1)
        Dim other = CreateNewUser(1)
        AddMeas(other, #4/2/2024#, 50, Nothing)
        Dim scale = AddMeas(gdCurrentUserID, #4/3/2024 6:00:00 AM#, 70, Nothing, Src.ANTScale)
        Dim manual = AddMeas(gdCurrentUserID, #4/4/2024#, 71, Nothing)
        Dim m = Meas(-1)
        ' The other user's earlier 4/2 reading is never returned, so 4/1 finds the scale reading.
        Assert.Equal(scale, m.FindMeasurement(#4/1/2024#, Src.All))
        ' A reading at exactly the given time counts as on or after it.
        Assert.Equal(scale, m.FindMeasurement(#4/3/2024 6:00:00 AM#, Src.All))
        Assert.Equal(manual, m.FindMeasurement(#4/3/2024 6:00:01 AM#, Src.All))
        Assert.Equal(manual, m.FindMeasurement(#4/1/2024#, Src.Manual))
        ' No reading falls on or after 4/5, so the result is -1.
        Assert.Equal(-1L, m.FindMeasurement(#4/5/2024#, Src.All))
        ' The connection is closed again, so the count check can open it.
        Assert.Equal(2L, m.GetCurrentMeasurementsCount(gdCurrentUserID))
        m.RefreshMeasurementsDataset(Src.ANTScale, "", "", False)
        ' After loading only scale readings the count is 1, so the count follows the source last
        ' loaded.
        Assert.Equal(1L, m.GetCurrentMeasurementsCount(gdCurrentUserID))
    End Sub

    <Fact>
    Public Sub AllBlank_TrueOnlyWhenEveryListedFieldIsEmpty()
        gdCurrentUserID = CreateNewUser(1)
        CreateNewMeasurement(gdCurrentUserID, Src.Manual)
        Dim m = Meas(-1)
        ' A new measurement has all three blood pressure fields empty.
        Assert.True(m.AllBlank("BPSystolic,BPDiastolic,BPPulse"))
        m.BindingSource.Current("BPPulse") = 60
        Assert.False(m.AllBlank("BPSystolic,BPDiastolic,BPPulse"))
        ' MeasDateTime is filled in when the measurement is created.
        Assert.False(m.AllBlank("MeasDateTime"))
    End Sub

    <Fact>
    Public Sub CreateNewMeasurement_DatesNowAndTakesTheUsersClass()
        Dim user = CreateNewUser(1)
        Exec("UPDATE Users SET UserClassID=42 WHERE UserID=@p0", user)
        ' One second of slack allows for a stored time slightly earlier than this call.
        Dim before = Now.AddSeconds(-1)
        Dim id = CreateNewMeasurement(user, Src.FITWatch, False)
        Dim m = Meas(user)
        Assert.Equal(id, CLng(Cur(m.BindingSource, "MeasID")))
        Assert.Equal(42, CInt(Cur(m.BindingSource, "MeasClassID")))
        Assert.Equal(CInt(Src.FITWatch), CInt(Cur(m.BindingSource, "Source")))
        Assert.InRange(CDate(Cur(m.BindingSource, "MeasDateTime")), before, Now)
        ' user + 1 has no Users row here, so no measurement is created and -1 comes back.
        Assert.Equal(-1L, CreateNewMeasurement(user + 1, Src.Manual, False))
    End Sub

    <Fact>
    Public Sub Classes_RefreshFindAndUpdate()
        Dim ids = Enumerable.Range(0, 3).Select(Function(i) CreateNewClass()).ToList()
        ' New classes get IDs of 10 or more, and ID 5 is inserted directly below that range.
        Assert.All(ids, Sub(id) Assert.True(id >= 10))
        Exec("INSERT INTO Classes (ClassID, ClassName, ClassStatus) VALUES (5, 'Reserved', 1)")
        Dim c = Classes()
        ' All four rows load, including the one below 10.
        Assert.Equal(4, c.BindingSource.Count)
        For i = 0 To 2
            c.Find(ids(i))
            c.BindingSource.Current("ClassName") = {"Blue", "Amber", "Old"}(i)
            c.BindingSource.Current("ClassStatus") = If(i = 2, TLUserStatus.Inactive, TLUserStatus.Active)
        Next
        Assert.True(c.Update())

        Assert.True(c.RefreshClassesDataset())
        ' Sorted by name. The inactive Old is left out by default.
        Assert.Equal({"Amber", "Blue", "Reserved"}, c.Dataset.Tables("Classes").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ClassName"))))
        Assert.False(c.Find(ids(2)))
        Assert.False(c.Find(5))     ' loaded, but IDs below 10 are never found
        Assert.True(c.Find(ids(0)))
        Assert.Equal("Blue", Cur(c.BindingSource, "ClassName"))
        ' True as the second argument loads inactive classes too, giving all 4.
        Assert.True(c.RefreshClassesDataset(-1, True))
        Assert.Equal(4L, c.Count)
        ' The extra condition is added to the query and narrows the result to the one class.
        Assert.True(c.RefreshClassesDataset(ids(2), False, "AND ClassID=" & ids(2)))
        Assert.Equal(1L, c.Count)
        ' The requested ID is loaded even though that class is inactive, so Find succeeds.
        Assert.True(c.RefreshClassesDataset(ids(2)))
        Assert.True(c.Find(ids(2)))

        ' A copy loaded before someone else's change is refused.
        Dim stale = Classes()
        stale.Find(ids(0))
        ' The class changes on another connection after stale loaded it, so stale's Update is
        ' refused and Teal stays.
        Exec("UPDATE Classes SET ClassName='Teal' WHERE ClassID=@p0", ids(0))
        stale.BindingSource.Current("ClassName") = "Green"
        Assert.False(stale.Update())
        Dim fresh = Classes()
        fresh.Find(ids(0))
        Assert.Equal("Teal", Cur(fresh.BindingSource, "ClassName"))
    End Sub

    <Fact>
    Public Sub Users_RefreshMatchNamesAndUpdate()
        Dim ids = Enumerable.Range(0, 3).Select(Function(i) CreateNewUser(If(i = 2, TLUserStatus.Inactive, TLUserStatus.Active))).ToList()
        ' A new user's password is the one BuildDefaultUserPassword gives for that user's ID.
        Assert.True(PasswordGood(ids(0), BuildDefaultUserPassword(ids(0))))
        Dim u = Users()
        ' True as the last argument loads inactive users too, so all three can be edited.
        Assert.True(u.RefreshUsersDataset(0, "", "", False, True))
        For Each spec In {"0,Jane,Q,Doe,P1", "1,Ann,,Zorn,P2", "2,Bob,,Adams,P3"}
            Dim f = spec.Split(","c)
            u.BindingSource.Position = u.BindingSource.Find("UserID", ids(CInt(f(0))))
            u.BindingSource.Current("NameFirst") = f(1)
            u.BindingSource.Current("NameMiddle") = f(2)
            u.BindingSource.Current("NameLast") = f(3)
            u.BindingSource.Current("PublicUserID") = f(4)
        Next
        Assert.True(u.Update())

        Assert.True(u.RefreshUsersDataset(0, "", "", False, False))
        ' Only the two active users are loaded: Doe and Zorn.
        Assert.Equal(2L, u.Count)
        Assert.Equal("Doe, Jane Q", u.LastnameFirstname())
        Assert.Equal("Jane Q Doe", Cur(u.BindingSource, "WholeName"))
        Assert.True(u.RefreshUsersDataset(0, "", "", False, True))
        ' Ordered by last name, with the inactive Adams included.
        Assert.Equal({"Adams", "Doe", "Zorn"}, u.Dataset.Tables("Users").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NameLast"))))
        ' One user by ID, even an inactive one; whereExtra narrows further.
        Assert.True(u.RefreshUsersDataset(ids(2), "", "", False, False))
        ' Bob has no middle name, and WholeName is just first and last.
        Assert.Equal("Bob Adams", Cur(u.BindingSource, "WholeName"))
        ' P3 is the inactive Bob, who is excluded here, so no row matches and the result is False.
        Assert.False(u.RefreshUsersDataset(0, "", "AND PublicUserID='P3'", False, False))
        Assert.True(u.RefreshUsersDataset(0, "", "AND PublicUserID='P2'", False, False))
        Assert.Equal(ids(1), CLng(Cur(u.BindingSource, "UserID")))

        ' tryToMatch keeps Zorn selected; without it the first by name is.
        u.RefreshUsersDataset(0, "NameFirst,NameLast", "", True, True)
        Assert.Equal("Zorn", Cur(u.BindingSource, "NameLast"))
        u.RefreshUsersDataset(0, "", "", False, True)
        Assert.Equal("Adams", Cur(u.BindingSource, "NameLast"))

        ' A copy loaded before someone else wrote the user (here without changing a value) is refused.
        Dim stale = Users()
        ' Rewriting the unchanged name after stale loaded is still enough to make stale's Update
        ' fail.
        Exec("UPDATE Users SET NameLast=NameLast WHERE UserID=@p0", ids(0))
        stale.BindingSource.Position = stale.BindingSource.Find("UserID", ids(0))
        stale.BindingSource.Current("Height") = 170
        Assert.False(stale.Update())
        u.RefreshUsersDataset(ids(0), "", "", False, False)
        ' Height stays empty because stale's change was refused.
        Assert.True(IsDBNull(Cur(u.BindingSource, "Height")))
    End Sub

End Class
