' Assembles one measurement from a run of reply packets and exposes its values, for four packet
' formats chosen once in New: MicroDisplay, MCDII, BraraviaKey (with its BraraviaKey2 variant) and
' HeightRod. The caller passes packets to AddData in arrival order. Each call checks the packet's
' two-bit sequence number against PacketNumber, decodes status, counts, timestamp and measurement
' date, and finally sets MeasureComplete. Valid then applies the format's own acceptance test.
' MCDII and BraraviaKey keep every payload byte in RawData and the read-only properties decode
' 16-bit slots from it on demand, while MicroDisplay and HeightRod store decoded values in fields
' as packets arrive. PacketNumber, Checksum, DataCount, RawData and ReadTimestamp carry state from
' one AddData call to the next, and PacketNumber never returns to 0, so an object holds a single
' measurement.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Public Class clsCollectorMeasurement
    Implements IDisposable

    ''' <summary>
    ''' Reply status kept in MeasurementStatus. New sets MEAS_REPLY_OK, and AddData moves it to
    ''' MEAS_REPLY_NONE, MEAS_REPLY_LAST or MEAS_REPLY_NO_USER_MATCH depending on the flags in the
    ''' first packet; an ordinary measurement keeps MEAS_REPLY_OK.
    ''' </summary>
    Public Enum MEAS_REPLY_STATUS
        MEAS_REPLY_OK
        MEAS_REPLY_NO_MORE
        MEAS_REPLY_NO_USER_MATCH
        MEAS_REPLY_LAST
        MEAS_REPLY_NONE
    End Enum
    ''' <summary>
    ''' Bit 15 of MeasurementNumber marks a closing reply that carries a status code instead of a
    ''' measurement. MCDII replies set it themselves, while BraraviaKey and HeightRod force
    ''' MeasurementNumber to &amp;H8000 (the same value) for their "no measurements" case. Valid
    ''' rejects any measurement with the bit set for those formats.
    ''' </summary>
    Public Const MEAS_REPLY_DONE_FLAG As Integer = &H8000
    ''' <summary>
    ''' Codes read from RawData(6) of a closing MCDII reply: 1 gives MEAS_REPLY_NO_USER_MATCH, and 2
    ''' gives MEAS_REPLY_NONE when QtySent is 0 and MEAS_REPLY_LAST otherwise.
    ''' </summary>
    Public Const MEAS_REPLY_DONE_NO_USER_MATCH As Integer = 1
    'Transmission complete...  Not all new measurements transmitted
    Public Const MEAS_REPLY_DONE_NO_MORE_MEASUREMENTS As Integer = 2

    Public Const PAGE_MEASUREMENT3_TRANSMIT_INFO_NO_MEASUREMENTS As Integer = 1
    Public Const PAGE_MEASUREMENT3_TRANSMIT_INFO_LAST_MEASUREMENT As Integer = 2
    Public Const MEASUREMENT3_Status As Integer = 0
    Public Const MEASUREMENT3_DeviceModelLSB As Integer = 1
    Public Const MEASUREMENT3_DeviceModelMSB As Integer = 2
    Public Const MEASUREMENT3_BatteryData As Integer = 3
    Public Const MEASUREMENT3_TimestampLSB As Integer = 4
    Public Const MEASUREMENT3_TimestampMid As Integer = 5
    Public Const MEASUREMENT3_TimestampMSB As Integer = 6


    ''' <summary>
    ''' MCDII slot numbers. Member n names the 16-bit little-endian value at RawData(n * 2 + 6) and
    ''' n * 2 + 7. So Version (0) is bytes 6-7, MeasTime (2) is bytes 10-11, MeasDate (3) is bytes
    ''' 12-13 and MeasDateYear (4) starts at byte 14, the same bytes AddData decodes into
    ''' MeasurementDate. The ordering is the wire layout, so inserting or moving a member shifts
    ''' every later slot; Spare8 (69) ends at byte 145.
    ''' </summary>
    Enum COLL_MEAS_MCDII_DATA_INDEX
        COLL_MEAS_Version = 0
        COLL_MEAS_State
        COLL_MEAS_MeasTime
        COLL_MEAS_MeasDate
        COLL_MEAS_MeasDateYear
        COLL_MEAS_Device
        COLL_MEAS_Weight
        COLL_MEAS_Impedance
        COLL_MEAS_BodyFatPercent
        COLL_MEAS_BodyWaterPercent
        COLL_MEAS_MuscleMass
        COLL_MEAS_BoneMass
        COLL_MEAS_DailyCalorieIntake
        COLL_MEAS_MetabolicAge
        COLL_MEAS_PhysiqueRating
        COLL_MEAS_VisceralFatRating
        COLL_MEAS_BodyFatRange
        COLL_MEAS_BodyWaterMass
        COLL_MEAS_FatMass
        COLL_MEAS_FatFreeMass
        COLL_MEAS_BodyMassIndex
        COLL_MEAS_BasalMetabolicRate
        COLL_MEAS_ImpedanceRL
        COLL_MEAS_BodyFatPercentRL
        COLL_MEAS_FatMassRL
        COLL_MEAS_FatFreeMassRL
        COLL_MEAS_MuscleMassRL
        COLL_MEAS_ImpedanceLL
        COLL_MEAS_BodyFatPercentLL
        COLL_MEAS_FatMassLL
        COLL_MEAS_FatFreeMassLL
        COLL_MEAS_MuscleMassLL
        COLL_MEAS_ImpedanceRA
        COLL_MEAS_BodyFatPercentRA
        COLL_MEAS_FatMassRA
        COLL_MEAS_FatFreeMassRA
        COLL_MEAS_MuscleMassRA
        COLL_MEAS_ImpedanceLA
        COLL_MEAS_BodyFatPercentLA
        COLL_MEAS_FatMassLA
        COLL_MEAS_FatFreeMassLA
        COLL_MEAS_MuscleMassLA
        COLL_MEAS_ImpedanceTrunk
        COLL_MEAS_BodyFatPercentTrunk
        COLL_MEAS_FatMassTrunk
        COLL_MEAS_FatFreeMassTrunk
        COLL_MEAS_MuscleMassTrunk
        COLL_MEAS_BPSystolic
        COLL_MEAS_BPDiastolic
        COLL_MEAS_BPPulse
        COLL_MEAS_BPActivityLevel
        COLL_MEAS_PedSteps
        COLL_MEAS_PedAerobicSteps
        COLL_MEAS_PedAerobicTime
        COLL_MEAS_PedTotalSteps
        COLL_MEAS_PedCalories
        COLL_MEAS_PedDistance
        COLL_MEAS_PedPulse
        COLL_MEAS_PedPulse2
        COLL_MEAS_PedPulseMax
        COLL_MEAS_PedStepTime
        COLL_MEAS_PedTotalTime
        COLL_MEAS_Spare1
        COLL_MEAS_Spare2
        COLL_MEAS_Spare3
        COLL_MEAS_Spare4
        COLL_MEAS_Spare5
        COLL_MEAS_Spare6
        COLL_MEAS_Spare7
        COLL_MEAS_Spare8
    End Enum

    ''' <summary>
    ''' Bytes 0-5 of RawData hold the MCDII reply header that AddData reads directly (bytes 1 and 3
    ''' for MeasurementNumber, 4 and 5 for QtySent), so slot 0 begins at byte 6. On a closing reply,
    ''' byte 6 is read as the status code instead.
    ''' </summary>
    Public Const MCDII_DATA_START_OFFSET As Integer = 6

    ''' <summary>
    ''' A separate layout for BraraviaKey data, read at n * 2 + 12. Names match the MCDII enum but
    ''' numbers differ (Weight is 6 there, 0 here), so each getter must pass a member of this enum.
    ''' </summary>
    Enum COLL_BraraviaKey_DATA_INDEX
        COLL_MEAS_Weight
        COLL_MEAS_BodyFatPercent
        COLL_MEAS_BodyWaterPercent
        COLL_MEAS_MuscleMass
        COLL_MEAS_PhysiqueRating
        COLL_MEAS_DailyCalorieIntake
        COLL_MEAS_MetabolicAge
        COLL_MEAS_BoneMass
        COLL_MEAS_VisceralFatRating
        COLL_MEAS_FatMass
        COLL_MEAS_FatFreeMass
        COLL_MEAS_BodyWaterMass
        COLL_MEAS_BodyMassIndex
        COLL_MEAS_BasalMetabolicRate
        COLL_MEAS_BodyFatPercentRA
        COLL_MEAS_BodyFatPercentLA
        COLL_MEAS_BodyFatPercentRL
        COLL_MEAS_BodyFatPercentLL
        COLL_MEAS_BodyFatPercentTrunk
        COLL_MEAS_MuscleMassRA
        COLL_MEAS_MuscleMassLA
        COLL_MEAS_MuscleMassRL
        COLL_MEAS_MuscleMassLL
        COLL_MEAS_MuscleMassTrunk
    End Enum

    ''' <summary>
    ''' BraraviaKey fields start after the model (bytes 6-7), battery (8) and timestamp (9-11).
    ''' </summary>
    Public Const BRARAVIA_KEY_DATA_START_OFFSET As Integer = 12

    ''' <summary>
    ''' Fixed in New. Every branch in AddData, Valid and the properties switches on it, and a format
    ''' none of them matches gets no parsing, a False from AddData and zero from the getters.
    ''' </summary>
    Private [MeasurementFormat] As TLConstants.CollectorMeasurementFormats
    ''' <summary>
    ''' PacketNumber is the sequence number the next packet must carry (0-3, or 15 after a
    ''' mismatch). ReadTimestamp is the device counter at read time, supplied to New and used to
    ''' back-date MicroDisplay and BraraviaKey measurements.
    ''' </summary>
    Private [PacketNumber], [ReadTimestamp] As Integer
    ''' <summary>
    ''' Filled directly by AddData for MicroDisplay (one byte) and BraraviaKey (two bytes);
    ''' DeviceModel returns it for those formats.
    ''' </summary>
    Public [locDeviceModel] As Integer
    ''' <summary>
    ''' Running 16-bit sum of payload bytes for MicroDisplay and BraraviaKey; Valid requires its low
    ''' byte to be &amp;HFF.
    ''' </summary>
    Private [Checksum] As Long
    ''' <summary>
    ''' Set by AddData once the final packet of the measurement has been read; Valid returns False
    ''' until it is True.
    ''' </summary>
    Public [MeasureComplete] As Boolean

    ''' <summary>
    ''' Payload buffer for MCDII and BraraviaKey, where each processed packet appends its eight
    ''' payload bytes at DataCount. MCDII appends only after the sequence check passes, BraraviaKey
    ''' before it. Slots never written stay zero, so a getter on an incomplete reply decodes 0.
    ''' </summary>
    Private [RawData]() As Byte
    ''' <summary>
    ''' Next free index in RawData; it grows by 8 per stored packet, so after n stored packets it is
    ''' 8 * n.
    ''' </summary>
    Private DataCount As Integer
    ''' <summary>
    ''' Stays -1 until the first packet is decoded. MCDII and BraraviaKey build it from two bytes,
    ''' the others from seven bits of one byte; bit 15 then flags a closing reply.
    ''' </summary>
    Public [MeasurementNumber] As Long
    Public [MeasurementStatus] As MEAS_REPLY_STATUS
    ''' <summary>
    ''' Stays -1 until a reply reports a count. MCDII sets it from the header, and the other formats
    ''' set it to MeasurementNumber + 1 when a last-reply flag is seen.
    ''' </summary>
    Public [QtySent] As Integer
    ''' <summary>
    ''' Holds 255 until a MicroDisplay or BraraviaKey packet supplies the battery byte;
    ''' MicroDisplay's Valid treats 255 as "never received".
    ''' </summary>
    Public [BatteryData] As Short
    ''' <summary>
    ''' The meaning differs by format. MCDII and BraraviaKey pack a count with the day of year,
    ''' MicroDisplay keeps a raw 24-bit count, and HeightRod keeps a 15-bit tick value.
    ''' </summary>
    Public [Timestamp] As Integer

    ' MicroDisplay variables
    Private [WeightData] As Integer
    Private [PercentFatData] As Integer
    Private [PercentWaterData] As Integer
    Private [MuscleMassData] As Integer
    Private [PhysiqueRatingData] As Integer
    Private [DailyCalorieIntakeData] As Integer
    Private [MetabolicAgeData] As Integer
    Private [BoneMassData] As Integer
    Private [VFLData] As Integer

    ' MC-180MA variables
    Private HeightData As Integer

    ''' <summary>
    ''' For MicroDisplay and BraraviaKey this is the PC clock shifted back by the counter gap. For
    ''' MCDII it is parsed from the date and time bytes of the reply, and HeightRod leaves it unset.
    ''' </summary>
    Public [MeasurementDate] As Date ' Actually date/time of measurement (for now)
    Private [BatteryVoltage] As Single

    ''' <summary>
    ''' Guards Dispose so its body runs once.
    ''' </summary>
    Dim disposed As Boolean = False

    'Implement IDisposable.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call replaces RawData with a two-element array. After that, any MCDII or
        ' BraraviaKey getter indexes past the array and throws IndexOutOfRangeException, so
        ' properties must be read before Dispose.
        If Not Me.disposed Then
            ' Release unmanaged resources. If disposing is false, 
            ' only the following code is executed.
            ReDim RawData(1)
            ' Note that this is not thread safe.
        End If
        Me.disposed = True
    End Sub

    'UPGRADE_NOTE: Add Dispose(). Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="B60CC55C-A8E2-447B-A65C-DF0775513C28"'
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Initialize the measurement
    Public Sub New(ByVal theFormat As TLConstants.CollectorMeasurementFormats, ByVal theReadTimestamp As Integer)

        ' Resets per-measurement state. PacketNumber 0 means the first packet must carry sequence
        ' number 0.
        MeasurementFormat = theFormat
        ReadTimestamp = theReadTimestamp
        PacketNumber = 0
        Checksum = 0
        ' 255 is the "no battery byte yet" marker tested by Valid for MicroDisplay.
        BatteryData = 255
        MeasureComplete = False
        DataCount = 0
        ' -1 marks MeasurementNumber, and below it QtySent, as not yet reported.
        MeasurementNumber = -1
        QtySent = -1

        If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then

            ' 1025 bytes (0-1024). Only MCDII and BraraviaKey fill RawData. MicroDisplay and
            ' HeightRod leave it unallocated, and their getter branches never read it.
            ReDim [RawData](1024)

        ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then

            ' BraraviaKey gets the same 1025-byte buffer. At 8 bytes per packet it holds 128
            ' packets, and a 129th makes AddData throw inside its Try and return False.
            ReDim [RawData](1024)

        End If

        ' Status starts OK and changes only if the first packet carries a none, last or
        ' no-user-match flag.
        MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_OK

    End Sub
    ''' <summary>
    ''' Parses one packet into the measurement. Byte 0 is a header whose bits 5-6 give the sequence
    ''' number 0-3; for MCDII and BraraviaKey, bit 7 also marks the measurement's last packet. Bytes
    ''' 1-8 are payload, so a packet needs at least nine bytes. Example: header &amp;HA0 gives
    ''' (&amp;HA0 And &amp;H60) / &amp;H20 = 1 and has bit 7 set. Returns True when the sequence
    ''' number matched PacketNumber, and False on a mismatch (the function value is never assigned
    ''' there) or on any exception.
    ''' </summary>
    Public Function AddData(ByVal [thePacket]() As Byte) As Boolean

        Dim [Index] As Integer
        Dim [locValue] As Long
        Dim [locTime] As String
        Dim [locHour] As Integer
        Dim [locMinute] As Integer
        Dim [locSecond] As Integer
        Dim [i] As Integer

        ' Any exception, such as a short packet, a full RawData or an MCDII date that will not
        ' parse, lands in the Catch and returns False.
        Try

            ' Index of start of actual measurement data
            [Index] = 1

            ' MicroDisplay: packet 0 carries number, flags, model, battery and a 24-bit counter,
            ' packet 1 four 16-bit values, and packet 2 the remaining values. Nothing goes into
            ' RawData.
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then

                ' Calculate Checksum over 9 bytes
                For i = 1 To 8
                    ' The sum runs before the sequence check, so payload bytes of a rejected
                    ' packet still count toward the checksum Valid tests.
                    Checksum = Checksum + [thePacket](i)
                Next
                ' Scale to 16 bits
                Checksum = Checksum And &HFFFF

                ' The / operator gives a Double, but And &H60 leaves a multiple of 32, so the
                ' result is exactly 0, 1, 2 or 3. A mismatch sets PacketNumber to 15, which no
                ' header can produce, so every later packet on this object is rejected and returns
                ' False.
                If PacketNumber = ([thePacket](0) And &H60) / &H20 Then

                    ' First packet. The 24-bit little-endian counter in bytes 6-8 is compared with
                    ' ReadTimestamp, and the gap, at two seconds per count, is taken off the PC
                    ' clock. ReadTimestamp 1000 and counter 400 give -1200 seconds, a
                    ' MeasurementDate twenty minutes before Now. Unlike BraraviaKey, there is no
                    ' wrap adjustment here, and Timestamp keeps the raw counter.
                    If PacketNumber = 0 Then

                        ' First byte of first packet has measurement number, flags, and user ID
                        MeasurementNumber = [thePacket]([Index] + 1) And &H7FS

                        ' 127 in the seven number bits means there are no measurements.
                        ' MeasurementNumber stays 127, and MicroDisplay's Valid does not look at
                        ' it.
                        If MeasurementNumber = 127 Then
                            ' Means no measurements have been sent
                            MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_NONE
                        ElseIf [thePacket]([Index] + 1) And &H80 Then
                            ' Means last measurement has been sent
                            MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_LAST
                            ' A last reply numbered 4 gives QtySent 5.
                            QtySent = MeasurementNumber + 1
                        End If

                        ' Next byte only has device model number - ignore all but currently used models
                        locDeviceModel = [thePacket]([Index] + 3)

                        ' We will need the battery data to make a conversion based on the particular model
                        BatteryData = [thePacket]([Index] + 4)

                        ' Next 3 bytes have a timestamp
                        Timestamp = [thePacket]([Index] + 7) * 65536 + [thePacket]([Index] + 6) * 256 + [thePacket]([Index] + 5)

                        ' Back date measurement by 2 sec. per increment
                        i = (ReadTimestamp - Timestamp) * -2

                        ' Use result of PC clock + adjustment to PC clock
                        MeasurementDate = VB.Now.AddSeconds(i)

                        ' Now, the protocol should be re-written to provide the dates
                        ' But, for now, use the current time stamp measurement units are
                        ' days from present

                    ElseIf PacketNumber = 1 Then

                        ' Second effective packet has weight, percent fat, and percent water
                        [locValue] = [thePacket]([Index] + 1) * 256 + [thePacket]([Index] + 0)
                        ' Little-endian pair from bytes 1-2. 65534 and 65535 are skipped, so the
                        ' field keeps its earlier value, which is 0 if never set. Bytes &H8C, &H19
                        ' give 6540, which Weight reports as 65.4.
                        If locValue < 65534 Then WeightData = locValue

                        [locValue] = [thePacket]([Index] + 3) * 256 + [thePacket]([Index] + 2)
                        If locValue < 65534 Then PercentFatData = locValue

                        [locValue] = [thePacket]([Index] + 5) * 256 + [thePacket]([Index] + 4)
                        If locValue < 65534 Then PercentWaterData = locValue

                        [locValue] = [thePacket]([Index] + 7) * 256 + [thePacket]([Index] + 6)
                        If locValue < 65534 Then MuscleMassData = locValue

                    ElseIf PacketNumber = 2 Then

                        ' Third effective packet has physique rating, daily calorie intake and metabolic age
                        [locValue] = [thePacket]([Index] + 0)
                        ' Single-byte field; 254 and 255 are skipped like the 16-bit sentinels.
                        If locValue < 254 Then PhysiqueRatingData = locValue

                        ' Daily calorie intake is little-endian in packet bytes 2-3. Metabolic age
                        ' (byte 4), bone mass (bytes 5-6) and visceral fat (byte 7) follow.
                        [locValue] = [thePacket]([Index] + 2) * 256 + [thePacket]([Index] + 1)
                        If locValue < 65534 Then DailyCalorieIntakeData = locValue

                        [locValue] = [thePacket]([Index] + 3)
                        If locValue < 65534 Then MetabolicAgeData = locValue

                        [locValue] = [thePacket]([Index] + 5) * 256 + [thePacket]([Index] + 4)
                        If locValue < 65534 Then BoneMassData = locValue

                        [locValue] = [thePacket]([Index] + 6)
                        If locValue < 65534 Then VFLData = locValue

                        ' The third packet ends a MicroDisplay measurement; Valid can now pass if
                        ' the battery byte and checksum agree.
                        MeasureComplete = True

                    End If

                    ' Stringent checisum checking
                    PacketNumber = PacketNumber + 1

                    ' PacketNumber has already advanced and is not wrapped, so once it passes 3 no
                    ' header can match it again.
                    AddData = True
                Else
                    ' Stringent checisum checking
                    ' try to resync to new measurement
                    PacketNumber = 15

                End If

            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then

                ' MCDII uses the same sequence test as MicroDisplay, but its payload is stored
                ' only after the packet is accepted.
                If PacketNumber = ([thePacket](0) And &H60) / &H20 Then

                    ' Move the data into the raw data array
                    For [i] = 0 To 7
                        ' Payload byte k of the packet lands at RawData(DataCount + k - 1), so the
                        ' first packet fills bytes 0-7.
                        RawData(DataCount + [i]) = [thePacket]([Index] + [i])
                    Next
                    DataCount = DataCount + 8


                    ' Header fields sit in the first packet only: the number in bytes 1 and 3, the
                    ' count in bytes 4-5 and the status code in byte 6.
                    If PacketNumber = 0 Then

                        ' Byte 3 is the high byte. Byte 1 = 5 and byte 3 = &H80 give 32773, which
                        ' has MEAS_REPLY_DONE_FLAG set.
                        MeasurementNumber = RawData(3)
                        MeasurementNumber = MeasurementNumber * 256 + RawData(1)

                        [locValue] = RawData(5)
                        [locValue] = [locValue] * 256 + RawData(4)
                        ' 65535 means no count, so QtySent stays -1.
                        If [locValue] <> 65535 Then
                            QtySent = [locValue]
                        End If

                        ' In VB a nonzero And result counts as True, so any number with bit 15 set
                        ' is a closing reply.
                        If (MeasurementNumber And MEAS_REPLY_DONE_FLAG) Then ' Last reply
                            [locValue] = RawData(6)
                            ' Code 1 means no matching user. Codes other than 1 and 2 leave the
                            ' status at MEAS_REPLY_OK.
                            If [locValue] = MEAS_REPLY_DONE_NO_USER_MATCH Then
                                MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_NO_USER_MATCH
                            ElseIf [locValue] = MEAS_REPLY_DONE_NO_MORE_MEASUREMENTS Then
                                ' QtySent 0 comes from the count bytes. If they were 65535,
                                ' QtySent is still -1 and the status becomes MEAS_REPLY_LAST.
                                If QtySent = 0 Then
                                    MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_NONE
                                Else
                                    MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_LAST
                                End If
                            End If
                        End If

                    End If

                    'Bit 7 of the 1st byte marks the last packet of a measurement.
                    If ([thePacket](0) And &H80) = &H80 Then
                        ' Closing replies carry no time or date, so they go straight to
                        ' MeasureComplete and Timestamp and MeasurementDate stay unset.
                        If (MeasurementNumber And MEAS_REPLY_DONE_FLAG) = 0 Then
                            [locValue] = RawData(10)
                            [locValue] = [locValue] + RawData(11) * 256
                            Timestamp = [locValue]

                            ' The time word is in bytes 10-11: hour in bits 11-15, minute in bits
                            ' 5-10, and seconds in two-second units in bits 0-4. The word 27215
                            ' gives 13, 18 and 15 * 2 = 30, so 13:18:30.
                            locHour = (([locValue] And &HF800) \ 2048)
                            locMinute = (([locValue] And &H7E0) \ 32)
                            locSecond = (([locValue] And &H1F) * 2)
                            ' If the first layout gives an impossible time, the word is reread as
                            ' hour in bits 12-15, minute in bits 6-11 and whole seconds in bits
                            ' 0-5.
                            If ((locHour > 23) Or (locMinute > 59) Or (locSecond > 59)) Then
                                locHour = (([locValue] And &HF000) \ 4096)
                                locMinute = (([locValue] And &HFC0) \ 64)
                                locSecond = ([locValue] And &H3F)
                            End If

                            ' The pieces are joined without zero padding, for example " 9:5:7",
                            ' and appended to the date text.
                            [locTime] = " " & locHour & ":" & locMinute & ":" & locSecond

                            ' The date word is in bytes 12-13: month in the high byte (passed to
                            ' MonthName) and day in the low byte, with byte 14 plus 2000 as the
                            ' year. The text becomes a Date by implicit conversion under Option
                            ' Strict Off, and a month MonthName rejects or text that will not
                            ' parse throws. Timestamp then adds DayOfYear * 65636 to the time
                            ' word, so 27215 on day 2 gives 27215 + 131272 = 158487.
                            [locValue] = RawData(12)
                            [locValue] = [locValue] + RawData(13) * 256
                            'UPGRADE_WARNING: Couldn't resolve default property of object MeasurementDate. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            MeasurementDate = MonthName((([locValue] And &HFF00) \ 256)) & " " & ([locValue] And &HFF) & "," & (RawData(14) + 2000) & [locTime]
                            'UPGRADE_WARNING: Couldn't resolve default property of object MeasurementDate. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6A50421D-15FE-4896-8A1B-2EC21E9037B2"'
                            Timestamp = Timestamp + MeasurementDate.DayOfYear * 65636
                        End If
                        ' The packet with bit 7 ends the measurement even when it is a closing
                        ' reply; Valid then tells the two apart through bit 15.
                        MeasureComplete = True

                    End If

                    ' Stringent checisum checking
                    PacketNumber = PacketNumber + 1
                    ' After packet 3 the expected number wraps to 1, so a long MCDII reply arrives
                    ' as 0, 1, 2, 3, 1, 2, 3 and so on, and packet 0 is never expected again.
                    If PacketNumber > 3 Then PacketNumber = 1

                    ' True means the packet was accepted, including one that ended a closing
                    ' reply.
                    AddData = True
                Else
                    ' Stringent checisum checking
                    ' try to resync to new measurement
                    PacketNumber = 15
                End If

            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then

                ' Move the data into the raw data array
                For [i] = 0 To 7
                    ' Payload is stored and summed before the sequence check, so a rejected packet
                    ' still lands in RawData and in the checksum.
                    RawData(DataCount + [i]) = [thePacket](Index + [i])
                    ' stringent checksum comparison
                    Checksum = Checksum + [thePacket](Index + [i])
                Next
                ' DataCount advances whether or not the sequence check below passes.
                DataCount = DataCount + 8

                ' Scale to 16 bits
                Checksum = Checksum And &HFFFF

                ' Same sequence test as the other formats; the header bits are not part of the
                ' checksum.
                If PacketNumber = ([thePacket](0) And &H60S) / &H20 Then

                    ' Packet 0: the number is in bytes 1 and 3 (byte 3 high) and the flags are in
                    ' byte 4.
                    If PacketNumber = 0 Then

                        MeasurementNumber = RawData(3)
                        MeasurementNumber = MeasurementNumber * 256 + RawData(1)

                        ' Bit 0 of byte 4 wins over bit 1. It means no measurements, and
                        ' MeasurementNumber is forced to &H8000 so Valid fails and no timestamp is
                        ' decoded.
                        If RawData(4) And &H1 Then  ' No more new measurements
                            MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_NONE
                            MeasurementNumber = &H8000
                        ElseIf RawData(4) And &H2 Then  ' This is the last reply
                            ' Bit 1 marks the last reply; one numbered 4 gives QtySent 5.
                            QtySent = MeasurementNumber + 1
                            MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_LAST
                        End If

                    End If

                    'Bit 7 of the 1st byte marks the last packet of a measurement.
                    If ([thePacket](0) And &H80) = &H80 Then
                        ' Only a real measurement decodes model, battery and time; a forced &H8000
                        ' skips all of it.
                        If (MeasurementNumber And &H8000) = 0 Then
                            ' Model is little-endian in bytes 6-7.
                            locDeviceModel = RawData(7)
                            locDeviceModel = (locDeviceModel * 256) + RawData(6)
                            ' Battery byte 8. Storing it clears the 255 marker, although
                            ' BraraviaKey's Valid does not test it.
                            BatteryData = RawData(8)
                            ' 24-bit counter, little-endian in bytes 9-11.
                            Timestamp = RawData(11) * 65536 + RawData(10) * 256 + RawData(9)
                            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                                ' BraraviaKey2 stamps are doubled before the wrap test and the
                                ' gap, so they meet ReadTimestamp in doubled units.
                                Timestamp = Timestamp * 2
                            End If

                            ' Check for wrap-around in timestamp.  If so, add the wrap value (2^24 seconds)
                            If ReadTimestamp < Timestamp Then
                                ' ReadTimestamp 100 and stamp 16777000 become 16777316 - 16777000
                                ' = 316 counts, or 632 seconds back. The field itself is changed,
                                ' not a local copy.
                                ReadTimestamp = ReadTimestamp + 16777216
                            End If

                            ' Back date measurement by 2 sec. per increment
                            [i] = (ReadTimestamp - Timestamp) * -2

                            ' The seconds offset is (ReadTimestamp - Timestamp) * -2, so a gap of
                            ' 300 counts puts MeasurementDate 600 seconds before the PC clock.
                            MeasurementDate = VB.Now.AddSeconds(i)

                            ' The day of year is added on top of the counter: counter 1000 on day
                            ' 40 gives 1000 + 2625440 = 2626440.
                            Timestamp = Timestamp + (MeasurementDate.DayOfYear * 65636)
                        End If
                        ' As in MCDII, the bit-7 packet ends the measurement whether or not it
                        ' carried data.
                        MeasureComplete = True

                    End If

                    ' Stringent checisum checking
                    PacketNumber = PacketNumber + 1
                    ' Wraps to 1 as in MCDII.
                    If PacketNumber > 3 Then PacketNumber = 1

                    AddData = True
                Else
                    ' Stringent checisum checking
                    ' try to resync to new measurement
                    PacketNumber = 15
                End If

            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.HeightRod Then

                ' HeightRod: packet 0 carries number, flags and height, and packet 1 only ends the
                ' measurement. Bit 7 of the header is not consulted.
                If PacketNumber = ([thePacket](0) And &H60S) / &H20 Then

                    If PacketNumber = 0 Then

                        ' First byte of first packet has measurement number, flags, and user ID
                        MeasurementNumber = [thePacket]([Index] + 1) And &H7FS

                        ' 127 means no measurements; forcing &H8000 makes Valid fail for this
                        ' reply.
                        If MeasurementNumber = &H7FS Then
                            ' Means no measurements have been sent
                            MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_NONE
                            MeasurementNumber = &H8000
                        ElseIf [thePacket]([Index] + 1) And &H80S Then
                            ' Means last measurement has been sent
                            MeasurementStatus = MEAS_REPLY_STATUS.MEAS_REPLY_LAST
                            ' A last reply numbered 0 gives QtySent 1.
                            QtySent = MeasurementNumber + 1
                        End If

                        ' Next 2 bytes has height
                        [locValue] = [thePacket]([Index] + 3 + 1) * 256 + [thePacket]([Index] + 3)
                        ' Height is little-endian in packet bytes 4-5; 65534 and 65535 are
                        ' skipped.
                        If [locValue] < 65534 Then HeightData = [locValue]

                    ElseIf PacketNumber = 1 Then

                        ' There is no second effective packet has height
                        MeasureComplete = True

                    End If

                    ' There is no wrap. After packet 1 the expected number is 2, and it keeps
                    ' rising with each further accepted packet.
                    PacketNumber = PacketNumber + 1

                    ' Now, the protocol should be re-written to provide the dates
                    ' But, for now, use the current time stamp measurement units are
                    ' days from present
                    [locValue] = TLMain.GetTickCount()
                    ' Timestamp is refreshed on every accepted packet from the low 15 bits of
                    ' TLMain.GetTickCount, so it ranges 0 to 32767; the packets supply no time.
                    Timestamp = [locValue] And &H7FFFS


                    AddData = True

                Else
                    ' try to resync to new measurement
                    PacketNumber = 15

                End If

            End If

        Catch ex As Exception
            ' Nothing is rolled back, so fields set before the exception keep their new values.
            AddData = False
        End Try

    End Function

    ' Is the measurement valid
    Public Function Valid() As Boolean

        ' False until MeasureComplete, then each format adds its own test. A closing reply (bit 15
        ' of MeasurementNumber) is never valid for MCDII, BraraviaKey or HeightRod.
        Valid = False

        If [MeasureComplete] Then
            ' MicroDisplay needs a battery byte (BatteryData no longer 255) and a checksum whose
            ' low byte is &HFF. A sum of &H12FF passes, and &H1300 fails.
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then

                ' If checksum is valid, then meausrement is valid
                ' set reply flag if we are Transfer new or all measurements
                If ([BatteryData] <> 255) And (([Checksum] And &HFFS) = &HFFS) Then Valid = True

            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ' MCDII checks only the closing-reply bit, because no checksum is kept for it.
                If ((MeasurementNumber) And MEAS_REPLY_DONE_FLAG) = 0 Then Valid = True
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                ' BraraviaKey combines the closing-reply test with the same low-byte checksum rule
                ' as MicroDisplay.
                If ((MeasurementNumber And &H8000) = 0) And ((Checksum And &HFFS) = &HFFS) Then Valid = True
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.HeightRod Then
                ' HeightRod's "none" reply was forced to &H8000 in AddData, so this rejects it.
                If ((MeasurementNumber) And MEAS_REPLY_DONE_FLAG) = 0 Then Valid = True
            End If
        End If

    End Function

    ''' <summary>
    ''' MCDII reads the Device slot (bytes 16-17). MicroDisplay and BraraviaKey use the model kept
    ''' by AddData, and HeightRod gives 0.
    ''' </summary>
    Public Property DeviceModel() As Integer
        Get
            ' Every setter in this class has an empty body, so assigning any property does
            ' nothing. Values come only from packets passed to AddData.
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.locDeviceModel
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_Device)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return Me.locDeviceModel
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' All three byte formats scale weight by 100, so raw 6540 gives 65.4; HeightRod and unknown
    ''' formats return 0.
    ''' </summary>
    Public Property Weight() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.WeightData / 100
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ' Assigning to Weight inside its own getter sets the getter's return variable (a
                ' Single), not the empty setter, and the following Return divides that value.
                Weight = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_Weight)
                Return Weight / 100
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Weight = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_Weight)
                Return Weight / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' MCDII sends tenths (235 gives 23.5); MicroDisplay and BraraviaKey send hundredths (2350
    ''' gives 23.5). The same split applies to the masses and percentages below.
    ''' </summary>
    Public Property PercentFat() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.PercentFatData / 100
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                PercentFat = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatPercent)
                Return PercentFat / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                PercentFat = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyFatPercent)
                Return PercentFat / 100

            Else
                Return 0.0
            End If

        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Unscaled MCDII slot; other formats give 0.
    ''' </summary>
    Public Property BodyFatRange() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                BodyFatRange = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatRange)
                Return BodyFatRange
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' MicroDisplay reads the field filled from packet 1, while the slot formats decode RawData;
    ''' the scale follows the split described for PercentFat.
    ''' </summary>
    Public Property [PercentWater]() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.PercentWaterData / 100
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                [PercentWater] = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyWaterPercent)
                Return [PercentWater] / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                [PercentWater] = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyWaterPercent)
                Return [PercentWater] / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' MicroDisplay and HeightRod return 0 here, as they do for fat mass and fat-free mass below.
    ''' </summary>
    Public Property BodyWaterMass() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                BodyWaterMass = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyWaterMass)
                Return BodyWaterMass / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                BodyWaterMass = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyWaterMass)
                Return BodyWaterMass / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property MuscleMass() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.MuscleMassData / 100
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                MuscleMass = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MuscleMass)
                Return MuscleMass / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                MuscleMass = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MuscleMass)
                Return MuscleMass / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Ratings, calorie intake, metabolic age and visceral fat are returned unscaled. MicroDisplay
    ''' returns its stored field, and the slot formats return the raw slot value.
    ''' </summary>
    Public Property PhysiqueRating() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.PhysiqueRatingData
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PhysiqueRating)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_PhysiqueRating)
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property DailyCalorieIntake() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.DailyCalorieIntakeData
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_DailyCalorieIntake)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_DailyCalorieIntake)
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property MetabolicAge() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.MetabolicAgeData
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MetabolicAge)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MetabolicAge)
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property BoneMass() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.BoneMassData / 100
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                BoneMass = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BoneMass)
                Return BoneMass / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                BoneMass = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BoneMass)
                Return BoneMass / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property VFL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MicroDisplay Then
                Return Me.VFLData
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_VisceralFatRating)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_VisceralFatRating)
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatMass() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatMass = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatMass)
                Return FatMass / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                FatMass = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_FatMass)
                Return FatMass / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatFreeMass() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatFreeMass = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatFreeMass)
                Return FatFreeMass / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                FatFreeMass = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_FatFreeMass)
                Return FatFreeMass / 100
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Returned as the raw slot value with no division, so a raw 225 reads 225.
    ''' </summary>
    Public Property BodyMassIndex() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyMassIndex)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyMassIndex)
            Else
                Return 0.0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Integer slot value without scaling, 0 to 32767.
    ''' </summary>
    Public Property BasalMetabolicRate() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BasalMetabolicRate)
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                Return GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BasalMetabolicRate)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Segment impedances are MCDII only and unscaled.
    ''' </summary>
    Public Property ImpedanceRL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ImpedanceRL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_ImpedanceRL)
                Return ImpedanceRL
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' RL, LL, RA, LA and Trunk follow one pattern: MCDII in tenths, BraraviaKey in hundredths, and
    ''' 0 for the others.
    ''' </summary>
    Public Property [BodyFatPercentRL]() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                [BodyFatPercentRL] = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatPercentRL)
                Return [BodyFatPercentRL] / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                [BodyFatPercentRL] = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyFatPercentRL)
                Return [BodyFatPercentRL] / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Segment fat and fat-free masses are MCDII only. BraraviaKey carries segment fat percent and
    ''' muscle mass, but not these.
    ''' </summary>
    Public Property FatMassRL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatMassRL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatMassRL)
                Return FatMassRL / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatFreeMassRL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatFreeMassRL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatFreeMassRL)
                Return FatFreeMassRL / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Segment muscle masses follow the same pattern as segment fat percent.
    ''' </summary>
    Public Property MuscleMassRL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                MuscleMassRL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MuscleMassRL)
                Return MuscleMassRL / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                MuscleMassRL = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MuscleMassRL)
                Return MuscleMassRL / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property ImpedanceLL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ImpedanceLL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_ImpedanceLL)
                Return ImpedanceLL
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property BodyFatPercentLL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                BodyFatPercentLL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatPercentLL)
                Return BodyFatPercentLL / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                BodyFatPercentLL = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyFatPercentLL)
                Return BodyFatPercentLL / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatMassLL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatMassLL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatMassLL)
                Return FatMassLL / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatFreeMassLL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatFreeMassLL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatFreeMassLL)
                Return FatFreeMassLL / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property MuscleMassLL() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                MuscleMassLL = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MuscleMassLL)
                Return MuscleMassLL / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                MuscleMassLL = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MuscleMassLL)
                Return MuscleMassLL / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property ImpedanceRA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ImpedanceRA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_ImpedanceRA)
                Return ImpedanceRA
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property [BodyFatPercentRA]() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                [BodyFatPercentRA] = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatPercentRA)
                Return [BodyFatPercentRA] / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                [BodyFatPercentRA] = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyFatPercentRA)
                Return [BodyFatPercentRA] / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatMassRA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatMassRA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatMassRA)
                Return FatMassRA / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatFreeMassRA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatFreeMassRA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatFreeMassRA)
                Return FatFreeMassRA / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property MuscleMassRA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                MuscleMassRA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MuscleMassRA)
                Return MuscleMassRA / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                MuscleMassRA = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MuscleMassRA)
                Return MuscleMassRA / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property ImpedanceLA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ImpedanceLA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_ImpedanceLA)
                Return ImpedanceLA
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property [BodyFatPercentLA]() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                [BodyFatPercentLA] = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatPercentLA)
                Return [BodyFatPercentLA] / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                [BodyFatPercentLA] = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyFatPercentLA)
                Return [BodyFatPercentLA] / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatMassLA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatMassLA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatMassLA)
                Return FatMassLA / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatFreeMassLA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatFreeMassLA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatFreeMassLA)
                Return FatFreeMassLA / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property MuscleMassLA() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                MuscleMassLA = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MuscleMassLA)
                Return MuscleMassLA / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                MuscleMassLA = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MuscleMassLA)
                Return MuscleMassLA / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property ImpedanceTrunk() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                ImpedanceTrunk = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_ImpedanceTrunk)
                Return ImpedanceTrunk
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property [BodyFatPercentTrunk]() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                [BodyFatPercentTrunk] = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BodyFatPercentTrunk)
                Return [BodyFatPercentTrunk] / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                [BodyFatPercentTrunk] = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_BodyFatPercentTrunk)
                Return [BodyFatPercentTrunk] / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatMassTrunk() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatMassTrunk = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatMassTrunk)
                Return FatMassTrunk / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property FatFreeMassTrunk() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                FatFreeMassTrunk = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_FatFreeMassTrunk)
                Return FatFreeMassTrunk / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property MuscleMassTrunk() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                MuscleMassTrunk = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_MuscleMassTrunk)
                Return MuscleMassTrunk / 10
            ElseIf MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey Or MeasurementFormat = TLConstants.CollectorMeasurementFormats.BraraviaKey2 Then
                MuscleMassTrunk = GetBraraviaKeyValue(COLL_BraraviaKey_DATA_INDEX.COLL_MEAS_MuscleMassTrunk)
                Return MuscleMassTrunk / 100
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Blood pressure values and pedometer counts are MCDII slots returned unscaled.
    ''' </summary>
    Public Property BPSystolic() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BPSystolic)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property BPDiastolic() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BPDiastolic)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property BPPulse() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BPPulse)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property BPActivityLevel() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_BPActivityLevel)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property PedSteps() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedSteps)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property PedAerobicSteps() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedAerobicSteps)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Pedometer times and distance come in tenths, so raw 125 gives 12.5.
    ''' </summary>
    Public Property PedAerobicTime() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                PedAerobicTime = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedAerobicTime)
                Return PedAerobicTime / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property PedTotalSteps() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedTotalSteps)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property PedCalories() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedCalories)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property PedDistance() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                PedDistance = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedDistance)
                Return PedDistance / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property PedPulse() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedPulse)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property
    Public Property PedPulse2() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedPulse2)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property PedPulseMax() As Integer
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                Return GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedPulseMax)
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Integer)

        End Set
    End Property

    Public Property PedStepTime() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                PedStepTime = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedStepTime)
                Return PedStepTime / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    Public Property PedTotalTime() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.MCDII Then
                PedTotalTime = GetMCDIIValue(COLL_MEAS_MCDII_DATA_INDEX.COLL_MEAS_PedTotalTime)
                Return PedTotalTime / 10
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property

    ''' <summary>
    ''' Returns HeightRod's stored value unscaled; other formats give 0.
    ''' </summary>
    Public Property Height() As Single
        Get
            If MeasurementFormat = TLConstants.CollectorMeasurementFormats.HeightRod Then
                Return Me.HeightData
            Else
                Return 0
            End If
        End Get
        Set(ByVal Value As Single)

        End Set
    End Property


    ''' <summary>
    ''' Reads the little-endian 16-bit slot n from RawData at n * 2 + 6 and n * 2 + 7; Weight (6)
    ''' reads bytes 18 and 19, and &amp;H8C, &amp;H19 give 6540. A value with bit 15 set is treated
    ''' as absent and returns 0, so results range 0 to 32767. RawData exists only for MCDII and
    ''' BraraviaKey objects, and each caller passes an MCDII enum member.
    ''' </summary>
    Private Function GetMCDIIValue(ByVal theIndex As COLL_MEAS_MCDII_DATA_INDEX) As Integer

        Dim [locValue] As Long

        locValue = RawData(theIndex * 2 + MCDII_DATA_START_OFFSET)
        locValue = locValue + RawData(theIndex * 2 + MCDII_DATA_START_OFFSET + 1) * 256

        ' For example, &HFFFF (65535) and &H8001 both give 0.
        If (locValue And &H8000) = 0 Then
            Return locValue
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Called only from BraraviaKey branches, whose RawData was allocated in New.
    ''' </summary>
    Private Function GetBraraviaKeyValue(ByVal theIndex As COLL_BraraviaKey_DATA_INDEX) As Integer

        Dim [locValue] As Long

        ' Slot n lives at n * 2 + 12: Weight (0) at bytes 12-13 and MuscleMassTrunk (23) at bytes
        ' 58-59. So a full BraraviaKey record needs 60 bytes, at least eight packets.
        locValue = RawData(theIndex * 2 + BRARAVIA_KEY_DATA_START_OFFSET)
        locValue = locValue + RawData(theIndex * 2 + BRARAVIA_KEY_DATA_START_OFFSET + 1) * 256

        ' Same bit-15 rule as GetMCDIIValue, so &H8000 and above return 0.
        If (locValue And &H8000) = 0 Then
            Return locValue
        Else
            Return 0
        End If

    End Function

End Class
