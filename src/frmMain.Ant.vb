''' <summary>
''' Measurements > Read scale: the scale's readings over ANT become new measurements of the current user.
''' </summary>
Partial Public Class frmMain

    ''' <summary>
    ''' Measurements column = clsCollectorMeasurement property, where the names differ.
    ''' </summary>
    Private Shared ReadOnly ANTRenamedColumns As New Dictionary(Of String, String) From {
        {"BodyFatPercent", "PercentFat"}, {"BodyWaterPercent", "PercentWater"}, {"VisceralFatRating", "VFL"}}

    ''' <summary>
    ''' The Measurements columns that a scale reading can fill, each read from the property of that
    ''' name (or the renamed one).
    ''' </summary>
    Private Shared Function ANTColumns() As List(Of String)
        Dim cols As New List(Of String) From {"Weight", "BodyFatPercent", "BodyFatRange", "BodyWaterPercent", "BodyWaterMass",
            "MuscleMass", "PhysiqueRating", "DailyCalorieIntake", "MetabolicAge", "BoneMass", "VisceralFatRating", "FatMass",
            "FatFreeMass", "BodyMassIndex", "BasalMetabolicRate", "BPSystolic", "BPDiastolic", "BPPulse", "BPActivityLevel",
            "PedSteps", "PedAerobicSteps", "PedAerobicTime", "PedTotalSteps", "PedCalories", "PedDistance", "PedPulse",
            "PedPulse2", "PedPulseMax", "PedStepTime", "PedTotalTime", "Height"}
        For Each part As String In {"Impedance", "BodyFatPercent", "FatMass", "FatFreeMass", "MuscleMass"}
            For Each segment As String In {"RL", "LL", "RA", "LA", "Trunk"}
                cols.Add(part & segment)
            Next
        Next
        Return cols
    End Function

    ''' <summary>
    ''' Reads the scale in the format of My.Settings.ANTMeasurementFormat and saves each valid
    ''' reading as a new measurement of the current user, then reloads the grid.
    ''' </summary>
    Public Sub ReadScale()
        Dim readings As List(Of clsCollectorMeasurement)
        Dim newID As Long

        If gdCurrentUserID <= 0 Then Exit Sub
        lblStatus.Text = "Reading the scale..."
        lblStatus.Refresh()
        Cursor = Cursors.WaitCursor
        Try
            readings = ReadScaleMeasurements(My.Settings.ANTMeasurementFormat)
        Finally
            Cursor = Cursors.Default
            lblStatus.Text = ""
        End Try
        If readings Is Nothing Then Exit Sub

        For Each reading As clsCollectorMeasurement In readings
            newID = CreateNewMeasurement(gdCurrentUserID, TLConstants.MeasurementSource.ANTScale)
            If newID > 0 Then
                Using conn = TLDatabase.NewConnection(TLDatabase.gdDatabaseFilename)
                    Dim cmd = TLDatabase.NewCommand("", conn)
                    ' A format without a date (HeightRod) keeps the new row's.
                    Dim sql As String = "UPDATE Measurements SET MeasDateTime=COALESCE(@MeasDateTime,MeasDateTime)"
                    cmd.Parameters.AddWithValue("@MeasDateTime", If(reading.MeasurementDate = Nothing, DBNull.Value, CObj(reading.MeasurementDate)))
                    ' A value the format does not carry, or that the scale sent as missing, reads 0
                    ' and leaves its column empty.
                    For Each col As String In ANTColumns()
                        Dim value As Object = CallByName(reading, If(ANTRenamedColumns.ContainsKey(col), ANTRenamedColumns(col), col), CallType.Get)
                        If value <> 0 Then
                            sql &= "," & col & "=@" & col
                            cmd.Parameters.AddWithValue("@" & col, value)
                        End If
                    Next
                    cmd.CommandText = sql & " WHERE MeasID=@MeasID"
                    cmd.Parameters.AddWithValue("@MeasID", newID)
                    conn.Open()
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Next
        lblStatus.Text = readings.Count & " reading(s) read from the scale."
        ReloadMeasurements()
    End Sub

End Class
