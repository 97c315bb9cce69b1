' Stands in for the SQL Server Compact query engine: turns the SQL Compact dialect into SQLite's and stores values in one form.
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Friend Module SqlCeDialect

        ''' <summary>The one sortable text form dates are stored and compared in.</summary>
        Friend Const DateFormat As String = "yyyy-MM-dd HH:mm:ss.fff"

        Private ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ''' <summary>
        ''' A parameter value as SQLite stores it: dates as DateFormat text, Booleans as 1/0, a Single as the
        ''' value it shows (72.35, not 72.3499984741211), as SQL Compact keeps a real.
        ''' </summary>
        Friend Function ToStored(ByVal value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is Date Then Return CDate(value).ToString(DateFormat, Inv)
            If TypeOf value Is Boolean Then Return If(CBool(value), 1, 0)
            If TypeOf value Is [Enum] Then Return Convert.ToInt64(value)
            If TypeOf value Is Single Then Return Double.Parse(CSng(value).ToString(Inv), Inv)
            Return value
        End Function

        Friend Function Translate(ByVal sql As String) As String
            ' CONVERT(datetime,'text') becomes the stored date text, so dates compare as text.
            sql = Regex.Replace(sql, "CONVERT\s*\(\s*datetime\s*,\s*'([^']*)'\s*\)",
                                Function(m) "'" & Date.Parse(m.Groups(1).Value, Inv).ToString(DateFormat, Inv) & "'", RegexOptions.IgnoreCase)
            ' A number runs into a following keyword in SQL Compact ("Status=1AND ..."); SQLite wants a space.
            sql = Regex.Replace(sql, "(?<=[=<>]\s*-?\d+(?:\.\d+)?)(?=(?:AND|OR|ORDER)\b)", " ", RegexOptions.IgnoreCase)
            sql = Regex.Replace(sql, "@@IDENTITY", "last_insert_rowid()", RegexOptions.IgnoreCase)
            ' SELECT TOP n ... becomes SELECT ... LIMIT n.
            Dim top = Regex.Match(sql, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value
            Dim create = Regex.Match(sql, "^\s*CREATE\s+TABLE\s+\[?(\w+)\]?", RegexOptions.IgnoreCase)
            If create.Success Then sql = TranslateCreateTable(sql, create.Groups(1).Value)
            Return sql
        End Function

        ''' <summary>
        ''' IDENTITY(seed,step) becomes an AUTOINCREMENT key starting at seed; a rowversion column becomes a
        ''' blob that triggers renew on every insert and update.
        ''' </summary>
        Private Function TranslateCreateTable(ByVal sql As String, ByVal table As String) As String
            Dim extra As New Text.StringBuilder()
            sql = Regex.Replace(sql, "\b(?:int|bigint)\s+IDENTITY\s*\(\s*(\d+)\s*,\s*\d+\s*\)(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY)?",
                                Function(m)
                                    Dim seed = CLng(m.Groups(1).Value)
                                    If seed > 1 Then extra.Append(";INSERT INTO sqlite_sequence(name,seq) VALUES('" & table & "'," & (seed - 1) & ")")
                                    Return "INTEGER PRIMARY KEY AUTOINCREMENT"
                                End Function, RegexOptions.IgnoreCase)
            For Each m As Match In Regex.Matches(sql, "\[?(\w+)\]?\s+rowversion\b", RegexOptions.IgnoreCase)
                Dim col = m.Groups(1).Value
                For Each evt In {"INSERT", "UPDATE"}
                    extra.Append(";CREATE TRIGGER [" & table & "_" & col & "_" & evt & "] AFTER " & evt & " ON [" & table & "] BEGIN UPDATE [" & table &
                                 "] SET [" & col & "]=randomblob(8) WHERE rowid=NEW.rowid; END")
                Next
            Next
            sql = Regex.Replace(sql, "\browversion\b", "BLOB", RegexOptions.IgnoreCase)
            Return sql.TrimEnd().TrimEnd(";"c) & extra.ToString()
        End Function

    End Module

End Namespace
