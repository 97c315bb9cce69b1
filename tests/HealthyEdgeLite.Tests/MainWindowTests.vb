Public Class MainWindowTests

    <Fact>
    Public Sub LoadShowsUsersAndTheCurrentUsersMeasurementsAndSavesEdits()
        Dim file As String = Path.Combine(Path.GetTempPath(), "hel-main-" & Guid.NewGuid.ToString("N") & ".sdf")
        Assert.True(CreateDatabase(file))
        gdDatabaseFilename = file
        Dim userID As Long = CreateNewUser(1, file)
        CreateNewMeasurement(userID, TLConstants.MeasurementSource.Manual, False, file)
        CreateNewMeasurement(userID, TLConstants.MeasurementSource.Manual, False, file)

        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            Assert.Equal(1, main.gridUsers.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Assert.Equal(userID, gdCurrentUserID)
            Assert.Equal(2, main.Measurements.BindingSource.Count)
            main.Measurements.BindingSource.Current("Weight") = 70.5
            Assert.True(main.Measurements.Update())
            main.Close()
        End Using

        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            Assert.Contains(main.Measurements.Dataset.Tables("Measurements").Rows.Cast(Of DataRow), Function(r) Not IsDBNull(r("Weight")) AndAlso CSng(r("Weight")) = 70.5F)
            main.Close()
        End Using
    End Sub

End Class
