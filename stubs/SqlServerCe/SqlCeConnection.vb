' Stands in for System.Data.SqlServerCe.SqlCeConnection and SqlCeEngine: one SQLite file (Mono.Data.Sqlite) per Data Source.
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeConnection
        Inherits DbConnection

        Friend Inner As New SqliteConnection()
        Private locConnectionString As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        ''' <summary>The file named by "Data Source='file'" (quotes optional) in a connection string.</summary>
        Friend Shared Function FileOf(ByVal connectionString As String) As String
            Dim m = Text.RegularExpressions.Regex.Match(connectionString, "Data Source\s*=\s*(?:'([^']*)'|""([^""]*)""|([^;]*))", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Dim f = m.Groups(1).Value & m.Groups(2).Value & m.Groups(3).Value
            If IO.Path.DirectorySeparatorChar = "/"c Then f = f.Replace("\"c, "/"c)
            Return f.Trim()
        End Function

        Public Overrides Property ConnectionString As String
            Get
                Return locConnectionString
            End Get
            Set(value As String)
                locConnectionString = If(value, "")
                ' A missing file is an error as in SQL Server Compact; SqlCeEngine.CreateDatabase makes one.
                Inner.ConnectionString = "Data Source=" & FileOf(locConnectionString) & ";FailIfMissing=True"
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return FileOf(locConnectionString)
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return FileOf(locConnectionString)
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Inner.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub Open()
            If Inner.State <> ConnectionState.Closed Then Throw New InvalidOperationException("The connection is already open.")
            ' A missing file raises IO.FileNotFoundException in this stub, whereas SQL Server
            ' Compact raises SqlCeException for it.
            If Not IO.File.Exists(FileOf(locConnectionString)) Then Throw New IO.FileNotFoundException("The database file cannot be found. [ Data Source = " & FileOf(locConnectionString) & " ]")
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolation level argument is ignored and SQLite's default transaction is begun,
            ' whereas SQL Server Compact applies the level it is given.
            Return Inner.BeginTransaction()
        End Function

        Public Shadows Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand("", Me)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Inner.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    Public Class SqlCeEngine
        Implements IDisposable

        Public Property LocalConnectionString As String

        Public Sub New(ByVal connectionString As String)
            LocalConnectionString = connectionString
        End Sub

        ''' <summary>Makes a new, empty database file; an existing file is an error.</summary>
        Public Sub CreateDatabase()
            Dim f = SqlCeConnection.FileOf(LocalConnectionString)
            ' An existing file raises IO.IOException in this stub, whereas SQL Server Compact
            ' raises SqlCeException.
            If IO.File.Exists(f) Then Throw New IO.IOException("The database file already exists. [ " & f & " ]")
            SqliteConnection.CreateFile(f)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
