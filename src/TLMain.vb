Imports System.Drawing.Drawing2D

''' <summary>
''' Shared globals and helpers: field descriptions, unit conversions and the texts that export and
''' import read and write. Weights are stored in kg, heights and strides in cm, temperatures in C.
''' </summary>
Public Module TLMain

    ''' <summary>
    ''' USER_CALLED begins the user-not-found message that CreateNewMeasurement throws, and
    ''' ID_CALLED is the description BuildUserFieldInfo gives the PublicUserID column, so changing
    ''' either constant changes those texts too.
    ''' </summary>
    Public Const USER_CALLED As String = "User"
    Public Const MEASUREMENT_CALLED As String = "Measurement"
    Public Const PROFILE_CALLED As String = "Profile"
    Public Const CLASS_CALLED As String = "Class"
    Public Const ID_CALLED As String = "ID"
    Public Const WATCH_CALLED_LOWERCASE As String = "watch"
    ''' <summary>The key clsEncrypt uses for the users' passwords.</summary>
    Public Const USER_PASSWORD As String = "HealthyEdgeLite.UserPassword"

    ''' <summary>
    ''' WeightString multiplies a stored kg value by this and WeightValue divides by it. For
    ''' example, 70 kg becomes 154.3234 lb, shown as "154.3" with "0.0". Reading "154.3" back gives
    ''' about 69.989 kg, so a round trip through shown text can lose a little.
    ''' </summary>
    Private Const LBS_PER_KG As Single = 2.20462
    ''' <summary>
    ''' HeightString multiplies by this factor and rounds to whole inches. For example, 177.8 cm ×
    ''' 0.393701 = 70.00004, which rounds to 70 inches.
    ''' </summary>
    Private Const INCHES_PER_CM As Single = 0.393701

    ''' <summary>A measuring device that a user can be assigned to.</summary>
    Public Class clsSourceInfo
        Public Name As String
        ''' <summary>
        ''' This is the same enumeration that ReadScaleMeasurements takes to pick how packets are
        ''' decoded.
        ''' </summary>
        Public Format As CollectorMeasurementFormats
        Public Sub New(ByVal aName As String, ByVal aFormat As CollectorMeasurementFormats)
            Name = aName
            Format = aFormat
        End Sub
    End Class

    Public gProgramIdentity As ProgramIdentityFlags = ProgramIdentityFlags.None
    ''' <summary>The current user's Users row (the users grid's current row); Nothing with no user.</summary>
    Public gdUserTableReader As DataRowView
    ''' <summary>
    ''' This is built once when the module is first used and keyed by Measurements column name.
    ''' UnitString, BuildAxisLabel and SetMeasurementGoals all index it by column name, and the
    ''' first two throw KeyNotFoundException for a name that is not here.
    ''' </summary>
    Public gMeasurementFieldInfo As Dictionary(Of String, clsMeasurementInfo) = BuildMeasurementFieldInfo()
    Public gUserFieldInfo As Dictionary(Of String, String) = BuildUserFieldInfo()
    ''' <summary>
    ''' Each value holds two fields split at ';', a short name and then a description, which
    ''' GetStringField(value, 0 or 1, ";") separates. The first field of code 0 is empty.
    ''' </summary>
    Public gBodyFatRangeInfo As New Dictionary(Of Integer, String) From {
        {0, ";No range"}, {1, "Underfat;Below the healthy range"}, {2, "Healthy;Within the healthy range"},
        {3, "Overfat;Above the healthy range"}, {4, "Obese;Well above the healthy range"}}
    Public gPhysiqueRatingInfo As New Dictionary(Of Integer, String) From {
        {0, ";No rating"}, {1, "Hidden obese;High fat, low muscle"}, {2, "Obese;High fat, average muscle"},
        {3, "Solidly-built;High fat, high muscle"}, {4, "Under exercised;Average fat, low muscle"},
        {5, "Standard;Average fat, average muscle"}, {6, "Standard muscular;Average fat, high muscle"},
        {7, "Thin;Low fat, low muscle"}, {8, "Thin and muscular;Low fat, average muscle"},
        {9, "Very muscular;Low fat, high muscle"}}
    Public gBPActivityLevelInfo As New Dictionary(Of Integer, String) From {
        {0, "Resting;Measured at rest"}, {1, "Light;After light activity"},
        {2, "Moderate;After moderate activity"}, {3, "Heavy;After heavy activity"}}
    ''' <summary>
    ''' Each key is spelled exactly like its CollectorMeasurementFormats member, so a format's
    ''' ToString() finds its entry.
    ''' </summary>
    Public gcSourceInfo As New Dictionary(Of String, clsSourceInfo) From {
        {"MicroDisplay", New clsSourceInfo("Scale (micro display)", CollectorMeasurementFormats.MicroDisplay)},
        {"MCDII", New clsSourceInfo("Scale (MCD II)", CollectorMeasurementFormats.MCDII)},
        {"BraraviaKey", New clsSourceInfo("Braravia key", CollectorMeasurementFormats.BraraviaKey)},
        {"BraraviaKey2", New clsSourceInfo("Braravia key 2", CollectorMeasurementFormats.BraraviaKey2)},
        {"HeightRod", New clsSourceInfo("Height rod", CollectorMeasurementFormats.HeightRod)}}

    ''' <summary>
    ''' Each Add needs a distinct column name, because a duplicate makes Dictionary.Add throw while
    ''' the module is being initialised. AddRanges must run after AddField, because it looks the
    ''' entry up with d(...).
    ''' </summary>
    Private Function BuildMeasurementFieldInfo() As Dictionary(Of String, clsMeasurementInfo)
        Dim d As New Dictionary(Of String, clsMeasurementInfo)
        ' L and C are short names for the flags used below. Lookup marks the coded fields whose
        ' texts are held in the g...Info dictionaries, and CreatedField marks the Change fields.
        Dim L = clsMeasurementInfo.MeasurementInfoFlags.Lookup
        Dim C = clsMeasurementInfo.MeasurementInfoFlags.CreatedField
        AddField(d, "MeasDateTime", "Date/Time", "", "")
        AddField(d, "Source", "Source", "", "0")
        AddField(d, "SourceName", "Source", "", "")
        AddField(d, "MeasClassID", "Class", "", "")
        AddField(d, "Grade", "Grade", "", "")
        AddField(d, "DeviceName", "Device", "", "")
        ' Height has empty units and carries "cm" in its name, so UnitString and BuildAxisLabel
        ' neither convert nor append units for it.
        AddField(d, "Height", "Height (cm)", "", "0.0")
        ' The arguments after the format are, in order, the flags (0 here), aMin and aMax. Fields
        ' that omit aMin and aMax get ANALYSIS_INVALID.
        AddField(d, "Weight", "Weight", "kg", "0.0", 0, 20, 150)
        AddField(d, "WeightChange", "Weight Change", "kg", "0.0", C)
        AddField(d, "BodyFatPercent", "Body Fat", "%", "0.0", 0, 0, 50)
        AddField(d, "BodyFatPercentChange", "Body Fat Change", "%", "0.0", C)
        AddField(d, "BodyFatRange", "Body Fat Range", "", "0", L)
        AddField(d, "FatMass", "Fat Mass", "kg", "0.0")
        AddField(d, "FatFreeMass", "Fat Free Mass", "kg", "0.0")
        AddField(d, "BodyWaterPercent", "Body Water", "%", "0.0", 0, 30, 80)
        AddField(d, "BodyWaterMass", "Body Water Mass", "kg", "0.0")
        ' IsLargerBetter is set only on MuscleMass, PedSteps and PedAerobicSteps.
        AddField(d, "MuscleMass", "Muscle Mass", "kg", "0.0", clsMeasurementInfo.MeasurementInfoFlags.IsLargerBetter)
        AddField(d, "BoneMass", "Bone Mass", "kg", "0.0")
        AddField(d, "BodyMassIndex", "BMI", "", "0.0", 0, 10, 45)
        AddField(d, "PhysiqueRating", "Physique Rating", "", "0", L)
        AddField(d, "VisceralFatRating", "Visceral Fat Rating", "", "0", 0, 1, 30)
        AddField(d, "MetabolicAge", "Metabolic Age", "", "0")
        AddField(d, "BasalMetabolicRate", "Basal Metabolic Rate", "", "0")
        AddField(d, "DailyCalorieIntake", "Daily Calorie Intake", "", "0")
        AddField(d, "BPSystolic", "Systolic", "", "0", 0, 70, 200)
        AddField(d, "BPDiastolic", "Diastolic", "", "0", 0, 40, 130)
        AddField(d, "BPPulse", "Pulse", "", "0", 0, 40, 140)
        AddField(d, "BPActivityLevel", "BP Activity Level", "", "0", L)
        AddField(d, "PedSteps", "Steps", "", "0", clsMeasurementInfo.MeasurementInfoFlags.IsLargerBetter)
        AddField(d, "PedAerobicSteps", "Aerobic Steps", "", "0", clsMeasurementInfo.MeasurementInfoFlags.IsLargerBetter)
        AddField(d, "PedAerobicTime", "Aerobic Time (min)", "", "0.0")
        AddField(d, "PedTotalSteps", "Total Steps", "", "0")
        AddField(d, "PedCalories", "Pedometer Calories", "", "0")
        AddField(d, "PedDistance", "Distance", "km", "0.0")
        AddField(d, "PedPulse", "Pedometer Pulse", "", "0")
        AddField(d, "PedPulse2", "Pedometer Pulse 2", "", "0")
        AddField(d, "PedPulseMax", "Pedometer Pulse Max", "", "0")
        AddField(d, "PedStepTime", "Step Time (min)", "", "0.0")
        AddField(d, "PedTotalTime", "Total Time (min)", "", "0.0")
        ' The "C" unit makes UnitString show "F" for Lbs. Only the label changes; converting the
        ' value itself is left to ConvertCToF.
        AddField(d, "Temperature", "Temperature", "C", "0.0")
        AddField(d, "Notes", "Notes", "", "")
        ' Plain adult bands, so that the analysis has ranges to draw.
        AddRanges(d("BodyMassIndex"), {0, 18.5, 25, 30, 45}, {"Underweight", "Normal", "Overweight", "Obese"})
        ' Each limits array has one more entry than its names array. For body fat, 0–8 Underfat is
        ' Warning, 8–20 Healthy is Good, 20–25 Overfat is Warning and 25–50 Obese is Bad.
        AddRanges(d("BodyFatPercent"), {0, 8, 20, 25, 50}, {"Underfat", "Healthy", "Overfat", "Obese"})
        AddRanges(d("BodyWaterPercent"), {30, 50, 65, 80}, {"Low", "Normal", "High"}, True)
        ' With only two names, AddRanges gives Good and then Bad: 1–13 Healthy is Good and 13–30
        ' Excess is Bad.
        AddRanges(d("VisceralFatRating"), {1, 13, 30}, {"Healthy", "Excess"})
        AddRanges(d("BPSystolic"), {70, 90, 120, 140, 200}, {"Low", "Normal", "Prehypertension", "High"})
        AddRanges(d("BPDiastolic"), {40, 60, 80, 90, 130}, {"Low", "Normal", "Prehypertension", "High"})
        Return d
    End Function

    ''' <summary>
    ''' nm and un are passed into two argument slots each. The two ANALYSIS_INVALID arguments come
    ''' before aMin and aMax, and Goal starts out invalid until SetMeasurementGoals sets it.
    ''' </summary>
    Private Sub AddField(ByVal d As Dictionary(Of String, clsMeasurementInfo), ByVal col As String, ByVal nm As String, ByVal un As String, ByVal fmt As String,
                         Optional ByVal fl As clsMeasurementInfo.MeasurementInfoFlags = 0, Optional ByVal aMin As Single = clsMeasurementInfo.ANALYSIS_INVALID,
                         Optional ByVal aMax As Single = clsMeasurementInfo.ANALYSIS_INVALID)
        d.Add(col, New clsMeasurementInfo(nm, un, nm, un, fmt, "", fl, clsMeasurementInfo.ANALYSIS_INVALID, clsMeasurementInfo.ANALYSIS_INVALID, aMin, aMax))
    End Sub

    ''' <summary>
    ''' Bands between consecutive limits: the second is Good, the first and third Warning, later ones Bad
    ''' (Warning with lastIsWarning); a pair of bands is Good then Bad.
    ''' </summary>
    Private Sub AddRanges(ByVal info As clsMeasurementInfo, ByVal limits() As Single, ByVal names() As String, Optional ByVal lastIsWarning As Boolean = False)
        ' Band i spans limits(i) to limits(i + 1), so limits must have at least names.Length + 1
        ' entries or the loop goes out of range.
        For i As Integer = 0 To names.Length - 1
            Dim meaning = clsMeasurementRange.RangeMeaning.Bad
            If i = 1 Then
                meaning = clsMeasurementRange.RangeMeaning.Good
            ElseIf i = 0 Or i = 2 Or lastIsWarning Then
                meaning = clsMeasurementRange.RangeMeaning.Warning
            End If
            ' This override comes after the If, so for two bands it replaces whatever the If
            ' chose.
            If names.Length = 2 Then meaning = If(i = 0, clsMeasurementRange.RangeMeaning.Good, clsMeasurementRange.RangeMeaning.Bad)
            ' Colour and hatch both follow the band's meaning: Good is green with Percent05,
            ' Warning is yellow with Percent25, and Bad is red with Percent50.
            Dim col = If(meaning = clsMeasurementRange.RangeMeaning.Good, Color.Green, If(meaning = clsMeasurementRange.RangeMeaning.Warning, Color.Yellow, Color.Red))
            Dim hatch = If(meaning = clsMeasurementRange.RangeMeaning.Good, HatchStyle.Percent05, If(meaning = clsMeasurementRange.RangeMeaning.Warning, HatchStyle.Percent25, HatchStyle.Percent50))
            info.Ranges.Add(names(i), New clsMeasurementRange(limits(i), limits(i + 1), meaning, col, hatch, names(i)))
        Next
        ' The names are joined in band order, for example "Low, Normal, High".
        info.RangeDescription = String.Join(", ", names)
    End Sub

    ''' <summary>
    ''' The text is split at ',' into "column:description" pairs, and each pair is split at ':'. A
    ''' description therefore cannot contain either character, and a repeated column would make Add
    ''' throw during module initialisation.
    ''' </summary>
    Private Function BuildUserFieldInfo() As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For Each pair In Split("UserID:User Number,PublicUserID:" & ID_CALLED & ",WholeName:Name,WholeReverseName:Name (Last First)," &
                               "Title:Title,NameFirst:First Name,NameMiddle:Middle Name,NameLast:Last Name,Status:Status," &
                               "Password:Password,Birthday:Birthday,Gender:Gender,Height:Height,LastHeightCheckDate:Last Height Check," &
                               "StrideLength:Stride Length,Units:Units,ActivityLevel:Activity Level,ScaleSlot:Scale Slot," &
                               "FITWatchID:Watch,WatchName:Watch Name,BPDeviceName:BP Device,BPANTDeviceNumber:BP Device Number," &
                               "PersonalDeviceKey1:Personal Device,PersonalANTDeviceNumber1:Personal Device Number,WeightOnly:Weight Only," &
                               "WeightGoal:Weight Goal,BodyFatPercentGoal:Body Fat Goal,BodyWaterPercentGoal:Body Water Goal," &
                               "BodyMassIndexGoal:BMI Goal,BPSystolicGoal:Systolic Goal,BPDiastolicGoal:Diastolic Goal," &
                               "BPPulseGoal:Pulse Goal,PedStepsGoal:Steps Goal,PedAerobicStepsGoal:Aerobic Steps Goal," &
                               "Grade:Grade,UserClassID:Class", ",")
            d.Add(GetStringField(pair, 0, ":"), GetStringField(pair, 1, ":"))
        Next
        Return d
    End Function

    ''' <summary>
    ''' Sets each measurement's Goal from the matching goal column (WeightGoal -> Weight, ...) of the
    ''' current user's row, gdUserTableReader; with no user, or a null goal, Goal is -1. The main
    ''' window calls it after selecting a user.
    ''' </summary>
    Public Sub SetMeasurementGoals()
        ' Every Goal is reset first, so goals left over from the previous user do not carry over
        ' to a user whose goal is null or to no user at all.
        For Each info In gMeasurementFieldInfo.Values
            info.Goal = clsMeasurementInfo.ANALYSIS_INVALID
        Next
        If gdUserTableReader Is Nothing Then Exit Sub
        For Each col As DataColumn In gdUserTableReader.Row.Table.Columns
            Dim fld As String = col.ColumnName
            ' The four-character "Goal" suffix is cut off to find the measurement. For example,
            ' "BodyMassIndexGoal" becomes "BodyMassIndex". Goal columns with no matching
            ' measurement key are ignored.
            If fld.EndsWith("Goal") AndAlso gMeasurementFieldInfo.ContainsKey(Left(fld, fld.Length - 4)) AndAlso Not IsDBNull(gdUserTableReader(fld)) Then
                ' The stored goal is used as it stands, so it must be in the field's stored units
                ' (for example kg for Weight).
                gMeasurementFieldInfo(Left(fld, fld.Length - 4)).Goal = CSng(gdUserTableReader(fld))
            End If
        Next
    End Sub

    ''' <summary>The zero-based index-th field of line split at separator; "" when there is none.</summary>
    Public Function GetStringField(ByVal line As String, ByVal index As Integer, ByVal separator As String) As String
        If line Is Nothing Then Return ""
        ' Split returns the whole line as a single part when the separator is absent. So
        ' GetStringField("a;b", 1, ";") is "b", GetStringField("a", 1, ";") is "" and
        ' GetStringField(";No range", 0, ";") is "".
        Dim parts() As String = Split(line, separator)
        If index < 0 OrElse index >= parts.Length Then Return ""
        Return parts(index)
    End Function

    ''' <summary>Milliseconds since the system started.</summary>
    Public Function GetTickCount() As Integer
        ' Environment.TickCount is a signed 32-bit count, so after about 24.9 days of uptime it
        ' wraps to negative values.
        Return Environment.TickCount
    End Function

    ''' <summary>A weight stored in kg, shown in theUnits.</summary>
    Public Function WeightString(ByVal kg As Single, ByVal theUnits As Units, ByVal formatString As String) As String
        ' Any Units value other than Lbs leaves the kg value unchanged before it is formatted.
        If theUnits = Units.Lbs Then kg = kg * LBS_PER_KG
        Return Format(kg, formatString)
    End Function

    ''' <summary>A weight given in theUnits, as kg for storing.</summary>
    Public Function WeightValue(ByVal value As Single, ByVal theUnits As Units) As Single
        If theUnits = Units.Lbs Then Return value / LBS_PER_KG
        Return value
    End Function

    ''' <summary>
    ''' A height stored in cm: "177.8" (cm) or feet-inches "5-10" (Lbs), as clsImport reads it back; with
    ''' showUnits "177.8 cm" or "5 ft 10 in", spelled out with longUnits.
    ''' </summary>
    Public Function HeightString(ByVal cm As Single, ByVal theUnits As Units, ByVal showUnits As Boolean, ByVal longUnits As Boolean) As String
        If theUnits = Units.Kg Then
            Return Format(cm, "0.0") & If(showUnits, If(longUnits, " centimeters", " cm"), "")
        End If
        ' Math.Round rounds halves to even by default, so 0.5 inch goes to the even neighbour.
        ' Tracing 177.8 cm gives 70 inches, which is 5 ft (70 \ 12) and 10 in (70 Mod 12).
        Dim inches As Integer = CInt(Math.Round(cm * INCHES_PER_CM))
        Dim ft As Integer = inches \ 12
        inches = inches Mod 12
        If Not showUnits Then Return ft & "-" & inches
        If longUnits Then Return ft & " feet " & inches & " inches"
        Return ft & " ft " & inches & " in"
    End Function

    ''' <summary>
    ''' In these three helpers only Lbs selects the English unit names; every other value gives the
    ''' metric name.
    ''' </summary>
    Public Function UnitStringWeight(ByVal theUnits As Units) As String
        Return If(theUnits = Units.Lbs, "lb", "kg")
    End Function

    Public Function UnitStringDistance(ByVal theUnits As Units) As String
        Return If(theUnits = Units.Lbs, "mi", "km")
    End Function

    Public Function UnitStringTemperature(ByVal theUnits As Units) As String
        Return If(theUnits = Units.Lbs, "F", "C")
    End Function

    ''' <summary>The units a measurement field shows in theUnits: "lb" for a kg field with Lbs, and so on.</summary>
    Public Function UnitString(ByVal fld As String, ByVal theUnits As Units, ByVal longUnits As Boolean) As String
        Dim un As String = gMeasurementFieldInfo(fld).Units
        ' The field's own units are matched case-insensitively, and only kg, km and C are
        ' converted. Units such as "%" or "" pass through unchanged.
        Select Case UCase(un)
            Case "KG" : un = UnitStringWeight(theUnits)
            Case "KM" : un = UnitStringDistance(theUnits)
            Case "C" : un = UnitStringTemperature(theUnits)
        End Select
        If longUnits Then
            ' The long forms are matched on the lowercase short forms produced by the step above.
            ' "C" and "F" have no long form and stay as they are.
            Select Case un
                Case "kg" : un = "kilograms"
                Case "lb" : un = "pounds"
                Case "km" : un = "kilometers"
                Case "mi" : un = "miles"
                Case "%" : un = "percent"
            End Select
        End If
        Return un
    End Function

    ''' <summary>A field's name with its units in brackets, e.g. "Weight (lb)"; maxLength above 0 cuts the name.</summary>
    Public Function BuildAxisLabel(ByVal fld As String, ByVal theUnits As Units, ByVal maxLength As Integer) As String
        Dim label As String = gMeasurementFieldInfo(fld).Name
        ' Only the name is cut, never the units. For example, "Body Fat" with maxLength 4 gives
        ' "Body (%)", and "Weight" with Lbs gives "Weight (lb)".
        If maxLength > 0 AndAlso label.Length > maxLength Then label = Left(label, maxLength)
        Dim un As String = UnitString(fld, theUnits, False)
        If un.Length > 0 Then label &= " (" & un & ")"
        Return label
    End Function

    Public Function ConvertCToF(ByVal celsius As Single) As Single
        ' For example, 37 C gives 37 × 9 / 5 + 32, which is about 98.6 F in Single arithmetic.
        Return celsius * 9 / 5 + 32
    End Function

    ' The texts below are read back by clsImport.ImportTextToValue.
    Public Function UnitCategoryString(ByVal theUnits As Units) As String
        Return If(theUnits = Units.Kg, "Metric", "English")
    End Function

    Public Function GenderString(ByVal theGender As Gender) As String
        Return If(theGender = Gender.Female, "Female", "Male")
    End Function

    Public Function ActivityLevelString(ByVal level As Integer) As String
        ' Only the codes 0, 1, 2 and 130 have texts; any other level gives "".
        Select Case level
            Case 0 : Return "Low"
            Case 1 : Return "Moderate"
            Case 2 : Return "High"
            Case 130 : Return "Athlete"
        End Select
        Return ""
    End Function

    ''' <summary>1 Preschool, 2 Kindergarten, n+2 the nth grade ("1st", "2nd", ... "12th"); 0 gives "".</summary>
    Public Function GradeString(ByVal grade As Integer) As String
        If grade = 1 Then Return "Preschool"
        If grade = 2 Then Return "Kindergarten"
        If grade < 3 Then Return ""
        ' n is the school grade, so stored grade 3 gives "1st" and stored grade 14 gives "12th".
        Dim n As Integer = grade - 2
        Dim suffix As String = "th"
        ' Endings of 11 to 13 keep "th", so 11 gives "11th" rather than "11st", while 21 gives
        ' "21st".
        If n Mod 100 < 11 OrElse n Mod 100 > 13 Then
            Select Case n Mod 10
                Case 1 : suffix = "st"
                Case 2 : suffix = "nd"
                Case 3 : suffix = "rd"
            End Select
        End If
        Return n & suffix
    End Function

    Public Function UserStatusString(ByVal status As TLUserStatus) As String
        Select Case status
            Case TLUserStatus.Active : Return "Active"
            Case TLUserStatus.Inactive : Return "Inactive"
        End Select
        Return ""
    End Function

    ''' <summary>What a measurement's source is called; defaultName for a source with no name.</summary>
    Public Function SourceCalled(ByVal source As MeasurementSource, ByVal defaultName As String) As String
        ' All (-1), and any value not listed, falls through to defaultName.
        Select Case source
            Case MeasurementSource.Manual : Return "Manual"
            Case MeasurementSource.ANTScale : Return "Scale"
            Case MeasurementSource.FITWatch : Return "Watch"
            Case MeasurementSource.Import : Return "Import"
        End Select
        Return defaultName
    End Function

    ''' <summary>"Title First Middle Last", leaving out the empty parts.</summary>
    Public Function BuildName(ByVal title As String, ByVal first As String, ByVal middle As String, ByVal last As String) As String
        ' Each part is trimmed, and parts that are empty, blank or Nothing are dropped. For
        ' example, (" Mr", "Ann", "", "Lee") gives "Mr Ann Lee".
        Return String.Join(" ", New String() {title, first, middle, last}.Where(Function(s) Len(Trim(s)) > 0).Select(Function(s) Trim(s)))
    End Function

    ''' <summary>
    ''' baseName & extension when no such file exists, else baseName & " (n)" & extension with the first
    ''' free n.
    ''' </summary>
    Public Function CreateUniqueFileName(ByVal baseName As String, ByVal extension As String) As String
        Dim name As String = baseName & extension
        Dim n As Integer = 1
        ' Folders count as taken as well as files. For example, if "Export.csv" exists the result
        ' is "Export (1).csv", and if that also exists it is "Export (2).csv".
        While IO.File.Exists(name) OrElse IO.Directory.Exists(name)
            name = baseName & " (" & n & ")" & extension
            n += 1
        End While
        Return name
    End Function

    ''' <summary>The password a user has until one is set: the user's number.</summary>
    Public Function BuildDefaultUserPassword(ByVal userID As Long) As String
        ' For example, user 42 gets "user42". CreateNewUser stores this value encrypted right
        ' after the row's UserID is known.
        Return "user" & CStr(userID)
    End Function

    ''' <summary>True when password, encrypted, equals the user's stored Password.</summary>
    Public Function PasswordGood(ByVal userID As Long, ByVal password As String) As Boolean
        Dim stored As Object
        ' This always reads the current database, gdDatabaseFilename, whatever file CreateNewUser
        ' was given.
        Using conn = TLDatabase.NewConnection(TLDatabase.gdDatabaseFilename)
            conn.Open()
            Dim cmd = TLDatabase.NewCommand("SELECT Password FROM Users WHERE UserID=@id", conn)
            cmd.Parameters.AddWithValue("@id", userID)
            stored = cmd.ExecuteScalar()
        End Using
        ' An unknown user, for which ExecuteScalar gives Nothing, and a null Password both fail
        ' the check.
        If stored Is Nothing OrElse IsDBNull(stored) Then Return False
        ' The stored value is compared with a fresh encryption made with the same key and False
        ' flag that CreateNewUser used, so the check holds only while EncryptData gives the same
        ' text for the same input.
        Return CStr(stored) = New clsEncrypt(USER_PASSWORD).EncryptData(password, False)
    End Function

End Module
