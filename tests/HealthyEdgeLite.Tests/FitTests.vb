
''' <summary>Watch import (TLFit over libFitDLL.so) with FIT files the tests write into a Garmin device folder.</summary>
Public Class FitTests
    Implements IDisposable

    ''' <summary>Writes FIT files: definition and data messages, either byte order, header and file CRCs.</summary>
    Private Class FitWriter
        ''' <summary>
        ''' Holds the message bytes only. Save adds the file header in front and the file CRC at the
        ''' end, so nothing here is framed until Save runs.
        ''' </summary>
        Private ReadOnly b As New List(Of Byte)
        ''' <summary>
        ''' When set, multi-byte numbers are written most significant byte first, and each
        ''' definition's architecture byte says so.
        ''' </summary>
        Private ReadOnly big As Boolean
        ''' <summary>
        ''' Field sizes per local message type, in field order. Def fills this and Msg reads it to
        ''' know how many bytes each value takes. A later Def of the same local type replaces the
        ''' earlier list.
        ''' </summary>
        Private ReadOnly sizes As New Dictionary(Of Integer, List(Of Integer))

        Public Sub New(Optional ByVal bigEndian As Boolean = False)
            big = bigEndian
        End Sub

        ''' <summary>
        ''' Takes the low n bytes of v, least significant first, and reverses them for big-endian.
        ''' For example v = 7250 (&amp;H1C52) with n = 2 gives 52 1C, or 1C 52 when big.
        ''' </summary>
        Private Sub Num(ByVal v As Long, ByVal n As Integer)
            Dim bytes = Enumerable.Range(0, n).Select(Function(i) CByte((v >> (8 * i)) And &HFF))
            b.AddRange(If(big, bytes.Reverse(), bytes))
        End Sub

        ''' <summary>fields: {number, size, base type} each; devSizes adds developer fields.</summary>
        Public Function Def(ByVal local As Integer, ByVal globalNum As Integer, ByVal fields(,) As Integer, ParamArray devSizes() As Integer) As FitWriter
            ' The record header is &H40 with the local type in the low bits, plus &H20 when
            ' developer fields follow. A zero byte and the architecture byte come next, 1 meaning
            ' big-endian.
            b.AddRange({CByte(&H40 Or local Or If(devSizes.Length > 0, &H20, 0)), 0, CByte(If(big, 1, 0))})
            ' The global message number follows the writer's byte order like every other number.
            Num(globalNum, 2)
            b.Add(CByte(fields.GetLength(0)))
            sizes(local) = New List(Of Integer)
            For i As Integer = 0 To fields.GetLength(0) - 1
                b.AddRange({CByte(fields(i, 0)), CByte(fields(i, 1)), CByte(fields(i, 2))})
                sizes(local).Add(fields(i, 1))
            Next
            ' Developer fields get their own count byte, then one triple each: field number 0, the
            ' size, and developer index 0.
            If devSizes.Length > 0 Then b.Add(CByte(devSizes.Length))
            For Each s In devSizes
                b.AddRange({0, CByte(s), 0})
            Next
            ' Developer sizes are stored negated so Msg pads them with zeros instead of taking a
            ' value for them; a 3-byte developer field is kept as -3.
            sizes(local).AddRange(devSizes.Select(Function(s) -s))
            Return Me
        End Function

        ''' <summary>A data message under header (a compressed-timestamp header names its local type in bits 5-6).</summary>
        Public Function Msg(ByVal header As Integer, ParamArray values() As Object) As FitWriter
            b.Add(CByte(header))
            Dim i As Integer = 0, fieldSizes As List(Of Integer) = Nothing
            ' Bit 7 set marks a compressed-timestamp header, whose local type sits in bits 5-6, so
            ' &HA0 gives 1. Otherwise the low 4 bits are the local type. An undefined local type
            ' leaves fieldSizes as Nothing, and only the header byte is written.
            sizes.TryGetValue(If(header And &H80, (header >> 5) And 3, header And 15), fieldSizes)
            For Each s In If(fieldSizes, New List(Of Integer))
                If s < 0 Then
                    ' New Byte(-s - 1) has -s elements, so a developer field of size 3 becomes
                    ' three zero bytes.
                    b.AddRange(New Byte(-s - 1) {})
                ElseIf TypeOf values(i) Is String Then
                    ' Strings are padded with NUL characters up to the field size; "Anna" fills a
                    ' 16-byte field in user.fit.
                    b.AddRange(Text.Encoding.ASCII.GetBytes(CStr(values(i)).PadRight(s, Chr(0))))
                    i += 1
                Else
                    ' Values are matched to the non-developer fields in order, so Msg needs one
                    ' value for each such field. Each number takes its field's size in the
                    ' writer's byte order.
                    Num(CLng(values(i)), s)
                    i += 1
                End If
            Next
            Return Me
        End Function

        Public Sub Save(ByVal file As String, ByVal written As Date, Optional ByVal header14 As Boolean = True)
            ' The header opens with its own length, 14 or 12, followed by three fixed bytes.
            Dim all As New List(Of Byte) From {CByte(If(header14, 14, 12)), &H10, &H5C, &H8}
            ' The data size counts the message bytes only, not the header or the CRC.
            all.AddRange(BitConverter.GetBytes(b.Count))
            all.AddRange(Text.Encoding.ASCII.GetBytes(".FIT"))
            ' Only the 14-byte header carries a CRC, taken over its first 12 bytes.
            If header14 Then all.AddRange(BitConverter.GetBytes(CShort(Crc(all))))
            all.AddRange(b)
            ' The file CRC covers everything before it, the header included.
            all.AddRange(BitConverter.GetBytes(CShort(Crc(all))))
            IO.Directory.CreateDirectory(Path.GetDirectoryName(file))
            IO.File.WriteAllBytes(file, all.ToArray())
            ' The write time is set explicitly because the import's last date follows file write
            ' times, as NewRecordsFollowTheLastFileAndItsRewrite checks. This lets each test
            ' choose which files look new.
            IO.File.SetLastWriteTime(file, written)
        End Sub

        Private Shared Function Crc(ByVal bytes As IEnumerable(Of Byte)) As Integer
            ' Bitwise CRC-16 with the reflected polynomial &HA001 and a zero start, eight shifts
            ' per byte.
            Dim c As Integer = 0
            For Each x In bytes
                c = c Xor x
                For i As Integer = 1 To 8
                    c = If((c And 1) = 1, (c >> 1) Xor &HA001, c >> 1)
                Next
            Next
            ' Values above &H7FFF are moved into Short range so CShort does not overflow. &HFFFF
            ' becomes -1, and its two bytes are still FF FF.
            Return If(c > &H7FFF, c - &H10000, c)
        End Function
    End Class

    ' weight_scale with every field TLFit reads: timestamp, weight, fat, water, bone, muscle, basal, physique, active, age, visceral.
    Private Shared ReadOnly ScaleFields(,) As Integer = {{253, 4, &H86}, {0, 2, &H84}, {1, 2, &H84}, {2, 2, &H84}, {4, 2, &H84}, {5, 2, &H84},
        {7, 2, &H84}, {8, 1, 2}, {9, 2, &H84}, {10, 1, 2}, {11, 1, 2}}
    ''' <summary>
    ''' Ten days back at 07:00 local time, so every reading is in the past at a known hour; T2 is
    ''' exactly one day later.
    ''' </summary>
    Private Shared ReadOnly T1 As Date = Date.Today.AddDays(-10).AddHours(7)
    Private Shared ReadOnly T2 As Date = T1.AddDays(1)

    ''' <summary>
    ''' A fresh folder for each test instance holds the device folders and the database, and Dispose
    ''' deletes it.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "hel-fit-" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Read before any test changes the variable, so Dispose can put the original back.
    ''' </summary>
    Private ReadOnly configHome As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restoring the saved value; when it was Nothing, this removes the variable.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", configHome)
        If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
    End Sub

    Private Shared Function Fts(ByVal d As Date) As Long
        ' Seconds from that UTC instant to d. d is converted to UTC first, so a local 07:00 reads
        ' back as 07:00. One hour after the epoch gives 3600.
        Return CLng((d.ToUniversalTime() - New Date(1989, 12, 31, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

    ''' <summary>The device folder of watch id, found through the per-user application data folder.</summary>
    Private Function Device(ByVal id As String) As String
        ' On Unix the per-user application data folder of .NET follows XDG_CONFIG_HOME, so the
        ' watch lookup finds GARMIN\Devices inside root.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "Application Data"))
        Dim dev As String = Path.Combine(root, "Application Data", "GARMIN", "Devices", id)
        ' An empty folder is enough for a device to be listed, as Device("4000") shows.
        IO.Directory.CreateDirectory(dev)
        Return dev
    End Function

    ''' <summary>Watch 3888: its name, a profile, w1.fit (little-endian, every field) and w2.fit (big-endian,
    ''' 12-byte header, developer data, a compressed timestamp). Returns the device folder.</summary>
    Private Function MakeWatch() As String
        Dim dev As String = Device("3888")
        ' The display name is escaped for XML here and is expected back unescaped as "Forerunner &
        ' Test".
        IO.File.WriteAllText(Path.Combine(dev, "GarminDevice.XML"), "<Device><Model><DisplayName>Forerunner &amp; Test</DisplayName></Model></Device>")
        ' Global message 3 with a 16-byte name and three one-byte fields. The summary test reads
        ' this back as "Anna, 34 yr old female 172".
        Call New FitWriter().Def(0, 3, {{0, 16, 7}, {1, 1, 0}, {2, 1, 2}, {3, 1, 2}}).Msg(0, "Anna", 0, 34, 172) _
            .Save(Path.Combine(dev, "Settings", "user.fit"), T1)
        ' Values are in file units. The assertions read 7250 as 72.5 kg, 2210 as 22.1, 5500 as
        ' 55.0, 320 as 3.2, 6601 as 1650 and 9000 as 2250.
        Call New FitWriter().Def(0, 30, ScaleFields).Msg(0, Fts(T1), 7250, 2210, 5500, 320, 5400, 6601, 5, 9000, 35, 7) _
            .Save(Path.Combine(dev, "Weight", "w1.fit"), T1.AddMinutes(1))
        Dim t As Long = Fts(T2)
        ' The weigh-in at t + 5 carries &HFFFF as its weight and is not imported. The compressed
        ' header &HA0 selects local type 1 with (t + 20) mod 32 in its low bits, which comes back
        ' as T2 plus 20 s. False gives the 12-byte header without a header CRC.
        Call New FitWriter(True).Def(0, 30, {{253, 4, &H86}, {0, 2, &H84}}, 3).Msg(0, t, 7100).Msg(0, t + 5, &HFFFF) _
            .Def(1, 30, {{0, 2, &H84}}).Msg(&HA0 Or ((t + 20) And 31), 7080) _
            .Save(Path.Combine(dev, "Weight", "w2.fit"), T2.AddMinutes(1), False)
        Return dev
    End Function

    Private Function NewUser(ByVal watchID As String) As Long
        Dim file As String = Path.Combine(root, "fit.sdf")
        IO.Directory.CreateDirectory(root)
        Assert.True(CreateDatabase(file))
        ' Both the program and Sql open the database named by this global.
        gdDatabaseFilename = file
        Dim userID As Long = CreateNewUser(1, file)
        ' FITWatchID takes what the caller passes, which the tests pass as the device folder path.
        ' WatchName stays empty so the device's own name is shown.
        Sql("UPDATE Users SET NameFirst='Anna',NameLast='Berg',WatchName='',Units=1,FITWatchID=@w WHERE UserID=@id", watchID, userID)
        Return userID
    End Function

    Private Shared Function Sql(ByVal text As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using conn = NewConnection(gdDatabaseFilename)
            conn.Open()
            Dim cmd = NewCommand(text, conn)
            For i As Integer = 0 To values.Length - 1
                ' The last value binds to @id and any value before it to @w, so statements here
                ' use only those two names.
                cmd.Parameters.AddWithValue(If(i = values.Length - 1, "@id", "@w"), values(i))
            Next
            ' Only SELECT text fills the table; other statements return it empty.
            If text.StartsWith("SELECT") Then table.Load(cmd.ExecuteReader()) Else cmd.ExecuteNonQuery()
        End Using
        Return table
    End Function

    Private Shared Function Weights(ByVal userID As Long) As String()
        ' Source=2 keeps the imported rows and leaves out the manual reading. Rows are formatted
        ' like Stamp so arrays compare directly.
        Return Sql("SELECT MeasDateTime,Weight FROM Measurements WHERE MeasUserID=@id AND Source=2 ORDER BY MeasDateTime", userID).Rows _
            .Cast(Of DataRow).Select(Function(r) CDate(r(0)).ToString("yyyy-MM-dd HH:mm:ss") & " " & CSng(r(1))).ToArray()
    End Function

    Private Shared Function Stamp(ByVal d As Date, ByVal kg As Single) As String
        ' The Single is formatted in the current culture, the same way Weights formats CSng, so
        ' 72.5 matches.
        Return d.ToString("yyyy-MM-dd HH:mm:ss") & " " & kg
    End Function

    Private Function ReadAll(ByVal watch As clsWatch, ByRef lastDate As Date, ByRef lastFile As String) As String()
        Dim outFile As String = Path.Combine(root, "out.csv")
        ' Removing the old output means a call that writes nothing yields no lines rather than the
        ' previous ones.
        IO.File.Delete(outFile)
        Using status As New frmFITImportStatus
            ' lastDate and lastFile go by reference, so each call continues where the previous one
            ' stopped.
            Dim n As Integer = FITGetAllRecords(watch, lastDate, lastFile, outFile, TLConstants.FitRecordTypes.Scale, status)
            Dim lines = If(IO.File.Exists(outFile), IO.File.ReadAllLines(outFile), {})
            Assert.Equal(n, lines.Length)
            Return lines
        End Using
    End Function

    <Fact>
    Public Sub ImportFromWatchAddsTheNewWeighInsOnce()
        Dim dev As String = MakeWatch()
        Dim userID As Long = NewUser(dev)
        ' A manual reading of 80 for the same user. It appears in the grid but not in Weights.
        Sql("UPDATE Measurements SET Weight=@w WHERE MeasID=@id", 80, CreateNewMeasurement(userID, TLConstants.MeasurementSource.Manual))
        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            main.ImportFromWatch()
            ' Three watch readings, since the &HFFFF weigh-in in w2.fit is skipped.
            Assert.Equal({Stamp(T1, 72.5), Stamp(T2, 71), Stamp(T2.AddSeconds(20), 70.8)}, Weights(userID))
            ' Four rows: the manual reading plus the three imported ones.
            Assert.Equal(4, main.gridMeasurements.Rows.Cast(Of DataGridViewRow).Count(Function(r) Not r.IsNewRow))
            Dim first = Sql("SELECT * FROM Measurements WHERE MeasUserID=@id ORDER BY MeasDateTime", userID).Rows(0)
            Assert.Equal({22.1F, 55.0F, 54.0F, 3.2F}, {"BodyFatPercent", "BodyWaterPercent", "MuscleMass", "BoneMass"}.Select(Function(c) CSng(first(c))).ToArray())
            Assert.Equal({1650, 2250, 5, 35, 7}, {"BasalMetabolicRate", "DailyCalorieIntake", "PhysiqueRating", "MetabolicAge", "VisceralFatRating"}.Select(Function(c) CInt(first(c))).ToArray())
            Dim user = Sql("SELECT FITWatchID,FITLastFileName FROM Users WHERE UserID=@id", userID).Rows(0)
            ' The user now remembers the device and the last file read, w2.fit.
            Assert.Equal({dev, "w2.fit"}, {CStr(user(0)), CStr(user(1))})

            main.ImportFromWatch()
            ' A second import finds nothing new.
            Assert.Equal(3, Weights(userID).Length)

            ' A new file with weight 6990 and every other scale field at its all-ones value.
            Call New FitWriter().Def(0, 30, ScaleFields).Msg(0, Fts(T2.AddDays(1)), 6990, &HFFFF, &HFFFF, &HFFFF, &HFFFF, &HFFFF, &HFF, &HFFFF, &HFF, &HFF) _
                .Save(Path.Combine(dev, "Weight", "w3.fit"), T2.AddDays(1).AddMinutes(1))
            main.ImportFromWatch()
            Assert.Equal(Stamp(T2.AddDays(1), 69.9), Weights(userID).Last())
            Assert.Equal(4, Weights(userID).Length)
            ' 6990 shows as 69.9 in the fourth and last grid row.
            Assert.Equal("69.9", main.gridMeasurements.Rows(3).Cells("Weight").FormattedValue)
            main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub FillWatchesListsEachDeviceWithItsSummariesAndUser()
        Dim dev As String = MakeWatch()
        Dim userID As Long = NewUser(dev)
        ' A second device with no name file, profile or weight files.
        Dim other As String = Device("4000")
        Assert.True(FITFillWatches(TLConstants.Units.Kg, gdDatabaseFilename))
        Dim w As clsWatch = gfWatches(dev)
        ' With WatchName empty, both come from GarminDevice.XML.
        Assert.Equal({"Forerunner & Test", "Forerunner & Test"}, {w.DisplayName, FITWatchName(dev)})
        Assert.StartsWith("Anna, 34 yr old female 172", w.ProfileSummary)
        Assert.Contains(T1.ToString & " - 72.5 kg", w.RecordsSummary)
        Assert.Contains(T2.AddSeconds(20).ToString & " - 70.8 kg", w.RecordsSummary)
        Assert.Equal(userID, w.UserID)
        Assert.Equal("Anna Berg", w.UserName)
        ' No user has this device's id, so UserID is -1.
        Assert.Equal(-1L, gfWatches(other).UserID)
        Assert.Equal({"No Profile", "    " & HealthyEdgeLite.My.Resources.ResStrings.NoData}, {gfWatches(other).ProfileSummary, gfWatches(other).RecordsSummary})
        ' True while the unlinked device exists, and False below once only the linked one is left.
        Assert.True(FITAvailableWatches())

        ' A WatchName in Users overrides the device name after the next FITFillWatches.
        Sql("UPDATE Users SET WatchName='Mine' WHERE UserID=@id", userID)
        IO.Directory.Delete(other)
        Assert.True(FITFillWatches(TLConstants.Units.Kg, gdDatabaseFilename))
        Assert.Equal("Mine", FITWatchName(dev))
        Assert.False(FITAvailableWatches())
        ' An empty id gives None; an id with no device gives NotFound.
        Assert.Equal({HealthyEdgeLite.My.Resources.ResStrings.None, HealthyEdgeLite.My.Resources.ResStrings.NotFound}, {FITWatchName(""), FITWatchName("4000")})
    End Sub

    <Fact>
    Public Sub NewRecordsFollowTheLastFileAndItsRewrite()
        Dim dev As String = MakeWatch()
        NewUser(dev)
        FITFillWatches(TLConstants.Units.Kg, gdDatabaseFilename)
        Dim watch As clsWatch = gfWatches(dev)
        ' A start before every file time, with no last file.
        Dim lastDate As Date = #1/1/1990#, lastFile As String = ""
        ' Cancel ends the import at the file being read; later files are not read.
        Using status As New frmFITImportStatus
            ' Setting DialogResult beforehand makes the import see a cancel at once.
            status.DialogResult = DialogResult.Cancel
            ' Copies, so the cancelled call leaves lastDate and lastFile untouched for the reads
            ' below.
            Dim cancelDate As Date = lastDate, cancelFile As String = lastFile
            Assert.Equal(0, FITGetAllRecords(watch, cancelDate, cancelFile, Path.Combine(root, "out.csv"), TLConstants.FitRecordTypes.Scale, status))
            Assert.Equal("w1.fit", cancelFile)
        End Using
        Assert.True(FITNewRecordsPresent(watch, lastDate, lastFile))
        Assert.Equal(3, ReadAll(watch, lastDate, lastFile).Length)
        ' lastDate ends one second after w2.fit's write time of T2 plus one minute.
        Assert.Equal({"w2.fit", T2.AddMinutes(1).AddSeconds(1).ToString}, {lastFile, lastDate.ToString})
        Assert.False(FITNewRecordsPresent(watch, lastDate, lastFile))
        Assert.Empty(ReadAll(watch, lastDate, lastFile))

        ' The last file rewritten with one more weigh-in: only that one is new.
        Dim t As Long = Fts(T2.AddHours(1))
        ' w2.fit is rewritten with its old weigh-in at T2 plus one at T2 + 1 h, and given a later
        ' write time.
        Call New FitWriter().Def(0, 30, {{253, 4, &H86}, {0, 2, &H84}}).Msg(0, Fts(T2), 7100).Msg(0, t, 7050) _
            .Save(Path.Combine(dev, "Weight", "w2.fit"), T2.AddHours(2))
        Assert.True(FITNewRecordsPresent(watch, lastDate, lastFile))
        ' Only the later weigh-in comes back: record type 1, its FIT timestamp, 7050 as 70.5 kg,
        ' then empty places for the values not in the file.
        Assert.Equal({"1;" & t & ";70.5;;;;;;;;;;;"}, ReadAll(watch, lastDate, lastFile))
    End Sub

    <Fact>
    Public Sub FillMeasurementSetsDateWeightAndOnlyTheFieldsGiven()
        Dim table As New DataTable
        For Each c In {"MeasDateTime", "Weight", "BasalMetabolicRate", "BodyFatPercent", "BodyWaterPercent", "DailyCalorieIntake", "MetabolicAge",
                       "MuscleMass", "PhysiqueRating", "VisceralFatRating", "BoneMass"}
            table.Columns.Add(c, If(c = "MeasDateTime", GetType(Date), GetType(Single)))
        Next
        ' Each column gets a distinct marker so the asserts show which columns changed.
        table.Rows.Add(#1/1/2000#, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10)
        Dim bs As New BindingSource With {.DataSource = table}
        Dim row As DataRow = table.Rows(0)

        ' Record type 2 is not a measurement: the result is False and the row is unchanged.
        Assert.False(FITFillMeasurement("2;Anna;;0;34;172", bs))
        ' Type 1 with an empty weight gives False, and Weight stays 1.
        Assert.False(FITFillMeasurement("1;" & Fts(T1) & ";", bs))
        Assert.Equal(1.0F, row("Weight"))
        ' Only the date and weight change; the other markers stay.
        Assert.True(FITFillMeasurement("1;" & Fts(T1) & ";80.5;;;;;;;;;;;", bs))
        ' EndEdit commits the pending edit to the row before it is read.
        bs.EndEdit()
        Assert.Equal({T1.ToString, "80.5", "2", "3", "4", "5", "6", "7", "8", "9", "10"}, row.ItemArray.Select(Function(v) v.ToString).ToArray())
        ' Places after the weight map to fat 20.5, water 55.5, muscle 40, basal 1500, daily intake
        ' 2200, physique 6, metabolic age 30, visceral 9 and bone 3.5. The two empty places set
        ' nothing.
        Assert.True(FITFillMeasurement("1;" & Fts(T2) & ";80;20.5;55.5;;40;;1500;2200;6;30;9;3.5", bs))
        bs.EndEdit()
        Assert.Equal({T2.ToString, "80", "1500", "20.5", "55.5", "2200", "30", "40", "6", "9", "3.5"}, row.ItemArray.Select(Function(v) v.ToString).ToArray())
    End Sub

    <Fact>
    Public Sub CorruptFileGivesNoLines()
        Dim dev As String = Device("5000")
        Dim good As String = Path.Combine(dev, "Weight", "w1.fit")
        Call New FitWriter().Def(0, 30, {{253, 4, &H86}, {0, 2, &H84}}).Msg(0, Fts(T1), 7000).Save(good, T1.AddMinutes(1))
        Dim bytes = IO.File.ReadAllBytes(good)
        ' Changes the weight's low byte just before the two-byte file CRC, so the stored CRC no
        ' longer matches.
        bytes(bytes.Length - 4) = bytes(bytes.Length - 4) Xor &H55
        IO.File.WriteAllBytes(good, bytes)
        ' Writing the bytes moved the write time, so it is set back.
        IO.File.SetLastWriteTime(good, T1.AddMinutes(1))
        ' A data message whose local type was never defined.
        Call New FitWriter().Msg(0).Save(Path.Combine(dev, "Weight", "w2.fit"), T2, False)

        Dim lastDate As Date = #1/1/1990#, lastFile As String = ""
        Dim watch As New clsWatch("", "5000", dev, Now, "", "", -1, "", "")
        Assert.Empty(ReadAll(watch, lastDate, lastFile))
        ' Neither file gives a line, yet lastFile still moves on to w2.fit.
        Assert.Equal("w2.fit", lastFile)
    End Sub

End Class
