Imports System.Reflection

''' <summary>TLMain's helpers: the texts export writes must read back through clsImport's rules.</summary>
Public Class SharedTests

    ''' <summary>clsImport.ImportTextToValue, the rule that reads each exported text back.</summary>
    Private Shared Function Import(ByVal field As String, ByVal text As String, ByVal theUnits As TLConstants.Units) As Object
        ' The importer is built with the units the text was exported in, so pound and feet-inch
        ' texts convert back to the stored kilogram and centimetre values.
        Dim imp As New clsImport(theUnits:=theUnits)
        ' The method is non-public and found by name; if it is renamed, GetMethod returns Nothing
        ' and every test using this helper fails at run time rather than at compile time.
        Return GetType(clsImport).GetMethod("ImportTextToValue", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(imp, {field, text})
    End Function

    Private Shared Function NewDatabase() As String
        ' Assigning gdDatabaseFilename makes helpers that take no file argument, such as
        ' PasswordGood, use this file.
        Dim file As String = Path.Combine(Path.GetTempPath(), "hel-shared-" & Guid.NewGuid.ToString("N") & ".sdf")
        Assert.True(CreateDatabase(file))
        gdDatabaseFilename = file
        Return file
    End Function

    <Fact>
    Public Sub GetStringFieldSplitsFitLines()
        ' Five fields with an empty fourth, covering a normal field, an empty field between two
        ' separators, the last field and an index past the end.
        Dim line As String = "1;631152000;72.5;;51.2"
        Assert.Equal("1", GetStringField(line, 0, ";"))
        Assert.Equal("72.5", GetStringField(line, 2, ";"))
        Assert.Equal("", GetStringField(line, 3, ";"))
        Assert.Equal("51.2", GetStringField(line, 4, ";"))
        ' An index past the last field and an empty line both yield an empty string rather than an
        ' error.
        Assert.Equal("", GetStringField(line, 5, ";"))
        Assert.Equal("", GetStringField("", 1, ";"))
        ' Entries of gPhysiqueRatingInfo follow the same semicolon layout, and entry 5 starts with
        ' its label.
        Assert.Equal("Standard", GetStringField(gPhysiqueRatingInfo(5), 0, ";"))
    End Sub

    <Fact>
    Public Sub WeightIsKgInsideAndPoundsForLbs()
        Assert.Equal("70.0", WeightString(70, TLConstants.Units.Kg, "0.0"))
        ' Values are held in kilograms: 70 kg shows as 154.3 under Lbs, and WeightValue divides
        ' back, turning 154.3234 lb into 70 kg within rounding.
        Assert.Equal("154.3", WeightString(70, TLConstants.Units.Lbs, "0.0"))
        Assert.Equal(70.0F, WeightValue(70, TLConstants.Units.Kg))
        Assert.InRange(WeightValue(154.3234F, TLConstants.Units.Lbs), 69.999F, 70.001F)
        ' A goal exported in pounds imports as the same kilograms.
        Assert.InRange(CSng(Import("WeightGoal", WeightString(70, TLConstants.Units.Lbs, "0.0"), TLConstants.Units.Lbs)), 69.95F, 70.05F)
    End Sub

    <Fact>
    Public Sub HeightIsCmOrFeetInchesAndReadsBack()
        Assert.Equal("177.8", HeightString(177.8F, TLConstants.Units.Kg, False, False))
        Assert.Equal("177.8 cm", HeightString(177.8F, TLConstants.Units.Kg, True, False))
        ' 177.8 cm is 70 inches, written as "5-10", or as "5 ft 10 in" when the third argument is
        ' True.
        Assert.Equal("5-10", HeightString(177.8F, TLConstants.Units.Lbs, False, False))
        Assert.Equal("5 ft 10 in", HeightString(177.8F, TLConstants.Units.Lbs, True, False))
        ' 182.5 cm is about 71.9 inches; rounding to 72 carries into the feet, giving "6-0" rather
        ' than "5-12".
        Assert.Equal("6-0", HeightString(182.5F, TLConstants.Units.Lbs, False, False))
        Assert.Equal(177.8F, CSng(Import("Height", HeightString(177.8F, TLConstants.Units.Kg, False, False), TLConstants.Units.Kg)))
        ' "5-10" reads back as 70 × 2.54 = 177.8 cm, within float tolerance.
        Assert.InRange(CSng(Import("Height", HeightString(177.8F, TLConstants.Units.Lbs, False, False), TLConstants.Units.Lbs)), 177.7F, 177.9F)
        ' 150 cm is not a whole number of inches, and the long form must parse too, so the range
        ' allows for whole-inch rounding.
        Assert.InRange(CSng(Import("Height", HeightString(150.0F, TLConstants.Units.Lbs, True, False), TLConstants.Units.Lbs)), 148.8F, 151.2F)
    End Sub

    <Fact>
    Public Sub CodedValuesReadBackThroughImport()
        ' Each grade code from 1 to 14 must survive the trip to text and back as the same byte.
        For grade As Integer = 1 To 14
            Assert.Equal(CByte(grade), Import("Grade", GradeString(grade), TLConstants.Units.Kg))
        Next
        ' Codes 1 and 2 are named grades; from 3 on the text is the ordinal of the code minus 2,
        ' so 13 gives "11th".
        Assert.Equal({"Preschool", "Kindergarten", "1st", "2nd", "3rd", "4th", "11th", "12th"},
                     {1, 2, 3, 4, 5, 6, 13, 14}.Select(Function(g) GradeString(g)).ToArray())
        Assert.Equal("", GradeString(0))
        ' Activity codes are not consecutive: 130 is valid alongside 0 to 2.
        For Each level As Integer In {0, 1, 2, 130}
            Assert.Equal(CByte(level), Import("ActivityLevel", ActivityLevelString(level), TLConstants.Units.Kg))
        Next
        ' Each enum value is compared as a byte, the type the importer returns for coded fields.
        For Each u In {TLConstants.Units.Lbs, TLConstants.Units.Kg}
            Assert.Equal(CByte(u), Import("Units", UnitCategoryString(u), TLConstants.Units.Kg))
        Next
        For Each g In {TLConstants.Gender.Female, TLConstants.Gender.Male}
            Assert.Equal(CByte(g), Import("Gender", GenderString(g), TLConstants.Units.Kg))
        Next
        For Each s In {TLConstants.TLUserStatus.Active, TLConstants.TLUserStatus.Inactive}
            Assert.Equal(CByte(s), Import("Status", UserStatusString(s), TLConstants.Units.Kg))
        Next
    End Sub

    <Fact>
    Public Sub ExportedProfileReadsBackThroughImport()
        Dim file As String = NewDatabase()
        Dim userID As Long = CreateNewUser(1, file)
        ' Writes the profile directly in SQL, so the export starts from known stored values: 177.8
        ' cm height, 76.2 cm stride and raw codes for the rest.
        Using conn = TLDatabase.NewConnection(file)
            conn.Open()
            Dim cmd = TLDatabase.NewCommand("UPDATE Users SET Height=@h, StrideLength=@s, Gender=0, Units=0, ActivityLevel=130, Grade=7, Status=2, NameFirst='Ann', NameLast='Lee' WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@h", 177.8F)
            cmd.Parameters.AddWithValue("@s", 76.2F)
            cmd.Parameters.AddWithValue("@id", userID)
            cmd.ExecuteNonQuery()
        End Using
        gdCurrentUserID = userID
        Dim fields() As String = {"Height", "StrideLength", "Gender", "Units", "ActivityLevel", "Grade", "Status"}
        Dim outFile As String = Path.ChangeExtension(file, ".txt")
        ' The field list joins table:column entries with commas, and exporting with Lbs turns the
        ' stored metric values into English-unit texts.
        Dim exp As New clsExport(String.Join(",", fields.Select(Function(f) "Users:" & f)), theUnits:=TLConstants.Units.Lbs)
        Assert.True(exp.ExportData(userID, outFile, False))
        ' Only the first output line is checked, split on the tab character.
        Dim cells() As String = IO.File.ReadAllLines(outFile)(0).Split(vbTab(0))
        ' 76.2 cm is 30 inches; code 0 gives "Female" and "English", 130 gives "Athlete", 7 gives
        ' "5th" and 2 gives "Inactive".
        Assert.Equal({"5-10", "30", "Female", "English", "Athlete", "5th", "Inactive"}, cells.Take(fields.Length).ToArray())
        Assert.InRange(CSng(Import("Height", cells(0), TLConstants.Units.Lbs)), 177.7F, 177.9F)
        Assert.InRange(CSng(Import("StrideLength", cells(1), TLConstants.Units.Lbs)), 76.1F, 76.3F)
        ' Cells 2 to 6 hold the coded fields, which must import back to the exact bytes written
        ' above.
        Assert.Equal({CByte(0), CByte(0), CByte(130), CByte(7), CByte(2)},
                     Enumerable.Range(2, 5).Select(Function(i) CByte(Import(fields(i), cells(i), TLConstants.Units.Lbs))).ToArray())
    End Sub

    <Fact>
    Public Sub GoalsComeFromTheSelectedUsersGoalColumns()
        Dim file As String = NewDatabase()
        Dim userID As Long = CreateNewUser(1, file)
        Using conn = TLDatabase.NewConnection(file)
            conn.Open()
            ' BodyFatPercent's goal stays unset, to show that unset goal columns come out as -1.
            TLDatabase.NewCommand("UPDATE Users SET WeightGoal=65.5, BPSystolicGoal=120 WHERE UserID=" & userID, conn).ExecuteNonQuery()
        End Using
        Dim users As New clsUsers
        users.InitUsersDataset(file)
        ' Reloads the users so the current row carries the goal columns just written.
        Assert.True(users.RefreshUsersDataset(userID, "", "", True, False))
        ' SetMeasurementGoals takes its goals from this global row.
        gdUserTableReader = users.BindingSource.Current
        SetMeasurementGoals()
        Assert.Equal(65.5F, gMeasurementFieldInfo("Weight").Goal)
        Assert.Equal(120.0F, gMeasurementFieldInfo("BPSystolic").Goal)
        Assert.Equal(-1.0F, gMeasurementFieldInfo("BodyFatPercent").Goal)
        ' With no current user row the goals fall back to -1, as checked for Weight.
        gdUserTableReader = Nothing
        SetMeasurementGoals()
        Assert.Equal(-1.0F, gMeasurementFieldInfo("Weight").Goal)
        users.Dispose()
    End Sub

    <Fact>
    Public Sub CreateUniqueFileNameSkipsTakenNames()
        Dim baseName As String = Path.Combine(Path.GetTempPath(), "hel-unique-" & Guid.NewGuid.ToString("N"))
        ' The plain name comes first while it is free; each taken name moves the counter on, to "
        ' (1)" and then " (2)".
        Assert.Equal(baseName & ".sdf", CreateUniqueFileName(baseName, ".sdf"))
        IO.File.WriteAllText(baseName & ".sdf", "")
        Assert.Equal(baseName & " (1).sdf", CreateUniqueFileName(baseName, ".sdf"))
        IO.File.WriteAllText(baseName & " (1).sdf", "")
        Assert.Equal(baseName & " (2).sdf", CreateUniqueFileName(baseName, ".sdf"))
        ' Names are checked per extension, so a taken .sdf name does not affect .txt.
        Assert.Equal(baseName & ".txt", CreateUniqueFileName(baseName, ".txt"))
    End Sub

    <Fact>
    Public Sub PasswordGoodComparesTheEncryptedPassword()
        Dim file As String = NewDatabase()
        Dim userID As Long = CreateNewUser(1, file)
        Dim other As Long = CreateNewUser(1, file)
        ' PasswordGood accepts the password enciphered below with this key, so the test writes
        ' stored passwords the same way the program reads them.
        Dim enc As New clsEncrypt(USER_PASSWORD)
        Using conn = TLDatabase.NewConnection(file)
            conn.Open()
            ' CreateNewUser stores the default password; the other user gets one of their own.
            Dim cmd = TLDatabase.NewCommand("UPDATE Users SET Password=@p WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@p", enc.EncryptData("secret", False))
            cmd.Parameters.AddWithValue("@id", other)
            cmd.ExecuteNonQuery()
        End Using
        ' Default passwords depend on the user ID, so one user's default does not open another
        ' user's account.
        Assert.NotEqual(BuildDefaultUserPassword(userID), BuildDefaultUserPassword(other))
        Assert.True(PasswordGood(userID, BuildDefaultUserPassword(userID)))
        Assert.False(PasswordGood(userID, "secret"))
        ' Once a user's password is replaced, the default built for that user no longer matches.
        Assert.False(PasswordGood(other, BuildDefaultUserPassword(other)))
        Assert.True(PasswordGood(other, "secret"))
        ' The stored text is a real cipher, not the password itself.
        Assert.NotEqual("secret", enc.EncryptData("secret", False))
        Assert.NotEqual(enc.EncryptData("secret", False), New clsEncrypt("another key").EncryptData("secret", False))
    End Sub

End Class
