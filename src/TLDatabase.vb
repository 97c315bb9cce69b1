Imports System.Data.SqlServerCe
Imports HealthyEdgeLite.My.Resources

''' <summary>
''' The database file, the current user, the factory for the SQL Server Compact objects, the
''' database info table, new rows, and a new database made from the schema.
''' </summary>
Public Module TLDatabase

    ''' <summary>The names stored in the DatabaseInfo table.</summary>
    Public Enum DatabaseInfo
        DatabaseVersion
        ''' <summary>Readings on or after this date count as a user's first reading.</summary>
        SchoolYearStartDate
    End Enum

    Public gdDatabaseFilename As String = ""
    Public gdCurrentUserID As Long

    ''' <summary>A closed connection to fileName; an empty fileName means gdDatabaseFilename.</summary>
    Public Function NewConnection(ByVal fileName As String) As SqlCeConnection
        If Len(fileName) = 0 Then fileName = gdDatabaseFilename
        Return New SqlCeConnection("Data Source='" & fileName & "'")
    End Function

    Public Function NewCommand(ByVal sql As String, ByVal conn As SqlCeConnection) As SqlCeCommand
        Return New SqlCeCommand(sql, conn)
    End Function

    Public Function NewAdapter(ByVal sql As String, ByVal conn As SqlCeConnection) As SqlCeDataAdapter
        Return New SqlCeDataAdapter(sql, conn)
    End Function

    Public Function NewBuilder(ByVal adapter As SqlCeDataAdapter) As SqlCeCommandBuilder
        Return New SqlCeCommandBuilder(adapter)
    End Function

    ''' <summary>The text CONVERT(datetime,'...') takes, to the millisecond, e.g. "2024-03-01 07:05:00.000".</summary>
    Public Function FormatDateTimeForDatabase(ByVal theDate As Date) As String
        Return theDate.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The text stored for info in the DatabaseInfo table of fileName; "" when there is none.</summary>
    Public Function GetDatabaseInfo(ByVal fileName As String, ByVal info As DatabaseInfo) As String
        Using conn = NewConnection(fileName)
            conn.Open()
            Dim cmd = NewCommand("SELECT InfoValue FROM DatabaseInfo WHERE InfoName=@name", conn)
            cmd.Parameters.AddWithValue("@name", info.ToString())
            Dim value = cmd.ExecuteScalar()
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            Return CStr(value)
        End Using
    End Function

    ''' <summary>True when fileName opens as a database holding the program's tables.</summary>
    Public Function DatabaseFileGood(ByVal fileName As String) As Boolean
        Try
            If Not IO.File.Exists(fileName) Then Return False
            Using conn = NewConnection(fileName)
                conn.Open()
                For Each table In {"DatabaseInfo", "Classes", "Users", "Measurements"}
                    NewCommand("SELECT COUNT(*) FROM " & table, conn).ExecuteScalar()
                Next
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>True when the Users table of fileName has the PublicUserID column imports match on.</summary>
    Public Function DatabaseGoodForImport(ByVal fileName As String) As Boolean
        Try
            Using conn = NewConnection(fileName)
                conn.Open()
                NewCommand("SELECT TOP 1 PublicUserID FROM Users", conn).ExecuteScalar()
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Runs an INSERT and returns the new row's IDENTITY value.</summary>
    Private Function InsertRow(ByVal conn As SqlCeConnection, ByVal cmd As SqlCeCommand) As Long
        cmd.ExecuteNonQuery()
        Return CLng(NewCommand("SELECT @@IDENTITY", conn).ExecuteScalar())
    End Function

    ''' <summary>
    ''' Adds a user with theStatus, born today, female, with the default password; returns the new UserID, or -1 on error.
    ''' An empty fileName means gdDatabaseFilename.
    ''' </summary>
    Public Function CreateNewUser(ByVal theStatus As TLUserStatus, Optional ByVal fileName As String = "") As Long
        Dim newID As Long = -1
        Try
            Using conn = NewConnection(fileName)
                conn.Open()
                ' Birthday and Gender get values, as the import compares them between users.
                Dim cmd = NewCommand("INSERT INTO Users (Status, Birthday, Gender) VALUES (@status, @birthday, @gender)", conn)
                cmd.Parameters.AddWithValue("@status", CInt(theStatus))
                cmd.Parameters.AddWithValue("@birthday", Today)
                cmd.Parameters.AddWithValue("@gender", CInt(TLConstants.Gender.Female))
                newID = InsertRow(conn, cmd)
                cmd = NewCommand("UPDATE Users SET Password=@password WHERE UserID=@id", conn)
                cmd.Parameters.AddWithValue("@password", New clsEncrypt(USER_PASSWORD).EncryptData(BuildDefaultUserPassword(newID), False))
                cmd.Parameters.AddWithValue("@id", newID)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "CreateNewUser." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, ResStrings.ErrorString)
            newID = -1
        End Try
        Return newID
    End Function

    ''' <summary>Adds an active class; returns its ClassID (10 or more), or -1 on error.</summary>
    Public Function CreateNewClass(Optional ByVal fileName As String = "") As Long
        Try
            Using conn = NewConnection(fileName)
                conn.Open()
                Dim cmd = NewCommand("INSERT INTO Classes (ClassName, ClassStatus) VALUES (@name, @status)", conn)
                cmd.Parameters.AddWithValue("@name", "")
                cmd.Parameters.AddWithValue("@status", CInt(TLUserStatus.Active))
                Return InsertRow(conn, cmd)
            End Using
        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "CreateNewClass." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, ResStrings.ErrorString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Adds an active reading for theUserID from theSource, dated now and in the user's current class
    ''' (MeasClassID). Returns the new MeasID, or -1 on error, shown in a message when showError is set.
    ''' </summary>
    Public Function CreateNewMeasurement(ByVal theUserID As Long, ByVal theSource As TLConstants.MeasurementSource, Optional ByVal showError As Boolean = True, Optional ByVal fileName As String = "") As Long
        Try
            Using conn = NewConnection(fileName)
                conn.Open()
                Dim cmd = NewCommand("SELECT UserClassID FROM Users WHERE UserID=@user", conn)
                cmd.Parameters.AddWithValue("@user", theUserID)
                Dim classID = cmd.ExecuteScalar()
                If classID Is Nothing Then Throw New ArgumentException(USER_CALLED & " " & theUserID & " not found.")
                cmd = NewCommand("INSERT INTO Measurements (MeasUserID, MeasClassID, MeasDateTime, Status, Source) VALUES (@user, @class, @date, @status, @source)", conn)
                cmd.Parameters.AddWithValue("@user", theUserID)
                cmd.Parameters.AddWithValue("@class", classID)
                cmd.Parameters.AddWithValue("@date", Now)
                cmd.Parameters.AddWithValue("@status", 1)
                cmd.Parameters.AddWithValue("@source", CInt(theSource))
                Return InsertRow(conn, cmd)
            End Using
        Catch ex As Exception
            If showError Then MsgBox(ResStrings.ErrorIn & "CreateNewMeasurement." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, ResStrings.ErrorString)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Makes a new database file from the schema shipped in the program (Schema.sql). Returns False
    ''' with a message on failure, for example when the file already exists.
    ''' </summary>
    Public Function CreateDatabase(ByVal fileName As String) As Boolean
        Try
            Dim schema As String
            Using reader As New IO.StreamReader(GetType(TLDatabase).Assembly.GetManifestResourceStream("HealthyEdgeLite.Schema.sql"))
                schema = reader.ReadToEnd()
            End Using
            Dim folder = IO.Path.GetDirectoryName(fileName)
            If Len(folder) > 0 Then IO.Directory.CreateDirectory(folder)
            Using engine As New SqlCeEngine("Data Source='" & fileName & "'")
                engine.CreateDatabase()
            End Using
            Using conn = NewConnection(fileName)
                conn.Open()
                ' One statement per command; each ends with ';' at the end of a line.
                Dim lines = schema.Split({vbCrLf, vbLf}, StringSplitOptions.None).Where(Function(l) Not l.TrimStart().StartsWith("--"))
                For Each statement In System.Text.RegularExpressions.Regex.Split(String.Join(vbLf, lines), ";\s*(?:\n|$)")
                    If Trim(statement).Length > 0 Then NewCommand(statement, conn).ExecuteNonQuery()
                Next
            End Using
            Return True
        Catch ex As Exception
            MsgBox(ResStrings.ErrorIn & "CreateDatabase." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, ResStrings.ErrorString)
            Return False
        End Try
    End Function

End Module
