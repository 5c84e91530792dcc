' Stand-in for SQL Server: the platform's database is one SQLite file (Mono.Data.Sqlite), named by
' the connection string. The T-SQL that the project sends is run as it is; only these forms are
' mapped: isnull(a,b) -> ifnull(a,b) (SQLite's parser takes ISNULL for an operator), top(n) / top n -> limit n, N'..' -> '..',
' dateadd(day, n, x) -> datetime(x, 'n day'),
' [dbo].[X] -> X, IF EXISTS (... sys.objects ...) DROP PROCEDURE or TRIGGER [dbo].[X],
' CREATE PROCEDURE X @p type, ... AS <statements> (kept in a table), EXEC X args (runs the kept
' statements with each @p bound to its argument), CREATE TRIGGER X ON T AFTER <events> AS UPDATE T
' ... WHERE k IN (SELECT k FROM inserted), and several statements in one command. An empty IN ()
' list, which SQLite takes and SQL Server rejects, is refused as SQL Server does. A new, empty
' database file gets the platform's data from seed.sql.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace LORVAVEX.PROCNASA.DataAccess
    Public Class SqlHelper
        Public Shared Function ExecuteDatatable(CommandText As String, ConnectionString As String) As DataTable
            Return Stubs.SqlServer.Query(CommandText, ConnectionString)
        End Function
        Public Shared Function ExecuteDatatable(CommandText As String, ConnectionString As String, Timeout As Integer) As DataTable
            Return Stubs.SqlServer.Query(CommandText, ConnectionString)
        End Function
        Public Shared Function ExecuteNonQuery(CommandText As String, ConnectionString As String, Timeout As Integer) As Integer
            Return Stubs.SqlServer.Execute(CommandText, ConnectionString)
        End Function
        ''' <summary>
        ''' The first column of the first row; Nothing when there is no row.
        ''' </summary>
        Public Shared Function ExecuteScalar(CommandText As String, ConnectionString As String, Timeout As Integer) As Object
            Dim table = Stubs.SqlServer.Query(CommandText, ConnectionString)
            If table.Rows.Count = 0 OrElse table.Columns.Count = 0 Then Return Nothing
            Return table.Rows(0)(0)
        End Function
        Public Shared Function BuildSQLConnectionString(Server As String, User As String, Password As String, Database As String) As String
            Return String.Format("server={0};uid={1};pwd={2};database={3}", Server, User, Password, Database)
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL
    Public Class SQLDisconectedSchema
        Public Shared Function ExecuteNonQuery(Statement As String, ConnectionString As String, Timeout As Integer) As Integer
            Return Stubs.SqlServer.Execute(Statement, ConnectionString)
        End Function
    End Class
End Namespace

Namespace Stubs
    Public Module SqlServer
        Private ReadOnly SeedLock As New Object

        ''' <summary>
        ''' "Data Source=file" names the file; a SQL Server string (server=..;database=X) names X.db.
        ''' A relative file is taken from the program's folder.
        ''' </summary>
        Public Function Open(ConnectionString As String) As SqliteConnection
            Dim builder As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim file As String = If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), CStr(builder("database")) & ".db")
            If Not Path.IsPathRooted(file) Then file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file)
            SyncLock SeedLock
                Dim isNew = Not IO.File.Exists(file) OrElse New FileInfo(file).Length = 0
                Dim connection As New SqliteConnection("Data Source=" & file)
                connection.Open()
                If isNew Then Seed(connection)
                Return connection
            End SyncLock
        End Function

        Private Sub Seed(connection As SqliteConnection)
            Using stream = GetType(SqlServer).Assembly.GetManifestResourceStream("seed.sql"), reader As New StreamReader(stream)
                Run(connection, reader.ReadToEnd(), Nothing)
            End Using
            ' The serie books of the seed are built from their templates, as CreateBook builds them.
            For Each row As DataRow In Run(connection, "SELECT cve_bloq FROM eBooks WHERE TemplateId IS NOT NULL", Nothing).Rows
                LORVAVEX.MINETRA.CoreFoundation.eBook.BookEngine.CreateTables(connection, CInt(row(0)))
            Next
        End Sub

        Public Function Query(Sql As String, ConnectionString As String) As DataTable
            Using connection = Open(ConnectionString)
                Return Send(connection, Sql)
            End Using
        End Function

        Public Function Execute(Sql As String, ConnectionString As String) As Integer
            Using connection = Open(ConnectionString)
                Return Send(connection, Sql).ExtendedProperties("RowsAffected")
            End Using
        End Function

        ''' <summary>
        ''' Runs SQL that is already in SQLite's form, with named parameters.
        ''' </summary>
        Public Function Run(connection As SqliteConnection, Sql As String, Parameters As IDictionary(Of String, Object)) As DataTable
            Using command = connection.CreateCommand()
                command.CommandText = Sql
                If Parameters IsNot Nothing Then
                    For Each p In Parameters
                        command.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                    Next
                End If
                Dim table As New DataTable
                Using reader = command.ExecuteReader()
                    table.Load(reader)
                    table.ExtendedProperties("RowsAffected") = reader.RecordsAffected
                End Using
                Return table
            End Using
        End Function

        ''' <summary>
        ''' Takes T-SQL as the project writes it.
        ''' </summary>
        Public Function Send(connection As SqliteConnection, Sql As String) As DataTable
            Sql = Regex.Replace(Sql, "\[dbo\]\.\[(\w+)\]", "$1", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\bN'", "'")
            Dim m = Regex.Match(Sql, "^\s*IF\s+EXISTS\s*\(SELECT \* FROM sys\.objects WHERE object_id = OBJECT_ID\('(\w+)'\).*?\)\)\s*DROP\s+(PROCEDURE|TRIGGER)\s+(\w+)\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                If m.Groups(2).Value.ToUpper = "PROCEDURE" Then
                    Return Run(connection, "DELETE FROM sys_procedures WHERE name = @name", New Dictionary(Of String, Object) From {{"@name", m.Groups(3).Value}})
                End If
                For Each trigger As DataRow In Run(connection, "SELECT name FROM sqlite_master WHERE type = 'trigger' AND (name = @name OR name LIKE @name || '\_%' ESCAPE '\')", New Dictionary(Of String, Object) From {{"@name", m.Groups(3).Value}}).Rows
                    Run(connection, "DROP TRIGGER " & trigger(0).ToString, Nothing)
                Next
                Return New DataTable
            End If
            Sql = Regex.Replace(Sql, "^\s*(--[^\n]*\n\s*)*", "")
            m = Regex.Match(Sql, "^CREATE\s+PROCEDURE\s+(\w+)[ \t]*([^\n]*?)\s+AS\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Return Run(connection, "INSERT INTO sys_procedures (name, params, body) VALUES (@name, @params, @body)",
                           New Dictionary(Of String, Object) From {{"@name", m.Groups(1).Value}, {"@params", m.Groups(2).Value}, {"@body", m.Groups(3).Value}})
            End If
            m = Regex.Match(Sql, "^CREATE\s+TRIGGER\s+(\w+)\s+ON\s+(\w+)\s+AFTER\s+([\w\s,]+?)\s+AS\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                Dim body = Regex.Replace(m.Groups(4).Value, "\bIN\s*\(\s*SELECT\s+(\w+)\s+FROM\s+inserted\s*\)", "= NEW.$1", RegexOptions.IgnoreCase)
                For Each e In m.Groups(3).Value.Split(","c).Select(Function(x) x.Trim.ToUpper)
                    Dim name = If(e = "UPDATE", m.Groups(1).Value, m.Groups(1).Value & "_" & e)
                    Run(connection, $"CREATE TRIGGER {name} AFTER {e} ON {m.Groups(2).Value} FOR EACH ROW BEGIN {Translate(body)}; END", Nothing)
                Next
                Return New DataTable
            End If
            m = Regex.Match(Sql, "^EXEC(UTE)?\s+(\w+)\s*(.*?)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then Return Exec(connection, m.Groups(2).Value, m.Groups(3).Value)
            Return Run(connection, Translate(Sql), Nothing)
        End Function

        ''' <summary>
        ''' Binds each argument to the parameter in its place, converted to the declared type.
        ''' </summary>
        Private Function Exec(connection As SqliteConnection, Name As String, Arguments As String) As DataTable
            Dim procedure = Run(connection, "SELECT params, body FROM sys_procedures WHERE name = @name", New Dictionary(Of String, Object) From {{"@name", Name}})
            If procedure.Rows.Count = 0 Then Throw New Exception($"Could not find stored procedure '{Name}'.")
            Dim declared = Regex.Matches(procedure.Rows(0)("params").ToString, "(@\w+)\s+(\w+)")
            Dim values = Regex.Matches(Arguments, "'((?:[^']|'')*)'|([^,\s]+)")
            Dim parameters As New Dictionary(Of String, Object)
            For i = 0 To declared.Count - 1
                Dim value As Object = DBNull.Value
                If i < values.Count Then
                    Dim text = If(values(i).Groups(1).Success, values(i).Groups(1).Value.Replace("''", "'"), values(i).Groups(2).Value)
                    Select Case declared(i).Groups(2).Value.ToLower
                        Case "datetime", "date", "smalldatetime"
                            value = Date.Parse(text, Globalization.CultureInfo.InvariantCulture)
                        Case "int", "bigint", "smallint", "numeric", "decimal", "money", "float"
                            value = Decimal.Parse(text, Globalization.CultureInfo.InvariantCulture)
                        Case Else
                            value = text
                    End Select
                End If
                parameters(declared(i).Groups(1).Value) = value
            Next
            Return Run(connection, Translate(procedure.Rows(0)("body").ToString), parameters)
        End Function

        ''' <summary>
        ''' isnull becomes ifnull; dateadd(day, n, x) becomes datetime(x, 'n day'); top(n) becomes limit n at the end of its SELECT; statements of a
        ''' batch that only spaces separate get their semicolons.
        ''' </summary>
        Public Function Translate(Sql As String) As String
            If Regex.IsMatch(Sql, "\bIN\s*\(\s*\)", RegexOptions.IgnoreCase) Then Throw New Exception("Incorrect syntax near ')'.")
            Sql = Regex.Replace(Sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
            Sql = Regex.Replace(Sql, "\bdateadd\s*\(\s*day\s*,\s*(-?\d+)\s*,\s*([@\w.]+)\s*\)", "datetime($2, '$1 day')", RegexOptions.IgnoreCase)
            Dim m = Regex.Match(Sql, "\bselect\s+top\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
            While m.Success
                Dim close = EndOfStatement(Sql, m.Index + m.Length)
                Sql = Sql.Substring(0, m.Index) & "select " & Sql.Substring(m.Index + m.Length, close - m.Index - m.Length) & " limit " & m.Groups(1).Value & Sql.Substring(close)
                m = Regex.Match(Sql, "\bselect\s+top\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
            End While
            Dim result As New Text.StringBuilder
            Dim depth = 0, quoted = False, lastSignificant = ";"c
            For i = 0 To Sql.Length - 1
                Dim c = Sql(i)
                If c = "'"c Then quoted = Not quoted
                If Not quoted Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then depth -= 1
                    If depth = 0 AndAlso lastSignificant <> ";"c AndAlso (i = 0 OrElse Not Char.IsLetterOrDigit(Sql(i - 1))) AndAlso
                        Regex.IsMatch(Sql.Substring(i), "^(update|delete|insert)\b", RegexOptions.IgnoreCase) Then
                        result.Append(";"c)
                    End If
                End If
                result.Append(c)
                If Not Char.IsWhiteSpace(c) Then lastSignificant = c
            Next
            Return result.ToString
        End Function

        ''' <summary>
        ''' Where the SELECT that starts before Start ends: the close of its parentheses, a
        ''' semicolon, or the end of the text.
        ''' </summary>
        Private Function EndOfStatement(Sql As String, Start As Integer) As Integer
            Dim depth = 0, quoted = False
            For i = Start To Sql.Length - 1
                If Sql(i) = "'"c Then quoted = Not quoted
                If quoted Then Continue For
                If Sql(i) = "("c Then depth += 1
                If Sql(i) = ")"c Then
                    If depth = 0 Then Return i
                    depth -= 1
                End If
                If Sql(i) = ";"c AndAlso depth = 0 Then Return i
            Next
            Return Sql.Length
        End Function
    End Module
End Namespace
