''' <summary>
''' Drives the main window against a fresh database file to check that its user and measurement
''' grids load, and that edits reach the database when the user saves, switches rows or adds a
''' record. Each test first calls NewDatabase, which creates the file and points the global
''' gdDatabaseFilename at it. Every frmMain built afterwards and every Stored query therefore use
''' that same file. Click presses the form's buttons by caption. Stored reads one value straight
''' from the database, so a test can check what was written without going through the grids.
''' </summary>
Public Class MainWindowTests

    Private Shared Function NewDatabase() As String
        ' A GUID in the name gives each test its own file, so no test sees another's rows.
        Dim file As String = Path.Combine(Path.GetTempPath(), "hel-main-" & Guid.NewGuid.ToString("N") & ".sdf")
        Assert.True(CreateDatabase(file))
        gdDatabaseFilename = file
        Return file
    End Function

    ''' <summary>
    ''' Looks only in FlowLayoutPanels placed directly on the form and needs an exact caption match;
    ''' First throws if no such button exists, so a renamed caption fails the test here.
    ''' </summary>
    Friend Shared Sub Click(main As frmMain, text As String)
        main.Controls.OfType(Of FlowLayoutPanel).SelectMany(Function(p) p.Controls.OfType(Of Button)).First(Function(b) b.Text = text).PerformClick()
    End Sub

    Private Shared Function Stored(sql As String, id As Long) As Object
        Using conn = NewConnection(gdDatabaseFilename)
            conn.Open()
            Dim cmd = NewCommand(sql, conn)
            cmd.Parameters.AddWithValue("@id", id)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub LoadShowsUsersAndTheCurrentUsersMeasurementsAndSavesEdits()
        Dim file As String = NewDatabase()
        Dim userID As Long = CreateNewUser(1, file)
        CreateNewMeasurement(userID, TLConstants.MeasurementSource.Manual, False, file)
        CreateNewMeasurement(userID, TLConstants.MeasurementSource.Manual, False, file)

        Using main As New frmMain
            main.Show()
            ' Lets the form's load handling run, so the grids are filled before they are
            ' inspected.
            Application.DoEvents()
            Assert.Equal(1, main.gridUsers.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Assert.Equal(userID, gdCurrentUserID)
            Assert.Equal(2, main.Measurements.BindingSource.Count)
            main.Measurements.BindingSource.Current("Weight") = 70.5
            ' Update must return True and write the edit; the second form below reloads from the
            ' file to prove it.
            Assert.True(main.Measurements.Update())
            main.Close()
        End Using

        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            ' 70.5 is exact in Single, so the equality check after CSng is reliable.
            Assert.Contains(main.Measurements.Dataset.Tables("Measurements").Rows.Cast(Of DataRow), Function(r) Not IsDBNull(r("Weight")) AndAlso CSng(r("Weight")) = 70.5F)
            main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub PendingEditsAreSavedBeforeAGridReloads()
        Dim file As String = NewDatabase()
        ' Two users with one measurement each, so switching users must swap the measurement grid
        ' to a different row.
        For Each user In {CreateNewUser(1, file), CreateNewUser(1, file)}
            CreateNewMeasurement(user, TLConstants.MeasurementSource.Manual, False, file)
        Next
        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            Dim typed As Long = main.Measurements.BindingSource.Current("MeasID")
            main.Measurements.BindingSource.Current("Weight") = 70.5
            ' The weight was only typed into the binding source; finding it in the database after
            ' this click shows the command saves pending edits before reloading.
            Click(main, "New measurement")
            Assert.Equal(70.5, Stored("SELECT Weight FROM Measurements WHERE MeasID=@id", typed))

            typed = main.Measurements.BindingSource.Current("MeasID")
            main.Measurements.BindingSource.Current("Weight") = 71.5
            ' With two users, 1 - Position flips between rows 0 and 1, whichever is current.
            main.Users.BindingSource.Position = 1 - main.Users.BindingSource.Position
            Application.DoEvents()
            Assert.NotEqual(typed, main.Measurements.BindingSource.Current("MeasID"))
            Assert.Equal(71.5, Stored("SELECT Weight FROM Measurements WHERE MeasID=@id", typed))

            main.Users.BindingSource.Current("NameFirst") = "Ann"
            Click(main, "New user")
            ' After New user the current user is the new record, so exactly one other row named
            ' Ann means the rename was saved before the grid reloaded.
            Assert.Equal(1, CInt(Stored("SELECT COUNT(*) FROM Users WHERE NameFirst='Ann' AND UserID<>@id", gdCurrentUserID)))
            main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub AnotherCopysSaveShowsAndARefusedSaveReloads()
        Dim file As String = NewDatabase()
        CreateNewMeasurement(CreateNewUser(1, file), TLConstants.MeasurementSource.Manual, False, file)
        ' Two windows open the same file, so each can see the other's saves.
        Using mine As New frmMain, other As New frmMain
            mine.Show()
            other.Show()
            Application.DoEvents()
            ' Re-reads the current row on each call, so it follows whatever the grid reloads.
            Dim weight = Function() mine.Measurements.BindingSource.Current("Weight")
            other.Measurements.BindingSource.Current("Weight") = 80
            Click(other, "Save measurements")
            Dim clock = Stopwatch.StartNew()
            ' The new measurement's weight starts empty; this polls for up to 8 seconds, pumping
            ' messages, until the other window's save appears in this one.
            Do Until Not IsDBNull(weight()) OrElse clock.ElapsedMilliseconds > 8000
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            Loop
            Assert.Equal(80.0, weight())

            ' A stale save: the concurrency message, then the other copy's value.
            other.Measurements.BindingSource.Current("Weight") = 81
            Click(other, "Save measurements")
            mine.Measurements.BindingSource.Current("Weight") = 90
            Click(mine, "Save measurements")
            ' This window's refused 90 must give way to the 81 already stored.
            Assert.Equal(81.0, weight())
            mine.Measurements.BindingSource.Current("Weight") = 91
            Click(mine, "Save measurements")
            ' After reloading, this window holds the current row, so its next save goes through.
            Assert.Equal(91.0, Stored("SELECT Weight FROM Measurements WHERE MeasID=@id", mine.Measurements.BindingSource.Current("MeasID")))
            other.Close()
            mine.Close()
        End Using
    End Sub

End Class
