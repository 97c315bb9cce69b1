''' <summary>
''' Holds the users in Dataset, bound through BindingSource; Adapter and Builder write edits back.
''' In the form of clsClasses.
''' </summary>
Public Class clsUsers
    Implements IDisposable

    ''' <summary>
    ''' The connection under Adapter; InitUsersDataset opens a new one and DisposeAll releases it.
    ''' </summary>
    Public Conn As SqlServerCe.SqlCeConnection
    Public Adapter As SqlServerCe.SqlCeDataAdapter
    Public Builder As SqlServerCe.SqlCeCommandBuilder
    Public Dataset As DataSet
    Public BindingSource As BindingSource
    ''' <summary>
    ''' Only RefreshUsersDataset sets it, to the rows its fill loaded (0 after an error);
    ''' InitUsersDataset leaves it as it was, so tryToMatch looks at the current row only after a
    ''' refresh has loaded rows.
    ''' </summary>
    Public Count As Long

    ''' <summary>
    ''' True while RefreshUsersDataset runs, so a call made during a refresh returns True at once
    ''' without loading anything.
    ''' </summary>
    Private locInRefresh As Boolean

#Region " IDisposable Support "
    Private disposed As Boolean = False

    ''' <summary>
    ''' Managed members are released only when disposing is True, but the object counts as disposed
    ''' either way.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                DisposeAll()
            End If
        End If
        Me.disposed = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>An empty fileName means gdDatabaseFilename. Loads the active users.</summary>
    Public Function InitUsersDataset(Optional ByVal fileName As String = "") As Boolean
        Dim retval As Boolean = False

        Dim cmd As String = "SELECT * FROM Users WHERE Status=" & TLUserStatus.Active

        ' Releases any earlier set first, so calling this again replaces the connection, adapter,
        ' builder, dataset and binding source instead of leaking them.
        DisposeAll()

        Try
            If fileName.Length = 0 Then
                Conn = TLDatabase.NewConnection(TLDatabase.gdDatabaseFilename)
            Else
                Conn = TLDatabase.NewConnection(fileName)
            End If

            Adapter = TLDatabase.NewAdapter(cmd, Conn)

            Dataset = New DataSet
            Builder = TLDatabase.NewBuilder(Adapter)
            ' Brackets quote the column names in the commands the builder generates.
            Builder.QuotePrefix = "["
            Builder.QuoteSuffix = "]"
            Adapter.Fill(Dataset, "Users")
            ' Runs after Fill because it needs the Users table that Fill creates.
            AddWholeName()

            BindingSource = New BindingSource(Dataset, "Users")

            retval = True
        Catch ex As Exception
            MsgBox("Error in InitUsersDataset." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' userID 0 loads all active users (and inactive ones with includeInactive), any other userID just
    ''' that user. whereExtra starts with its own operator ("AND ..."). tryToMatch keeps the same user
    ''' selected. Returns True only when rows were loaded, or on a nested call.
    ''' </summary>
    Public Function RefreshUsersDataset(Optional ByVal userID As Long = 0, Optional ByVal selectFields As String = "", Optional ByVal whereExtra As String = "",
                                        Optional ByVal tryToMatch As Boolean = False, Optional ByVal includeInactive As Boolean = False) As Boolean
        If locInRefresh Then
            Return True
        Else
            locInRefresh = True
        End If

        Dim retval As Boolean = False
        ' -1 means no user to find again; it stays -1 when tryToMatch is off or the current row
        ' can't be read.
        Dim prevUserID As Long = -1

        Try
            If tryToMatch AndAlso Count > 0 AndAlso BindingSource.Current IsNot Nothing Then prevUserID = BindingSource.Current("UserID")
        Catch ex As Exception
            prevUserID = -1
        End Try

        ' A plain substring test: "NameLast,NameFirst" becomes "NameLast,NameFirst,UserID,Status",
        ' since Find needs UserID.
        If Len(selectFields) = 0 Then
            selectFields = "*"
        Else
            If InStr(1, selectFields, "UserID") <= 0 Then selectFields = selectFields & ",UserID"
            If InStr(1, selectFields, "Status") <= 0 Then selectFields = selectFields & ",Status"
        End If

        Dim w1 As String
        ' With userID 5 the filter is "(UserID=5)" whatever the status; includeInactive only
        ' matters when userID is 0 or less.
        If userID > 0 Then
            w1 = "(UserID=" & userID & ")"
        ElseIf includeInactive = False Then
            w1 = "(Status=" & TLUserStatus.Active & ")"
        Else
            w1 = "(Status=" & TLUserStatus.Active & ") OR (Status=" & TLUserStatus.Inactive & ")"
        End If

        ' w1 is wrapped again so its OR stays grouped ahead of whereExtra, e.g. "WHERE ((Status=a)
        ' OR (Status=b)) AND ...".
        Dim cmd As String = "SELECT " & selectFields & " FROM Users WHERE (" & w1 & ") " & whereExtra & "  ORDER BY NameLast,NameFirst"

        Try
            Adapter.SelectCommand.CommandText = cmd
            ' The builder's update commands follow the select list, so they must be rebuilt after
            ' it changes.
            Builder.RefreshSchema()
            If Dataset.Tables.Contains("Users") Then
                ' Without this, the new fill would add to the rows already loaded.
                Dataset.Tables("Users").Clear()
            End If
            Count = Adapter.Fill(Dataset, "Users")
            AddWholeName()
            If (Count > 0) Then
                ' The first row stays selected when the previous user is not among the new rows.
                BindingSource.MoveFirst()
                If prevUserID >= 0 Then
                    Dim pos As Integer = BindingSource.Find("UserID", prevUserID)
                    If pos >= 0 Then BindingSource.Position = pos
                End If
                retval = True
            End If

            ' Cleared on both paths; otherwise every later refresh would return True without
            ' loading.
            locInRefresh = False
        Catch ex As Exception
            MsgBox("Error in RefreshUsersDataset." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Error")
            Count = 0
            locInRefresh = False
        End Try

        Return retval
    End Function

    ''' <summary>
    ''' WholeName (title, first, middle and last name) is a column of the loaded table only; the
    ''' database has no such column, so the builder's commands leave it out.
    ''' </summary>
    Private Sub AddWholeName()
        Dim table = Dataset.Tables("Users")
        ' A narrow select list without NameLast gets no WholeName column.
        If Not table.Columns.Contains("NameLast") Then Exit Sub
        If Not table.Columns.Contains("WholeName") Then table.Columns.Add("WholeName", GetType(String))
        For Each row As DataRow In table.Rows
            row("WholeName") = BuildName(Field(row, "Title"), Field(row, "NameFirst"), Field(row, "NameMiddle"), Field(row, "NameLast"))
        Next
        ' Leaves the computed names unchanged in row state, so Update sends nothing for them; it
        ' also accepts any other pending change in the table.
        table.AcceptChanges()
    End Sub

    Private Shared Function Field(ByVal row As DataRow, ByVal name As String) As String
        ' A missing column and a DBNull both read as "".
        If Not row.Table.Columns.Contains(name) OrElse IsDBNull(row(name)) Then Return ""
        Return CStr(row(name))
    End Function

    ''' <summary>The current user as "Last, First Middle".</summary>
    Public Function LastnameFirstname() As String
        ' Throws when there is no current row.
        Dim row As DataRow = CType(BindingSource.Current, DataRowView).Row
        ' Trim strips only spaces, so a user with no last name gets a leading ",".
        Return Trim(Field(row, "NameLast") & ", " & BuildName("", Field(row, "NameFirst"), Field(row, "NameMiddle"), ""))
    End Function

    ''' <summary>
    ''' Dependents go first: the builder and binding source, then the adapter, and only then its
    ''' connection, with the dataset last.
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

    ''' <summary>Returns False with a message when a user changed in the database since loading, or on any other failure.</summary>
    Public Function Update() As Boolean
        Dim retval As Boolean = False

        Try
            ' Commits the edit in progress on the current row so that Update sees it.
            BindingSource.EndEdit()
            ' The builder's commands send the added, changed and deleted rows; a change that finds
            ' its row altered in the database raises DBConcurrencyException.
            Adapter.Update(Dataset, "Users")
            retval = True
        Catch ex1 As DBConcurrencyException
            MsgBox(My.Resources.ResStrings.SomeoneElseHasModifiedThis & LCase(USER_CALLED) + My.Resources.ResStrings.WhileYouWereEditingIt, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ChangesNotSaved)
        Catch ex As Exception
            MsgBox(My.Resources.ResStrings.ErrorIn & "clsUsers.Update." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, My.Resources.ResStrings.ErrorString)
        End Try

        Return retval
    End Function

End Class
