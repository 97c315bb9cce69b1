Imports System.Drawing.Drawing2D
Imports ZedGraph

''' <summary>
''' clsAnalysis on a real ZedGraphControl, over a database holding one user (weight goal 65 kg, no
''' body fat goal) with two readings: 70 kg / 22 % and 80 kg / 26 %.
''' </summary>
Public Class AnalysisTests
    Implements IDisposable

    ''' <summary>
    ''' The order matters: the first test expects the control's panes to be tagged with these names
    ''' in exactly this order.
    ''' </summary>
    Private ReadOnly Fields() As String = {"Weight", "BodyFatPercent", "BodyWaterPercent"}
    ''' <summary>
    ''' A fresh folder for each test instance, so every test gets its own database file; Dispose
    ''' deletes the folder.
    ''' </summary>
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "antest" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Ctl As New ZedGraphControl With {.Size = New Size(600, 700)}
    Private ReadOnly Meas As New clsMeasurements
    Private ReadOnly Users As New clsUsers
    ''' <summary>
    ''' Chart sets this field, and Dispose disposes it if a test built one.
    ''' </summary>
    Private Analysis As clsAnalysis

    Public Sub New()
        Directory.CreateDirectory(Dir)
        ' The database path is global state, so it is set before the database, the user or any
        ' dataset is created.
        gdDatabaseFilename = Path.Combine(Dir, "an.sdf")
        TLDatabase.CreateDatabase(gdDatabaseFilename)
        gdCurrentUserID = CreateNewUser(TLUserStatus.Active)
        Using conn = NewConnection(gdDatabaseFilename)
            conn.Open()
            Dim cmd = NewCommand("UPDATE Users SET WeightGoal=65 WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@id", gdCurrentUserID)
            cmd.ExecuteNonQuery()
        End Using
        Users.InitUsersDataset()
        Users.RefreshUsersDataset(gdCurrentUserID)
        ' The user's current row is put in gdUserTableReader before SetMeasurementGoals runs;
        ' Dispose clears the reader and then calls SetMeasurementGoals again.
        gdUserTableReader = Users.BindingSource.Current
        SetMeasurementGoals()
        CreateNewMeasurement(gdCurrentUserID, TLConstants.MeasurementSource.Manual)
        CreateNewMeasurement(gdCurrentUserID, TLConstants.MeasurementSource.Manual)
        Meas.InitMeasurementsDataset()
        Meas.RefreshMeasurementsDataset(TLConstants.MeasurementSource.All)
        ' The two new rows get dates and values: i=0 gives 1/10/2024 8:00, 70 kg and 22 %; i=1
        ' gives 1/11/2024 8:00, 80 kg and 26 %. BodyWaterPercent stays unset in both rows.
        For i As Integer = 0 To 1
            Meas.BindingSource.Position = i
            Meas.BindingSource.Current("MeasDateTime") = #1/10/2024 8:00:00 AM#.AddDays(i)
            Meas.BindingSource.Current("Weight") = 70 + 10 * i
            Meas.BindingSource.Current("BodyFatPercent") = 22 + 4 * i
        Next
        ' EndEdit commits the pending edit of the current row; Update then writes both rows to the
        ' file, and the refresh reads them back as stored.
        Meas.BindingSource.EndEdit()
        Meas.Update()
        Meas.RefreshMeasurementsDataset(TLConstants.MeasurementSource.All)
        Meas.BindingSource.Position = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The printing test sets the TCE scheme, so the global program identity is reset here for
        ' later tests.
        gProgramIdentity = ProgramIdentityFlags.None
        If Analysis IsNot Nothing Then Analysis.Dispose()
        Meas.Dispose()
        Users.Dispose()
        gdUserTableReader = Nothing
        SetMeasurementGoals()
        Ctl.Dispose()
        ' A failure to delete the folder is swallowed so that cleanup cannot fail the test.
        Try : Directory.Delete(Dir, True) : Catch : End Try
    End Sub

    ''' <summary>The chart as the main window builds it after loading the user's readings.</summary>
    Private Sub Chart(ByVal units As TLConstants.Units, Optional ByVal flags As TLConstants.AnalysisInfoFlags = TLConstants.AnalysisInfoFlags.ShowValueUnits)
        ' The order is dataset, then ranges, then the selected reading. The tests call
        ' RefreshMeasurement again on its own to move the value.
        Analysis = New clsAnalysis(Ctl, Fields, True)
        Using other As New clsMeasurements
            other.InitMeasurementsDataset()
            Analysis.RefreshDataset(Fields, other, TLConstants.MeasurementSource.All)
        End Using
        Analysis.RefreshRanges(Fields, units, "Ann Lee", flags)
        Analysis.RefreshMeasurement(Fields, Meas.BindingSource, units, flags)
    End Sub

    Private Function Pane(ByVal fld As String) As GraphPane
        ' Single throws if no pane carries the tag, or if more than one does.
        Return Ctl.MasterPane.PaneList.Single(Function(p) Equals(p.Tag, fld))
    End Function

    Private Function Objs(ByVal fld As String, ByVal tag As String) As List(Of GraphObj)
        ' A tag of Nothing picks the untagged objects, which are the range band boxes.
        Return Pane(fld).GraphObjList.Where(Function(o) Equals(o.Tag, tag)).ToList()
    End Function

    Private Function MasterText(ByVal tag As String) As TextObj
        Return Ctl.MasterPane.GraphObjList.OfType(Of TextObj)().Single(Function(t) Equals(t.Tag, tag))
    End Function

    <Fact>
    Public Sub ChartShowsRangesGoalAndSelectedReading()
        Chart(TLConstants.Units.Kg)

        Assert.Equal(Fields, Ctl.MasterPane.PaneList.Select(Function(p) CStr(p.Tag)))
        Assert.Equal("Weight (kg)", Pane("Weight").Title.Text)
        Assert.Equal("Ann Lee", MasterText("UserInfo").Text)
        ' The expected text is built with the current culture's short date and time formats, so
        ' the check does not depend on the culture.
        Assert.Equal(Format(#1/10/2024 8:00:00 AM#, "Short Date") & " " & Format(#1/10/2024 8:00:00 AM#, "Short Time"), MasterText("DateTime").Text)
        ' Body fat bands 0-8-20-25-50, one box each, in the X scale.
        Dim boxes = Objs("BodyFatPercent", Nothing).OfType(Of BoxObj)().ToList()
        ' Adding each X to its width gives the band ends: 0+8=8, 8+12=20, 20+5=25 and 25+25=50.
        Assert.Equal({0.0, 8, 20, 25}, boxes.Select(Function(b) Math.Round(b.Location.X, 3)))
        Assert.Equal({8.0, 12, 5, 25}, boxes.Select(Function(b) Math.Round(b.Location.Width, 3)))
        ' The weight goal: two line pieces and the word "goal" at 65; no goal objects without a goal.
        Dim goal = Objs("Weight", "Goal")
        ' Three objects: two LineObj pieces and one TextObj, all placed at X = 65.
        Assert.Equal(3, goal.Count)
        Assert.All(goal, Sub(o) Assert.Equal(65.0, o.Location.X, 3))
        Assert.Equal("goal", goal.OfType(Of TextObj)().Single().Text)
        Assert.Empty(Objs("BodyFatPercent", "Goal"))
        ' The selected (first) reading: a box and a text at its value.
        Assert.Equal("70.0 kg", Objs("Weight", "Value").OfType(Of TextObj)().Single().Text)
        Assert.Equal("22.0 %", Objs("BodyFatPercent", "Value").OfType(Of TextObj)().Single().Text)
        Assert.Single(Objs("Weight", "Value").OfType(Of BoxObj)())
        ' No value for an empty field.
        Assert.Empty(Objs("BodyWaterPercent", "Value"))

        ' Selecting the other reading moves the value; the old one goes.
        Meas.BindingSource.Position = 1
        ' With the flags set to None, the value text carries no unit, hence "80.0" and not "80.0
        ' kg".
        Analysis.RefreshMeasurement(Fields, Meas.BindingSource, TLConstants.Units.Kg, TLConstants.AnalysisInfoFlags.None)
        Dim value = Objs("Weight", "Value").OfType(Of TextObj)().Single()
        Assert.Equal("80.0", value.Text)
        Assert.Equal(80.0, value.Location.X, 3)
        ' Two objects: one box and one text for the new reading. Nothing is left over from the
        ' first reading.
        Assert.Equal(2, Objs("Weight", "Value").Count)
    End Sub

    <Fact>
    Public Sub PoundsUserSeesKilogramFieldsInPounds()
        Chart(TLConstants.Units.Lbs)

        Dim value = Objs("Weight", "Value").OfType(Of TextObj)().Single()
        ' The stored weight of 70 kg is converted for display: 70 × 2.20462 = 154.32, shown
        ' rounded to one decimal as "154.3 lb".
        Assert.Equal(70 * 2.20462, value.Location.X, 2)
        Assert.Equal("154.3 lb", value.Text)
        ' The axis must reach past the converted value, not the stored 70.
        Assert.True(Pane("Weight").XAxis.Scale.Max > 154.33)
        ' The goal is converted the same way: 65 × 2.20462 = 143.30.
        Assert.All(Objs("Weight", "Goal"), Sub(o) Assert.Equal(65 * 2.20462, o.Location.X, 2))
        Assert.Equal("Weight (lb)", Pane("Weight").Title.Text)
        ' Percent fields stay as they are.
        Assert.Equal(22.0, Objs("BodyFatPercent", "Value").OfType(Of TextObj)().Single().Location.X, 3)
        ' The second band box still starts at 8 % in pounds mode, because percent fields are not
        ' converted.
        Assert.Equal(8.0, Objs("BodyFatPercent", Nothing).OfType(Of BoxObj)().ElementAt(1).Location.X, 3)
    End Sub

    <Fact>
    Public Sub BlackAndWhiteSimpleGoalAndHiddenTitles()
        Chart(TLConstants.Units.Kg, TLConstants.AnalysisInfoFlags.BlackAndWhite Or TLConstants.AnalysisInfoFlags.SimpleGoal Or TLConstants.AnalysisInfoFlags.HideTitle)

        ' In black and white the bands use hatch brushes rather than colour fills to tell them
        ' apart.
        Assert.All(Objs("BodyFatPercent", Nothing).OfType(Of BoxObj)(), Sub(b) Assert.IsType(Of HatchBrush)(b.Fill.Brush))
        ' SimpleGoal leaves a single dashed red line in place of the two line pieces and the word
        ' "goal".
        Dim line = Assert.IsType(Of LineObj)(Objs("Weight", "Goal").Single())
        Assert.Equal(DashStyle.Dash, line.Line.Style)
        Assert.Equal(Color.Red.ToArgb(), line.Line.Color.ToArgb())
        Assert.False(Pane("Weight").Title.IsVisible)
        ' The flags lack ShowValueUnits, so the value text has no unit.
        Assert.Equal("70.0", Objs("Weight", "Value").OfType(Of TextObj)().Single().Text)
    End Sub

    <Fact>
    Public Sub ReopeningKeepsOneUserAndDateText()
        Chart(TLConstants.Units.Kg)
        Analysis.Dispose()
        ' The chart is rebuilt on the same control after Dispose. The counts below catch any panes
        ' or master texts left over from the first build.
        Chart(TLConstants.Units.Kg)

        ' Only the UserInfo and DateTime texts are expected.
        Assert.Equal(2, Ctl.MasterPane.GraphObjList.Count)
        Assert.Equal(Fields.Length, Ctl.MasterPane.PaneList.Count)
        Assert.Equal("Ann Lee", MasterText("UserInfo").Text)
    End Sub

    <Fact>
    Public Sub PrintingDrawsThePageAndPutsTheWindowBack()
        gProgramIdentity = ProgramIdentityFlags.TCEScheme
        Chart(TLConstants.Units.Kg)
        Assert.Equal(Color.Black.ToArgb(), Ctl.MasterPane.Fill.Color.ToArgb())
        ' The layout before Draw, which Draw and the print cycle must both leave unchanged.
        Dim screen = Snapshot()
        ' Drawn across the whole page (a new bitmap is transparent) in another layout, side by side;
        ' then the window's own layout is back.
        Assert.Contains(PagePixels(), Function(c) c.ToArgb() = Color.Black.ToArgb())
        Assert.Equal(screen, Snapshot())

        ' The main window's print cycle: title above, master texts moved below it, white scheme.
        Analysis.ModifyForPrinting("Ann Lee" & vbLf & "1/20/2024")
        Assert.True(Ctl.MasterPane.Title.IsVisible)
        ' ModifyForPrinting moves the master texts down to Y 0.1 and sets the top margin to 0.
        Assert.Equal(0.1, MasterText("UserInfo").Location.Y, 5)
        Assert.Equal(0.0F, Ctl.MasterPane.Margin.Top)
        Assert.Equal(Color.White.ToArgb(), Ctl.MasterPane.Fill.Color.ToArgb())
        Assert.Contains(PagePixels(), Function(c) c.ToArgb() = Color.White.ToArgb())
        Analysis.RestoreFromPrinting()

        ' RestoreFromPrinting must bring back every rectangle, margin, title size and text place,
        ' as well as the black fill and the hidden title.
        Assert.Equal(screen, Snapshot())
        Assert.False(Ctl.MasterPane.Title.IsVisible)
        Assert.Equal(Color.Black.ToArgb(), Ctl.MasterPane.Fill.Color.ToArgb())
    End Sub

    ''' <summary>Draws the chart on a page in a single row; the pixels of a line across its right part.</summary>
    Private Function PagePixels() As List(Of Color)
        Using bmp As New Bitmap(850, 1100), g = Graphics.FromImage(bmp)
            Analysis.Draw(g, New RectangleF(0, 0, 850, 1100), PaneLayout.SingleRow)
            ' The sample covers x = 650 to 839 (190 pixels) along the row at y = 550, halfway down
            ' the page.
            Return Enumerable.Range(650, 190).Select(Function(x) bmp.GetPixel(x, 550)).ToList()
        End Using
    End Function

    ''' <summary>The control's layout: master and pane rectangles, margins, title sizes and text places.</summary>
    Private Function Snapshot() As String
        Dim m = Ctl.MasterPane
        ' All values go into one string: the master rectangle, its four margins, each pane's
        ' rectangle, title font size, title visibility and font scaling, and each master object's
        ' Y position. The tests compare the whole layout with one string equality.
        Return String.Join(";", {m.Rect.ToString, m.Margin.Left, m.Margin.Right, m.Margin.Top, m.Margin.Bottom}.Concat(
            m.PaneList.Select(Function(p) p.Rect.ToString & p.Title.FontSpec.Size & p.Title.IsVisible & p.IsFontsScaled)).Concat(
            m.GraphObjList.Select(Function(o) o.Location.Y.ToString)))
    End Function

End Class
