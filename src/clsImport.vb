' Imports user profiles from a delimited text file or from another database file into the
' program's master database, and for database imports also merges classes and measurements.
' ImportData does not edit the master directly. It copies the master to a working file and applies
' every change there. Only when the run ends without a cancel or a caught error does it rename the
' master to a dated backup and give the working file the master's name. Text rows are converted
' field by field through ImportTextToValue, while database rows are copied column by column, with
' class and user IDs remapped through dictionaries built earlier in the same run. CheckFileFormat
' is a separate pre-check against the chosen Format, and the import ends by building ImportSummary
' and writing a log file beside the master.
Imports HealthyEdgeLite.My.Resources

Public Class clsImport
    Implements IDisposable
    Implements ICloneable
    ''' <summary>
    ''' Bit flags combined with Or: one source kind (CommaDelimited, TabDelimited or Database) plus
    ''' optional behaviour bits. The code tests them with And. When both text bits are set, comma
    ''' wins. ImportData tests Database before the text bits, while CheckFileFormat tests the text
    ''' bits first.
    ''' </summary>
    Public Enum ImportFormat
        None = 0
        CommaDelimited = 1
        TabDelimited = 2
        Database = 4
        ''' <summary>
        ''' In database imports, lets an existing master user whose identity matched be overwritten
        ''' when the import row is newer. In text imports, lets a matched existing user be updated
        ''' at all.
        ''' </summary>
        UpdateProfile = 8
        ''' <summary>
        ''' Text imports only: the first line is read and discarded, and the row count is reduced by
        ''' one. Column order still comes from Fields, not from that line.
        ''' </summary>
        SkipFirstLine = 16
        ''' <summary>
        ''' Text imports only: adds a warning for each blank field of each user that gets updated.
        ''' </summary>
        WarnIfTextFieldBlank = 32
    End Enum

    ''' <summary>
    ''' Results of CheckFileFormat, as plain sequential values rather than flags. CheckFileFormat
    ''' itself returns only Good, TextNotEnoughFields, DatabaseNoPublicUserID, DatabaseNotValid or
    ''' UnrecognizedFormat.
    ''' </summary>
    Public Enum ImportFileStatus
        Good = 0
        TextNotEnoughFields = 1
        TextTooManyFields = 2
        TextActuallyTabDelimited = 3
        TextActuallyCommaDelimited = 4
        DatabaseNoPublicUserID = 5
        DatabaseNotValid = 6
        UnrecognizedFormat = 7
    End Enum

    ''' <summary>
    ''' Comma-separated list of import columns in file order. ImportData keeps the text after the
    ''' first colon of each entry as the column name, so an entry without a colon is used whole.
    ''' </summary>
    Public Fields As String
    ''' <summary>
    ''' Comma-separated required entries. CheckFileFormat only compares their count with the
    ''' header's column count, and IsRequiredField does a substring search in this text.
    ''' </summary>
    Public RequiredFields As String
    ''' <summary>
    ''' Unit system used by ImportTextToValue to convert text values, and stored on users created
    ''' from a text file.
    ''' </summary>
    Public Units As TLConstants.Units
    Public Format As ImportFormat
    ''' <summary>
    ''' Reset to False at the start of ImportData and polled by its loops. Once it is True the run
    ''' stops, returns False, and the master file is not replaced.
    ''' </summary>
    Public ProcessCancel As Boolean
    ''' <summary>
    ''' Set only after a log file has been fully written; stays empty when the log could not be
    ''' written.
    ''' </summary>
    Public LastLogFilename As String
    ''' <summary>
    ''' Set to the backup name just before the master is renamed, so it stays empty after a
    ''' cancelled or failed run.
    ''' </summary>
    Public LastBackupFilename As String
    ''' <summary>
    ''' Short report of counts built at the end of ImportData, with lines separated by line feeds.
    ''' </summary>
    Public ImportSummary As String

    Private locDesiredField As String
    Private locClassDict As New Dictionary(Of Long, Long)
    Private disposed As Boolean

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposed Then
        End If
        disposed = True
    End Sub
    ''' <summary>
    ''' Standard dispose entry point: runs the Boolean overload with True and tells the garbage
    ''' collector that no finalizer call is needed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    ''' <summary>
    ''' Copies only the four configuration fields. ProcessCancel, the result filenames and
    ''' ImportSummary start at their defaults in the copy, so a clone can run its own import.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim resClone As New clsImport
        With resClone
            .Fields = Me.Fields
            .RequiredFields = Me.RequiredFields
            .Format = Me.Format
            .Units = Me.Units
        End With
        Return resClone
    End Function
    ''' <summary>
    ''' Stores the column list, required list, units and format. Lbs and None are the defaults, and
    ''' everything else keeps its default value until ImportData runs.
    ''' </summary>
    Public Sub New(Optional ByVal fieldString As String = "", Optional ByVal theStart As DateTime = #1/1/2000#, Optional ByVal theEnd As DateTime = #1/1/2020#, Optional ByVal theRequiredFields As String = "", Optional ByVal theUnits As TLConstants.Units = TLConstants.Units.Lbs, Optional ByVal theFormat As ImportFormat = ImportFormat.None)
        disposed = False

        Fields = fieldString
        RequiredFields = theRequiredFields
        Units = theUnits
        Format = theFormat

    End Sub
    ''' <summary>
    ''' The key is built from part 1, a colon, then part 0 of the semicolon-separated theFieldInfo,
    ''' as returned by GetStringField. InStr matches that key anywhere in RequiredFields, so a key
    ''' that is only the start or middle of a longer entry still counts.
    ''' </summary>
    Public Function IsRequiredField(ByVal theFieldInfo As String) As Boolean
        'returns true if theFieldInfo is in the RequiredFields list

        If InStr(RequiredFields, GetStringField(theFieldInfo, 1, ";") + ":" + GetStringField(theFieldInfo, 0, ";")) > 0 Then

            IsRequiredField = True

        Else

            IsRequiredField = False

        End If

    End Function

    ''' <summary>
    ''' Checks only the structure the import depends on, not the data. For text formats, it asks
    ''' whether the first line has at least as many separated columns as RequiredFields has entries.
    ''' For databases, it runs the two helper checks. Any exception is swallowed, such as from an
    ''' empty file whose first ReadLine returns Nothing. The status reached so far is then returned,
    ''' which is UnrecognizedFormat if nothing was set yet.
    ''' </summary>
    Public Function CheckFileFormat(ByVal theFilename As String) As ImportFileStatus
        ' Note: Currently this function does not check the measurement table
        Dim resStatus As ImportFileStatus = ImportFileStatus.UnrecognizedFormat

        Dim impSR As System.IO.StreamReader = Nothing
        Dim theError As Exception
        Try
            Dim inLine As String
            Dim reqFields() As String
            Dim sortedInLine() As String

            ' determine file type
            If Format And ImportFormat.CommaDelimited + ImportFormat.TabDelimited Then
                ' open and read file
                impSR = My.Computer.FileSystem.OpenTextFileReader(theFilename)

                ' read field header
                inLine = impSR.ReadLine

                ' sort fields 
                If Format And ImportFormat.CommaDelimited Then
                    ' Split uses the separator only, so a quoted value that contains the separator
                    ' counts as extra columns.
                    sortedInLine = inLine.Split(",")
                Else
                    sortedInLine = inLine.Split(ControlChars.Tab)
                End If

                ' close file
                impSR.Close()

                'build required fields array
                reqFields = RequiredFields.Split(",")

                ' check file against required field
                If sortedInLine.Count >= reqFields.Count Then
                    resStatus = ImportFileStatus.Good
                Else
                    resStatus = ImportFileStatus.TextNotEnoughFields
                End If
            Else
                If (Format And ImportFormat.Database) Then
                    ' Database

                    If DatabaseFileGood(theFilename) Then
                        ' Check for PublicUserID field
                        If DatabaseGoodForImport(theFilename) Then
                            resStatus = ImportFileStatus.Good
                        Else
                            resStatus = ImportFileStatus.DatabaseNoPublicUserID
                        End If
                    Else
                        resStatus = ImportFileStatus.DatabaseNotValid
                    End If
                Else
                    resStatus = ImportFileStatus.UnrecognizedFormat
                End If
            End If
        Catch theError
            ' Only the reader is closed; resStatus keeps whatever value it had before the failure.
            If Not impSR Is Nothing Then
                impSR.Close()
            End If

        Finally

        End Try

        Return resStatus
    End Function

    ''' <summary>
    ''' Runs the whole import and returns True only when it finishes without a cancel or a caught
    ''' exception. The order is: copy the master to a working file; map classes (database) or
    ''' prepare the column list and reader (text); process each user row; merge measurements for
    ''' database imports; dispose the datasets; swap the files on success; then write the summary
    ''' and log. statLabel and statBar may be Nothing, and progress is shown only when both are
    ''' given.
    ''' </summary>
    Public Function ImportData(ByVal importFilename As String, ByVal statLabel As Label, ByVal statBar As ProgressBar) As Boolean
        Dim encData As clsEncrypt
        Dim column As DataColumn

        Dim DestinationFilename As String = ""
        Dim BackupFilename As String = ""
        Dim LogFilename As String
        Dim inLine As String
        Dim theError As Exception
        Dim impSR As System.IO.StreamReader = Nothing
        Dim logSW As System.IO.StreamWriter = Nothing
        Dim sepString As String = ""
        Dim origFieldList As New List(Of String)
        Dim errList As New List(Of String)
        Dim warningList As New List(Of String)
        Dim reqList As New List(Of String)
        Dim impValue As Object
        Dim publicID As String = ""
        Dim newID As Long

        Dim dsUsers As clsUsers = Nothing
        Dim impUsers As clsUsers = Nothing
        Dim dsClasses As clsClasses = Nothing
        Dim impClasses As clsClasses = Nothing
        Dim dsMeasurements As clsMeasurements = Nothing
        Dim impMeasurements As clsMeasurements = Nothing

        Dim rowErrs As New List(Of String)
        Dim userDict As New Dictionary(Of Long, Long)
        Dim classDict As New Dictionary(Of Long, Long)

        Dim OKToChange As Boolean
        Dim OverwriteOK As Boolean
        Dim result As Boolean
        Dim fieldBlank As Boolean
        Dim isProgramError As Boolean
        Dim doUPCounter As Boolean
        Dim counterStep As Integer
        Dim rowCount As Integer
        Dim impString As String
        Dim trimString As String

        ' Resets the outputs so values from an earlier run on the same object are not mistaken for
        ' this run's.
        ImportData = False
        ProcessCancel = False
        LastLogFilename = ""
        LastBackupFilename = ""
        ImportSummary = ""

        isProgramError = False
        Dim totUsers As Integer
        Dim addMeasurements As Integer
        Dim totMeasurements As Integer
        Dim userMeasurements As Integer
        Dim addUsers As Integer
        Dim addClasses As Integer

        Dim header() As String
        Dim data() As String

        Try
            totUsers = 0
            addUsers = 0
            addMeasurements = 0
            totMeasurements = 0
            addClasses = 0
            locClassDict.Clear()
            ReDim header(1)

            ' copy the real db to a temporary destination db
            DestinationFilename = IO.Path.GetFileNameWithoutExtension(gdDatabaseFilename)
            DestinationFilename = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.GetParentPath(gdDatabaseFilename), DestinationFilename)
            DestinationFilename = CreateUniqueFileName(DestinationFilename, IO.Path.GetExtension(gdDatabaseFilename))
            ' All later edits go to this copy, and the master is only touched at the end by
            ' renaming. The overwrite flag is True, so a file already at DestinationFilename is
            ' replaced.
            My.Computer.FileSystem.CopyFile(gdDatabaseFilename, DestinationFilename, True)
            ' One encryptor serves both the password re-encryption in database imports and the
            ' encryption of text passwords.
            encData = New clsEncrypt(USER_PASSWORD)

            ' create instances of classes to manipulate the data
            dsUsers = New clsUsers
            dsUsers.InitUsersDataset(DestinationFilename)
            dsClasses = New clsClasses
            dsClasses.InitClassesDataset(DestinationFilename)

            ' setup progress bars
            If statLabel Is Nothing = False And statBar Is Nothing = False Then
                statLabel.Text = ""
                statBar.Minimum = 0
                statBar.Value = 0
                statBar.Step = 1
                doUPCounter = True
            Else
                doUPCounter = False
            End If

            ' setup classes dataset (not really needed unless format is database)
            If Format And ImportFormat.Database Then
                ' get number of users to process
                impUsers = New clsUsers
                impUsers.InitUsersDataset(importFilename)
                impUsers.RefreshUsersDataset(0, "", "", False, True)
                ' totUsers is the number of user rows in the import database; the main loop walks
                ' them by BindingSource position with MoveNext.
                totUsers = impUsers.Count
                impClasses = New clsClasses
                impClasses.InitClassesDataset(importFilename)
                impClasses.RefreshClassesDataset(-1, True, "")
                impClasses.BindingSource.MoveFirst()

                ' Builds classDict from import ClassID to master ClassID, matching classes by
                ' name. The loop walks the import classes by position, so the MoveNext at the end
                ' of each pass is required. Names are quoted with apostrophes doubled, and & ""
                ' turns a null name into an empty string.
                For i As Integer = 1 To impClasses.Count
                    ' has class?
                    If dsClasses.RefreshClassesDataset(-1, True, "AND ClassName='" & Replace(impClasses.BindingSource.Current.item("ClassName") & "", "'", "''") & "'") Then
                        ' found a match so setup the mapping 
                        classDict.Add(impClasses.BindingSource.Current.item("ClassID"), dsClasses.BindingSource.Current.item("ClassID"))
                    Else
                        ' do not have so create a new class first
                        newID = CreateNewClass(DestinationFilename)
                        ' An ID below SpecialClassID.MinValid counts as a failed create. Otherwise
                        ' the new row is reloaded by its ID, and every import column except
                        ' ClassID is copied onto it. The master thus keeps its own key while
                        ' taking the name and the other values.
                        If newID >= SpecialClassID.MinValid Then
                            dsClasses.RefreshClassesDataset(newID, False, " AND ClassID=" & newID)
                            For Each column In CType(impClasses.BindingSource.Current, DataRowView).Row.Table.Columns
                                If column.ColumnName <> "ClassID" Then
                                    dsClasses.BindingSource.Current.item(column.ColumnName) = impClasses.BindingSource.Current.item(column.ColumnName)
                                End If
                            Next

                            dsClasses.Update()
                            addClasses = addClasses + 1
                            classDict.Add(impClasses.BindingSource.Current.item("ClassID"), newID)
                        Else
                            ' No mapping is added for this class; the error is logged and the loop
                            ' goes on to the next class.
                            errList.Add(ResStrings.UnableToCreateClass & impClasses.BindingSource.Current.item("ClassName") & ".")

                        End If
                    End If

                    impClasses.BindingSource.MoveNext()
                Next
                ' setup list of fields we do not want to overwrite
                reqList.Add("UserID")
                reqList.Add("UserTimestamp")
                reqList.Add("FITWatchID")
                reqList.Add("WatchName")
                reqList.Add("FITLastFileName")
                reqList.Add("FITLastRecordDate")
            Else
                If doUPCounter = True Then
                    statLabel.Text = ResStrings.CountingUsers
                End If
                ' Lets pending UI messages run, so the label repaints and any code that sets
                ' ProcessCancel can do so during the count.
                Application.DoEvents()

                ' count the number of lines in the text file (includes field names)
                impSR = My.Computer.FileSystem.OpenTextFileReader(importFilename)
                ' Counts every line, blank ones included. Each counted line becomes one pass of
                ' the main loop.
                Do Until impSR.EndOfStream = True Or ProcessCancel = True
                    inLine = Trim(impSR.ReadLine())
                    totUsers = totUsers + 1

                Loop
                impSR.Close()
                If ProcessCancel = True Then
                    ' A cancel during the count returns False at once, before any user is read and
                    ' without writing a log.
                    Exit Function
                End If

                ' open the text (delimited) file for reading
                impSR = My.Computer.FileSystem.OpenTextFileReader(importFilename)

                ' The reader was reopened because the count consumed it. With SkipFirstLine, the
                ' header line is read past and excluded from totUsers.
                If Format And ImportFormat.SkipFirstLine Then
                    totUsers = totUsers - 1
                    inLine = impSR.ReadLine
                End If

                ' setup the original field order
                header = Fields.Split(",")
                ' Keeps only the text after the first colon of each Fields entry; for example,
                ' "X:NameLast" becomes "NameLast". The order of origFieldList gives the index into
                ' data() for every field lookup.
                For Each trimString In header
                    trimString = Right(trimString, trimString.Length - InStr(trimString, ":"))
                    origFieldList.Add(trimString)
                Next

                ' Comma is chosen whenever its bit is set; otherwise tab is used, even when
                ' neither text bit is set.
                If Format And ImportFormat.CommaDelimited Then
                    sepString = ","
                Else
                    sepString = ControlChars.Tab
                End If
            End If

            ' prep counter for progress bar
            If doUPCounter Then
                ' The step grows with the row count to limit UI updates. Example: 250 users give
                ' step 10 and Maximum 25. The label and bar update at rows 0, 10, ..., 240, which
                ' is 25 steps.
                If totUsers > 1000 Then
                    counterStep = 100
                Else
                    If totUsers > 100 Then
                        counterStep = 10
                    Else
                        counterStep = 1
                    End If
                End If

                statLabel.Text = ResStrings.ProcessingUser1Of + CStr(totUsers)
                ' The Double quotient is stored into an Integer property, so it is rounded; for
                ' example, 150 users with step 10 give Maximum 15.
                statBar.Maximum = totUsers / counterStep
            End If

            ' start processing the records (users)
            rowCount = 0
            ' Each pass handles one user: either one import-database row at the current
            ' BindingSource position, or one line of the text file.
            Do While rowCount < totUsers And Not ProcessCancel

                If doUPCounter Then
                    If rowCount Mod counterStep = 0 Then
                        statLabel.Text = ResStrings.ImportingUser + CStr(rowCount + 1) + ResStrings._Of_String + CStr(totUsers)
                        statBar.PerformStep()
                        Application.DoEvents()
                    End If
                End If

                publicID = ""
                If Format And ImportFormat.Database Then
                    ' In database mode, publicID comes straight from the current import row; the
                    ' name checks used for text rows are not applied here.
                    publicID = impUsers.BindingSource.Current.item("PublicUserID")
                Else
                    ' Get a row of data from the text file.
                    impString = Trim(impSR.ReadLine())
                    data = impString.Split(sepString)
                    ' Check if there are too few fields
                    If data.Count < origFieldList.Count Then
                        Dim newString As String = ""
                        newString = newString.PadRight(origFieldList.Count - data.Count, sepString)
                        impString = impString + newString
                        data = impString.Split(sepString)
                    End If
                    ' PublicUserID is used only when both names are non-empty; otherwise publicID
                    ' stays empty and the row is reported as missing an ID or name, which also
                    ' happens for a blank line. NameFirst, NameLast and PublicUserID must be in
                    ' Fields. IndexOf returns -1 for a missing name, and indexing with -1 throws
                    ' into the outer Catch.
                    If data(origFieldList.IndexOf("NameFirst")) <> "" And data(origFieldList.IndexOf("NameLast")) <> "" Then
                        publicID = data(origFieldList.IndexOf("PublicUserID"))
                    End If

                End If
                If publicID.Length > 0 Then
                    ' Looks the user up in the working copy by PublicUserID, with apostrophes
                    ' doubled inside the filter text. Afterwards BindingSource.Current is that
                    ' user, if one exists.
                    dsUsers.RefreshUsersDataset(0, "", "AND PublicUserID='" + publicID.Replace("'", "''") + "'", True, False)
                    ' No match means a new user. CreateNewUser adds a row to the working file, and
                    ' the refresh by newID makes that row Current. OKToChange marks a new user,
                    ' which is written without an identity check.
                    If dsUsers.BindingSource.Count = 0 Then
                        ' create a new user 
                        newID = CreateNewUser(TLUserStatus.Active, DestinationFilename)
                        If newID > 0 Then
                            dsUsers.RefreshUsersDataset(newID, "", "", False, False)
                            addUsers = addUsers + 1
                        Else
                            ' A failed create still sets OKToChange, but the dataset stays empty,
                            ' so the row also gets the UnableToCreateUserFor error below.
                            errList.Add(ResStrings.UnableToAddNewUser + publicID + ".")
                        End If
                        OKToChange = True
                    Else
                        OKToChange = False
                    End If

                    If dsUsers.BindingSource.Count > 0 Then
                        If Format And ImportFormat.Database Then
                            If Not OKToChange Then
                                ' check identity field(s) match
                                result = True
                                ' result True means the identities differ. It becomes False only
                                ' when last, first and middle names, birthday and gender all
                                ' match. For the last three, & "" turns nulls into empty strings,
                                ' so a null and an empty value compare equal.
                                If impUsers.BindingSource.Current.item("NameLast") = dsUsers.BindingSource.Current.item("NameLast") And _
                                            impUsers.BindingSource.Current.item("NameFirst") = dsUsers.BindingSource.Current.item("NameFirst") And _
                                            impUsers.BindingSource.Current.item("NameMiddle") & "" = dsUsers.BindingSource.Current.item("NameMiddle") & "" And _
                                            impUsers.BindingSource.Current.item("Birthday") & "" = dsUsers.BindingSource.Current.item("Birthday") & "" And _
                                            impUsers.BindingSource.Current.item("Gender") & "" = dsUsers.BindingSource.Current.item("Gender") & "" Then
                                    result = False
                                End If
                            Else
                                result = False
                            End If

                            If OKToChange = True Or result = False Then
                                OverwriteOK = False
                                ' OverwriteOK is True when the master has no LastModifiedDate, or
                                ' when both rows have one and the import's is later. An import row
                                ' without a date does not overwrite a dated master row, and equal
                                ' dates give False.
                                If IsDBNull(dsUsers.BindingSource.Current.item("LastModifiedDate")) Then
                                    OverwriteOK = True
                                Else
                                    If IsDBNull(impUsers.BindingSource.Current.item("LastModifiedDate")) Then
                                    Else
                                        If impUsers.BindingSource.Current.item("LastModifiedDate") > dsUsers.BindingSource.Current.item("LastModifiedDate") Then
                                            OverwriteOK = True
                                        End If
                                    End If
                                End If
                                ' And binds tighter than Or, so this reads (UpdateProfile set And
                                ' OverwriteOK) Or OKToChange. New users are always filled;
                                ' existing ones only when both conditions hold.
                                If (Format And ImportFormat.UpdateProfile) <> 0 And OverwriteOK Or OKToChange Then
                                    ' update the user info replacing blanks if set
                                    ' first read the currently selected record
                                    For Each column In CType(impUsers.BindingSource.Current, DataRowView).Row.Table.Columns
                                        impString = column.ColumnName
                                        If reqList.Contains(impString) = False Then
                                            ' UserClassID is translated through the classDict
                                            ' built above. A null value, or one below
                                            ' SpecialClassID.MinValid, leaves the master's
                                            ' UserClassID unchanged.
                                            If impString = "UserClassID" Then
                                                ' need to map the class id
                                                If Not IsDBNull(impUsers.BindingSource.Current.item("UserClassID")) Then
                                                    If impUsers.BindingSource.Current.item("UserClassID") >= SpecialClassID.MinValid Then
                                                        dsUsers.BindingSource.Current.item("UserClassID") = classDict(impUsers.BindingSource.Current.item("UserClassID"))
                                                    End If
                                                End If
                                            Else
                                                If impString = "Password" Then
                                                    ' fix the password if needed
                                                    impString = encData.EncryptData(BuildDefaultUserPassword(impUsers.BindingSource.Current.item("UserID")), False)
                                                    If impString = impUsers.BindingSource.Current.item("Password") Then
                                                        ' somehow the password was set so reseting to something safe
                                                        dsUsers.BindingSource.Current.item("Password") = encData.EncryptData(BuildDefaultUserPassword(dsUsers.BindingSource.Current.item("UserID")), False)
                                                    Else
                                                        dsUsers.BindingSource.Current.item("Password") = impUsers.BindingSource.Current.item("Password")
                                                    End If
                                                Else
                                                    ' default copy field setup
                                                    dsUsers.BindingSource.Current.item(impString) = impUsers.BindingSource.Current.item(impString)
                                                End If
                                            End If
                                        End If
                                    Next
                                    ' Saves this user's changes to the working file before the
                                    ' next row is read.
                                    dsUsers.Update()
                                End If
                                ' A mapping is added for every new or identity-matched user, even
                                ' when the profile was not overwritten, so their measurements are
                                ' still merged later. Users whose identity did not match get no
                                ' mapping, and their measurements are skipped.
                                userDict.Add(impUsers.BindingSource.Current.item("UserID"), dsUsers.BindingSource.Current.item("UserID"))
                            End If

                        Else
                            ' text file import (do not care just copy what is there)
                            If Not OKToChange Then
                                ' check identity field(s) match
                                result = True
                                ' result starts True and is cleared only when last and first names
                                ' match exactly. After that, any present NameMiddle, Birthday or
                                ' Gender column whose converted value differs sets it True again.
                                ' Example: same names but Gender text "F" for a stored male user
                                ' give True, so the row is not applied.
                                impString = data(origFieldList.IndexOf("NameLast"))
                                If impString = dsUsers.BindingSource.Current.item("NameLast") Then
                                    impString = data(origFieldList.IndexOf("NameFirst"))
                                    If impString = dsUsers.BindingSource.Current.item("NameFirst") Then
                                        result = False
                                        If origFieldList.Contains("NameMiddle") Then
                                            impValue = ImportTextToValue("NameMiddle", data(origFieldList.IndexOf("NameMiddle")))
                                            If impValue & "" <> dsUsers.BindingSource.Current.item("NameMiddle") & "" Then
                                                result = True
                                            End If
                                        End If
                                        If origFieldList.Contains("Birthday") Then
                                            impValue = ImportTextToValue("Birthday", data(origFieldList.IndexOf("Birthday")))
                                            If impValue & "" <> dsUsers.BindingSource.Current.item("Birthday") & "" Then
                                                result = True
                                            End If
                                        End If
                                        If origFieldList.Contains("Gender") Then
                                            impValue = ImportTextToValue("Gender", data(origFieldList.IndexOf("Gender")))
                                            If impValue & "" <> dsUsers.BindingSource.Current.item("Gender") & "" Then
                                                result = True
                                            End If
                                        End If
                                    End If
                                End If
                            Else
                                ' no need to check as a new user
                                dsUsers.BindingSource.Current.item("NameLast") = "Lastname"
                                dsUsers.BindingSource.Current.item("NameMiddle") = ""
                                dsUsers.BindingSource.Current.item("NameFirst") = "Firstname"
                                dsUsers.BindingSource.Current.item("Units") = Units
                                result = False
                            End If

                            ' A text row is written for a new user, or for a matched existing user
                            ' when UpdateProfile is set. Unlike database imports, no modification
                            ' date is compared.
                            If OKToChange Or (result = False And (Format And ImportFormat.UpdateProfile) <> 0) Or OKToChange Then
                                ' update the user info replacing only if not blank
                                For Each impString In origFieldList
                                    fieldBlank = False
                                    ' The text holds a class name, not an ID. A known name maps to
                                    ' its ID, and an unknown one creates a class with that name in
                                    ' the working file. A blank name leaves the user's class
                                    ' unchanged and only flags the field.
                                    If impString = "UserClassID" Then
                                        ' need to check the classname and have a mapCMP as it can be blank
                                        trimString = data(origFieldList.IndexOf("UserClassID"))
                                        If trimString.Length > 0 Then
                                            ' The Boolean result is taken as whether the named
                                            ' class exists; after a hit, Current is that class.
                                            If dsClasses.RefreshClassesDataset(-1, True, "AND ClassName='" + trimString.Replace("'", "''") + "'") Then
                                                dsUsers.BindingSource.Current.item("UserClassID") = dsClasses.BindingSource.Current.item("ClassID")
                                            Else
                                                ' class does not exist insert it
                                                newID = CreateNewClass(DestinationFilename)
                                                If newID >= SpecialClassID.MinValid Then
                                                    dsClasses.RefreshClassesDataset(newID, False, " AND ClassID=" & newID)
                                                    dsClasses.BindingSource.Current.item("ClassName") = trimString
                                                    dsClasses.Update()
                                                    addClasses = addClasses + 1
                                                    dsUsers.BindingSource.Current.item("UserClassID") = dsClasses.BindingSource.Current.item("ClassID")
                                                Else
                                                    errList.Add("Unable to create class " + trimString + ".")
                                                End If
                                            End If
                                        Else
                                            fieldBlank = True
                                        End If
                                    Else
                                        If impString = "Password" Then
                                            ' check to make sure password is set if not set to default
                                            trimString = data(origFieldList.IndexOf("Password"))
                                            If trimString.Length > 0 Then
                                                dsUsers.BindingSource.Current.item("Password") = encData.EncryptData(trimString, False)
                                            Else
                                                dsUsers.BindingSource.Current.item("Password") = encData.EncryptData(BuildDefaultUserPassword(dsUsers.BindingSource.Current.item("UserID")), False)
                                                fieldBlank = True
                                            End If
                                        Else
                                            ' This column is not imported, and the master keeps
                                            ' its value.
                                            If impString = "MyBraraviaPassword" Then
                                                ' Skip importing this field temporarily 
                                            Else

                                                ' Nothing from ImportTextToValue means there is no
                                                ' usable value, and the field is left unchanged.
                                                ' Non-empty text then gets a decoding warning, while
                                                ' empty text only flags the field. A String result
                                                ' is written even when empty, which is how blank
                                                ' text columns overwrite stored values.
                                                impValue = ImportTextToValue(impString, data(origFieldList.IndexOf(impString)))
                                                If Not (impValue Is Nothing) Then
                                                    ' value has changed so copy it over
                                                    dsUsers.BindingSource.Current.item(impString) = impValue
                                                    If TypeOf impValue Is String Then
                                                        If CType(impValue, String).Length = 0 Then
                                                            ' if the value is blank the set flag to check
                                                            fieldBlank = True
                                                        End If
                                                    End If
                                                Else
                                                    If data(origFieldList.IndexOf(impString)).Length > 0 Then
                                                        If gUserFieldInfo.ContainsKey(impString) Then
                                                            ' Warnings use the display name from gUserFieldInfo
                                                            ' when the field has one, otherwise the raw column
                                                            ' name, and count rows from 1.
                                                            warningList.Add(ResStrings.Row + CStr(rowCount + 1) + ResStrings.ErrorDecoding + gUserFieldInfo(impString) + ResStrings._For_String + publicID + ".")
                                                        Else
                                                            warningList.Add(ResStrings.Row + CStr(rowCount + 1) + ResStrings.ErrorDecodingField + impString + ResStrings._For_String + publicID + ".")
                                                        End If
                                                    Else
                                                        fieldBlank = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    ' Needs both a blank field and the WarnIfTextFieldBlank bit in
                                    ' Format.
                                    If fieldBlank And (Format And ImportFormat.WarnIfTextFieldBlank) <> 0 Then
                                        ' Warning, field is blank and overwrite will occur
                                        If gUserFieldInfo.ContainsKey(impString) Then
                                            warningList.Add(ResStrings.Row + CStr(rowCount + 1) + ResStrings.Field + gUserFieldInfo(impString) + ResStrings.BlankFor + publicID + ".")
                                        Else
                                            warningList.Add(ResStrings.Row + CStr(rowCount + 1) + ResStrings.Field + impString + ResStrings.BlankFor + publicID + ".")
                                        End If

                                    End If

                                Next
                                dsUsers.Update()
                            End If
                        End If

                        ' add error that row was not checked by ID
                        If result Then
                            ' A result still True here means the identity check failed, so the row
                            ' is reported instead of applied. Database entries are numbered 1.,
                            ' 2., ... by list size; text entries carry the file row number.
                            If Format And ImportFormat.Database Then
                                newID = rowErrs.Count

                                rowErrs.Add(CStr(newID + 1) + ". " + ResStrings.NameGenderOrBirthdayDidNotMatchFor + ID_CALLED + " " + publicID + ResStrings.UserNotUpdatedLastNameFirstName & impUsers.BindingSource.Current.item("NameLast") & "," & impUsers.BindingSource.Current.item("NameFirst"))
                            Else
                                rowErrs.Add(ResStrings.Row + CStr(rowCount + 1) + ": " + ResStrings.NameGenderOrBirthdayDidNotMatchFor + ID_CALLED + " " + publicID + ResStrings.UserNotUpdatedLastNameFirstName + data(origFieldList.IndexOf("NameLast")) + "," + data(origFieldList.IndexOf("NameFirst")))
                            End If
                        End If
                    Else
                        ' Reached when neither the lookup nor the create left a user row in the
                        ' dataset.
                        errList.Add(ResStrings.UnableToCreateUserFor + publicID + ".")
                    End If
                Else
                    ' Without a usable PublicUserID, the user is not checked or written and gets
                    ' no mapping, so none of its measurements are merged.
                    If (Format And ImportFormat.Database) Then
                        newID = rowErrs.Count
                        rowErrs.Add(CStr(newID + 1) + ". " + ResStrings.Missing + ID_CALLED + ResStrings.UserNotCheckedLastNameFirstName & impUsers.BindingSource.Current.item("NameLast") & "," & impUsers.BindingSource.Current.item("NameFirst"))
                    Else
                        ' add error that either no ID or No name
                        rowErrs.Add(ResStrings.Row + CStr(rowCount + 1) + ": " + ResStrings.Missing + ID_CALLED + ResStrings.OrName + ResStrings.UserNotCheckedLastNameFirstName + data(origFieldList.IndexOf("NameLast")) + "," + data(origFieldList.IndexOf("NameFirst")))
                    End If

                End If

                ' Database rows advance here, after every branch, so each pass reads the next
                ' import user whatever happened to the previous one.
                If Format And ImportFormat.Database Then
                    impUsers.BindingSource.MoveNext()
                End If
                rowCount = rowCount + 1
            Loop

            If Not impSR Is Nothing Then
                impSR.Close()
            End If
            ' Measurements are merged only for database imports with at least one mapped user.
            If (Format And ImportFormat.Database) <> 0 And userDict.Count > 0 And Not ProcessCancel Then
                ' now deal with the data table (Measures)
                dsMeasurements = New clsMeasurements
                dsMeasurements.InitMeasurementsDataset(DestinationFilename)
                impMeasurements = New clsMeasurements
                impMeasurements.InitMeasurementsDataset(importFilename)

                ' copy the measurements to the new database
                reqList.Clear()
                ' reqList is reused to hold the measurement columns kept from the master's new
                ' row: its key and timestamp.
                reqList.Add("MeasID")
                reqList.Add("MeasTimestamp")

                ' Look for each user in userDict
                rowCount = 0
                ' Each pair maps an import UserID (Key) to a master UserID (Value). Both sides'
                ' measurements for that user are loaded, and the import ones are walked by
                ' position.
                For Each pairs As KeyValuePair(Of Long, Long) In userDict
                    ' get the user data from new database
                    dsMeasurements.RefreshMeasurementsDataset(MeasurementSource.All, "", "", False, pairs.Value, "")
                    ' get the user data from existing import database
                    impMeasurements.RefreshMeasurementsDataset(MeasurementSource.All, "", "", False, pairs.Key, "")
                    ' goto first measurement
                    impMeasurements.BindingSource.MoveFirst()

                    ' reset each time new user is processed
                    userMeasurements = 0
                    ' setup progress bars
                    If doUPCounter Then
                        trimString = ResStrings.ProcessingUser + CStr(rowCount + 1) + ResStrings._Of_String + CStr(userDict.Count) + ResStrings.Measurement
                        ' Uses the same step rule as for users, applied to this user's measurement
                        ' count. Here j runs from 1, so with step 1 every measurement updates the
                        ' bar.
                        If impMeasurements.Count > 1000 Then
                            counterStep = 100
                        Else
                            If impMeasurements.Count > 100 Then
                                counterStep = 10
                            Else
                                counterStep = 1
                            End If
                        End If
                        statLabel.Text = trimString
                        statBar.Maximum = impMeasurements.Count / counterStep
                        statBar.Value = 0
                    End If

                    For j As Integer = 1 To impMeasurements.Count
                        If doUPCounter Then
                            If j Mod counterStep = 0 Then
                                statLabel.Text = trimString + CStr(j) + ResStrings._Of_String + CStr(impMeasurements.Count)
                                statBar.PerformStep()
                                Application.DoEvents()
                            End If
                        End If

                        ' A measurement counts as already present when the master user has one
                        ' with an equal MeasDateTime. Find returns its position or -1, and only
                        ' absent measurements are added.
                        newID = dsMeasurements.BindingSource.Find("MeasDateTime", impMeasurements.BindingSource.Current.item("MeasDateTime"))
                        If newID < 0 Then
                            ' only add if the measurement record does not already exist
                            newID = CreateNewMeasurement(pairs.Value, impMeasurements.BindingSource.Current.item("Source"), False, DestinationFilename)
                            If newID > 0 Then
                                ' reacquire from the dataset so have the correct binding source postion
                                dsMeasurements.RefreshMeasurementsDataset(MeasurementSource.All, "", "", False, pairs.Value, "")
                                ' Find returns a list position, held in newID, which moves the
                                ' binding source onto the new row before copying.
                                newID = dsMeasurements.BindingSource.Find("MeasID", newID)
                                dsMeasurements.BindingSource.Position = newID
                                For Each column In CType(impMeasurements.BindingSource.Current, DataRowView).Row.Table.Columns
                                    impString = column.ColumnName
                                    If reqList.Contains(impString) = False Then
                                        ' MeasUserID is set to the master user, and MeasClassID
                                        ' goes through classDict. A null class ID, or one below
                                        ' MinValid, leaves the value CreateNewMeasurement gave the
                                        ' row.
                                        If impString = "MeasUserID" Then
                                            dsMeasurements.BindingSource.Current.item("MeasUserID") = pairs.Value
                                        Else
                                            If impString = "MeasClassID" Then
                                                ' need to make sure that a predefined class id is convert
                                                If Not IsDBNull(impMeasurements.BindingSource.Current.item("MeasClassID")) Then
                                                    If impMeasurements.BindingSource.Current.item("MeasClassID") >= SpecialClassID.MinValid Then
                                                        dsMeasurements.BindingSource.Current.item("MeasClassID") = classDict(impMeasurements.BindingSource.Current.item("MeasClassID"))
                                                    End If
                                                End If
                                            Else
                                                dsMeasurements.BindingSource.Current.item(impString) = impMeasurements.BindingSource.Current.item(impString)
                                            End If
                                        End If
                                    End If
                                Next
                                dsMeasurements.Update()
                                userMeasurements = userMeasurements + 1
                                addMeasurements = addMeasurements + 1
                            Else
                                errList.Add(ResStrings.UnableToCreateMeasurementUserID + CStr(pairs.Value) + ".")
                            End If
                        End If
                        ' Counts every import measurement examined, whether added or not, for the
                        ' log.
                        totMeasurements = totMeasurements + 1

                        If ProcessCancel Then
                            Exit For
                        Else
                            ' Not done with measurements so goto next record
                            impMeasurements.BindingSource.MoveNext()
                        End If
                    Next

                    If ProcessCancel Then
                        ' Do not increment row counter as we are done
                        Exit For
                    Else
                        ' Done reading measurements for a user
                        rowCount = rowCount + 1
                    End If
                Next
            End If
            ' Reached only without an exception; a cancel at any point still leaves the result
            ' False.
            If ProcessCancel = False Then
                ImportData = True
            End If

        Catch theError
            ' Any exception stops the run, shows a message and is logged as a program error;
            ' isProgramError then keeps the master from being replaced below.
            If Not impSR Is Nothing Then
                impSR.Close()
            End If
            MsgBox(ResStrings.ErrorIn + "ImportData." + ControlChars.NewLine _
               + theError.Message, MsgBoxStyle.Exclamation, ResStrings.ErrorString)
            errList.Add(theError.Message)
            isProgramError = True
        End Try

        ' Datasets are disposed however the run ended, before any file is renamed.
        If Not (dsUsers Is Nothing) Then dsUsers.Dispose()
        If Not (impUsers Is Nothing) Then impUsers.Dispose()
        If Not (dsClasses Is Nothing) Then dsClasses.Dispose()
        If Not (impClasses Is Nothing) Then impClasses.Dispose()
        If Not (dsMeasurements Is Nothing) Then dsMeasurements.Dispose()
        If Not (impMeasurements Is Nothing) Then impMeasurements.Dispose()
        ' The swap happens only after a clean run: the master gets a dated backup name, then the
        ' working copy takes the master's name. Example: a master named "data" plus an extension
        ' becomes "data " followed by the date in yyyy-MM-dd form, passed through
        ' CreateUniqueFileName with the same extension. On a cancel or an error, the working copy
        ' stays beside the master.
        If Not isProgramError And Not ProcessCancel Then
            ' rename the original database to the backup database name
            BackupFilename = IO.Path.GetFileNameWithoutExtension(gdDatabaseFilename) & " " & Strings.Format(Now, "yyyy-MM-dd")
            BackupFilename = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.GetParentPath(gdDatabaseFilename), BackupFilename)
            BackupFilename = CreateUniqueFileName(BackupFilename, IO.Path.GetExtension(gdDatabaseFilename))
            LastBackupFilename = BackupFilename
            My.Computer.FileSystem.RenameFile(gdDatabaseFilename, System.IO.Path.GetFileName(BackupFilename))

            ' rename the new database to the original filename
            My.Computer.FileSystem.RenameFile(DestinationFilename, System.IO.Path.GetFileName(gdDatabaseFilename))
        End If

        Try
            'build the log
            ImportSummary = ImportSummary & "  " & ResStrings.UsersProcessed & totUsers
            ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.UsersAdded & addUsers
            If rowErrs.Count <> 0 Then
                ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.UserErrors & rowErrs.Count
            End If
            If warningList.Count <> 0 Then
                ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.UserWarnings & warningList.Count
            End If
            If totMeasurements <> 0 Then
                ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.MeasurementsProcessed & totMeasurements
                ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.MeasurementsAdded & addMeasurements
            End If
            If addClasses <> 0 Then
                ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.ClassesAdded & addClasses
            End If
            If errList.Count <> 0 Then
                ImportSummary = ImportSummary & ControlChars.Lf & "  " & ResStrings.ProgramErrors + CStr(errList.Count)
            End If

            'Generate log file
            LogFilename = IO.Path.GetFileNameWithoutExtension(gdDatabaseFilename) & " " & ResStrings.ImportLog
            LogFilename = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.GetParentPath(gdDatabaseFilename), LogFilename)
            LogFilename = CreateUniqueFileName(LogFilename, ".txt")
            logSW = My.Computer.FileSystem.OpenTextFileWriter(LogFilename, False, System.Text.Encoding.Default)

            logSW.WriteLine(ResStrings.ImportLog + " - " + CStr(Now))
            logSW.WriteLine("")

            ' On a cancel or an error the master was not replaced, so the log names the working
            ' file that holds the partial result.
            If ProcessCancel Or isProgramError Then
                If ProcessCancel Then
                    logSW.WriteLine(ResStrings.ImportWasCanceledMasterFileWasNotChanged)
                Else
                    logSW.WriteLine(ResStrings.WARNINGProgramErrorOccurredMasterFileWasNotChanged)
                End If
                logSW.WriteLine("")
                logSW.WriteLine(ResStrings.WorkingFile + DestinationFilename)
            End If
            logSW.WriteLine(ResStrings.MasterFile + gdDatabaseFilename)
            logSW.WriteLine(ResStrings.ImportFile + importFilename)
            ' BackupFilename is still empty here when the master was not replaced.
            logSW.WriteLine(ResStrings.MasterBackupFile + BackupFilename)
            logSW.WriteLine("")

            logSW.WriteLine(ResStrings.UsersProcessed + CStr(totUsers))
            logSW.WriteLine(ResStrings.UsersAdded + CStr(addUsers))
            logSW.WriteLine(ResStrings.UserErrors + CStr(rowErrs.Count))
            logSW.WriteLine(ResStrings.UserWarnings + CStr(warningList.Count))

            ' Measurement counts are logged only for database imports; the classes line also
            ' depends on the program identity flag.
            If Format And ImportFormat.Database Then
                logSW.WriteLine(ResStrings.MeasurementsProcessed + CStr(totMeasurements))
                logSW.WriteLine(ResStrings.MeasurementsAdded + CStr(addMeasurements))
                If gProgramIdentity = ProgramIdentityFlags.IronKids Then
                    logSW.WriteLine(ResStrings.ClassesAdded + CStr(addClasses))
                End If
            End If

            If errList.Count > 0 Then
                logSW.WriteLine(ResStrings.ProgramErrors + CStr(errList.Count))
            End If

            ' print the user error list
            If rowErrs.Count > 0 Then
                logSW.WriteLine("")
                logSW.WriteLine(ResStrings.ImportUserErrors + CStr(rowErrs.Count) + ")")

                For Each impString In rowErrs
                    logSW.WriteLine("  " + impString)
                Next
            End If

            ' print the warning list
            If warningList.Count > 0 Then
                logSW.WriteLine("")
                logSW.WriteLine(ResStrings.ImportUserWarnings + CStr(warningList.Count) + ")")
                For Each impString In warningList
                    logSW.WriteLine("  " + impString)
                Next
            End If

            ' print the error list
            If errList.Count > 0 Then
                logSW.WriteLine("")
                logSW.WriteLine(ResStrings.ProgramErrors_ + CStr(errList.Count) + ")")

                For Each impString In errList
                    logSW.WriteLine("  " + impString)
                Next
            End If

            logSW.WriteLine("")
            logSW.Flush()
            logSW.Close()
            LastLogFilename = LogFilename
        Catch accessError As UnauthorizedAccessException
            If Not logSW Is Nothing Then
                logSW.Close()
            End If

        Catch theError
            If Not logSW Is Nothing Then
                logSW.Close()
            End If
            MsgBox(ResStrings.ErrorIn + "SavePrefs." + ControlChars.NewLine _
               + theError.Message, MsgBoxStyle.Exclamation, ResStrings.ErrorString)

        Finally

        End Try

    End Function
    ''' <summary>
    ''' Returns Nothing when there is no usable value. An exception from CDate, CSng, CByte or CInt
    ''' is caught and also gives Nothing, so the caller tells a bad value from an empty one only by
    ''' the input text. Fields not named here are returned as the text unchanged.
    ''' </summary>
    Private Function ImportTextToValue(ByVal theField As String, ByVal theValue As String) As Object
        ' This function takes what was read in from the text file, and converts
        '  it to the proper units and value type for saving CMP-side.
        Dim resValue As Object
        Dim impString As String
        Dim curPos As Integer
        ' This local starts at 0 on each call. In the height scan, 0 means digits still go to
        ' feet, and any other value means they go to inches.
        Dim i As Integer

        resValue = Nothing

        Try

            If theField = "NameLast" Then
                ' An empty last name gives Nothing, so the caller leaves the stored last name
                ' unchanged.
                If theValue.Length > 0 Then
                    resValue = theValue
                End If

            ElseIf theField = "Birthday" Then
                ' CDate uses the current culture; empty or unparsable text throws and becomes
                ' Nothing.
                resValue = CDate(theValue)

            ElseIf theField = "Gender" Then
                ' Any text not starting with F or f, including empty text, is stored as male.
                If UCase(Microsoft.VisualBasic.Strings.Left(theValue, 1)) = "F" Then
                    resValue = CByte(TLConstants.Gender.Female)
                Else
                    resValue = CByte(TLConstants.Gender.Male)
                End If

            ElseIf theField = "Grade" Then
                ' K gives 2 and P gives 1; text starting with a digit gives its first one or two
                ' digits plus 2. Examples: "3rd" gives 5, "10th" gives 12 and "12" gives 14. Text
                ' starting with anything else leaves Nothing.
                impString = UCase(Microsoft.VisualBasic.Strings.Left(theValue, 1))

                If impString = "K" Then
                    ' Kindergarden is the start of Iron Kids
                    resValue = CByte(2)
                Else

                    If UCase(Microsoft.VisualBasic.Strings.Left(theValue, 1)) = "P" Then
                        ' preschool
                        resValue = CByte(1)
                    Else
                        ' first grade or higher
                        If IsNumeric(impString) Then
                            Dim res As String = impString
                            impString = Microsoft.VisualBasic.Strings.Mid(theValue, 2, 1)
                            If IsNumeric(impString) Then
                                ' sets second grade and higer (10th)
                                res = res + impString
                            End If
                            ' offset by 2 for the pre-school and kindergarden 
                            resValue = CByte(CByte(res) + 2)
                        End If
                    End If
                End If

                ' note: both UE and HiE store in cgs
            ElseIf theField = "Height" Then
                ' Metric heights are not converted, only rounded to one decimal. Val reads the
                ' leading number, so text without one gives 0 rather than Nothing.
                If Units = TLConstants.Units.Kg Then
                    resValue = CSng(Math.Round(CSng(Val(theValue)), 1))
                Else
                    ' The scan collects digits and the culture's decimal separator into feet. At
                    ' the first other character after feet has digits, i records that position and
                    ' collection switches to inch. The first other character after inch has digits
                    ' ends the loop. Text with no digits leaves feet empty, CSng then throws, and
                    ' the result is Nothing.
                    curPos = 1
                    Dim feet As String = ""
                    Dim inch As String = ""

                    Do
                        impString = Microsoft.VisualBasic.Strings.Mid(theValue, curPos, 1)
                        If (i = 0) Then
                            If IsNumeric(impString) Or impString = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator Then
                                feet = feet + impString
                            Else
                                If feet.Length > 0 Then
                                    i = curPos
                                End If
                            End If
                        Else
                            If IsNumeric(impString) Or impString = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator Then
                                inch = inch + impString
                            Else
                                If inch.Length > 0 Then
                                    curPos = theValue.Length
                                End If
                            End If
                        End If
                        curPos = curPos + 1

                    Loop While curPos <= theValue.Length
                    If inch.Length > 0 Then
                        ' Feet and inches become centimetres; dividing by 0.393701 (inches per
                        ' centimetre) converts. Example: "5'10"" gives feet "5" and inch "10", so
                        ' (5*12+10)/0.393701 ≈ 177.8 cm. A bare "70" has no inch part, is read as
                        ' inches and also gives ≈ 177.8 cm.
                        resValue = CSng((CSng(feet) * 12 + CSng(inch)) / 0.393701)
                    Else
                        resValue = CSng(CSng(feet) / 0.393701)
                    End If

                End If
            ElseIf theField = "StrideLength" Then
                ' Metric text is only rounded. Otherwise the number is taken as inches and divided
                ' by 0.393701, so 30 gives about 76.2.
                If Units = TLConstants.Units.Kg Then
                    resValue = CSng(Math.Round(CSng(Val(theValue)), 1))
                Else
                    resValue = CSng(CSng(Val(theValue)) / 0.393701)
                End If
            ElseIf theField = "Units" Then
                ' K or M selects Kg, and L or E selects Lbs. Any other first letter gives Nothing,
                ' leaving the user's units unchanged.
                impString = UCase(Microsoft.VisualBasic.Strings.Left(theValue, 1))
                If impString = "K" Or impString = "M" Then
                    resValue = CByte(TLConstants.Units.Kg)
                Else
                    If impString = "L" Or impString = "E" Then
                        resValue = CByte(TLConstants.Units.Lbs)
                    End If
                End If

            ElseIf theField = "ActivityLevel" Then
                ' Keywords are tried in this order on the upper-cased text, and the first hit
                ' wins. So "MODERATELY HIGH" gives 1, not 2, while "LOW" and "INACTIVE" both give
                ' 0. Text with no keyword gives Nothing.
                impString = UCase(theValue)
                If InStr(impString, "INACT") > 0 Then
                    ' inactive
                    resValue = CByte(0)
                Else
                    If InStr(impString, "LO") > 0 Then
                        resValue = CByte(0)
                    Else
                        If InStr(impString, "MOD") > 0 Or InStr(impString, "MED") > 0 Then
                            resValue = CByte(1)
                        Else
                            If InStr(impString, "ATH") > 0 Then
                                resValue = CByte(130)
                            Else
                                If InStr(impString, "HI") > 0 Then
                                    resValue = CByte(2)
                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf theField = "ScaleSlot" Then
                ' Val takes the leading number, and CByte rounds it, so "3.7" gives 4. A value
                ' outside 0 to 255 makes CByte throw, which gives Nothing.
                resValue = CByte(Val(theValue))
            ElseIf theField = "WeightOnly" Then
                ' Y or X in either case gives 255; anything else, including empty text, gives 0.
                impString = UCase(Microsoft.VisualBasic.Strings.Left(theValue, 1))
                If impString = "Y" Or impString = "X" Then
                    resValue = CByte(255)
                Else
                    resValue = CByte(0)
                End If
            ElseIf theField = "WeightGoal" Then
                ' The leading number and this object's Units go to WeightValue, whose result is
                ' stored.
                resValue = WeightValue(Val(theValue), Units)
            ElseIf theField = "BodyFatPercentGoal" Or theField = "BodyWaterPercentGoal" Then
                resValue = CSng(Math.Round(CSng(Val(theValue)), 1))
            ElseIf theField = "BodyMassIndexGoal" Then
                resValue = CSng(Val(theValue))
            ElseIf theField = "BPSystolicGoal" Or theField = "BPDiastolicGoal" Or theField = "BPPulseGoal" Or theField = "PedStepsGoal" Or theField = "PedAerobicStepsGoal" Then
                ' These are whole numbers. CInt rounds Val's result, and a value beyond the
                ' Integer range throws and gives Nothing.
                resValue = CInt(Val(theValue))
            ElseIf theField = "Status" Then
                impString = UCase(Microsoft.VisualBasic.Strings.Left(theValue, 1))
                If impString = "I" Then
                    resValue = CByte(TLUserStatus.Inactive)
                Else
                    If impString = "A" Then
                        resValue = CByte(TLUserStatus.Active)
                    End If
                End If
            Else
                ' Any other field is stored as the raw text, even when it is empty.
                resValue = theValue
            End If

        Catch theError As Exception
            resValue = Nothing
        End Try

        Return resValue
    End Function

End Class
