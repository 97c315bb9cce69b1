Imports System.IO

''' <summary>
''' The main window: the users grid, the current user's measurements grid, the analysis chart of
''' the selected reading, and the menus that reach each job.
''' </summary>
Public Class frmMain
    Inherits Form

    Public Users As clsUsers
    Public Measurements As clsMeasurements
    Public Analysis As clsAnalysis
    Private ReadOnly AnalysisFields() As String = {"Weight", "BodyFatPercent", "BodyWaterPercent", "MuscleMass", "BodyMassIndex"}

    Friend WithEvents gridUsers As New DataGridView
    Friend WithEvents gridMeasurements As New DataGridView
    Private graph As New ZedGraph.ZedGraphControl
    Private lblStatus As New Label
    Private barStatus As New ProgressBar
    Private WithEvents timerRefresh As New Timer With {.Interval = 5000, .Enabled = True}

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BuildWindow()
        If String.IsNullOrEmpty(gdDatabaseFilename) Then
            gdDatabaseFilename = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "HealthyEdgeLite.sdf")
        End If
        If Not File.Exists(gdDatabaseFilename) Then CreateDatabase(gdDatabaseFilename)
        DefaultHealthVault()
        OpenDatabase()
    End Sub

    ''' <summary>
    ''' Loads the users and the first user's measurements from gdDatabaseFilename.
    ''' </summary>
    Public Sub OpenDatabase()
        Text = "HealthyEdgeLite - " & gdDatabaseFilename
        If Users IsNot Nothing Then Users.Dispose()
        If Measurements IsNot Nothing Then Measurements.Dispose()
        If Analysis IsNot Nothing Then Analysis.Dispose()
        gdCurrentUserID = 0
        Users = New clsUsers
        Users.InitUsersDataset()
        Users.RefreshUsersDataset(0, "", "", False, True)
        Measurements = New clsMeasurements
        Measurements.InitMeasurementsDataset()
        Analysis = New clsAnalysis(graph, AnalysisFields, True)
        gridMeasurements.DataSource = Nothing
        Bind(gridUsers, Users.BindingSource)
        SelectUser()
    End Sub

    Private Sub BuildWindow()
        Dim menu As New MenuStrip
        Dim split As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        Dim lower As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        Dim status As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}

        Size = New Size(1000, 800)
        AddMenu(menu, "&File", {"&Import...", "&Export...", "Export &all users...", "&Print analysis...", "E&xit"},
                {AddressOf ImportFile, AddressOf ExportCurrentUser, AddressOf ExportAllUsers, AddressOf PrintAnalysis, AddressOf Close})
        AddMenu(menu, "&Measurements", {"Read &scale (ANT)", "Import from &watch"}, {AddressOf ReadScale, AddressOf ImportFromWatch})
        AddMenu(menu, "&HealthVault", {"&Link", "C&heck link", "&Unlink", "Upload &current measurement"},
                {AddressOf HealthVaultLink, AddressOf HealthVaultCheck, AddressOf HealthVaultUnlink, AddressOf HealthVaultUpload})
        AddButton(buttons, "New user", AddressOf NewUser)
        AddButton(buttons, "Save users", Sub() If SaveUsers() Then RefreshUsers())
        AddButton(buttons, "New measurement", AddressOf NewMeasurement)
        AddButton(buttons, "Save measurements", AddressOf ReloadMeasurements)
        For Each grid As DataGridView In {gridUsers, gridMeasurements}
            grid.Dock = DockStyle.Fill
            grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
            grid.MultiSelect = False
            grid.AllowUserToAddRows = False
        Next
        lblStatus.AutoSize = True
        status.Controls.AddRange({barStatus, lblStatus})
        split.Panel1.Controls.Add(gridUsers)
        lower.Panel1.Controls.Add(gridMeasurements)
        graph.Dock = DockStyle.Fill
        lower.Panel2.Controls.Add(graph)
        split.Panel2.Controls.Add(lower)
        Controls.AddRange({split, buttons, status, menu})
        MainMenuStrip = menu
    End Sub

    Private Sub AddMenu(menu As MenuStrip, title As String, items() As String, actions() As Action)
        Dim top As New ToolStripMenuItem(title)
        For i As Integer = 0 To items.Length - 1
            Dim act As Action = actions(i)
            top.DropDownItems.Add(items(i), Nothing, Sub() act())
        Next
        menu.Items.Add(top)
    End Sub

    Private Sub AddButton(panel As FlowLayoutPanel, title As String, act As Action)
        Dim btn As New Button With {.Text = title, .AutoSize = True}
        AddHandler btn.Click, Sub() act()
        panel.Controls.Add(btn)
    End Sub

    ''' <summary>
    ''' The user's units: the Units column of the current user's row.
    ''' </summary>
    Public Function UserUnits() As TLConstants.Units
        If gdUserTableReader Is Nothing OrElse IsDBNull(gdUserTableReader("Units")) Then Return TLConstants.Units.Kg
        Return CType(gdUserTableReader("Units"), TLConstants.Units)
    End Function

    Private Sub gridUsers_SelectionChanged(sender As Object, e As EventArgs) Handles gridUsers.SelectionChanged
        If Users Is Nothing OrElse Users.BindingSource.Current Is Nothing OrElse IsDBNull(Users.BindingSource.Current("UserID")) Then Exit Sub
        If Users.BindingSource.Current("UserID") <> gdCurrentUserID Then SelectUser()
    End Sub

    ''' <summary>
    ''' Binds a grid to a reloaded list, keeping the list's current row. The grid is unbound while its
    ''' list reloads, since Mono's grid shows blank rows for a list that is cleared under it.
    ''' </summary>
    Private Sub Bind(grid As DataGridView, list As BindingSource)
        Dim pos As Integer = list.Position
        grid.DataSource = list
        list.Position = pos
    End Sub

    ''' <summary>
    ''' Reloads all users, keeping the current one selected.
    ''' </summary>
    Public Sub RefreshUsers()
        gridUsers.DataSource = Nothing
        Users.RefreshUsersDataset(0, "", "", True, True)
        Bind(gridUsers, Users.BindingSource)
        SelectUser()
    End Sub

    ''' <summary>
    ''' Makes the users grid's current row the current user and reloads its measurements.
    ''' </summary>
    Private Sub SelectUser()
        If Users.BindingSource.Current Is Nothing OrElse IsDBNull(Users.BindingSource.Current("UserID")) Then
            gdCurrentUserID = 0
            gdUserTableReader = Nothing
        Else
            gdCurrentUserID = Users.BindingSource.Current("UserID")
            gdUserTableReader = Users.BindingSource.Current
        End If
        SetMeasurementGoals()
        ReloadMeasurements()
    End Sub

    ''' <summary>
    ''' Saves the edits still pending, then reloads the current user's measurements, keeping the
    ''' selected reading, and the chart. A refused save is dropped, so another copy's value shows.
    ''' </summary>
    Public Sub ReloadMeasurements()
        Measurements.Update()
        gridMeasurements.DataSource = Nothing
        Measurements.RefreshMeasurementsDataset(TLConstants.MeasurementSource.All, "", "", True)
        Bind(gridMeasurements, Measurements.BindingSource)
        ' The chart shows the grid's selected reading, so it loads no readings of its own.
        Analysis.RefreshDataset(AnalysisFields, Nothing, TLConstants.MeasurementSource.All)
        Analysis.RefreshRanges(AnalysisFields, UserUnits(), UserName(), TLConstants.AnalysisInfoFlags.ShowValueUnits)
        RefreshChartMeasurement()
    End Sub

    Private Function UserName() As String
        If gdUserTableReader Is Nothing Then Return ""
        Return BuildName("", gdUserTableReader("NameFirst").ToString, "", gdUserTableReader("NameLast").ToString)
    End Function

    Private Sub RefreshChartMeasurement()
        If Measurements.BindingSource IsNot Nothing AndAlso Measurements.BindingSource.Current IsNot Nothing Then
            Analysis.RefreshMeasurement(AnalysisFields, Measurements.BindingSource, UserUnits(), TLConstants.AnalysisInfoFlags.ShowValueUnits)
        End If
        graph.Invalidate()
    End Sub

    ''' <summary>
    ''' Not while the window is disposed: drawing the chart then would create its window again, and
    ''' the program would not end.
    ''' </summary>
    Private Sub gridMeasurements_SelectionChanged(sender As Object, e As EventArgs) Handles gridMeasurements.SelectionChanged
        If Analysis IsNot Nothing AndAlso Not Disposing Then RefreshChartMeasurement()
    End Sub

    ''' <summary>
    ''' Saves the users' edits, each changed row stamped with the time of the save in LastModifiedDate,
    ''' which an import compares to decide whose profile is newer.
    ''' </summary>
    Private Function SaveUsers() As Boolean
        Users.BindingSource.EndEdit()
        For Each row As DataRow In Users.Dataset.Tables("Users").Select("", "", DataViewRowState.ModifiedCurrent)
            row("LastModifiedDate") = Now
        Next
        Return Users.Update()
    End Function

    Private Sub NewUser()
        SaveUsers()
        Dim newID As Long = CreateNewUser(TLUserStatus.Active)
        If newID > 0 Then
            gridUsers.DataSource = Nothing
            Users.RefreshUsersDataset(0, "", "", False, True)
            Users.BindingSource.Position = Users.BindingSource.Find("UserID", newID)
            Bind(gridUsers, Users.BindingSource)
            SelectUser()
        End If
    End Sub

    ''' <summary>
    ''' Another copy of the program may have changed the readings: reloads them, while no edit is pending.
    ''' </summary>
    Private Sub timerRefresh_Tick(sender As Object, e As EventArgs) Handles timerRefresh.Tick
        If Measurements Is Nothing OrElse gridMeasurements.IsCurrentCellInEditMode OrElse gridMeasurements.IsCurrentRowDirty OrElse Measurements.Dataset.HasChanges Then Exit Sub
        If Measurements.NeedsRefresh() Then ReloadMeasurements()
    End Sub

    Private Sub frmMain_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        timerRefresh.Dispose()
    End Sub

    Private Sub NewMeasurement()
        If gdCurrentUserID <= 0 Then Exit Sub
        Measurements.Update()
        Dim newID As Long = CreateNewMeasurement(gdCurrentUserID, TLConstants.MeasurementSource.Manual)
        If newID > 0 Then
            gridMeasurements.DataSource = Nothing
            Measurements.RefreshMeasurementsDataset(TLConstants.MeasurementSource.All, "", "", False)
            Measurements.BindingSource.Position = Measurements.BindingSource.Find("MeasID", newID)
            Bind(gridMeasurements, Measurements.BindingSource)
        End If
    End Sub

    ''' <summary>
    ''' Prints the analysis chart: ModifyForPrinting, then Draw into the page, then RestoreFromPrinting.
    ''' </summary>
    Private Sub PrintAnalysis()
        Using doc As New Printing.PrintDocument, preview As New PrintPreviewDialog
            AddHandler doc.PrintPage, Sub(s As Object, pe As Printing.PrintPageEventArgs)
                                          Analysis.ModifyForPrinting(UserName() & vbLf & Format(Now, "d"))
                                          Analysis.Draw(pe.Graphics, pe.MarginBounds, ZedGraph.PaneLayout.SingleColumn)
                                          Analysis.RestoreFromPrinting()
                                      End Sub
            preview.Document = doc
            preview.ShowDialog(Me)
        End Using
    End Sub

End Class
