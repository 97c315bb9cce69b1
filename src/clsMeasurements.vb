' Loads one user's or all users' measurement rows from a SQL Server Compact database into a
' DataSet table named Measurements, shows them through a BindingSource sorted by MeasDateTime, and
' writes edits back with an adapter whose update commands come from a command builder.
' InitMeasurementsDataset must run first: it creates the connection, adapter, builder, dataset and
' binding source that every other method uses. RefreshMeasurementsDataset then reloads the table
' with the chosen filters, adds computed WeightChange and BodyFatPercentChange columns, and stores
' its WHERE clause so GetCurrentMeasurementsCount and NeedsRefresh can later compare the database
' with what was loaded. The single-row helpers open and close the shared connection themselves, so
' it must be closed when they are called.
Imports System.Data
Imports System.Data.SqlServerCe
Imports HealthyEdgeLite.My.Resources

Public Class clsMeasurements
    Implements IDisposable

    ''' <summary>
    ''' Guards Dispose so the objects are released once; it is set even when disposing is False.
    ''' </summary>
    Private disposed As Boolean = False

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                DisposeAll()
            End If
        End If
        Me.disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Shared by the adapter, the builder and every single-row query; it is left closed between
    ''' calls, since Fill opens and closes a closed connection by itself.
    ''' </summary>
    Public Conn As SqlCeConnection
    Public Adapter As SqlCeDataAdapter
    Public Builder As SqlCeCommandBuilder
    ''' <summary>
    ''' AdapterFirst, DatasetFirst and ReaderFirst are short-lived objects for the first-weight and
    ''' first-body-fat lookups in RefreshMeasurementsDataset.
    ''' </summary>
    Private AdapterFirst As SqlCeDataAdapter
    Public Dataset As DataSet
    Public BindingSource As BindingSource
    Public MeasSource As TLConstants.MeasurementSource

    ''' <summary>
    ''' WHERE clause of the last refresh, without the word WHERE, reused by
    ''' GetCurrentMeasurementsCount so its count covers the same rows.
    ''' </summary>
    Private LastSQLWhere As String
    Private DatasetFirst As DataSet
    Private ReaderFirst As DataTableReader
    ''' <summary>
    ''' Number of rows the last refresh loaded; set to 0 when a refresh fails.
    ''' </summary>
    Public Count As Long
    Public LastMeasDateTime As Date
    ''' <summary>
    ''' -1 when all users, or nothing yet, are loaded; otherwise the one user whose rows are loaded.
    ''' FindMeasurement and NeedsRefresh read it.
    ''' </summary>
    Private locUserID As Long
    ''' <summary>
    ''' Set while RefreshMeasurementsDataset runs so that a nested call returns at once.
    ''' </summary>
    Private locInRefresh As Boolean
    Private locDatabaseFilename As String


    ''' <summary>
    ''' Sets up all shared data objects and loads the rows with Status 0; returns False after
    ''' showing a message box if any step fails. An empty fileName selects the application-wide
    ''' database file.
    ''' </summary>
    Public Function InitMeasurementsDataset(Optional ByVal fileName As String = "") As Boolean
        Dim strSQL As String
        Dim ok As Boolean = False

        If fileName.Length = 0 Then
            locDatabaseFilename = gdDatabaseFilename
        Else
            locDatabaseFilename = fileName
        End If

        strSQL = "SELECT * FROM Measurements WHERE Status=" & 0

        'Connect to the database
        DisposeAll()

        locUserID = -1 'Initialize in case there is an error during initialization, which would bypass setting this

        Try
            Conn = TLDatabase.NewConnection(locDatabaseFilename)
            Dataset = New DataSet()
            Adapter = TLDatabase.NewAdapter(strSQL, Conn)
            Builder = TLDatabase.NewBuilder(Adapter)
            ' Bracket quoting makes the builder wrap column names in [ ] in the INSERT, UPDATE and
            ' DELETE commands it generates, so names that clash with keywords or hold spaces still
            ' work.
            Builder.QuotePrefix = "["
            Builder.QuoteSuffix = "]"
            Adapter.Fill(Dataset, "Measurements")
            BindingSource = New BindingSource(Dataset, "Measurements")
            ' Ascending date order puts the latest reading last, which RefreshMeasurementsDataset
            ' relies on when it calls MoveLast.
            BindingSource.Sort = "MeasDateTime ASC"
            ok = True

        Catch ex As Exception
            MsgBox("Error in InitMeasurementsDataset." & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Error")
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Points the existing connection at another database file without reloading anything; the
    ''' loaded rows still come from the old file until RefreshMeasurementsDataset runs again.
    ''' Returns True once the connection string is set.
    ''' </summary>
    Public Function ChangeDatabase(Optional ByVal fileName As String = "") As Boolean

        If Conn.State = ConnectionState.Open Then Conn.Close()

        If fileName.Length = 0 Then
            locDatabaseFilename = gdDatabaseFilename
        Else
            locDatabaseFilename = fileName
        End If

        ' The path sits inside single quotes, so a file name containing spaces is kept whole.
        Conn.ConnectionString = "Data Source='" & locDatabaseFilename & "'"

        Return True

    End Function


    ''' <summary>
    ''' Reloads the Measurements table with Status 1 rows for the chosen user or users and source,
    ''' optionally keeping the grid on the previously current reading. Returns True only when at
    ''' least one row was loaded; an empty result or an error returns False.
    ''' </summary>
    Public Function RefreshMeasurementsDataset(ByVal theMeasSource As TLConstants.MeasurementSource, Optional ByVal selectFields As String = "", Optional ByVal whereExtra As String = "", _
                                               Optional ByVal tryToMatch As Boolean = False, _
                                               Optional ByVal theUserID As Long = -1, _
                                               Optional ByVal selectOverride As String = "") As Boolean
        Dim strSQL As String
        Dim strUserID As String
        Dim prevMeasID, newMeasID As Long
        Dim prevMeasDateTime As DateTime
        Dim i As Long
        Dim ok As Boolean
        Dim firstWeight As Single
        Dim firstBFP As Single
        Dim firstDate As DateTime


        ' Reentry guard: a call made while a refresh is running does nothing and reports success,
        ' leaving the outer refresh to finish.
        If locInRefresh Then
            ok = True 'Notify the calling program that all is well
            Return ok
        Else
            locInRefresh = True
            ok = False
        End If

        Try
            ' The current row's MeasID and day are remembered so that the same row, or failing
            ' that the first reading of that day, can be selected again after the reload.
            If tryToMatch Then
                If Me.Count > 0 Then
                    prevMeasID = Me.BindingSource.Current("MeasID")
                    prevMeasDateTime = Me.BindingSource.Current("MeasDateTime")
                    'Change prevMeasDateTime to include the 0:00 portion before searching in case the timepart was turned off in the grid
                    prevMeasDateTime = Format(prevMeasDateTime, "Short Date") & " 0:00"
                Else
                    tryToMatch = False
                End If
            End If
        Catch ex As Exception
            ' Any problem reading the current row, such as no current row or a missing column,
            ' just turns matching off.
            tryToMatch = False
        End Try

        ' theUserID below 0 means the current user, 0 means every user (any nonzero MeasUserID),
        ' and a positive value means that user; locUserID records the choice, with -1 for all
        ' users.
        If theUserID < 0 Then
            strUserID = "MeasUserID=" & gdCurrentUserID
            locUserID = gdCurrentUserID
        ElseIf theUserID = 0 Then
            strUserID = "MeasUserID<>0"
            locUserID = -1 '0 means "all users"
        Else
            strUserID = "MeasUserID=" & theUserID
            locUserID = theUserID
        End If

        ' -1 means no baseline was found; it selects the Weight-Weight and
        ' BodyFatPercent-BodyFatPercent fallbacks below.
        firstWeight = -1
        firstBFP = -1


        'First, get the first weight > 0 and the first BFP > 0 since the start date
        Try
            ' The weight baseline is the earliest Status 1 reading since the school-year start
            ' date with Weight above 0; one query finds its time and a second reads the weight at
            ' that exact time.
            firstDate = CDate(GetDatabaseInfo(locDatabaseFilename, DatabaseInfo.SchoolYearStartDate))
            strSQL = TLDatabase.FormatDateTimeForDatabase(firstDate)

            'Get first weight (only >0 weights are selected)
            strSQL = "SELECT MIN(MeasDateTime) FROM Measurements WHERE " & strUserID & " AND Status=" & 1 & " AND Weight>0 AND MeasDateTime>=CONVERT(datetime,'" & strSQL & "')"
            DisposeFirstObjects()
            AdapterFirst = TLDatabase.NewAdapter(strSQL, Conn)
            DatasetFirst = New DataSet()

            ' Fill returns the row count, treated as True when nonzero; a MIN aggregate yields one
            ' row even when nothing matches, so the IsDBNull check is what detects that no reading
            ' was found.
            If AdapterFirst.Fill(DatasetFirst, "Measurements") Then
                ReaderFirst = DatasetFirst.Tables("Measurements").CreateDataReader
                ReaderFirst.Read()
                If Not IsDBNull(ReaderFirst.Item(0)) Then
                    firstDate = ReaderFirst.Item(0)
                    ' If several readings share that exact time, the first row read supplies the
                    ' baseline.
                    strSQL = "SELECT MeasUserID,Status,Weight,BodyFatPercent,MeasDateTime FROM Measurements WHERE " & strUserID & " AND Status=" & 1 & " AND MeasDateTime=CONVERT(datetime,'" & TLDatabase.FormatDateTimeForDatabase(firstDate) & "')"

                    DisposeFirstObjects()
                    AdapterFirst = TLDatabase.NewAdapter(strSQL, Conn)
                    DatasetFirst = New DataSet()

                    If AdapterFirst.Fill(DatasetFirst, "Measurements") Then
                        ReaderFirst = DatasetFirst.Tables("Measurements").CreateDataReader
                        ReaderFirst.Read()
                        firstWeight = ReaderFirst.Item("Weight")
                    End If
                End If
            End If

            'Get first BFP (only >0 BFPs are selected)
            firstDate = CDate(GetDatabaseInfo(locDatabaseFilename, DatabaseInfo.SchoolYearStartDate))
            ' Same two-step lookup for body fat percent, restarting from the school-year start
            ' date because firstDate now holds the weight reading's time.
            strSQL = "SELECT MIN(MeasDateTime) FROM Measurements WHERE " & strUserID & " AND Status=" & 1 & " AND BodyFatPercent>0 AND MeasDateTime>=CONVERT(datetime,'" & TLDatabase.FormatDateTimeForDatabase(firstDate) & "')"
            DisposeFirstObjects()
            AdapterFirst = TLDatabase.NewAdapter(strSQL, Conn)
            DatasetFirst = New DataSet()

            If AdapterFirst.Fill(DatasetFirst, "Measurements") Then
                ReaderFirst = DatasetFirst.Tables("Measurements").CreateDataReader
                ReaderFirst.Read()
                If Not IsDBNull(ReaderFirst.Item(0)) Then
                    firstDate = ReaderFirst.Item(0)
                    strSQL = "SELECT MeasUserID,Status,Weight,BodyFatPercent,MeasDateTime FROM Measurements WHERE " & strUserID & " AND Status=" & 1 & " AND MeasDateTime=CONVERT(datetime,'" & TLDatabase.FormatDateTimeForDatabase(firstDate) & "')"

                    DisposeFirstObjects()
                    AdapterFirst = TLDatabase.NewAdapter(strSQL, Conn)
                    DatasetFirst = New DataSet()

                    If AdapterFirst.Fill(DatasetFirst, "Measurements") Then
                        ReaderFirst = DatasetFirst.Tables("Measurements").CreateDataReader
                        ReaderFirst.Read()
                        firstBFP = ReaderFirst.Item("BodyFatPercent")
                    End If
                End If
            End If
            ' Releases the last lookup's objects; on an exception the catch shows a message and
            ' the refresh continues with whatever baselines were found.
            DisposeFirstObjects()

        Catch ex As Exception
            MsgBox(ResStrings.ErrorGettingFirstMeasurement & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, ResStrings.ErrorString)
        End Try

        ' Built before the field list so the same filter serves both this reload and later counts
        ' in GetCurrentMeasurementsCount.
        Me.LastSQLWhere = strUserID & " AND Status=" & 1

        ' An empty selectFields loads every column plus the two change columns.
        If Len(selectFields) = 0 Then
            selectFields = "*"
            'Add the weight-first weight and bfp-first BFP values, if possible. Otherwise, do just subtraction which
            'generates 0's or nulls, depending on the original value.
            If firstWeight > 0 Then
                ' For example, a first weight of 80.5 gives Weight- 80.5 (Str writes a point in
                ' every culture), so a later 78 shows a WeightChange of -2.5.
                selectFields = selectFields & ",(Weight-" & Str(firstWeight) & ") AS WeightChange"
            Else
                ' Weight-Weight gives 0 for a stored weight and NULL for a NULL one, so the column
                ' exists even without a baseline.
                selectFields = selectFields & ",(Weight-Weight) AS WeightChange"
            End If
            If firstBFP > 0 Then
                selectFields = selectFields & ",(BodyFatPercent-" & Str(firstBFP) & ") AS BodyFatPercentChange"
            Else
                selectFields = selectFields & ",(BodyFatPercent-BodyFatPercent) AS BodyFatPercentChange"
            End If

            strSQL = "SELECT " & selectFields & " FROM Measurements WHERE "
        Else
            'If required fields aren't requested, add them
            If InStr(1, selectFields, "MeasID") <= 0 Then selectFields = selectFields & ",MeasID"
            ' Key fields are appended when missing because the matching, counting and date code
            ' read them; the test is a plain substring search, so any requested name containing
            ' that text counts as present.
            If InStr(1, selectFields, "MeasUserID") <= 0 Then selectFields = selectFields & ",MeasUserID"
            If InStr(1, selectFields, "Status") <= 0 Then selectFields = selectFields & ",Status"
            If InStr(1, selectFields, "MeasDateTime") <= 0 Then selectFields = selectFields & ",MeasDateTime"

            'WeightChange and BodyFatPercentChange fields must be added back in to the end of the list
            'so remove them if they were already in the list before the others were added so they can be
            'put back in correctly
            If InStr(selectFields, "WeightChange,") >= 0 Then selectFields = selectFields.Replace("WeightChange,", "")
            ' Only entries followed by a comma are removed here; the two computed columns are then
            ' appended last, after the key fields.
            If InStr(selectFields, "BodyFatPercentChange,") >= 0 Then selectFields = selectFields.Replace("BodyFatPercentChange,", "")

            'If a specific list is requested, add the weight-first weight and bfp-first BFP values, if possible. Otherwise, do just
            'subtraction which generates 0's or nulls, depending on the original value.
            If firstWeight > 0 Then
                selectFields = selectFields & ",(Weight-" & Str(firstWeight) & ") AS WeightChange"
            Else
                selectFields = selectFields & ",(Weight-Weight) AS WeightChange"
            End If
            If firstBFP > 0 Then
                selectFields = selectFields & ",(BodyFatPercent-" & Str(firstBFP) & ") AS BodyFatPercentChange"
            Else
                selectFields = selectFields & ",(BodyFatPercent-BodyFatPercent) AS BodyFatPercentChange"
            End If

            strSQL = "SELECT " & selectFields & " FROM Measurements WHERE "
        End If

        ' This source filter mirrors the one in FindMeasurement, so both look at the same
        ' readings.
        If theMeasSource <> TLConstants.MeasurementSource.All Then Me.LastSQLWhere &= " AND Source=" & theMeasSource

        ''Note: Fields with embedded spaces must be enclosed in quotes
        If Len(whereExtra) > 0 And Not UCase(Trim(Left(whereExtra, 4))) = "AND" Then Me.LastSQLWhere &= " AND"
        Me.LastSQLWhere &= " " & whereExtra

        'Ordering by date ASC is needed to update the WeightChange and BFPChange correctly
        strSQL &= Me.LastSQLWhere & "  ORDER BY MeasDateTime"

        ' selectOverride replaces the whole query, but LastSQLWhere still reflects the other
        ' arguments, so later counts use those filters rather than the override's.
        If Len(selectOverride) > 0 Then strSQL = selectOverride

        Try
            'Get the info from the database

            Adapter.SelectCommand.CommandText = strSQL
            ' The builder's generated commands depend on the select's columns, so they are rebuilt
            ' for the new query before Update uses them.
            Builder.RefreshSchema()

            ' Clearing first stops Fill from merging the new rows into those of the previous
            ' query.
            If Dataset.Tables.Contains("Measurements") Then Dataset.Tables("Measurements").Clear()

            ' This early sentinel date stays in place when no rows load or the query has no
            ' MeasDateTime column.
            Me.LastMeasDateTime = #1/1/1900#

            Me.Count = Adapter.Fill(Dataset, "Measurements")

            If Me.Count > 0 Then
                ' With rows ordered by date, the last position holds the latest reading.
                BindingSource.MoveLast()

                ' The text test skips reading the date when a custom query does not mention
                ' MeasDateTime; any failure while reading it is ignored.
                If InStr(1, strSQL, "MeasDateTime") > 0 Then
                    Try
                        Me.LastMeasDateTime = Me.BindingSource.Current("MeasDateTime")
                    Catch ex As Exception

                    End Try
                End If

                If tryToMatch Then
                    If prevMeasID >= 0 Then
                        ' BindingSource.Find returns a list index, not a MeasID, or -1 when that
                        ' ID is no longer loaded; newMeasID holds that index.
                        newMeasID = BindingSource.Find("MeasID", prevMeasID)
                    Else
                        newMeasID = -1
                    End If
                    If newMeasID >= 0 Then
                        BindingSource.Position = newMeasID
                    Else
                        'See if there's a measurement on the old date
                        i = FindMeasurement(prevMeasDateTime, theMeasSource)
                        ' Otherwise the earliest reading on or after the remembered day is looked
                        ' up in the database and its list index is found; if there is none, the
                        ' latest reading stays selected.
                        If i >= 0 Then
                            newMeasID = BindingSource.Find("MeasID", i)
                            BindingSource.Position = newMeasID
                        Else
                            BindingSource.MoveLast()
                        End If
                    End If
                End If

                ok = True
            End If

            ' Recorded only when the fill ran without an exception.
            Me.MeasSource = theMeasSource
            locInRefresh = False

        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "RefreshMeasurementsDataset." & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, ResStrings.ErrorString)
            Me.Count = 0
            locInRefresh = False
        End Try

        Return ok

    End Function

    ''' <summary>
    ''' Releases the temporary adapter and dataset from a first-reading lookup so that the next
    ''' lookup starts with fresh ones.
    ''' </summary>
    Private Sub DisposeFirstObjects()

        If AdapterFirst IsNot Nothing Then
            AdapterFirst.Dispose()
            AdapterFirst = Nothing
        End If

        If DatasetFirst IsNot Nothing Then
            DatasetFirst.Dispose()
            DatasetFirst = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Releases the objects that depend on others, the builder and binding source, before the
    ''' adapter and dataset they wrap, then the lookup objects, and the connection last. Each field
    ''' is set to Nothing so the method can run again, as InitMeasurementsDataset does.
    ''' </summary>
    Private Sub DisposeAll()

        If Builder IsNot Nothing Then
            Builder.Dispose()
            Builder = Nothing
        End If

        If BindingSource IsNot Nothing Then
            BindingSource.Dispose()
            BindingSource = Nothing
        End If

        If Adapter IsNot Nothing Then
            Adapter.Dispose()
            Adapter = Nothing
        End If

        If Dataset IsNot Nothing Then
            Dataset.Dispose()
            Dataset = Nothing
        End If

        DisposeFirstObjects()

        If Conn IsNot Nothing Then
            Conn.Dispose()
            Conn = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Commits any pending grid edit to its row with EndEdit, then sends inserted, changed and
    ''' deleted rows through the builder's commands. Returns False after a message box on failure.
    ''' </summary>
    Public Function Update() As Boolean

        Update = False

        Try
            BindingSource.EndEdit()
            Adapter.Update(Dataset, "Measurements")
            Update = True

        Catch ex As System.Data.DBConcurrencyException
            ' DBConcurrencyException arises when a row's update or delete affects no rows, for
            ' example when the row was changed or removed after it was loaded.
            MsgBox(ResStrings.SomeoneElseHasModifiedThis & LCase(MEASUREMENT_CALLED) & ResStrings.WhileYouWereEditingIt, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, "Changes Not Saved")

        Catch ex As Exception
            MsgBox(ResStrings.ErrorInUpdatingMeasurement & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, ResStrings.ErrorString)
        End Try

    End Function

    ''' <summary>
    ''' Returns the MeasID of the earliest reading on or after theDate for the user last loaded
    ''' (gdCurrentUserID when all users were). Returns -1 if there is none or on error. Conn must
    ''' be closed on entry, and Finally closes it again.
    ''' </summary>
    Public Function FindMeasurement(ByVal theDate As Date, ByVal theMeasSource As TLConstants.MeasurementSource) As Long
        Dim cmd As SqlCeCommand = Nothing
        Dim reader As SqlCeDataReader = Nothing
        Dim strSQL As String
        Dim theMeasID As Long = -1


        strSQL = "SELECT MeasID" & _
                 ",MeasUserID" & _
                 ",MeasDateTime" & _
                 ",Status" & _
                 ",Source" & _
                 " FROM Measurements" & _
                 " WHERE MeasUserID=" & If(locUserID > 0, locUserID, gdCurrentUserID) & _
                 " AND Status=" & 1 & _
                 " AND MeasDateTime>=CONVERT(datetime,'" & FormatDateTimeForDatabase(theDate) & "')"

        If theMeasSource <> TLConstants.MeasurementSource.All Then strSQL &= " AND Source=" & theMeasSource

        strSQL &= " ORDER BY MeasDateTime"

        Try
            Conn.Open()

            ' Create the command object from the SQL statement and the connection
            cmd = TLDatabase.NewCommand(strSQL, Conn)

            ' Set up the DataReader and run the command
            reader = cmd.ExecuteReader()

            ' Rows come back in date order, so the first row read is the earliest match.
            If reader.Read Then
                theMeasID = reader.Item("MeasID")
            End If

        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "FindMeasurement." & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, ResStrings.ErrorString)

        Finally
            ' Clean up after ourselves
            If reader IsNot Nothing Then reader.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return theMeasID

    End Function

    ''' <summary>
    ''' Returns True when the loaded data may be stale. It first compares the current row's
    ''' timestamp with the database, then, for a single user only, compares the row count under
    ''' LastSQLWhere with Count; for example, 12 loaded rows against 13 in the database returns
    ''' True.
    ''' </summary>
    Public Function NeedsRefresh() As Boolean
        Dim value As Long
        Dim ret As Boolean

        ret = False

        If Me.Count > 0 Then
            ' A current row that is no longer in the database gives -1 here, so it is normally
            ' reported as changed.
            value = GetMeasurementTimestamp(Me.BindingSource.Current("MeasID"))
            ' The loaded MeasTimestamp bytes are converted the same way as in
            ' GetMeasurementTimestamp, so equal bytes give equal numbers.
            If value <> BitConverter.ToInt64(Me.BindingSource.Current("MeasTimestamp"), 0) Then
                ret = True
            End If
        End If

        ' Loads of all users (locUserID -1) skip the count check.
        If ret = False And locUserID > 0 Then
            If GetCurrentMeasurementsCount(locUserID) <> Me.Count Then
                ret = True
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Returns the first eight bytes of the row's MeasTimestamp read as a 64-bit integer in machine
    ''' byte order, or -1 when the row is missing or the query fails.
    ''' </summary>
    Public Function GetMeasurementTimestamp(ByVal theMeasID As Long) As Long
        Dim cmd As SqlCeCommand = Nothing
        Dim reader As SqlCeDataReader = Nothing
        Dim strSQL As String
        Dim theTimestamp As Long = -1

        strSQL = "SELECT MeasID,MeasTimestamp" & _
                " FROM Measurements" & _
                " WHERE MeasID=" & theMeasID

        Try
            Conn.Open()

            ' Create the command object from the SQL statement and the connection
            cmd = TLDatabase.NewCommand(strSQL, Conn)

            ' Set up the DataReader and run the command
            reader = cmd.ExecuteReader()

            If reader.Read Then
                Dim value() As Byte
                value = reader.Item("MeasTimestamp")
                theTimestamp = BitConverter.ToInt64(value, 0)
            End If

        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "GetMeasurementTimestamp." & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, ResStrings.ErrorString)

        Finally
            ' Clean up after ourselves
            If reader IsNot Nothing Then reader.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return theTimestamp

    End Function

    ''' <summary>
    ''' Counts the rows that match the last refresh's WHERE clause by reading them one by one.
    ''' Returns -1 on error, which differs from any Count a refresh sets, so NeedsRefresh then
    ''' reports a change.
    ''' </summary>
    Public Function GetCurrentMeasurementsCount(ByVal theUserID As Long) As Long
        Dim cmd As SqlCeCommand = Nothing
        Dim reader As SqlCeDataReader = Nothing
        Dim strSQL As String
        Dim theCount As Long = -1

        strSQL = "SELECT MeasUserID,Status FROM Measurements WHERE " & LastSQLWhere

        Try
            Conn.Open()
            cmd = TLDatabase.NewCommand(strSQL, Conn)
            reader = cmd.ExecuteReader()

            Dim current As Long = 0
            While (reader.Read())
                current += 1
            End While
            theCount = current

        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "GetCurrentMeasurementsCount." & vbCrLf & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, ResStrings.ErrorString)

        Finally
            ' Clean up after ourselves
            If reader IsNot Nothing Then reader.Close()
            If cmd IsNot Nothing Then cmd.Dispose()
            If Conn.State = ConnectionState.Open Then Conn.Close()
        End Try

        Return theCount

    End Function

    ''' <summary>
    ''' Returns True when each named field of the current row is DBNull, stopping at the first
    ''' non-null one. Names are split on commas exactly as given, so any spaces around them become
    ''' part of the name.
    ''' </summary>
    Public Function AllBlank(ByVal theFields As String) As Boolean
        AllBlank = True 'Assume blank
        For Each field In theFields.Split(","c)
            If IsDBNull(Me.BindingSource.Current(field)) = False Then
                AllBlank = False
                Exit For
            End If
        Next
    End Function


End Class
