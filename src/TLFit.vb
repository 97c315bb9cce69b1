' Reads weight-scale and profile data that devices leave as binary FIT files in their local sync
' folders, by converting each file with the native converter into a semicolon-separated text file
' in the temp folder and parsing that text. FITFillWatches finds the device folders and builds a
' summary for each one from its newest profile file and its oldest and newest record files. It
' matches each device to an active user in the SQL Server Compact database and stores the result
' in gfWatches, keyed by folder name. FITNewRecordsPresent and FITGetAllRecords walk a device's
' record folder in write-time order, resuming after the file name and date that the caller keeps
' between runs and passes by reference. FITGetAllRecords writes the matching lines to one output
' file, and FITFillMeasurement turns one such line into columns of the current binding-source row.
' Record files are chosen by write time through FITGetFilenameByAge, and record times are
' converted by FITConvertTimestamp.
Imports VB = Microsoft.VisualBasic
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Runtime.InteropServices


Module TLFit


    'We'll use the FitDLL.dll to convert binary .fit files into .csv files.  Then we'll read the .csv files to
    '  populate the database.  We don't populate the database directly.  That way if we get new .fit file records, we simply update the reader
    '  and don't have to dump the database tables.

    'FitDLL.dll is the 32-bit version of Fit_Convert(), which takes the full path name of the FIT file as input and of its CSV version as output.
    'The return code shows the number of lines written to the CSV file including headers if successful and 0 in case of errors.
    Private Declare Ansi Function tFit_Convert Lib "FitDLL.dll" Alias "Fit_Convert" (ByVal infile As String, ByVal outfile As String) As Byte


    '----- CONSTANTS for Garmin Communicator folder structure

    Public Const FIT_DEVICE_XML As String = "GarminDevice.XML"
    ''' <summary>
    ''' Names of the per-device XML files and the element tags read from them; tags are looked up
    ''' with GetElementsByTagName, so an element matches by name anywhere in the document.
    ''' </summary>
    Public Const FIT_SETTINGS_XML As String = "DeviceSettings.XML"
    Public Const FIT_DISP_NAME_TAG As String = "DisplayName"
    Public Const FIT_LAST_TRANSFER_TAG As String = "LastTransferredTime"
    ''' <summary>
    ''' Subfolders of a device folder: Settings is tried before Profiles for the profile file, and
    ''' Monitoring and Weight are the last two record-folder candidates in FITRecordsPath.
    ''' </summary>
    Public Const FIT_PROFILES_FOLDER As String = "Profiles"
    Public Const FIT_SETTINGS_FOLDER As String = "Settings"
    Public Const FIT_MONITORING_FOLDER As String = "Monitoring"
    Public Const FIT_WEIGHT_FOLDER As String = "Weight"
    Public Const FIT_GE_DESCRIPTION_NAME_TAG As String = "Description"

    ''' <summary>
    ''' Relative record-folder paths that FITRecordsPath tries first, in this order, each joined to
    ''' the device folder with CombinePath.
    ''' </summary>
    Public Const FIT_GE_TYPE_9_FOLDER As String = "Upload\FIT_TYPE_9"
    Public Const FIT_GE_WEIGHT_FOLDER As String = "Upload\Weight"
    Public Const FIT_GE2_TYPE_9_FOLDER As String = "Sync\FIT_TYPE_9"


    ''' <summary>
    ''' Values of field 3 of a profile record; FITGetProfileSummary treats only 0 as female and any
    ''' other number as male.
    ''' </summary>
    Public Const FIT_GENDER_FEMALE As Integer = 0
    Public Const FIT_GENDER_MALE As Integer = 1


    ''' <summary>
    ''' Devices found by FITFillWatches, keyed by the last segment of the device folder path and
    ''' cleared at the start of each fill. A UserID below zero marks a device that no active user
    ''' has claimed.
    ''' </summary>
    Public gfWatches As New Dictionary(Of String, clsWatch)

    '----------------------------- ROUTINES --------------

    '-------------------------------------------------------------------------------------------------------------------------------
    Public Function FITGetAllRecords(ByVal theWatch As clsWatch, ByRef lastImportDate As Date, ByRef lastImportFile As String, _
                                     ByVal outputFilename As String, ByVal recordType As TLConstants.FitRecordTypes, _
                                     ByVal callingForm As frmFITImportStatus) As Integer

        ' Loop through the FIT files from the Watch path, get all new records, return one big fat csv file of results
        ' Returns Count of New Records

        Dim aMeasLine As String = ""
        ' Set only after the file loop finishes, so Cancel or any exception returns 0 even when
        ' lines were already written to outputFilename.
        Dim Result As Integer = 0
        Dim FITPath As String = ""
        Dim nwFile As FileInfo
        Dim Code As String
        Dim readDateTime As String
        Dim presentDateTime As Date = "1/1/1990"
        Dim numberLines As Integer = 0
        Dim newFilename As String
        Dim CSVFilename As String
        Dim CSVFile As String
        Dim aCSVLine As String
        Dim ReadStream As StreamReader = Nothing
        Dim WriteStream As StreamWriter = Nothing

        Try
            ' The first existing record subfolder of the device; see FITRecordsPath for the order
            ' tried.
            FITPath = FITRecordsPath(theWatch.DevicePath)
            ' The maximum is twice the file count because each converted file advances the form
            ' twice, once before and once after its lines are read; a file whose conversion fails
            ' doesn't advance it.
            callingForm.InitStatus(My.Computer.FileSystem.GetFiles(FITPath).Count * 2, 1, "Scanning " & TLMain.WATCH_CALLED_LOWERCASE & "...", "")

            'Get filename of file to import
            Dim theNewestFilename As String = ""
            ' Resume rule: if the last imported file still exists and was written after
            ' lastImportDate, it is read again first so that records appended to it are picked up;
            ' the date filter below skips lines already taken.
            If Len(lastImportFile) > 0 Then
                'The filename is name only, not the whole path
                'Is it present in current file list and changed since the last import?
                newFilename = My.Computer.FileSystem.CombinePath(FITPath, lastImportFile)
                If My.Computer.FileSystem.FileExists(newFilename) Then
                    nwFile = My.Computer.FileSystem.GetFileInfo(newFilename)
                    If nwFile.LastWriteTime > lastImportDate Then
                        theNewestFilename = newFilename
                    End If
                End If
            End If
            ' Otherwise start at the oldest file written strictly after the last imported file;
            ' when lastImportFile names no existing file, the search starts from the oldest file
            ' in the folder.
            If Len(theNewestFilename) = 0 Then
                'Get the oldest file we haven't imported before. 
                theNewestFilename = FITGetFilenameByAge(FITPath, False, My.Computer.FileSystem.CombinePath(FITPath, lastImportFile))
            End If

            ' When nothing qualifies, Result stays 0 and outputFilename is neither opened nor
            ' created.
            If Len(theNewestFilename) > 0 Then
                'Copy all new lines to the output file
                WriteStream = My.Computer.FileSystem.OpenTextFileWriter(outputFilename, False)
                Do
                    ' The temporary text file keeps the FIT file's own name, extension included,
                    ' and is deleted once it has been read.
                    CSVFilename = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, My.Computer.FileSystem.GetName(theNewestFilename))
                    'Convert FITFilename to CSV in the temp folder
                    If tFit_Convert(theNewestFilename, CSVFilename) > 0 Then
                        callingForm.NextStep(My.Computer.FileSystem.GetName(theNewestFilename))
                        ReadStream = My.Computer.FileSystem.OpenTextFileReader(CSVFilename)
                        Do
                            ' Keeps the status form responsive and lets its Cancel set
                            ' DialogResult, which both loops test.
                            Application.DoEvents()
                            aCSVLine = ReadStream.ReadLine
                            ' Blank lines, and the Nothing that ReadLine returns for an empty
                            ' file, have length 0 and are skipped.
                            If Len(aCSVLine) > 0 Then
                                Code = TLMain.GetStringField(aCSVLine, 0, ";")
                                ' Field 0 is the record type. A non-numeric field makes CInt
                                ' throw, which ends the whole import in the Catch.
                                If CInt(Code) = recordType Then
                                    readDateTime = TLMain.GetStringField(aCSVLine, 1, ";")
                                    If Len(readDateTime) > 0 Then
                                        ' Field 1 holds a count of seconds. Empty text back from
                                        ' FITConvertTimestamp means the conversion failed, and the
                                        ' line is skipped.
                                        readDateTime = FITConvertTimestamp(CLng(readDateTime))
                                        If Len(readDateTime) > 0 Then
                                            presentDateTime = CDate(readDateTime)
                                            'Get all records not processed before.
                                            If presentDateTime > lastImportDate Then
                                                ' Only Scale records with a non-empty field 2, the
                                                ' weight, are written; for any other recordType
                                                ' aMeasLine is empty, nothing is written and the
                                                ' count stays 0.
                                                If recordType = TLConstants.FitRecordTypes.Scale Then
                                                    aMeasLine = TLMain.GetStringField(aCSVLine, 2, ";")
                                                Else
                                                    aMeasLine = ""
                                                End If
                                                If Len(aMeasLine) > 0 Then
                                                    ' Copied unchanged in the converter's semicolon
                                                    ' layout, for FITFillMeasurement to parse.
                                                    WriteStream.WriteLine(aCSVLine)
                                                    numberLines += 1
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Loop Until ReadStream.EndOfStream Or callingForm.DialogResult = DialogResult.Cancel
                        ' Reached at end of file or on Cancel; after a cancel the file is still
                        ' marked as read below, even though its remaining lines were not scanned.
                        ReadStream.Close()

                        ' Second progress step for this file, matching the doubled maximum passed
                        ' to InitStatus.
                        callingForm.NextStep(My.Computer.FileSystem.GetName(theNewestFilename))

                        'Delete temp .csv file
                        My.Computer.FileSystem.DeleteFile(CSVFilename)
                    End If

                    'It's read, so mark down what we find.
                    nwFile = My.Computer.FileSystem.GetFileInfo(theNewestFilename)
                    ' lastImportDate only moves forward. Example: a file written at 10:00:00 sets
                    ' it to 10:00:01, so FITNewRecordsPresent treats that file as unchanged until
                    ' it is written after that time.
                    If lastImportDate < nwFile.LastWriteTime Then
                        'Move past the most recent WriteFile time so we can try for the next in line with the following statement!
                        lastImportDate = nwFile.LastWriteTime.AddSeconds(1)
                    End If
                    ' Stored as the name only; both functions rebuild the full path against the
                    ' record folder.
                    lastImportFile = My.Computer.FileSystem.GetName(theNewestFilename)

                    ' Finds the oldest file written strictly after the one just read. Another file
                    ' with exactly the same write time is never reached, and the loop ends when no
                    ' newer file is left, or on Cancel.
                    theNewestFilename = FITGetFilenameByAge(FITPath, False, theNewestFilename)
                Loop Until Len(theNewestFilename) = 0 Or callingForm.DialogResult = DialogResult.Cancel

                ' Reached after the last file or a cancel; the output file is closed in both
                ' cases.
                callingForm.MaxOut("", False)
                WriteStream.Close()
                ' After a cancel, lines may already be in outputFilename and the ByRef date and
                ' file name already point past the files read.
                If callingForm.DialogResult = DialogResult.Cancel Then
                    Result = 0
                Else
                    Result = numberLines
                End If
            End If

        Catch ex As Exception
            ' The streams are closed and an error box is shown. Result stays 0, while the ByRef
            ' date and file name keep the progress made before the failure.
            If ReadStream IsNot Nothing Then ReadStream.Close()
            If WriteStream IsNot Nothing Then WriteStream.Close()
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITGetAllRecords." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function

    '-----------------------------------------------------------------------------------------------------------------
    Public Function FITNewRecordsPresent(ByVal theWatch As clsWatch, ByRef lastImportDate As Date, ByRef lastImportFile As String) As Boolean


        Dim nwFile As FileInfo
        Dim Result As Boolean = False
        Dim FITPath As String = ""
        Dim newFilename As String

        ' Applies the same start-file choice as FITGetAllRecords but reads no file contents and
        ' leaves both ByRef arguments unchanged.
        Try
            FITPath = FITRecordsPath(theWatch.DevicePath)

            ' True when the last imported file was written after lastImportDate, the case in which
            ' FITGetAllRecords reads it again.
            If Len(lastImportFile) > 0 Then
                'Is it present in current file list?
                newFilename = My.Computer.FileSystem.CombinePath(FITPath, lastImportFile)
                If My.Computer.FileSystem.FileExists(newFilename) Then
                    'Has it changed since the last import?
                    nwFile = My.Computer.FileSystem.GetFileInfo(newFilename)
                    If nwFile.LastWriteTime > lastImportDate Then
                        Result = True
                    End If
                End If
            End If
            ' Otherwise true when any file in the record folder was written strictly after the
            ' last imported file and before now; with no usable last file, any file written after
            ' 1/1/1990 counts.
            If Not Result Then
                If Len(FITGetFilenameByAge(FITPath, False, My.Computer.FileSystem.CombinePath(FITPath, lastImportFile))) > 0 Then
                    Result = True
                End If
            End If

        Catch ex As Exception
            ' On error the answer is False once the message box is closed.
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITNewRecordsPresent." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function


    '-------------------------------------------------------------------------------------------------------------------------------
    Public Function FITFillMeasurement(ByVal theLine As String, ByRef aBindingSource As BindingSource) As Boolean

        Dim Result As Boolean = False
        Dim lineFieldValue As String
        Dim theDateTime As String

        Try
            ' True only for a Scale line with a convertible time and a weight; any other line
            ' leaves the current row untouched and returns False.
            If Len(theLine) > 0 Then
                ' Fields of a Scale line as read here: 1 time, 2 weight, 3 body fat %, 4 body
                ' water %, 6 muscle mass, 8 basal metabolic rate, 9 daily calorie intake, 10
                ' physique rating, 11 metabolic age, 12 visceral fat rating, 13 bone mass.
                If CInt(TLMain.GetStringField(theLine, 0, ";")) = TLConstants.FitRecordTypes.Scale Then
                    'Date in theLine is always a long seconds since Dec 31, 1989
                    theDateTime = TLMain.GetStringField(theLine, 1, ";")
                    If Len(theDateTime) > 0 Then
                        theDateTime = FITConvertTimestamp(CLng(theDateTime))
                        If Len(theDateTime) > 0 Then
                            'Weight in theLine is always Kg
                            lineFieldValue = TLMain.GetStringField(theLine, 2, ";")
                            If Len(lineFieldValue) > 0 Then
                                ' Values go into whatever row is current in the binding source, so
                                ' the caller has to position it first.
                                aBindingSource.Current("MeasDateTime") = CDate(theDateTime)
                                aBindingSource.Current("Weight") = CSng(lineFieldValue)
                                ' A value that CSng or CInt can't convert throws after earlier
                                ' columns were set; the Catch then returns False with those
                                ' columns already changed.
                                lineFieldValue = TLMain.GetStringField(theLine, 8, ";")
                                ' An empty optional field leaves that column as it was rather than
                                ' clearing it.
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("BasalMetabolicRate") = CInt(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 3, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("BodyFatPercent") = CSng(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 4, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("BodyWaterPercent") = CSng(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 9, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("DailyCalorieIntake") = CInt(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 11, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("MetabolicAge") = CInt(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 6, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("MuscleMass") = CSng(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 10, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("PhysiqueRating") = CInt(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 12, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("VisceralFatRating") = CInt(lineFieldValue)
                                End If
                                lineFieldValue = TLMain.GetStringField(theLine, 13, ";")
                                If Len(lineFieldValue) > 0 Then
                                    aBindingSource.Current("BoneMass") = CSng(lineFieldValue)
                                End If

                                lineFieldValue = TLMain.GetStringField(theLine, 7, ";")
                                If Len(lineFieldValue) > 0 Then lineFieldValue &= " "

                                lineFieldValue = TLMain.GetStringField(theLine, 5, ";")
                                If Len(lineFieldValue) > 0 Then lineFieldValue &= " "

                                ' Reached once time and weight are stored; the optional fields
                                ' don't affect the result.
                                Result = True
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITFillMeasurement." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function


    '------------ INTERNAL -------------------------
    'True if any watch in gfWatches has no user assigned
    Public Function FITAvailableWatches() As Boolean

        Dim found As Boolean = False
        Dim aWatch As clsWatch

        ' Stops at the first device with a negative UserID, which FITFillWatches sets to -1 when
        ' no active user matched. An empty dictionary gives False.
        If gfWatches.Count > 0 Then
            For Each kvp As KeyValuePair(Of String, clsWatch) In gfWatches
                aWatch = kvp.Value
                If aWatch.UserID < 0 Then
                    found = True
                    Exit For
                End If
            Next
        End If

        Return found
    End Function

    '-------- INTERNAL ----------------------------------------
    'Given watch identifier (FIT watches use serial number) return friendly and friendlier name for menus
    Public Function FITWatchName(ByVal watchID As String) As String
        Dim Result As String

        ' Preference order: the user-chosen watch name from the Users table, then the display name
        ' from the device XML, which itself falls back to the folder name. An unknown ID gives the
        ' NotFound text and an empty ID gives the None text.
        If Len(watchID) > 0 Then
            If gfWatches.ContainsKey(watchID) Then
                If Len(gfWatches.Item(watchID).UserWatchName) > 0 Then
                    Result = gfWatches.Item(watchID).UserWatchName
                Else
                    Result = gfWatches.Item(watchID).DisplayName
                End If
            Else
                Result = My.Resources.ResStrings.NotFound
            End If
        Else
            Result = My.Resources.ResStrings.None
        End If
        Return Result
    End Function

    '-------- INTERNAL ----------------------------------------
    'Fills gfWatches Dictionary with the watches found, their profile and data summaries and their assigned users
    Public Function FITFillWatches(theUnits As TLConstants.Units, ByVal databaseFilename As String) As Boolean

        Dim myConn As SqlCeConnection = Nothing
        Dim myReader As SqlCeDataReader
        Dim topPath As String
        Dim theDisplayName As String
        Dim theWeightInfo As String
        Dim theProfileInfo As String
        Dim theShortPath As String
        Dim Result As Boolean = False
        Dim aPath As String
        Dim theNameFirst As String
        Dim theNameMiddle As String
        Dim theNameLast As String
        Dim theFullName As String
        Dim theUserID As Long
        Dim sqlCmd As SqlCeCommand
        Dim sqlBase As String
        Dim theWatchName As String
        Dim theLastWriteTime As Date

        Try
            ' If the scan fails part-way, the devices added before the failure remain.
            gfWatches.Clear()

            'Find ProgramData Folder Path first
            topPath = My.Computer.FileSystem.SpecialDirectories.AllUsersApplicationData
            ' InStr returns the 1-based position of the match's first letter, so Left keeps the
            ' path up to and including that "A" and the rest of the name is appended. Example:
            ' "C:\Documents and Settings\All Users\Application Data\Sub" becomes "C:\Documents and
            ' Settings\All Users\Application Data\".
            If InStr(topPath, "Application Data", CompareMethod.Binary) > 0 Then
                topPath = Left(topPath, InStr(topPath, "Application Data", CompareMethod.Binary)) & "pplication Data\"
                topPath = My.Computer.FileSystem.CombinePath(topPath, "Garmin\Core Update Service\Sync")
            ElseIf InStr(topPath, "ProgramData", CompareMethod.Binary) > 0 Then
                ' Same trim for a ProgramData root, for example "C:\ProgramData" becomes
                ' "C:\ProgramData\"; the Sync folder is tried first.
                aPath = topPath
                topPath = Left(aPath, InStr(topPath, "ProgramData", CompareMethod.Binary)) & "rogramData\"
                topPath = My.Computer.FileSystem.CombinePath(topPath, "Garmin\Core Update Service\Sync")
                ' When that folder is missing, the Devices folder under the same root is tried;
                ' the trim is repeated on the path just built, which yields the same root.
                If Not My.Computer.FileSystem.DirectoryExists(topPath) Then
                    aPath = topPath
                    topPath = Left(aPath, InStr(topPath, "ProgramData", CompareMethod.Binary)) & "rogramData\"
                    topPath = My.Computer.FileSystem.CombinePath(topPath, "Garmin\CoreService\Devices")
                End If
            Else
                ' Neither root name was found; the placeholder is tested below like any other
                ' path.
                topPath = "xx"
            End If

            'Check for existence of topPath.  If it doesn't exist, check for path from AppData
            If Not My.Computer.FileSystem.DirectoryExists(topPath) Then
                ' Falls back to the current user's application data, trimmed so that it ends at
                ' "Application Data\" or "Roaming\" before the device folder is appended.
                topPath = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
                If InStr(topPath, "Application Data", CompareMethod.Binary) > 0 Then
                    topPath = Left(topPath, InStr(topPath, "Application Data", CompareMethod.Binary)) & "pplication Data\"
                    topPath = My.Computer.FileSystem.CombinePath(topPath, "GARMIN\Devices")
                ElseIf InStr(topPath, "AppData\Roaming", CompareMethod.Binary) > 0 Then
                    topPath = Left(topPath, InStr(topPath, "Roaming", CompareMethod.Binary)) & "oaming\"
                    topPath = My.Computer.FileSystem.CombinePath(topPath, "GARMIN\Devices")
                Else
                    topPath = "xx"
                End If
            End If

            ' Each immediate subfolder of the root is treated as one device. When the root is
            ' missing, no connection is opened and the result is False.
            If My.Computer.FileSystem.DirectoryExists(topPath) Then
                myConn = TLDatabase.NewConnection(databaseFilename)
                myConn.Open()
                ' Only users whose Status is Active are matched; the watch ID is supplied through
                ' the @sid parameter.
                sqlBase = "SELECT UserID,NameFirst,NameMiddle,NameLast,FITWatchID,WatchName FROM Users WHERE Status=" & TLUserStatus.Active
                sqlBase &= "AND FITWatchID="
                ' Created once with placeholder text and reused for every device; its text and
                ' parameter are reset in each iteration.
                sqlCmd = TLDatabase.NewCommand(sqlBase & "x", myConn)
                For Each aPath In My.Computer.FileSystem.GetDirectories(topPath)
                    ' The last path segment, for example "...\Devices\ABC" gives "ABC", serves
                    ' both as the dictionary key and as the FITWatchID looked up in Users.
                    theShortPath = Right(aPath, Len(aPath) - InStrRev(aPath, "\"))
                    ' Each helper's empty result is replaced by fixed text, so every clsWatch gets
                    ' non-empty display, profile and data strings.
                    theDisplayName = FITGetDisplayName(aPath, theShortPath)
                    If Len(theDisplayName) = 0 Then theDisplayName = theShortPath
                    theProfileInfo = FITGetProfileSummary(aPath, theUnits)
                    If Len(theProfileInfo) = 0 Then theProfileInfo = "No Profile"
                    theWeightInfo = FITGetAllRecordsSummary(aPath, theUnits)
                    If Len(theWeightInfo) = 0 Then theWeightInfo = "No Data"
                    'Search the USERS table for this ID
                    sqlCmd.CommandText = sqlBase & "@sid"
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("@sid", theShortPath)
                    ' If several active users share this watch ID, the last row read wins. With
                    ' none, the name stays empty and UserID stays -1.
                    myReader = sqlCmd.ExecuteReader()
                    theNameFirst = ""
                    theUserID = -1
                    theWatchName = ""
                    While myReader.Read()
                        theNameFirst = TLMain.BuildName("", CStr(myReader("NameFirst")), "", CStr(myReader("NameLast")))
                        theUserID = CLng(myReader("UserID"))
                        theWatchName = CStr(myReader("WatchName"))
                    End While
                    ' Closed before the next iteration reuses the command.
                    myReader.Close()

                    If Len(theShortPath) > 0 Then
                        theLastWriteTime = FITGetLastTransferTime(aPath)
                        ' Dictionary.Add throws on a key already present, which would end the scan
                        ' in the Catch.
                        gfWatches.Add(theShortPath, New clsWatch(theDisplayName, theShortPath, aPath, theLastWriteTime, theProfileInfo, theNameFirst, theUserID, theWatchName, theWeightInfo))
                    End If
                Next
                myConn.Close()

            End If

            ' True means at least one device folder was found, whether or not any is assigned to a
            ' user.
            If gfWatches.Count > 0 Then Result = True

        Catch ex As Exception
            ' The result stays False, and gfWatches keeps the devices added before the error.
            If myConn IsNot Nothing Then myConn.Close()
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITFillWatches." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function


    '-----------------------------------------------------------------------------------------------
    Private Function FITGetDisplayName(ByVal theDevPath As String, ByVal serNum As String) As String

        ' Read the GarminDevice.XML for the display name.
        Dim Result As String = serNum
        Dim aFilename As String
        Dim xmlFile As Xml.XmlDocument
        Dim xmlNodes As Xml.XmlNodeList
        Dim i As Integer

        ' Folders whose path contains "Sync" or "CoreService" keep the device XML in a
        ' LegacyProxy\<serial> folder and name the device in Description elements; others keep it
        ' in the device folder with DisplayName elements. The serial number is returned when no
        ' file or element is found.
        Try
            ' Case-sensitive substring test anywhere in the path, checked before the CoreService
            ' case.
            If InStr(theDevPath, "Sync", CompareMethod.Binary) > 0 Then
                ' Keeps the path up to the first letter of the vendor folder name and appends the
                ' rest of that name and a backslash, giving the vendor folder that
                ' LegacyProxy\<serial> is added to.
                aFilename = Left(theDevPath, InStr(theDevPath, "Garmin", CompareMethod.Binary)) & "armin\"
                'The Description tells you what you are looking at: Garmin\LegacyProxy\<serial number>\GarminDevice.XML
                aFilename = My.Computer.FileSystem.CombinePath(aFilename, "LegacyProxy\" & serNum)
                aFilename = My.Computer.FileSystem.CombinePath(aFilename, FIT_DEVICE_XML)
                If Not My.Computer.FileSystem.FileExists(aFilename) Then
                    Return Result
                End If

                xmlFile = New Xml.XmlDocument()
                xmlFile.Load(aFilename)
                xmlNodes = xmlFile.GetElementsByTagName(FIT_GE_DESCRIPTION_NAME_TAG)
                ' When several elements match, the last one's text wins.
                For i = 0 To xmlNodes.Count - 1
                    Result = xmlNodes(i).InnerText
                Next

            ElseIf InStr(theDevPath, "CoreService", CompareMethod.Binary) > 0 Then

                ' Same trim, ending at the CoreService folder.
                aFilename = Left(theDevPath, InStr(theDevPath, "CoreService", CompareMethod.Binary)) & "oreService\"
                aFilename = My.Computer.FileSystem.CombinePath(aFilename, "LegacyProxy\" & serNum)
                aFilename = My.Computer.FileSystem.CombinePath(aFilename, FIT_DEVICE_XML)
                If Not My.Computer.FileSystem.FileExists(aFilename) Then
                    Return Result
                End If

                xmlFile = New Xml.XmlDocument()
                xmlFile.Load(aFilename)
                xmlNodes = xmlFile.GetElementsByTagName(FIT_GE_DESCRIPTION_NAME_TAG)
                For i = 0 To xmlNodes.Count - 1
                    Result = xmlNodes(i).InnerText
                Next

            Else
                aFilename = My.Computer.FileSystem.CombinePath(theDevPath, FIT_DEVICE_XML)
                If My.Computer.FileSystem.FileExists(aFilename) Then
                    xmlFile = New Xml.XmlDocument()
                    xmlFile.Load(aFilename)
                    xmlNodes = xmlFile.GetElementsByTagName(FIT_DISP_NAME_TAG)
                    For i = 0 To xmlNodes.Count - 1
                        Result = xmlNodes(i).InnerText
                    Next
                End If
            End If

        Catch ex As Exception
            ' On error, the serial number or the last text read before the failure is returned.
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITGetDisplayName." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function

    '------------------------------------------------------------------------------------
    ' Read the DeviceSettings.XML for the last transfer time.
    Private Function FITGetLastTransferTime(ByVal theDevPath As String) As DateTime
        ' The current time is returned when the settings file or the tag is missing.
        Dim Result As DateTime = Now
        Dim aFilename As String
        Dim xmlFile As Xml.XmlDocument
        Dim xmlNodes As Xml.XmlNodeList
        Dim i As Integer
        Dim aString As String

        Try
            aFilename = My.Computer.FileSystem.CombinePath(theDevPath, FIT_SETTINGS_XML)

            If My.Computer.FileSystem.FileExists(aFilename) Then
                xmlFile = New Xml.XmlDocument()
                xmlFile.Load(aFilename)
                xmlNodes = xmlFile.GetElementsByTagName(FIT_LAST_TRANSFER_TAG)
                For i = 0 To xmlNodes.Count - 1
                    ' CDate parses the element's content under the current culture; a failure
                    ' shows the error box and returns the default or an earlier value. With
                    ' several elements, the last one wins.
                    aString = xmlNodes(i).InnerXml
                    Result = CDate(aString)
                Next

            End If

        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITGetLastTransferTime." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function

    '---------------------------------------------------------------------------------------------
    'Returns name, age, gender and height from the newest profile file of the device
    Private Function FITGetProfileSummary(ByVal theDevPath As String, ByVal theUnits As TLConstants.Units) As String
        Dim Result As String = ""
        Dim profileFilename As String = ""
        Dim profilePath As String
        Dim aNote As String
        Dim ReadStream As StreamReader
        Dim presentLine As String
        Dim nwFile As FileInfo
        ' Only profile files written after this date are considered.
        Dim presentDateTime As Date = "1/1/1990"

        Try
            profilePath = My.Computer.FileSystem.CombinePath(theDevPath, FIT_SETTINGS_FOLDER)
            If Not My.Computer.FileSystem.DirectoryExists(profilePath) Then
                profilePath = My.Computer.FileSystem.CombinePath(theDevPath, FIT_PROFILES_FOLDER)
            End If
            If My.Computer.FileSystem.DirectoryExists(profilePath) Then
                'Get the newest profile file
                For Each aNote In My.Computer.FileSystem.GetFiles(profilePath)
                    nwFile = My.Computer.FileSystem.GetFileInfo(aNote)
                    ' Strict comparison: among equal write times, the first file listed is kept.
                    If nwFile.LastWriteTime > presentDateTime Then
                        presentDateTime = nwFile.LastWriteTime
                        profileFilename = aNote
                    End If
                Next

                If Len(profileFilename) > 0 Then
                    'THESE FIT FILES MUST BE LOCAL TO THE APP FOR CONVERSION, ESPECIALLY SINCE THEY CAN BE IN NETWORK LOCATION!!!
                    ' Convert newest FITFilename to CSV in the temp folder
                    aNote = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, My.Computer.FileSystem.GetName(profileFilename))
                    If tFit_Convert(profileFilename, aNote) > 0 Then

                        'Get last entry
                        ReadStream = My.Computer.FileSystem.OpenTextFileReader(aNote)
                        ' Only the last line of the converted file is examined.
                        Do
                            presentLine = ReadStream.ReadLine
                        Loop Until ReadStream.EndOfStream
                        ReadStream.Close()

                        'Delete temp .csv file
                        My.Computer.FileSystem.DeleteFile(aNote)

                        ' Profile fields as read: 1 name, 3 gender, 4 age, 5 height. Example: name
                        ' "Ann", gender 0 and age 34 build "Ann, 34 yr old ", then the lowercase
                        ' female text and a space, then the height text and " tall". Any other
                        ' record type leaves Result empty, and the caller then shows "No Profile".
                        If CInt(TLMain.GetStringField(presentLine, 0, ";")) = TLConstants.FitRecordTypes.Profile Then
                            aNote = TLMain.GetStringField(presentLine, 1, ";")
                            If Len(aNote) > 0 Then
                                Result = aNote & ", "
                            End If

                            aNote = TLMain.GetStringField(presentLine, 4, ";")
                            If Len(aNote) > 0 Then
                                Result &= aNote & " yr old "
                            End If

                            aNote = TLMain.GetStringField(presentLine, 3, ";")
                            If Len(aNote) > 0 Then
                                If CInt(aNote) = FIT_GENDER_FEMALE Then
                                    Result &= LCase(TLMain.GenderString(TLConstants.Gender.Female)) & " "
                                Else
                                    Result &= LCase(TLMain.GenderString(TLConstants.Gender.Male)) & " "
                                End If
                            End If

                            aNote = TLMain.GetStringField(presentLine, 5, ";")
                            If Len(aNote) > 0 Then
                                Result &= TLMain.HeightString(CSng(aNote), theUnits, True, False) & " tall"
                            End If

                            'Trim, clean, return.
                            Result = Trim(Result)
                            ' Trim removes the trailing space left when the height is missing; a
                            ' Profile line with every field empty becomes "Empty Profile".
                            If Len(Result) = 0 Then Result = "Empty Profile"
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' On error, any text built so far is returned.
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITGetProfileSummary." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function

    '---------------------------------------------------------------------------------------------
    Private Function FITGetAllRecordsSummary(ByVal theDevPath As String, theUnits As TLConstants.Units) As String

        ' Every part is indented with four spaces; the NoData default remains when the record
        ' folder has no file.
        Dim Result As String = "    " & My.Resources.ResStrings.NoData
        Dim FITFilename As String = ""
        Dim newDevPath As String
        Dim theNote As String
        Dim tempFilename As String
        Dim ReadStream As StreamReader
        Dim presentLine As String
        Dim theRecordSummary As String

        Try
            'FirstRecord
            newDevPath = FITRecordsPath(theDevPath)
            'Get filename of oldest file
            FITFilename = FITGetFilenameByAge(newDevPath, False)
            ' First part: the first line of the oldest record file. If that line is not a Scale
            ' record, the NoDataIn text and the file name are used instead.
            If Len(FITFilename) > 0 Then
                'THESE FIT FILES MUST BE LOCAL TO THE APP FOR CONVERSION, ESPECIALLY SINCE THEY CAN BE IN NETWORK LOCATION!!!
                'Convert oldest FITFilename to CSV in the temp folder
                tempFilename = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, My.Computer.FileSystem.GetName(FITFilename))
                If tFit_Convert(FITFilename, tempFilename) > 0 Then
                    'Get first entry
                    ReadStream = My.Computer.FileSystem.OpenTextFileReader(tempFilename)
                    presentLine = ""
                    ' An empty converted file leaves the line empty, which gives an empty summary.
                    If Not ReadStream.EndOfStream Then presentLine = ReadStream.ReadLine
                    ReadStream.Close()

                    'Delete temp .csv file
                    My.Computer.FileSystem.DeleteFile(tempFilename)
                    'Change to an appropriate summary string
                    theRecordSummary = FITGetRecordSummary(presentLine, theUnits)
                    If Len(theRecordSummary) > 0 Then
                        Result = "    " & My.Resources.ResStrings.First & theRecordSummary & vbCrLf
                    Else
                        Result = "    " & My.Resources.ResStrings.NoDataIn & My.Computer.FileSystem.GetName(FITFilename) & """" & vbCrLf
                    End If

                Else
                    ' A failed conversion replaces the default with the ErrorIn_ text and the file
                    ' name.
                    Result = "    " & My.Resources.ResStrings.ErrorIn_ & My.Computer.FileSystem.GetName(FITFilename) & """" & vbCrLf
                End If

                'LastRecord
                'Get filename of newest file
                FITFilename = FITGetFilenameByAge(newDevPath, True)
                ' Second part: the last line of the newest record file, appended after the first
                ' part's line break; with only one file in the folder, both parts come from that
                ' file.
                If Len(FITFilename) > 0 Then

                    'Convert newest FITFilename to CSV in the temp folder
                    tempFilename = My.Computer.FileSystem.CombinePath(My.Computer.FileSystem.SpecialDirectories.Temp, My.Computer.FileSystem.GetName(FITFilename))
                    If tFit_Convert(FITFilename, tempFilename) > 0 Then
                        'Get last entry
                        ReadStream = My.Computer.FileSystem.OpenTextFileReader(tempFilename)
                        Do
                            presentLine = ReadStream.ReadLine
                        Loop Until ReadStream.EndOfStream
                        ReadStream.Close()

                        'Delete temp .csv file
                        My.Computer.FileSystem.DeleteFile(tempFilename)
                        theRecordSummary = FITGetRecordSummary(presentLine, theUnits)
                        If Len(theRecordSummary) > 0 Then
                            Result &= ("    " & My.Resources.ResStrings.Last & theRecordSummary)
                        Else
                            Result &= "    " & My.Resources.ResStrings.NoDataIn & My.Computer.FileSystem.GetName(FITFilename) & """"
                        End If
                    Else
                        Result &= "    " & My.Resources.ResStrings.ErrorIn_ & My.Computer.FileSystem.GetName(FITFilename) & """"
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "FITGetRecordSummary." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Result
    End Function


    '------------ INTERNAL -------------------------
    '---------------------------------------------------------------------------------------------
    Private Function FITGetRecordSummary(ByVal theLine As String, ByVal theUnits As TLConstants.Units) As String
        Dim Result As String = ""
        Dim lineFieldValue As String

        ' Builds "<local time> - <weight> <unit>". Example: a Scale line with 72.5 in field 2
        ' gives the converted time, " - ", 72.5 formatted by WeightString with one decimal for
        ' theUnits, a space and the unit text. There is no Try here, so a non-numeric field 0
        ' throws to the caller's Catch.
        If Len(theLine) > 0 AndAlso CInt(TLMain.GetStringField(theLine, 0, ";")) = TLConstants.FitRecordTypes.Scale Then
            'Date in theLine is always a long seconds since Dec 31, 1989
            lineFieldValue = TLMain.GetStringField(theLine, 1, ";")
            If Len(lineFieldValue) > 0 Then
                Result = FITConvertTimestamp(CLng(lineFieldValue)) & " - "
                'Weight in theLine is always Kg
                lineFieldValue = TLMain.GetStringField(theLine, 2, ";")
                If Len(lineFieldValue) > 0 Then
                    Result &= TLMain.WeightString(CSng(lineFieldValue), theUnits, "0.0") & " " & TLMain.UnitStringWeight(theUnits)
                Else
                    ' A time without a weight still gives a summary, ending in the NoWeight text.
                    Result &= My.Resources.ResStrings.NoWeight
                End If
            End If
        End If
        Return Result
    End Function

    '------------ INTERNAL -------------------------
    'Returns fully qualified filename
    Public Function FITGetFilenameByAge(ByVal filePath As String, ByVal newest As Boolean, _
                                        Optional ByVal compareFilename As String = "") As String
        ' Empty text means the folder is missing or no file falls in the window; exceptions are
        ' discarded, and the best file found so far is returned.
        Dim Result As String = ""
        Dim lastDate As Date
        Dim olderDate As Date
        Dim newerDate As Date
        Dim aFile As FileInfo
        Dim theFilename As String

        Try
            If My.Computer.FileSystem.DirectoryExists(filePath) Then
                ' The window is exclusive at both ends, after 1/1/1990 and before now, so files
                ' stamped in the future are never chosen. The compare file's write time becomes
                ' the upper bound when searching for the newest file and the lower bound when
                ' searching for the oldest.
                olderDate = "1/1/1990"
                newerDate = Now

                If Len(compareFilename) > 0 AndAlso My.Computer.FileSystem.FileExists(compareFilename) Then
                    aFile = My.Computer.FileSystem.GetFileInfo(compareFilename)
                    If newest Then
                        newerDate = aFile.LastWriteTime
                    Else
                        olderDate = aFile.LastWriteTime
                    End If
                End If
                ' lastDate starts at the far end of the window, so the first file inside it is
                ' taken, and only a strictly newer (or older) file replaces it. Example: with
                ' files A 10:00, B 11:00 and C 12:00 and B as the compare file, oldest gives C,
                ' newest gives A, and B itself is never returned.
                If newest Then
                    lastDate = olderDate
                Else
                    lastDate = newerDate
                End If
                For Each theFilename In My.Computer.FileSystem.GetFiles(filePath)
                    aFile = My.Computer.FileSystem.GetFileInfo(theFilename)
                    'Only files written between olderDate and newerDate count
                    If aFile.LastWriteTime > olderDate And aFile.LastWriteTime < newerDate Then
                        If (newest And aFile.LastWriteTime > lastDate) Or (Not newest And aFile.LastWriteTime < lastDate) Then
                            'We're either getting an older file, or newer and have the newest so far
                            lastDate = aFile.LastWriteTime
                            Result = theFilename
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
        End Try

        Return Result
    End Function

    '------------ INTERNAL -------------------------
    Public Function FITConvertTimestamp(ByVal numSeconds As Long) As String
        ' Empty text on any failure, which callers treat as a missing time.
        Dim Result As String = ""

        Try
            ' The base date has no time-zone kind, which ConvertTimeFromUtc treats as UTC.
            ' Example: 86400 gives 1/1/1990 00:00 UTC, shifted to local time and formatted by
            ' ToString in the current culture, which CDate later parses back.
            Dim MyDate As Date = "Dec 31 1989"
            MyDate = MyDate.AddSeconds(numSeconds)
            MyDate = TimeZoneInfo.ConvertTimeFromUtc(MyDate, TimeZoneInfo.Local)
            Result = MyDate.ToString

        Catch ex As Exception
        End Try

        Return Result
    End Function

    '------------ INTERNAL -------------------------
    Private Function FITRecordsPath(ByVal devPath As String) As String
        Dim Result As String

        Try
            ' Candidates in order: Upload\FIT_TYPE_9, Upload\Weight, Sync\FIT_TYPE_9, Monitoring,
            ' then Weight, which is returned without an existence check.
            Result = My.Computer.FileSystem.CombinePath(devPath, FIT_GE_TYPE_9_FOLDER)
            If Not My.Computer.FileSystem.DirectoryExists(Result) Then
                Result = My.Computer.FileSystem.CombinePath(devPath, FIT_GE_WEIGHT_FOLDER)
                If Not My.Computer.FileSystem.DirectoryExists(Result) Then
                    Result = My.Computer.FileSystem.CombinePath(devPath, FIT_GE2_TYPE_9_FOLDER)
                    If Not My.Computer.FileSystem.DirectoryExists(Result) Then
                        Result = My.Computer.FileSystem.CombinePath(devPath, FIT_MONITORING_FOLDER)
                        If Not My.Computer.FileSystem.DirectoryExists(Result) Then Result = My.Computer.FileSystem.CombinePath(devPath, FIT_WEIGHT_FOLDER)
                    End If
                End If
            End If

        Catch ex As Exception
            ' If building a path throws, the device folder itself is used.
            Result = devPath
        End Try

        Return Result
    End Function


End Module
