''' <summary>
''' The HealthVault menu of the main window: link, check, unlink and upload for the current user.
''' </summary>
Partial Public Class frmMain

    Public Sub HealthVaultLink()
        If gdCurrentUserID <= 0 Then Exit Sub
        Dim result As TLConstants.HealthVaultResult = ProvisionHealthVault()
        If result = TLConstants.HealthVaultResult.NoError Then
            SaveUserHealthVaultIds(gdCurrentUserID, ghvLastPerson.ToString, ghvLastRecord.ToString, ghvLastApp.ToString)
            RefreshUsers()
        End If
        MsgBox("HealthVault link: " & result.ToString, MsgBoxStyle.Information, "HealthVault")
    End Sub

    Public Sub HealthVaultCheck()
        If gdCurrentUserID <= 0 Then Exit Sub
        MsgBox("HealthVault link: " & CheckUserProvisionHealthVault(gdCurrentUserID).ToString, MsgBoxStyle.Information, "HealthVault")
    End Sub

    ''' <summary>NotProvisioned means the record is no longer linked, so the stored ids are cleared.</summary>
    Public Sub HealthVaultUnlink()
        If gdCurrentUserID <= 0 Then Exit Sub
        If RemoveUserProvisionHealthVault(gdCurrentUserID) = TLConstants.HealthVaultResult.NotProvisioned Then
            SaveUserHealthVaultIds(gdCurrentUserID, DBNull.Value, DBNull.Value, DBNull.Value)
            RefreshUsers()
        End If
    End Sub

    Public Sub HealthVaultUpload()
        If gdCurrentUserID <= 0 OrElse Measurements.BindingSource Is Nothing OrElse Measurements.BindingSource.Current Is Nothing Then Exit Sub
        If SaveMeasurementHealthVault(gdCurrentUserID, UserUnits(), Measurements.BindingSource) Then
            MsgBox("The measurement was uploaded to HealthVault.", MsgBoxStyle.Information, "HealthVault")
        End If
    End Sub

    ''' <summary>Writes the HealthVault person, record and app ids (or DBNull) into the user's row.</summary>
    Friend Shared Sub SaveUserHealthVaultIds(ByVal userID As Long, ByVal person As Object, ByVal record As Object, ByVal app As Object)
        Using conn = TLDatabase.NewConnection(TLDatabase.gdDatabaseFilename)
            conn.Open()
            Dim cmd = TLDatabase.NewCommand("UPDATE Users SET HVPersonID=@person, HVRecordID=@record, HVAppID=@app WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@person", person)
            cmd.Parameters.AddWithValue("@record", record)
            cmd.Parameters.AddWithValue("@app", app)
            cmd.Parameters.AddWithValue("@id", userID)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
