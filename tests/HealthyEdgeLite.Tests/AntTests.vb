Imports HealthyEdgeLite.clsCollectorMeasurement
Imports Fmt = HealthyEdgeLite.TLConstants.CollectorMeasurementFormats

Public Class AntTests

    ''' <summary>A packet as a slot holds it: the channel byte (sequence bits 5-6, last bit 7), then 8 data bytes.</summary>
    Private Shared Function Pkt(header As Integer, ParamArray data() As Integer) As Byte()
        ' Index 0 holds the channel byte and 1 to 8 hold the data. Data bytes that are not given
        ' stay 0.
        Dim p(8) As Byte
        p(0) = CByte(header)
        For i As Integer = 0 To data.Length - 1
            p(i + 1) = CByte(data(i))
        Next
        Return p
    End Function

    ''' <summary>Cuts raw measurement bytes into packets with sequence 0, 1, 2, 3, 1, ... and the last bit on the final one.</summary>
    Private Shared Function Burst(raw() As Byte) As List(Of Byte())
        Dim packets As New List(Of Byte())
        ' (raw.Length + 7) \ 8 rounds up, so a 40-byte MCDII measurement gives 5 packets. A final
        ' packet shorter than 8 bytes keeps zero padding.
        For n As Integer = 0 To (raw.Length + 7) \ 8 - 1
            Dim p(8) As Byte
            ' Sequence 0 is used only for the first packet, then 1, 2, 3 cycle: n=1 gives &H20,
            ' n=3 gives &H60 and n=4 gives &H20 again. The last bit &H80 is set once (n+1)*8
            ' reaches the length, so with 40 bytes packet 4 gets &HA0.
            p(0) = CByte(If(n = 0, 0, ((n - 1) Mod 3 + 1) * &H20) Or If((n + 1) * 8 >= raw.Length, &H80, 0))
            ' Copies 8 bytes, or fewer for the last packet when the length is not a multiple of 8.
            Array.Copy(raw, n * 8, p, 1, Math.Min(8, raw.Length - n * 8))
            packets.Add(p)
        Next
        Return packets
    End Function

    ''' <summary>
    ''' Little-endian, low byte first: 7250 (&amp;H1C52) is stored as &amp;H52, &amp;H1C.
    ''' </summary>
    Private Shared Sub SetWord(raw() As Byte, offset As Integer, value As Integer)
        raw(offset) = CByte(value And &HFF)
        raw(offset + 1) = CByte((value >> 8) And &HFF)
    End Sub

    ''' <summary>An MCDII measurement: number, reply count, time word, March 5 2024, weight and fat; water sent as the no-value marker.</summary>
    Private Shared Function McdII(number As Integer, qty As Integer, timeWord As Integer, weight As Integer) As List(Of Byte())
        Dim raw(39) As Byte
        ' The low byte of the number goes at 1 and the high byte at 3, so &H104 puts 4 in raw(1)
        ' and 1 in raw(3).
        raw(1) = CByte(number And &HFF) : raw(3) = CByte(number >> 8)
        SetWord(raw, 4, qty)
        SetWord(raw, 10, timeWord)             ' MeasTime
        SetWord(raw, 12, &H305)                ' MeasDate: month 3, day 5
        raw(14) = 24                           ' MeasDateYear
        SetWord(raw, 18, weight)               ' Weight, hundredths
        SetWord(raw, 22, 235)                  ' BodyFatPercent, tenths
        SetWord(raw, 24, &HFFFF)               ' BodyWaterPercent: no value
        Return Burst(raw)
    End Function

    ''' <summary>
    ''' Passes every packet to AddData in order and ignores whether each one is accepted.
    ''' readTimestamp defaults to 0.
    ''' </summary>
    Private Shared Function Feed(format As Fmt, packets As IEnumerable(Of Byte()), Optional readTimestamp As Integer = 0) As clsCollectorMeasurement
        Dim m As New clsCollectorMeasurement(format, readTimestamp)
        For Each p In packets
            m.AddData(p)
        Next
        Return m
    End Function

    Private Shared Function Closing(reason As Integer, qty As Integer) As Byte()
        ' Header &H80 is sequence 0 with the last bit set, so the reply is a whole measurement in
        ' one packet. qty goes little-endian into data bytes 5 and 6, and reason into byte 7.
        Return Pkt(&H80, 0, 0, 0, &H80, qty And &HFF, qty >> 8, reason, 0)
    End Function

    ' --- the reading routine on the stand-in -------------------------------------------------

    Private Shared Function WriteCapture(packets As IEnumerable(Of Byte())) As String
        ' The GUID keeps each capture file apart. The file is left in the temp folder afterwards.
        Dim file As String = Path.Combine(Path.GetTempPath(), "hel-ant-" & Guid.NewGuid.ToString("N") & ".txt")
        ' A first line beginning with '#', then one line per packet as space-separated two-digit
        ' hex bytes.
        IO.File.WriteAllLines(file, {"# two MCDII measurements and a closing reply"}.Concat(
                              packets.Select(Function(p) String.Join(" ", p.Select(Function(b) b.ToString("X2"))))))
        Return file
    End Function

    Private Shared Function TwoReadingsCapture() As String
        Dim packets As New List(Of Byte())
        ' Sequence bits &H40 with no sequence-0 packet before them, so this packet cannot begin a
        ' measurement.
        packets.Add(Pkt(&H40, 9, 9, 9, 9, 9, 9, 9, 9))               ' a stray packet: the routine resyncs
        ' Both readings announce 2 replies, and the closing reply after them also carries 2.
        packets.AddRange(McdII(0, 2, &H546B, 7250))
        packets.AddRange(McdII(1, 2, &H9A5E, 7310))
        packets.Add(Closing(MEAS_REPLY_DONE_NO_MORE_MEASUREMENTS, 2))
        packets.AddRange(McdII(2, 3, &H546B, 8000))                    ' after the closing reply: not read
        Return WriteCapture(packets)
    End Function

    <Fact>
    Public Sub ReadScaleSavesEachReadingAsANewMeasurement()
        ' ReadScale stores readings through frmMain's measurement dataset, so the test needs a
        ' real database file and a user. gdDatabaseFilename is global, so it is pointed at this
        ' file.
        Dim file As String = Path.Combine(Path.GetTempPath(), "hel-ant-" & Guid.NewGuid.ToString("N") & ".sdf")
        Assert.True(CreateDatabase(file))
        gdDatabaseFilename = file
        Dim userID As Long = CreateNewUser(1, file)
        ' ReadScale reads its packets from the file named in ANT_CAPTURE.
        Environment.SetEnvironmentVariable("ANT_CAPTURE", TwoReadingsCapture())
        Using main As New frmMain
            main.Show()
            Application.DoEvents()
            main.ReadScale()
            ' Sorted by date, so the 9:41:30 reading (73.1) comes first although it was received
            ' second.
            Dim rows = main.Measurements.Dataset.Tables("Measurements").Rows.Cast(Of DataRow).OrderBy(Function(r) r("MeasDateTime")).ToList()
            Assert.Equal(2, rows.Count)
            Assert.All(rows, Sub(r) Assert.Equal(CInt(TLConstants.MeasurementSource.ANTScale), CInt(r("Source"))))
            Assert.Equal({73.1F, 72.5F}, rows.Select(Function(r) CSng(r("Weight"))))
            Assert.Equal(#3/5/2024 9:41:30 AM#, CDate(rows(0)("MeasDateTime")))
            Assert.Equal(23.5F, CSng(rows(1)("BodyFatPercent")))
            ' Stored as the scale sent it, so the first reading's change reads 0.
            Assert.Equal({"73.1", "0"}, {"Weight", "WeightChange"}.Select(Function(c) main.gridMeasurements.Rows(0).Cells(c).FormattedValue))
            ' The &HFFFF water marker, which decodes to 0, is stored as NULL.
            Assert.True(IsDBNull(rows(1)("BodyWaterPercent")))
            main.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ReadScaleKeepsTheNewRowsDateForAFormatWithoutOne()
        Dim file As String = Path.Combine(Path.GetTempPath(), "hel-ant-" & Guid.NewGuid.ToString("N") & ".sdf")
        Assert.True(CreateDatabase(file))
        gdDatabaseFilename = file
        CreateNewUser(1, file)
        ' First packet: height &H06DB = 1755 in data bytes 4 and 5. The second packet, with
        ' sequence 1, completes a HeightRod measurement.
        Environment.SetEnvironmentVariable("ANT_CAPTURE", WriteCapture({Pkt(&H0, 0, &H80, 0, &HDB, &H6, 0, 0, 0), Pkt(&H20, 0, 0, 0, 0, 0, 0, 0, 0)}))
        ' The format is a shared user setting, so the Finally block puts it back to MCDII even if
        ' an assertion fails.
        Global.HealthyEdgeLite.My.MySettings.Default.ANTMeasurementFormat = Fmt.HeightRod
        Try
            Using main As New frmMain
                main.Show()
                Application.DoEvents()
                main.ReadScale()
                Dim row As DataRow = main.Measurements.Dataset.Tables("Measurements").Rows.Cast(Of DataRow).Single()
                Assert.Equal(1755.0F, CSng(row("Height")))
                ' HeightRod carries no date, so the row keeps the time it was created.
                Assert.InRange(CDate(row("MeasDateTime")), Now.AddMinutes(-1), Now)
                main.Close()
            End Using
        Finally
            Global.HealthyEdgeLite.My.MySettings.Default.ANTMeasurementFormat = Fmt.MCDII
        End Try
    End Sub

    <Fact>
    Public Sub ReadingRoutineKeepsTheValidMeasurementsUntilTheClosingReply()
        Environment.SetEnvironmentVariable("ANT_CAPTURE", TwoReadingsCapture())
        Dim watch = Stopwatch.StartNew()
        ' 20000 is the timeout in milliseconds. The check below expects the closing reply to end
        ' reading well before then.
        Dim readings = ReadScaleMeasurements(Fmt.MCDII, 20000)
        Assert.True(watch.ElapsedMilliseconds < 10000, "stops on the closing reply, not the timeout")
        ' Readings come back in the order received: measurement 0 (72.5 at 10:35:22), then
        ' measurement 1 (73.1 at 9:41:30). The stray packet and the reading after the closing
        ' reply are not among them.
        Assert.Equal({72.5F, 73.1F}, readings.Select(Function(m) m.Weight))
        Assert.Equal({#3/5/2024 10:35:22 AM#, #3/5/2024 9:41:30 AM#}, readings.Select(Function(m) m.MeasurementDate))
        Assert.Equal(clsANT.EVENT_CHANNEL_CLOSED, CInt(gaLastEvent))
    End Sub

    <Fact>
    Public Sub ReadingRoutineSaysNoStickWithoutTheDriver()
        ' An unset variable and a path to a missing file both make ReadScaleMeasurements return
        ' Nothing.
        Environment.SetEnvironmentVariable("ANT_CAPTURE", Nothing)
        Assert.Null(ReadScaleMeasurements(Fmt.MCDII, 1000))
        Environment.SetEnvironmentVariable("ANT_CAPTURE", Path.Combine(Path.GetTempPath(), "no-such-capture.txt"))
        Assert.Null(ReadScaleMeasurements(Fmt.MCDII, 1000))
    End Sub

    ' --- DefaultChannelEventFunc -------------------------------------------------------------

    <Fact>
    Public Sub ChannelEventFillsTheLowestFreeSlotAndDropsWhenFull()
        Const S As Integer = clsANT.ANT_EVENT_BUFFER_SIZE
        ' A slot whose first byte is &HFF counts as free, so filling the buffer with &HFF empties
        ' every slot.
        For i As Integer = 0 To gaBroadcastEventData.Length - 1 : gaBroadcastEventData(i) = &HFF : Next
        Pkt(&H20, 1, 2, 3, 4, 5, 6, 7, 8).CopyTo(gaEventData, 0)
        clsANT.DefaultChannelEventFunc(0, clsANT.EVENT_RX_BURST_PACKET)
        ' A broadcast is buffered like a burst packet. Slot 0 is taken, so it goes into slot 1 at
        ' offset S.
        clsANT.DefaultChannelEventFunc(0, clsANT.EVENT_RX_BROADCAST)
        Assert.Equal(Pkt(&H20, 1, 2, 3, 4, 5, 6, 7, 8), gaBroadcastEventData.Take(9).ToArray())
        Assert.Equal(&H20, CInt(gaBroadcastEventData(S)))
        ' Freeing slot 0 makes it the lowest free slot again, so the next packet lands there and
        ' not in slot 2.
        gaBroadcastEventData(0) = &HFF
        gaEventData(0) = &H40
        clsANT.DefaultChannelEventFunc(0, clsANT.EVENT_RX_BURST_PACKET)
        Assert.Equal(&H40, CInt(gaBroadcastEventData(0)))
        Assert.Equal(&HFF, CInt(gaBroadcastEventData(2 * S)))

        clsANT.DefaultChannelEventFunc(0, clsANT.EVENT_RX_FAIL)              ' not a packet: nothing buffered
        Assert.Equal(&HFF, CInt(gaBroadcastEventData(2 * S)))
        ' With slots 0 and 1 taken, these 62 packets fill slots 2 to 63. After that the test
        ' expects no free slot.
        For n As Integer = 2 To 63 : clsANT.DefaultChannelEventFunc(0, clsANT.EVENT_RX_BURST_PACKET) : Next
        Dim full = gaBroadcastEventData.ToArray()
        gaEventData(0) = &H60
        ' Even a dropped packet updates gaLastEventChannel and gaLastEvent, which are checked
        ' below with channel 3.
        clsANT.DefaultChannelEventFunc(3, clsANT.EVENT_RX_BURST_PACKET)
        Assert.Equal(full, gaBroadcastEventData)                           ' dropped
        Assert.Equal(3, CInt(gaLastEventChannel))
        Assert.Equal(clsANT.EVENT_RX_BURST_PACKET, CInt(gaLastEvent))
    End Sub

    ' --- clsCollectorMeasurement, MCDII ------------------------------------------------------

    <Fact>
    Public Sub McdIIDecodesAMeasurementCompleteOnTheLastPacketBit()
        ' Number &H104 exercises both bytes of the number. qty 65535 means no count.
        Dim packets = McdII(&H104, 65535, &H546B, 7250)
        Dim m As New clsCollectorMeasurement(Fmt.MCDII, 0)
        For Each p In packets
            ' MeasureComplete stays False until the packet with the last bit, here the fifth one.
            Assert.False(m.MeasureComplete)
            Assert.True(m.AddData(p))
        Next
        Assert.True(m.MeasureComplete And m.Valid)
        Assert.Equal(&H104, m.MeasurementNumber)
        Assert.Equal(-1, m.QtySent)                                        ' 65535: no count
        Assert.Equal(MEAS_REPLY_STATUS.MEAS_REPLY_OK, m.MeasurementStatus)
        Assert.Equal(72.5F, m.Weight)
        Assert.Equal(23.5F, m.PercentFat)
        Assert.Equal(0F, m.PercentWater)                                   ' &HFFFF marker
        ' Splitting &H546B 5/6/5 gives 10, 35 and 11. Doubling the 11 seconds gives 22.
        Assert.Equal(#3/5/2024 10:35:22 AM#, m.MeasurementDate)            ' time word split 5/6/5, seconds doubled
        ' Splitting &H9A5E 5/6/5 gives 19, 18 and 30, and 30 doubled is 60, which is out of range.
        ' Split 4/6/6, the same word gives 9, 41 and 30.
        Assert.Equal(#3/5/2024 9:41:30 AM#, Feed(Fmt.MCDII, McdII(0, 1, &H9A5E, 1)).MeasurementDate) ' out of range: 4/6/6
    End Sub

    <Fact>
    Public Sub McdIIRefusesAPacketOutOfOrderAndEverythingAfterIt()
        Dim packets = McdII(0, 1, &H546B, 7250)
        Dim m As New clsCollectorMeasurement(Fmt.MCDII, 0)
        Assert.True(m.AddData(packets(0)))
        ' packets(2) carries sequence &H40 where &H20 is due, so AddData refuses it.
        Assert.False(m.AddData(packets(2)))
        ' Once one packet has been refused, even the packet that is due is refused.
        Assert.False(m.AddData(packets(1)))
        For Each p In packets.Skip(2) : m.AddData(p) : Next
        Assert.False(m.MeasureComplete Or m.Valid)
        Assert.False(New clsCollectorMeasurement(Fmt.MCDII, 0).AddData(packets(1)))  ' a measurement starts with sequence 0
    End Sub

    <Theory>
    <InlineData(MEAS_REPLY_DONE_NO_USER_MATCH, 3, MEAS_REPLY_STATUS.MEAS_REPLY_NO_USER_MATCH)>
    <InlineData(MEAS_REPLY_DONE_NO_MORE_MEASUREMENTS, 0, MEAS_REPLY_STATUS.MEAS_REPLY_NONE)>
    <InlineData(MEAS_REPLY_DONE_NO_MORE_MEASUREMENTS, 3, MEAS_REPLY_STATUS.MEAS_REPLY_LAST)>
    <InlineData(7, 3, MEAS_REPLY_STATUS.MEAS_REPLY_OK)>
    Public Sub McdIIClosingReplyIsCompleteButNotValid(reason As Integer, qty As Integer, status As MEAS_REPLY_STATUS)
        ' A lone Closing packet is a whole measurement. Its status depends on the reason and on
        ' whether qty is 0.
        Dim m = Feed(Fmt.MCDII, {Closing(reason, qty)})
        Assert.True(m.MeasureComplete)
        Assert.False(m.Valid)
        Assert.Equal(status, m.MeasurementStatus)
        Assert.Equal(qty, m.QtySent)
    End Sub

    ' --- MicroDisplay -------------------------------------------------------------------------

    Private Shared Function MicroDisplay(flags As Integer, battery As Integer, checksumOff As Integer) As List(Of Byte())
        Dim packets As New List(Of Byte()) From {
            Pkt(&H0, 0, flags, 0, 7, battery, 0, 0, 0),
            Pkt(&H20, &H52, &H1C, &H2E, &H9, &HFF, &HFF, &HFE, &HFF),       ' weight 7250, fat 2350, water and muscle: no value
            Pkt(&H40, 5, &HD0, &H7, 40, &HFA, 0, 9, 0)}                      ' physique 5, 2000 kcal, age 40, bone 250, VFL 9
        ' Sum of the data bytes of all three packets, taken while the checksum byte packets(2)(8)
        ' is still 0.
        Dim sum As Integer = packets.Sum(Function(p) p.Skip(1).Sum(Function(b) CInt(b)))
        ' Makes all the data bytes sum to &HFF modulo 256. Adding 256*64 keeps the value positive
        ' before Mod, because the sum is at most 24*255. A checksumOff of 1 puts the sum off by
        ' one.
        packets(2)(8) = CByte((&HFF - sum + checksumOff + 256 * 64) Mod 256)
        Return packets
    End Function

    <Theory>
    <InlineData(&H3, 100, 0, True, MEAS_REPLY_STATUS.MEAS_REPLY_OK)>
    <InlineData(&H83, 100, 0, True, MEAS_REPLY_STATUS.MEAS_REPLY_LAST)>
    <InlineData(&H7F, 100, 0, True, MEAS_REPLY_STATUS.MEAS_REPLY_NONE)>
    <InlineData(&H3, 255, 0, False, MEAS_REPLY_STATUS.MEAS_REPLY_OK)>
    <InlineData(&H3, 100, 1, False, MEAS_REPLY_STATUS.MEAS_REPLY_OK)>
    Public Sub MicroDisplayNeedsBatteryAndChecksum(flags As Integer, battery As Integer, checksumOff As Integer, valid As Boolean, status As MEAS_REPLY_STATUS)
        Dim m = Feed(Fmt.MicroDisplay, MicroDisplay(flags, battery, checksumOff))
        Assert.True(m.MeasureComplete)
        Assert.Equal(valid, m.Valid)
        Assert.Equal(status, m.MeasurementStatus)
        ' Only flags &H83 gives a reply count, 4. The other flags give -1.
        Assert.Equal(If(flags = &H83, 4, -1), m.QtySent)
        ' Weight 7250 and fat 2350 are in hundredths, bone 250 gives 2.5, and the water and muscle
        ' markers decode to 0.
        Assert.Equal({72.5F, 23.5F, 0F, 0F, 5.0F, 2000.0F, 40.0F, 2.5F, 9.0F},
                     {m.Weight, m.PercentFat, m.PercentWater, m.MuscleMass, m.PhysiqueRating, m.DailyCalorieIntake, m.MetabolicAge, m.BoneMass, m.VFL})
        Assert.Equal(0F, m.FatMass)                                        ' not carried by this format
    End Sub

    ' --- BraraviaKey, BraraviaKey2 -----------------------------------------------------------

    <Theory>
    <InlineData(Fmt.BraraviaKey, &H2, 0, True, 1200)>
    <InlineData(Fmt.BraraviaKey2, &H0, 0, True, 400)>
    <InlineData(Fmt.BraraviaKey, &H1, 0, False, -1)>
    <InlineData(Fmt.BraraviaKey, &H0, 1, False, 1200)>
    Public Sub BraraviaKeyFlagsChecksumAndDate(format As Fmt, flags As Integer, checksumOff As Integer, valid As Boolean, secondsAgo As Integer)
        Dim raw(23) As Byte
        raw(1) = 4 : raw(4) = CByte(flags) : raw(8) = 90                  ' number 4, flags, battery
        SetWord(raw, 9, 400)                                               ' device timestamp 400
        SetWord(raw, 12, 7250) : SetWord(raw, 14, 2350) : SetWord(raw, 16, &HFFFF)
        ' Sum of all 24 bytes while raw(23) is still 0. The next line brings the total to &HFF
        ' modulo 256 unless checksumOff is 1.
        Dim sum As Integer = raw.Sum(Function(b) CInt(b))
        raw(23) = CByte((&HFF - sum + checksumOff + 256 * 64) Mod 256)
        ' readTimestamp is 1000 and the device timestamp is 400. The InlineData rows expect the
        ' measurement date to be 1200 seconds old for BraraviaKey and 400 for BraraviaKey2.
        Dim m = Feed(format, Burst(raw), 1000)
        Assert.True(m.MeasureComplete)
        Assert.Equal(valid, m.Valid)
        ' Flags 1 produces no measurement, so the values and the date are not checked.
        If flags = 1 Then
            Assert.Equal(MEAS_REPLY_STATUS.MEAS_REPLY_NONE, m.MeasurementStatus)
            Return
        End If
        ' Flags 2 gives a reply count of 5, and flags 0 gives none.
        Assert.Equal(If(flags = 2, 5, -1), m.QtySent)
        Assert.Equal({72.5F, 23.5F, 0F}, {m.Weight, m.PercentFat, m.PercentWater})
        Assert.InRange((Now - m.MeasurementDate).TotalSeconds, secondsAgo - 5, secondsAgo + 5)
    End Sub

    ' --- HeightRod ----------------------------------------------------------------------------

    <Theory>
    <InlineData(&H2, 1234, True, MEAS_REPLY_STATUS.MEAS_REPLY_OK)>
    <InlineData(&H82, 1234, True, MEAS_REPLY_STATUS.MEAS_REPLY_LAST)>
    <InlineData(&H7F, 1234, False, MEAS_REPLY_STATUS.MEAS_REPLY_NONE)>
    <InlineData(&H2, 65535, True, MEAS_REPLY_STATUS.MEAS_REPLY_OK)>
    Public Sub HeightRodCompletesOnTheSecondPacket(flags As Integer, height As Integer, valid As Boolean, status As MEAS_REPLY_STATUS)
        Dim m As New clsCollectorMeasurement(Fmt.HeightRod, 0)
        ' Height goes little-endian into data bytes 4 and 5. A height of 65535 decodes as 0, and
        ' the measurement stays valid.
        m.AddData(Pkt(&H0, 0, flags, 0, height And &HFF, height >> 8, 0, 0, 0))
        Assert.False(m.MeasureComplete)
        m.AddData(Pkt(&H20, 0, 0, 0, 0, 0, 0, 0, 0))
        Assert.True(m.MeasureComplete)
        ' Flags &H7F makes the measurement invalid with no status, and &H82 marks it as the last
        ' reply.
        Assert.Equal(valid, m.Valid)
        Assert.Equal(status, m.MeasurementStatus)
        Assert.Equal(If(height = 65535, 0, height), CInt(m.Height))
    End Sub

End Class
