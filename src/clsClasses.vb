''' <summary>
''' Wraps a SQL Server Compact connection, data adapter, command builder, dataset and binding source
''' over the Classes table so callers can load, filter, navigate and save class rows.
''' InitClassesDataset must run first: it creates all five objects and fills the table with active
''' rows. RefreshClassesDataset then rewrites the adapter's select text and refills the same table,
''' Find moves the binding source's position, and Update writes edits back through the builder's
''' generated commands. DisposeAll releases the shared objects on re-initialisation and on Dispose.
''' </summary>
Public Class clsClasses
    Implements IDisposable

    Public Conn As SqlServerCe.SqlCeConnection
    Public Adapter As SqlServerCe.SqlCeDataAdapter
    Public Builder As SqlServerCe.SqlCeCommandBuilder
    Public Dataset As DataSet
    Public BindingSource As BindingSource
    Public Count As Long

    Private locUserID As Long
    ''' <summary>
    ''' True while a refresh is running, so a nested call returns True without touching the table.
    ''' </summary>
    Private locInRefresh As Boolean

#Region " IDisposable Support "
    ' IDisposable
    Private disposed As Boolean = False

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                DisposeAll()
            End If
        End If
        Me.disposed = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


    Public Function InitClassesDataset(Optional ByVal fileName As String = "") As Boolean
        Dim retval As Boolean = False

        Dim cmd As String = "SELECT * FROM Classes WHERE ClassStatus=" & TLUserStatus.Active

        ' Releases objects left from an earlier call before new ones replace them.
        DisposeAll()
        locUserID = -1

        Try
            If fileName.Length = 0 Then
                Conn = TLDatabase.NewConnection(TLDatabase.gdDatabaseFilename)
            Else
                Conn = TLDatabase.NewConnection(fileName)
            End If

            Adapter = TLDatabase.NewAdapter(cmd, Conn)

            Dataset = New DataSet
            Builder = TLDatabase.NewBuilder(Adapter)
            ' Bracket quoting lets the builder's generated statements handle column names that are
            ' reserved words or contain spaces.
            Builder.QuotePrefix = "["
            Builder.QuoteSuffix = "]"
            Adapter.Fill(Dataset, "Classes")

            BindingSource = New BindingSource(Dataset, "Classes")

            retval = True
        Catch ex As Exception
            ' Returns False; any member not yet assigned stays Nothing.
            MsgBox("Error in InitClassesDataset." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try

        Return retval
    End Function

    Public Function ChangeDatabase(Optional ByVal fileName As String = "") As Boolean
        ' The connection is closed before its connection string is replaced. The adapter and
        ' builder keep using this same connection object, so the next Fill opens the new file.
        If Conn.State = ConnectionState.Open Then
            Conn.Close()
        End If
        If fileName.Length = 0 Then
            Conn.ConnectionString = "Data Source='" & TLDatabase.gdDatabaseFilename & "'"
        Else
            Conn.ConnectionString = "Data Source='" & fileName & "'"
        End If

        Return True
    End Function


    Public Function RefreshClassesDataset(Optional ByVal includeID As Long = -1, Optional ByVal includeInactive As Boolean = False, Optional ByVal whereExtra As String = "") As Boolean
        If locInRefresh Then
            ' just ignore second call
            Return True
        Else
            locInRefresh = True
        End If

        Dim retval As Boolean = False

        ' only includes active and inactive... not disabled

        Dim cmd As String = "SELECT * FROM Classes"

        Dim w1 As String
        If includeInactive = False Then
            w1 = "(ClassStatus=" & TLUserStatus.Active & ")"
        Else
            w1 = "(ClassStatus=" & TLUserStatus.Active & ") OR (ClassStatus=" & TLUserStatus.Inactive & ")"
        End If
        ' With includeID 7, which must be at least MinValid, and includeInactive False, the filter
        ' becomes "((ClassStatus=Active) OR (ClassID=7))". This keeps a specific row visible even
        ' if its status would exclude it.
        If includeID >= SpecialClassID.MinValid Then
            w1 = w1 & " OR (ClassID=" & includeID & ")"
        End If

        ' The outer parentheses group the ORs so that whereExtra applies to the whole filter.
        w1 = "(" & w1 & ")"

        ' whereExtra is inserted as is, so it must begin with a connector such as AND and be valid
        ' SQL.
        cmd = cmd & " WHERE " & w1 & " " & whereExtra & "  ORDER BY ClassName"

        Try
            Adapter.SelectCommand.CommandText = cmd
            ' Makes the builder regenerate its update commands for the new select text.
            Builder.RefreshSchema()
            If Dataset.Tables.Contains("Classes") Then
                ' Without Clear, Fill would merge rows into the table, and rows that no longer
                ' match would stay.
                Dataset.Tables("Classes").Clear()
            End If
            ' Count holds the rows returned. An empty result returns False even though no error
            ' occurred.
            Count = Adapter.Fill(Dataset, "Classes")
            If (Count > 0) Then
                BindingSource.MoveFirst()
                retval = True
            End If

            locInRefresh = False
        Catch ex As Exception
            MsgBox("Error in RefreshClassesDataset." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
            Count = 0
            locInRefresh = False
        End Try

        Return retval
    End Function


    ''' <summary>
    ''' Each member is set to Nothing after disposal, so repeated calls do nothing.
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
        If Conn IsNot Nothing Then
            Conn.Dispose()
            Conn = Nothing
        End If
        If Dataset IsNot Nothing Then
            Dataset.Dispose()
            Dataset = Nothing
        End If
    End Sub

    Public Function Update() As Boolean
        Dim retval As Boolean = False

        Try
            ' Commits the pending edit into the row so that Adapter.Update sees the change.
            BindingSource.EndEdit()
            Adapter.Update(Dataset, "Classes")
            retval = True
        Catch ex1 As DBConcurrencyException
            MsgBox(My.Resources.ResStrings.SomeoneElseHasModifiedThis & LCase(CLASS_CALLED) + My.Resources.ResStrings.WhileYouWereEditingIt, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ChangesNotSaved)
        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorInUpdatingClass & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return retval
    End Function

    Public Function Find(ByVal theID As Long) As Boolean

        Dim retval As Boolean = False

        Try
            Dim pos As Long
            ' IDs below MinValid are not searched and return False without moving.
            If theID >= SpecialClassID.MinValid Then
                pos = BindingSource.Find("ClassID", theID)
            Else
                pos = -1
            End If
            ' Find returns -1 when no row matches, and the current position is left unchanged.
            If pos >= 0 Then
                BindingSource.Position = pos
                retval = True
            End If

        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorFindingClass & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return Retval

    End Function

End Class
