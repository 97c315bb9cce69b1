' Exports user and measurement data from the loaded user, class and measurement datasets to a tab-
' or comma-delimited text file. ExportData is the entry point. It loads classes and users, then
' takes one of two paths, chosen by the MeasurementExport bit of Format: a measurement path that
' writes one line per measurement row, or a user-only path that writes one line per user.
' BuildHeaderRow, BuildUserRow and BuildUserField turn the comma-separated "Table:Field" list in
' Fields into cells, and each list entry adds one delimiter-terminated column to every line. The
' public fields must be set, through the constructor or directly, before ExportData is called,
' because every helper reads them.
Imports HealthyEdgeLite.TLConstants

Public Class clsExport
    Implements System.IDisposable, System.ICloneable

    ''' <summary>
    ''' Bit flags that are meant to be combined with Or. For example, CommaDelimited Or
    ''' IncludeHeader Or MeasurementExport gives 1 + 2 + 32 = 35. Each bit is tested with And
    ''' against Format in ExportData.
    ''' </summary>
    Public Enum ExportFormat
        CommaDelimited = 1
        IncludeHeader = 2
        AllUsers = 4
        IncludeInactiveUsers = 8
        AllMeasurementDates = 16
        MeasurementExport = 32
        IncludeUserProfile = 64
    End Enum
    ''' <summary>
    ''' A comma-separated list of "Table:Field" entries, such as
    ''' "Users:WholeName,Measurements:Weight". Entries without a colon are skipped everywhere and
    ''' produce no column.
    ''' </summary>
    Public Fields As String
    Public FromDate As Date
    Public ToDate As Date
    ''' <summary>
    ''' Measurement entries that appear in this string, matched by substring, do not count toward
    ''' the rule that a measurement line needs at least one non-null value before it is written.
    ''' </summary>
    Public RequiredFields As String
    ''' <summary>
    ''' Kg selects metric output. Any other value turns on the conversions in ExportData,
    ''' BuildUserField and BuildHeaderRow.
    ''' </summary>
    Public Units As TLConstants.Units
    Public Format As ExportFormat
    Private disposed As Boolean

    ''' <summary>
    ''' No resources are held, so this only records that disposal happened.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
        End If
        Me.disposed = True
    End Sub

    ''' <summary>
    ''' Finalization is suppressed because Dispose(True) has already run the only cleanup there is.
    ''' </summary>
    Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
        ' Dispose of unmanaged resources.
        Dispose(True)

        ' Suppress finalization.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Copies every public setting into a fresh instance, so the copy can run its own ExportData
    ''' with the same configuration. The copy's disposed flag starts False.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim aExport As New clsExport

        aExport.Fields = Me.Fields
        aExport.FromDate = Me.FromDate
        aExport.ToDate = Me.ToDate
        aExport.RequiredFields = Me.RequiredFields
        aExport.Format = Me.Format
        aExport.Units = Me.Units
        Return aExport
    End Function
    ''' <summary>
    ''' When every optional argument is left out, Format is 0. That means tab-delimited output with
    ''' no header for a single user, using the user-only path.
    ''' </summary>
    Public Sub New(Optional ByVal fieldString As String = "",
                   Optional ByVal theStart As Date = #1/1/2000#, Optional ByVal theEnd As Date = #1/1/2020#,
                   Optional ByVal theRequiredFields As String = "",
                   Optional ByVal theUnits As TLConstants.Units = TLConstants.Units.Kg,
                   Optional ByVal theFormat As ExportFormat = 0)

        Me.disposed = False
        Me.Fields = fieldString
        Me.FromDate = theStart
        Me.ToDate = theEnd
        Me.RequiredFields = theRequiredFields
        Me.Units = theUnits
        Me.Format = theFormat
    End Sub

    ''' <summary>
    ''' Returns True when something counts as exported and False when nothing was exported or an
    ''' exception occurred. doAppend adds lines to an existing file instead of overwriting it.
    ''' theUserID is used only when the AllUsers bit is clear.
    ''' </summary>
    Public Function ExportData(ByVal theUserID As Long, ByVal expFilename As String, ByVal doAppend As Boolean) As Boolean
        Const ThisMethod As String = "ExportData"

        Dim theSQL, reqFields, delimiter, dateRangeSQL, theUnitString, distUnitString, temperatureUnitString As String
        Dim fieldTable, fieldName As String
        Dim fieldInfo() As String
        Dim outfile As IO.StreamWriter = Nothing
        Dim recordNum, j As Int64
        Dim thisLine As String
        Dim ok As Boolean
        Dim distanceFactor As Single
        Dim sField() As String
        Dim noPasswordFields As String
        Dim noPassFields() As String
        Dim theMeasurements As clsMeasurements = Nothing
        Dim haveMeas As Boolean
        Dim k As Int64
        Dim sVal As String

        Try
            'initialize
            ExportData = False

            ' Classes are loaded once up front, so class IDs in user and measurement rows can be
            ' turned into class names through Find.
            Dim theClasses As New clsClasses
            theClasses.InitClassesDataset("")
            theClasses.RefreshClassesDataset(-1, False, "")

            Dim theUsers As New clsUsers
            theUsers.InitUsersDataset("")
            ' AllUsers clear: only the user given by theUserID is loaded. AllUsers set: ID 0 is
            ' passed, and the IncludeInactiveUsers bit is forwarded as the last argument.
            If ((Me.Format And ExportFormat.AllUsers) = 0) Then
                ok = theUsers.RefreshUsersDataset(theUserID, "", "", True, False)   ' this will get us just our specified users
            Else
                ok = theUsers.RefreshUsersDataset(0, "", "", True, ((Me.Format And ExportFormat.IncludeInactiveUsers) <> 0))  ' this will get us all of the users
            End If
            ' If the user query fails, nothing is opened or written, and the function keeps its
            ' False result.
            If ok Then
                ' The file is opened before any row is known to exist. If nothing is exported it
                ' is removed again below, unless this run appended to an existing file.
                Dim appendedToFile As Boolean = doAppend And My.Computer.FileSystem.FileExists(expFilename)
                outfile = My.Computer.FileSystem.OpenTextFileWriter(expFilename, doAppend, System.Text.Encoding.Default)
                ' The And result is converted to Boolean, so any non-zero value selects a comma.
                If (Me.Format And ExportFormat.CommaDelimited) Then
                    delimiter = ","
                Else
                    delimiter = vbTab
                End If
                ' For non-Kg units, values whose unit is KM are multiplied by this factor. For
                ' example, 5 becomes 5 × 0.621373 = 3.106865 before the field's FormatString is
                ' applied.
                If Units = TLConstants.Units.Kg Then
                    distanceFactor = 1.0
                Else
                    distanceFactor = 0.621373
                End If
                theUnitString = UnitStringWeight(Units)
                distUnitString = UnitStringDistance(Units)
                temperatureUnitString = UnitStringTemperature(Units)
                ' The only user fields whose values are written for a user who fails the password
                ' check in the loops below. Every other requested field in that row collapses into
                ' a single "<password>" cell.
                noPasswordFields = "Users:PublicUserID,Users:WholeReverseName,Users:WholeName,Users:Title,Users:NameFirst,Users:NameMiddle,Users:NameLast,Users:Status"
                sField = Split(Fields, ",")
                If ((Me.Format And ExportFormat.MeasurementExport) <> 0) Then
                    ' Holds the fixed set of profile columns used for the profile header and for
                    ' the per-user profile row when IncludeUserProfile is set.
                    reqFields = "Users:PublicUserID,Users:WholeName,Users:Title,Users:NameFirst,Users:NameMiddle,Users:NameLast,Users:Status,Users:Birthday,Users:Gender,Users:Height,Users:LastHeightCheckDate,Users:StrideLength,Users:Units,Users:ActivityLevel,Users:ScaleSlot,Users:FITWatchID,Users:BPDeviceName,Users:BPANTDeviceNumber,Users:PersonalDeviceKey1,Users:PersonalANTDeviceNumber1,Users:WeightGoal,Users:BodyFatPercentGoal,Users:BodyWaterPercentGoal,Users:BodyMassIndexGoal,Users:BPSystolicGoal,Users:BPDiastolicGoal,Users:BPPulseGoal,Users:PedStepsGoal"
                    noPassFields = Split(reqFields, ",")
                    theSQL = ""
                    ' Builds the column list for the measurement query from the Measurements
                    ' entries only. For example,
                    ' "Users:WholeName,Measurements:Weight,Measurements:BodyFatPercent" yields
                    ' "Weight,BodyFatPercent".
                    For Each sVal In sField ' find the measurement fields we want
                        fieldInfo = Split(sVal, ":")
                        If fieldInfo.Count > 1 AndAlso fieldInfo(0) = "Measurements" Then
                            If Len(theSQL) > 0 Then theSQL = theSQL & ","
                            theSQL = theSQL & fieldInfo(1)
                        End If
                    Next

                    ' The upper bound is ToDate plus one day with a strict less-than, so
                    ' measurements taken at any time on the ToDate day itself are included.
                    If ((Me.Format And ExportFormat.AllMeasurementDates) = 0) Then
                        dateRangeSQL = " AND MeasDateTime>=CONVERT(datetime,'" & Strings.Format(Me.FromDate, "MM/dd/yyyy") & "') AND MeasDateTime<CONVERT(datetime,'" & Strings.Format(Me.ToDate.AddDays(1), "MM/dd/yyyy") & "')"
                    Else
                        dateRangeSQL = ""
                    End If


                    ' With IncludeUserProfile set, the profile header comes first. The header for
                    ' the requested Fields follows, and it carries both user and measurement
                    ' names.
                    If ((Me.Format And ExportFormat.IncludeHeader) <> 0) Then
                        If (Me.Format And ExportFormat.IncludeUserProfile) Then
                            thisLine = BuildHeaderRow(reqFields, Me.Units, delimiter, False)
                            outfile.WriteLine(thisLine)
                        End If
                        outfile.WriteLine(BuildHeaderRow(Me.Fields, Me.Units, delimiter, False))
                    End If

                    ' Walks the users by reading Current and then advancing the BindingSource once
                    ' per pass. The MoveNext after the With block must stay there, or every pass
                    ' would read the same user.
                    For recordNum = 1 To theUsers.Count
                        With theUsers.BindingSource
                            ' Full data is written only for the current user, or for a user for
                            ' whom PasswordGood accepts that user's BuildDefaultUserPassword
                            ' value. All other users get the masked output in the Else branch.
                            If (.Current("UserID") = gdCurrentUserID) Or PasswordGood(.Current("UserID"), BuildDefaultUserPassword(.Current("UserID"))) Then
                                If (Me.Format And ExportFormat.IncludeUserProfile) Then
                                    ' The profile row goes out before that user's measurement
                                    ' lines, so each user's block starts with its profile.
                                    outfile.WriteLine(BuildUserRow(theUsers, theClasses, noPassFields, Me.Units, delimiter, False, ""))
                                End If
                                ' A fresh measurement set is created for each user and disposed
                                ' after that user's lines are written.
                                theMeasurements = New clsMeasurements
                                theMeasurements.InitMeasurementsDataset("")
                                haveMeas = False
                                If theMeasurements.RefreshMeasurementsDataset(TLConstants.MeasurementSource.All,
                                                                 theSQL,
                                                                 dateRangeSQL,
                                                                 False,
                                                                 .Current("UserID"),
                                                                 "") Then ' we have some measurement records
                                    ' Rows are read through BindingSource.Current, so the position
                                    ' is reset to the first row and advanced once per k.
                                    theMeasurements.BindingSource.MoveFirst()
                                    For k = 0 To theMeasurements.BindingSource.Count - 1
                                        thisLine = ""
                                        ' j counts the measurement cells on this line that are
                                        ' non-null and not listed in RequiredFields. A line whose
                                        ' only values come from user fields or required fields is
                                        ' dropped.
                                        j = 0
                                        For Each sVal In sField
                                            fieldInfo = Split(sVal, ":")
                                            If fieldInfo.Count > 1 Then ' we have a table and field

                                                fieldTable = fieldInfo(0)
                                                fieldName = fieldInfo(1)
                                                If (fieldTable = "Measurements") Then 'this is a measurement field
                                                    ' A null measurement adds nothing, but the delimiter
                                                    ' is still appended below, so the columns stay
                                                    ' aligned with the header.
                                                    If Not IsDBNull(theMeasurements.BindingSource.Current(fieldName)) Then
                                                        ' The conversion is chosen by the unit recorded for
                                                        ' the field. KG goes through WeightString, KM is
                                                        ' scaled by distanceFactor, and C is converted to
                                                        ' Fahrenheit only when Units is not Kg. Other fields
                                                        ' fall through to the special cases by name.
                                                        If UCase(gMeasurementFieldInfo.Item(fieldName).Units) = "KG" Then
                                                            thisLine = thisLine & WeightString(theMeasurements.BindingSource.Current(fieldName), Me.Units, gMeasurementFieldInfo.Item(fieldName).FormatString)
                                                        ElseIf UCase(gMeasurementFieldInfo.Item(fieldName).Units) = "KM" Then
                                                            thisLine = thisLine & Strings.Format(theMeasurements.BindingSource.Current(fieldName) * distanceFactor, gMeasurementFieldInfo.Item(fieldName).FormatString)
                                                        ElseIf UCase(gMeasurementFieldInfo.Item(fieldName).Units) = "C" Then
                                                            If Units = TLConstants.Units.Kg Then
                                                                thisLine = thisLine & Strings.Format(theMeasurements.BindingSource.Current(fieldName), gMeasurementFieldInfo.Item(fieldName).FormatString)
                                                            Else
                                                                thisLine = thisLine & Strings.Format(ConvertCToF(theMeasurements.BindingSource.Current(fieldName)), gMeasurementFieldInfo.Item(fieldName).FormatString)
                                                            End If
                                                        ElseIf fieldName = "BodyFatRange" Then
                                                            ' Range-type codes are used as keys into the global
                                                            ' lookup tables. The entry found is passed to
                                                            ' GetStringField with index 0 and ";" as the
                                                            ' separator.
                                                            thisLine = thisLine & GetStringField(gBodyFatRangeInfo(theMeasurements.BindingSource.Current(fieldName)), 0, ";")
                                                        ElseIf fieldName = "PhysiqueRating" Then
                                                            thisLine = thisLine & GetStringField(gPhysiqueRatingInfo(theMeasurements.BindingSource.Current(fieldName)), 0, ";")
                                                        ElseIf fieldName = "BPActivityLevel" Then
                                                            thisLine = thisLine & GetStringField(gBPActivityLevelInfo(theMeasurements.BindingSource.Current(fieldName)), 0, ";")
                                                        ElseIf fieldName = "SourceName" Then
                                                            If Not IsDBNull(theMeasurements.BindingSource.Current("Source")) Then
                                                                thisLine = thisLine & SourceCalled(theMeasurements.BindingSource.Current("Source"), "") & " "
                                                            End If
                                                            thisLine = thisLine & theMeasurements.BindingSource.Current(fieldName)
                                                        ElseIf fieldName = "Source" Then
                                                            '(skip storing this value since will be taken care of in sourcename field)
                                                        ElseIf fieldName = "MeasDateTime" Then
                                                            ' Date and time are written with the Short Date and
                                                            ' Short Time formats, so the output follows the
                                                            ' machine's regional settings.
                                                            thisLine = thisLine & Strings.Format(theMeasurements.BindingSource.Current(fieldName), "Short Date") & " " & Strings.Format(theMeasurements.BindingSource.Current(fieldName), "Short Time")
                                                        ElseIf fieldName = "Grade" Then
                                                            thisLine = thisLine & GradeString(theMeasurements.BindingSource.Current(fieldName))
                                                        ElseIf fieldName = "MeasClassID" Then
                                                            ' Find repositions the classes BindingSource, and
                                                            ' the name is read from its Current row. An unknown
                                                            ' ID leaves the cell empty.
                                                            If theClasses.Find(theMeasurements.BindingSource.Current(fieldName)) Then
                                                                thisLine = thisLine & theClasses.BindingSource.Current("ClassName")
                                                            End If
                                                        Else
                                                            thisLine = thisLine & Strings.Format(theMeasurements.BindingSource.Current(fieldName), gMeasurementFieldInfo.Item(fieldName).FormatString)
                                                        End If
                                                        If InStr(Me.RequiredFields, sVal) <= 0 Then
                                                            j = j + 1
                                                        End If
                                                    End If
                                                Else
                                                    ' User fields are repeated on every measurement
                                                    ' line, so each line can stand alone.
                                                    thisLine = thisLine & BuildUserField(theUsers, theClasses, fieldName, Me.Units)
                                                End If
                                                thisLine = thisLine & delimiter
                                            End If
                                        Next sVal
                                        ' For example, if Weight is null and BodyFatPercent is
                                        ' listed in RequiredFields, j stays 0 and no line is
                                        ' written for that row.
                                        If j > 0 Then
                                            outfile.WriteLine(thisLine)
                                            haveMeas = True
                                            ' Only a written measurement line sets the result to
                                            ' True. Placeholder and password lines below do not.
                                            ExportData = True
                                        End If
                                        theMeasurements.BindingSource.MoveNext()
                                    Next k
                                End If
                                theMeasurements.Dispose()
                                ' Users with no qualifying measurement line still get one line. It
                                ' carries their user fields and a single "<no data>" cell in the
                                ' first measurement column. For example,
                                ' "Users:WholeName,Measurements:Weight,Measurements:BodyMassIndex"
                                ' gives "name,<no data>,,".
                                If Not haveMeas Then
                                    Dim foundMeas As Boolean = False
                                    thisLine = ""
                                    j = 0
                                    For Each sVal In sField
                                        fieldInfo = Split(sVal, ":")
                                        If fieldInfo.Count > 1 Then ' we have a table and field

                                            fieldTable = fieldInfo(0)
                                            fieldName = fieldInfo(1)
                                            If (fieldTable = "Measurements") Then 'this is a measurement field
                                                If Not foundMeas Then thisLine = thisLine & "<no data>" : foundMeas = True
                                            Else
                                                thisLine = thisLine & BuildUserField(theUsers, theClasses, fieldName, Me.Units)
                                            End If
                                            thisLine = thisLine & delimiter
                                        End If
                                    Next sVal
                                    outfile.WriteLine(thisLine)
                                End If
                            Else
                                ' The masked profile row passes True for passwordLimit, so only
                                ' Users fields listed in noPasswordFields keep their values.
                                If (Me.Format And ExportFormat.IncludeUserProfile) Then
                                    outfile.WriteLine(BuildUserRow(theUsers, theClasses, noPassFields, Me.Units, delimiter, True, noPasswordFields))
                                End If
                                Dim foundPass As Boolean = False
                                thisLine = ""
                                j = 0
                                For Each sVal In sField
                                    fieldInfo = Split(sVal, ":")
                                    If fieldInfo.Count > 1 Then ' we have a table and field

                                        fieldTable = fieldInfo(0)
                                        fieldName = fieldInfo(1)
                                        ' InStr is a substring test against the allowed list. The
                                        ' first disallowed field becomes "<password>", and later
                                        ' ones become empty cells that still receive their
                                        ' delimiter.
                                        If InStr(noPasswordFields, sVal) > 0 Then
                                            If fieldTable = "Measurements" Then thisLine = thisLine & Strings.Format(theMeasurements.BindingSource.Current(fieldName), gMeasurementFieldInfo.Item(fieldName).FormatString) Else thisLine = thisLine & BuildUserField(theUsers, theClasses, fieldName, Me.Units)
                                        Else
                                            If Not foundPass Then thisLine = thisLine & "<password>" : foundPass = True
                                        End If
                                        thisLine = thisLine & delimiter
                                    End If
                                Next sVal
                                outfile.WriteLine(thisLine)
                            End If
                        End With
                        theUsers.BindingSource.MoveNext()
                    Next recordNum
                Else
                    ' In the user-only path, BuildHeaderRow is told to write only user labels.
                    ' Measurement entries still produce empty columns, so the header lines up with
                    ' the rows from BuildUserRow.
                    If (Me.Format And ExportFormat.IncludeHeader) Then
                        outfile.WriteLine(BuildHeaderRow(Me.Fields, Me.Units, delimiter, True))
                    End If

                    For recordNum = 1 To theUsers.Count
                        With theUsers.BindingSource
                            If (.Current("UserID") = gdCurrentUserID) Or PasswordGood(.Current("UserID"), BuildDefaultUserPassword(.Current("UserID"))) Then
                                thisLine = BuildUserRow(theUsers, theClasses, sField, Me.Units, delimiter, False, "")
                                ' BuildUserRow returns an empty string only when no entry in
                                ' Fields contains a colon. In that case nothing is written for the
                                ' user.
                                If Len(thisLine) > 0 Then outfile.WriteLine(thisLine)
                            Else
                                thisLine = BuildUserRow(theUsers, theClasses, sField, Me.Units, delimiter, True, noPasswordFields)
                                If Len(thisLine) > 0 Then outfile.WriteLine(thisLine)
                            End If
                        End With
                        theUsers.BindingSource.MoveNext()
                    Next recordNum
                    ' In the user-only path the result is True even if no user row was written, so
                    ' the cleanup below never deletes this file.
                    ExportData = True
                End If
                ' The file is flushed and closed before the delete check, so the file is no longer
                ' held open when it is removed.
                outfile.Flush()
                outfile.Close()
                ' A file that this run created or overwrote is removed when the result is False. A
                ' file that was appended to is kept. In the measurement path, a file holding only
                ' headers, "<no data>" lines or password lines is also removed.
                If Not ExportData And Not appendedToFile Then 'if no data then delete empty file
                    If My.Computer.FileSystem.FileExists(expFilename) Then
                        ' The file goes to the recycle bin, and only error dialogs are shown.
                        FileIO.FileSystem.DeleteFile(expFilename, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.SendToRecycleBin)
                    End If
                End If
            End If
            ' The Catch does not dispose these.
            theUsers.Dispose()
            theClasses.Dispose()

        Catch excep As Exception
            ' On any exception the writer is closed if it was opened, the error is shown in a
            ' message box, and False is returned. A partly written file is left in place.
            If Not outfile Is Nothing Then outfile.Close()
            ExportData = False
            MsgBox(My.Resources.ResStrings.ErrorIn & ThisMethod & "." & vbCrLf & excep.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try
    End Function

    ''' <summary>
    ''' Produces one delimiter-terminated cell per "Table:Field" entry that contains a colon. Only
    ''' Users entries get values, and other tables yield empty cells. When passwordLimit is True,
    ''' fields not found by substring in nopasswordAllowedFields are masked by a single
    ''' "&lt;password&gt;" cell.
    ''' </summary>
    Private Function BuildUserRow(ByRef theUsers As clsUsers, ByRef theClasses As clsClasses, ByRef theFields() As String, ByVal theUnits As TLConstants.Units, ByVal delimiter As String, Optional ByVal passwordLimit As Boolean = False, Optional ByVal nopasswordAllowedFields As String = "") As String
        Dim thisLine As String
        Dim sField, sVal As String
        Dim fieldNameNoMeas As String
        Dim foundPass As Boolean = False
        Dim fieldInfo() As String

        thisLine = ""
        For Each sVal In theFields
            fieldInfo = Split(sVal, ":")
            If fieldInfo.Count > 1 Then ' we have a table and field
                sField = fieldInfo(0)
                fieldNameNoMeas = fieldInfo(1)
                ' Non-Users entries still get their delimiter below, which keeps the row aligned
                ' with a header built from the same list.
                If sField = "Users" Then
                    If Not passwordLimit Or InStr(nopasswordAllowedFields, sVal) > 0 Then
                        thisLine = thisLine & BuildUserField(theUsers, theClasses, fieldNameNoMeas, theUnits)
                    Else
                        If Not foundPass Then thisLine = thisLine & "<password>" : foundPass = True
                    End If
                End If
                thisLine = thisLine & delimiter
            End If
        Next
        BuildUserRow = thisLine
    End Function
    ''' <summary>
    ''' Formats one column of the users BindingSource's current row for output. Null values and any
    ''' exception raised while reading or formatting yield an empty string, so a misspelled field
    ''' name produces an empty cell instead of an error.
    ''' </summary>
    Private Function BuildUserField(ByRef theUsers As clsUsers, ByRef theClasses As clsClasses, ByVal aField As String, ByVal theUnits As TLConstants.Units) As String
        Dim ret As String = ""

        Try
            If Not IsDBNull(theUsers.BindingSource.Current(aField)) Then
                If aField = "Birthday" Then
                    ret = Strings.Format(theUsers.BindingSource.Current("Birthday"), "Short Date")
                ElseIf aField = "Gender" Then
                    ret = GenderString(theUsers.BindingSource.Current("Gender"))
                ElseIf aField = "Height" Then
                    ret = HeightString(theUsers.BindingSource.Current("Height"), theUnits, False, False)
                ElseIf aField = "LastHeightCheckDate" Then
                    ret = Strings.Format(theUsers.BindingSource.Current("LastHeightCheckDate"), "Short Date") & " " & Strings.Format(theUsers.BindingSource.Current("LastHeightCheckDate"), "Short Time")
                ElseIf aField = "StrideLength" Then
                    ' Kg units keep the stored value, rounded to a whole number. Other units scale
                    ' it by 0.393701 first, so 70 becomes 27.559 and then "28".
                    If theUnits = TLConstants.Units.Kg Then
                        ret = Strings.Format(theUsers.BindingSource.Current("StrideLength"), "0")
                    Else
                        ret = Strings.Format(theUsers.BindingSource.Current("StrideLength") * 0.393701, "0")
                    End If
                ElseIf aField = "Units" Then
                    ret = UnitCategoryString(theUsers.BindingSource.Current("Units"))
                ElseIf aField = "ActivityLevel" Then
                    ret = ActivityLevelString(theUsers.BindingSource.Current("ActivityLevel"))
                ElseIf aField = "ScaleSlot" Then
                    If theUsers.BindingSource.Current("ScaleSlot") = 0 Then ret = "<none>" Else ret = "#" & theUsers.BindingSource.Current("ScaleSlot")
                ElseIf aField = "FITWatchID" Then
                    ret = FITWatchName(Trim(theUsers.BindingSource.Current("FITWatchID")))
                ElseIf (aField = "Status") Then
                    ret = TLMain.UserStatusString(theUsers.BindingSource.Current("Status"))
                ElseIf (aField = "WeightOnly") Then
                    ' Any value greater than 0 is written as "Yes". A null never gets this far,
                    ' because of the check above.
                    If Not IsDBNull(theUsers.BindingSource.Current("WeightOnly")) AndAlso theUsers.BindingSource.Current("WeightOnly") > 0 Then ret = "Yes" Else ret = "No"
                ElseIf (aField = "WholeReverseName") Then
                    ret = theUsers.LastnameFirstname()
                ElseIf (aField = "WholeName") Then
                    ret = theUsers.BindingSource.Current("WholeName")
                ElseIf (aField = "WeightGoal") Then
                    ' Goal fields reuse the format string of the matching measurement, such as
                    ' Weight for WeightGoal. They then match measurement columns of the same kind.
                    ret = WeightString(theUsers.BindingSource.Current("WeightGoal"), theUnits, gMeasurementFieldInfo.Item("Weight").FormatString)
                ElseIf (aField = "BodyFatPercentGoal") Then
                    ret = Strings.Format(theUsers.BindingSource.Current("BodyFatPercentGoal"), gMeasurementFieldInfo.Item("BodyFatPercent").FormatString)
                ElseIf (aField = "BodyWaterPercentGoal") Then
                    ret = Strings.Format(theUsers.BindingSource.Current("BodyWaterPercentGoal"), gMeasurementFieldInfo.Item("BodyWaterPercent").FormatString)
                ElseIf (aField = "BodyMassIndexGoal") Then
                    ret = Strings.Format(theUsers.BindingSource.Current("BodyMassIndexGoal"), gMeasurementFieldInfo.Item("BodyMassIndex").FormatString)
                ElseIf (aField = "BPSystolicGoal") Then
                    ret = Strings.Format(theUsers.BindingSource.Current("BPSystolicGoal"), gMeasurementFieldInfo.Item("BPSystolic").FormatString)
                ElseIf (aField = "BPDiastolicGoal") Then
                    ret = Strings.Format(theUsers.BindingSource.Current("BPDiastolicGoal"), gMeasurementFieldInfo.Item("BPDiastolic").FormatString)
                ElseIf (aField = "BPPulseGoal") Then
                    ret = Strings.Format(theUsers.BindingSource.Current("BPPulseGoal"), gMeasurementFieldInfo.Item("BPPulse").FormatString)
                ElseIf (aField = "BPDeviceName") Then
                    ' The stored value is used as a key into the source table. A key that is not
                    ' found leaves the cell empty.
                    If gcSourceInfo.ContainsKey(theUsers.BindingSource.Current("BPDeviceName")) Then ret = gcSourceInfo(theUsers.BindingSource.Current("BPDeviceName")).Name
                ElseIf (aField = "BPANTDeviceNumber") Then
                    ret = theUsers.BindingSource.Current("BPANTDeviceNumber")
                ElseIf (aField = "PersonalDeviceKey1") Then
                    If gcSourceInfo.ContainsKey(theUsers.BindingSource.Current("PersonalDeviceKey1")) Then ret = gcSourceInfo(theUsers.BindingSource.Current("PersonalDeviceKey1")).Name
                ElseIf (aField = "PersonalANTDeviceNumber1") Then
                    ret = theUsers.BindingSource.Current("PersonalANTDeviceNumber1")
                ElseIf (aField = "Grade") Then
                    ret = GradeString(theUsers.BindingSource.Current("Grade"))
                ElseIf (aField = "UserClassID") Then
                    ' Uses the same Find-then-read-Current lookup as the MeasClassID case in
                    ' ExportData.
                    If theClasses.Find(theUsers.BindingSource.Current("UserClassID")) Then ret = theClasses.BindingSource.Current("ClassName")
                Else
                    ' Every other field is written as its raw column value.
                    ret = theUsers.BindingSource.Current(aField)
                End If
            End If
        Catch excep As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Builds the header line from the same "Table:Field" list used for the rows, one
    ''' delimiter-terminated label per entry that contains a colon. Units are appended in
    ''' parentheses. When userTableOnly is True, measurement labels are left blank but their columns
    ''' are kept.
    ''' </summary>
    Private Function BuildHeaderRow(ByVal theFieldInfo As String, ByVal theUnits As TLConstants.Units, ByVal delimiter As String, ByVal userTableOnly As Boolean) As String
        Dim thisLine As String
        Dim fieldTable, fieldName As String
        Dim theUnitString As String
        Dim sField() As String
        Dim fieldInfo() As String
        Dim distUnitString, temperatureUnitString As String

        ' The header line begins with a single space, before the first label.
        thisLine = " "
        theUnitString = TLMain.UnitStringWeight(theUnits)
        distUnitString = TLMain.UnitStringDistance(theUnits)
        temperatureUnitString = TLMain.UnitStringTemperature(theUnits)
        sField = Split(theFieldInfo, ",")
        For Each sFieldName As String In sField
            fieldInfo = Split(sFieldName, ":")
            If fieldInfo.Count > 1 Then ' we have a table and field
                fieldTable = fieldInfo(0)
                fieldName = fieldInfo(1)
                If (fieldTable = "Measurements") Then 'this is a measurement field
                    If Not userTableOnly Then thisLine = thisLine & TLMain.gMeasurementFieldInfo.Item(fieldName).Name
                Else
                    thisLine = thisLine & gUserFieldInfo.Item(fieldName)
                    ' A Goal field has its "Goal" suffix removed so that the unit step below can
                    ' look up the matching measurement. For example, WeightGoal becomes Weight,
                    ' whose KG unit adds the weight unit string.
                    If Right(fieldName, 4) = "Goal" Then
                        fieldName = Left(fieldName, Len(fieldName) - 4)
                    Else
                        ' These suffixes match the conversions BuildUserField applies to
                        ' StrideLength and Height.
                        If fieldName = "StrideLength" Then
                            If theUnits = TLConstants.Units.Kg Then
                                thisLine = thisLine & " (cm)"
                            Else
                                thisLine = thisLine & " (in)"
                            End If
                        ElseIf fieldName = "Height" Then
                            If theUnits = TLConstants.Units.Kg Then
                                thisLine = thisLine & " (cm)"
                            Else
                                thisLine = thisLine & " (ft-in)"
                            End If

                        End If
                        ' All other user fields clear fieldName, so the measurement-unit step
                        ' below is skipped for them.
                        fieldName = ""
                    End If
                End If
                ' The unit lookup runs only for a non-empty fieldName, and nothing is added when
                ' the field's recorded unit is empty. KG, KM and C map to the selected unit
                ' strings, and any other unit is copied as stored.
                If Len(fieldName) > 0 AndAlso TLMain.gMeasurementFieldInfo.Item(fieldName).Units.Length > 0 Then
                    If UCase(TLMain.gMeasurementFieldInfo.Item(fieldName).Units) = "KG" Then
                        thisLine = thisLine & " (" & theUnitString & ")"
                    ElseIf UCase(TLMain.gMeasurementFieldInfo.Item(fieldName).Units) = "KM" Then
                        thisLine = thisLine & " (" & distUnitString & ")"
                    ElseIf UCase(TLMain.gMeasurementFieldInfo.Item(fieldName).Units) = "C" Then
                        thisLine = thisLine & " (" & temperatureUnitString & ")"
                    ElseIf fieldName = "Source" Then
                        '(no units needed)
                    Else
                        thisLine = thisLine & " (" & TLMain.gMeasurementFieldInfo.Item(fieldName).Units & ")"
                    End If
                End If
                thisLine = thisLine & delimiter
            End If
        Next
        BuildHeaderRow = thisLine
    End Function


End Class
