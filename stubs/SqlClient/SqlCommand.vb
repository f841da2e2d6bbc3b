' Stand-in for Microsoft.Data.SqlClient, handing on to SQLite (Mono.Data.Sqlite): the command runs the
' T-SQL shapes obj_Database sends, server-level ones on the server folder and the rest on SQLite.
Namespace Microsoft.Data.SqlClient

    Public NotInheritable Class SqlParameter
        Public Property ParameterName As String
        Public Property Value As Object
    End Class

    Public NotInheritable Class SqlParameterCollection
        Friend ReadOnly List As New List(Of SqlParameter)

        Public Function AddWithValue(parameterName As String, value As Object) As SqlParameter
            Dim vParameter As New SqlParameter With {.ParameterName = parameterName, .Value = value}
            List.Add(vParameter)
            Return vParameter
        End Function
    End Class

    ''' <summary>
    ''' Runs T-SQL. Done on the server folder: CREATE DATABASE (with or without ON PRIMARY FILENAME),
    ''' ALTER DATABASE ... SET (checked, nothing to set in SQLite), DROP DATABASE [IF EXISTS], BACKUP
    ''' DATABASE ... TO DISK and RESTORE DATABASE ... FROM DISK (SQLite VACUUM INTO), BULK INSERT,
    ''' EXEC sp_rename (table) and EXEC sp_databases. Everything else goes to SQLite with [names] made
    ''' "names", N'..' made '..', (MAX) lengths dropped, SELECT TOP n made LIMIT n, and sys.databases,
    ''' sys.master_files, sys.tables, sys.dm_server_services, DB_ID() and SERVERPROPERTY() read from a
    ''' catalog built from the server folder and the database.
    ''' </summary>
    Public NotInheritable Class SqlCommand
        Implements IDisposable

        Private Const NamePattern As String = "(?:\[(?:[^\]]|\]\])*\]|[\w@#$]+)"
        Private Const ArgPattern As String = "(?:@\w+|N?'(?:[^']|'')*')"
        Private ReadOnly _parameters As New SqlParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(cmdText As String, connection As SqlConnection)
            CommandText = cmdText
            Me.Connection = connection
        End Sub

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property Connection As SqlConnection

        Public ReadOnly Property Parameters As SqlParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Dim vRows As Integer
            Run(False, vRows).Close()
            Return vRows
        End Function

        Public Function ExecuteScalar() As Object
            Using vReader As SqlDataReader = ExecuteReader()
                If vReader.FieldCount > 0 AndAlso vReader.Read Then Return vReader.GetValue(0)
            End Using
            Return Nothing
        End Function

        Public Function ExecuteReader() As SqlDataReader
            Return Run(True, 0)
        End Function

        ''' <summary>
        ''' An empty body in this stub: the SQLite command is disposed inside Run or by the returned
        ''' reader's Close, never here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ' Rows is what SQL Server reports: the rows an INSERT, UPDATE, DELETE or BULK INSERT touched, else -1.
        Private Function Run(wantRows As Boolean, ByRef rows As Integer) As SqlDataReader
            If Connection Is Nothing Then Throw New InvalidOperationException("Connection property has not been initialized.")
            Dim vSql As String = If(CommandText, "").Trim.TrimEnd(";"c).Trim
            ' A stored-procedure call only becomes EXEC text here, and only the sp_databases and
            ' sp_rename shapes below are run. Any other procedure reaches SQLite as written and
            ' fails, whereas the library calls the procedure on the server.
            If CommandType = CommandType.StoredProcedure Then vSql = "EXEC " & vSql
            Dim vDb As SqliteConnection = Connection.Sqlite
            rows = -1
            Try
                Dim m As Match = Shape(vSql, "^EXEC(?:UTE)?\s+(?:sys\.|dbo\.)?sp_databases$")
                If m.Success Then vSql = "SELECT d.name AS DATABASE_NAME, (SELECT SUM(f.size) * 8 FROM sys.master_files f WHERE f.database_id = d.database_id) AS DATABASE_SIZE, NULL AS REMARKS FROM sys.databases d ORDER BY d.name"
                ' Only the two-argument form that renames a table is handled; SQL Server's
                ' sp_rename also renames columns and indexes through a third argument.
                m = Shape(vSql, "^EXEC(?:UTE)?\s+(?:sys\.)?sp_rename\s+(?<old>" & ArgPattern & ")\s*,\s*(?<new>" & ArgPattern & ")$")
                If m.Success Then
                    ' The old name may carry its schema (dbo.T): the last part names the table.
                    Dim vOld As String = Regex.Match(Arg(m, "old"), "(?:\[(?:[^\]]|\]\])*\]|[^.\[\]]+)$").Value
                    vSql = "ALTER TABLE " & Quote(Unbracket(vOld)) & " RENAME TO " & Quote(Arg(m, "new"))
                End If
                m = Shape(vSql, "^CREATE\s+DATABASE\s+(?<name>" & NamePattern & ")(?<rest>.*)$")
                If m.Success Then Return CreateDatabase(Unbracket(m.Groups("name").Value), m.Groups("rest").Value)
                ' No option is applied: the stub only checks that the database exists, whereas SQL
                ' Server changes the named setting.
                m = Shape(vSql, "^ALTER\s+DATABASE\s+(?<name>" & NamePattern & ")\s+SET\s+\w.*$")
                If m.Success Then
                    RequireDatabase(Unbracket(m.Groups("name").Value))
                    Return Empty()
                End If
                m = Shape(vSql, "^DROP\s+DATABASE\s+(?<if>IF\s+EXISTS\s+)?(?<name>" & NamePattern & ")$")
                If m.Success Then Return DropDatabase(Unbracket(m.Groups("name").Value), m.Groups("if").Success)
                m = Shape(vSql, "^BACKUP\s+DATABASE\s+(?<name>" & NamePattern & ")\s+TO\s+DISK\s*=\s*(?<file>" & ArgPattern & ")(?:\s+WITH\s+.*)?$")
                If m.Success Then Return Backup(Unbracket(m.Groups("name").Value), Arg(m, "file"))
                ' WITH options such as REPLACE or MOVE are accepted and ignored; the backup always
                ' replaces this server's file for the name.
                m = Shape(vSql, "^RESTORE\s+DATABASE\s+(?<name>" & NamePattern & ")\s+FROM\s+DISK\s*=\s*(?<file>" & ArgPattern & ")(?:\s+WITH\s+.*)?$")
                If m.Success Then Return Restore(Unbracket(m.Groups("name").Value), Arg(m, "file"))
                ' Only FIELDTERMINATOR, ROWTERMINATOR and FIRSTROW are read from WITH. Other BULK
                ' INSERT options SQL Server accepts, such as LASTROW or KEEPNULLS, are ignored
                ' here.
                m = Shape(vSql, "^BULK\s+INSERT\s+(?<name>" & NamePattern & ")\s+FROM\s+(?<file>" & ArgPattern & ")(?:\s+WITH\s*\((?<with>.*)\))?$")
                If m.Success Then Return BulkInsert(vDb, Unbracket(m.Groups("name").Value), Arg(m, "file"), m.Groups("with").Value, rows)

                Dim vCatalog As Boolean
                vSql = Translate(vSql, vCatalog)
                If vCatalog Then BuildCatalog(vDb)
                Dim vCommand As SqliteCommand = vDb.CreateCommand
                vCommand.CommandText = vSql
                For Each p As SqlParameter In _parameters.List
                    vCommand.Parameters.Add(New SqliteParameter(p.ParameterName, If(p.Value, DBNull.Value)))
                Next
                Dim vIsDml As Boolean = Regex.IsMatch(vSql, "^(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase)
                If wantRows AndAlso Not vIsDml Then Return New SqlDataReader(vCommand.ExecuteReader, vCommand)
                Using vCommand
                    Dim vCount As Integer = vCommand.ExecuteNonQuery
                    If vIsDml Then rows = vCount
                End Using
                Return Empty()
            Catch ex As SqliteException
                Throw New SqlException(ex.Message.Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).Last.Trim, ex)
            Catch ex As IOException
                Throw New SqlException(ex.Message, ex)
            End Try
        End Function

        Private Shared Function Shape(sql As String, pattern As String) As Match
            Return Regex.Match(sql, pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function

        Private Shared Function Empty() As SqlDataReader
            Return New SqlDataReader(New DataTableReader(New DataTable), Nothing)
        End Function

        ' The value of a @parameter or a 'literal'.
        Private Function Arg(m As Match, group As String) As String
            Dim vText As String = m.Groups(group).Value
            If vText.StartsWith("@") Then
                Dim vParameter As SqlParameter = _parameters.List.FirstOrDefault(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), vText.Substring(1), StringComparison.OrdinalIgnoreCase))
                If vParameter Is Nothing Then Throw New SqlException($"Must declare the scalar variable ""{vText}"".")
                Return CStr(vParameter.Value)
            End If
            Return vText.TrimStart("N"c, "n"c).Substring(1, vText.TrimStart("N"c, "n"c).Length - 2).Replace("''", "'")
        End Function

        Private Shared Function Unbracket(name As String) As String
            If name.StartsWith("[") AndAlso name.EndsWith("]") Then Return name.Substring(1, name.Length - 2).Replace("]]", "]")
            Return name
        End Function

        Private Shared Function Quote(name As String) As String
            Return """" & name.Replace("""", """""") & """"
        End Function

        Private Shared Function Literal(text As String) As String
            Return "'" & text.Replace("'", "''") & "'"
        End Function

        Private Shared Sub Exec(db As SqliteConnection, sql As String, ParamArray values() As Object)
            Using vCommand As SqliteCommand = db.CreateCommand
                vCommand.CommandText = sql
                For i As Integer = 0 To values.Length - 1
                    vCommand.Parameters.Add(New SqliteParameter("@v" & i.ToString, values(i)))
                Next
                vCommand.ExecuteNonQuery()
            End Using
        End Sub

        Private Function RequireDatabase(name As String) As String
            Dim vFile As String = SqlClientStandIn.DatabaseFile(Connection.ServerPath, name)
            If Not File.Exists(vFile) Then Throw New SqlException($"Database '{name}' does not exist. Make sure that the name is entered correctly.")
            Return vFile
        End Function

        Private Shared Sub DeleteSqliteFile(dbFile As String)
            For Each vFile As String In {dbFile, dbFile & "-journal", dbFile & "-wal", dbFile & "-shm"}
                If File.Exists(vFile) Then File.Delete(vFile)
            Next
        End Sub

        Private Function CreateDatabase(name As String, rest As String) As SqlDataReader
            Dim vFolder As String = Connection.ServerPath
            If File.Exists(SqlClientStandIn.DatabaseFile(vFolder, name)) Then Throw New SqlException($"Database '{name}' already exists. Choose a different database name.")
            Dim vLink As String = SqlClientStandIn.LinkFile(vFolder, name)
            If File.Exists(vLink) Then File.Delete(vLink)
            Dim vFile As String = SqlClientStandIn.DatabaseFile(vFolder, name)
            ' ON PRIMARY (NAME=..., FILENAME='...'): the first FILENAME is the data file; the log has no SQLite counterpart.
            Dim m As Match = Regex.Match(rest, "^\s*ON\s+PRIMARY\s*\(.*?FILENAME\s*=\s*(?<file>N?'(?:[^']|'')*')", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Success Then
                vFile = Arg(m, "file")
                If File.Exists(vFile) Then Throw New SqlException($"Cannot create file '{vFile}' because it already exists.")
                Directory.CreateDirectory(Path.GetDirectoryName(vFile))
                File.WriteAllText(vLink, vFile)
            ElseIf rest.Trim <> "" Then
                Throw New SqlException($"Incorrect syntax near '{rest.Trim}'.")
            End If
            Using vDb As New SqliteConnection("Data Source=" & vFile)
                vDb.Open()
                Exec(vDb, "PRAGMA user_version = 1")
            End Using
            Return Empty()
        End Function

        Private Function DropDatabase(name As String, ifExists As Boolean) As SqlDataReader
            Dim vFile As String = SqlClientStandIn.DatabaseFile(Connection.ServerPath, name)
            If Not File.Exists(vFile) Then
                If ifExists Then Return Empty()
                Throw New SqlException($"Cannot drop the database '{name}', because it does not exist or you do not have permission.")
            End If
            If String.Equals(Connection.CurrentDatabase, name, StringComparison.OrdinalIgnoreCase) Then Throw New SqlException($"Cannot drop database ""{name}"" because it is currently in use.")
            DeleteSqliteFile(vFile)
            Dim vLink As String = SqlClientStandIn.LinkFile(Connection.ServerPath, name)
            If File.Exists(vLink) Then File.Delete(vLink)
            Return Empty()
        End Function

        ' A backup is a compacted SQLite copy of the database file.
        Private Function Backup(name As String, backupFile As String) As SqlDataReader
            Dim vFile As String = RequireDatabase(name)
            ' An existing backup file is replaced, whatever WITH says, whereas SQL Server by
            ' default appends a new backup set to it.
            If File.Exists(backupFile) Then File.Delete(backupFile)
            Using vDb As New SqliteConnection("Data Source=" & vFile)
                vDb.Open()
                Exec(vDb, "VACUUM INTO " & Literal(backupFile))
            End Using
            Return Empty()
        End Function

        ' The backup is copied to a side file first, so a bad backup leaves the database as it was.
        Private Function Restore(name As String, backupFile As String) As SqlDataReader
            If Not File.Exists(backupFile) Then Throw New SqlException($"Cannot open backup device '{backupFile}'. Operating system error 2(The system cannot find the file specified.).")
            Dim vFile As String = SqlClientStandIn.DatabaseFile(Connection.ServerPath, name)
            Dim vSide As String = vFile & ".restoring"
            DeleteSqliteFile(vSide)
            Using vDb As New SqliteConnection("Data Source=" & backupFile)
                vDb.Open()
                Exec(vDb, "VACUUM INTO " & Literal(vSide))
            End Using
            DeleteSqliteFile(vFile)
            File.Move(vSide, vFile)
            Return Empty()
        End Function

        ' BULK INSERT: FIELDTERMINATOR (default \t), ROWTERMINATOR (default \n, a CR before it dropped), FIRSTROW.
        Private Function BulkInsert(db As SqliteConnection, table As String, dataFile As String, options As String, ByRef rows As Integer) As SqlDataReader
            If Not File.Exists(dataFile) Then Throw New SqlException($"Cannot bulk load. The file ""{dataFile}"" does not exist or you don't have file access rights to it.")
            Dim vOption = Function(optionName As String, fallback As String) As String
                              Dim m As Match = Regex.Match(options, "\b" & optionName & "\s*=\s*(?<v>N?'(?:[^']|'')*'|\d+)", RegexOptions.IgnoreCase)
                              If Not m.Success Then Return fallback
                              Return If(m.Groups("v").Value.EndsWith("'"), Arg(m, "v"), m.Groups("v").Value)
                          End Function
            Dim vUnescape = Function(text As String) text.Replace("\t", vbTab).Replace("\r", vbCr).Replace("\n", vbLf)
            Dim vField As String = vUnescape(vOption("FIELDTERMINATOR", "\t"))
            Dim vRow As String = vUnescape(vOption("ROWTERMINATOR", "\n"))
            Dim vFirst As Integer = CInt(vOption("FIRSTROW", "1"))
            Dim vLines As List(Of String) = File.ReadAllText(dataFile).Split({vRow}, StringSplitOptions.None).Select(Function(l) If(vRow = vbLf, l.TrimEnd(ChrW(13)), l)).ToList
            If vLines.Count > 0 AndAlso vLines.Last = "" Then vLines.RemoveAt(vLines.Count - 1)
            Dim vColumns As Integer
            Using vCommand As SqliteCommand = db.CreateCommand
                vCommand.CommandText = "SELECT * FROM " & Quote(table) & " LIMIT 0"
                Using vReader As SqliteDataReader = vCommand.ExecuteReader
                    vColumns = vReader.FieldCount
                End Using
            End Using
            Dim vInsert As String = "INSERT INTO " & Quote(table) & " VALUES (" & String.Join(", ", Enumerable.Range(0, vColumns).Select(Function(i) "@v" & i.ToString)) & ")"
            rows = 0
            Using vTransaction As SqliteTransaction = db.BeginTransaction
                For n As Integer = Math.Max(vFirst, 1) - 1 To vLines.Count - 1
                    Dim vFields() As String = vLines(n).Split({vField}, StringSplitOptions.None)
                    Exec(db, vInsert, Enumerable.Range(0, vColumns).Select(Function(i) If(i < vFields.Length, CObj(vFields(i)), DBNull.Value)).ToArray)
                    rows += 1
                Next
                vTransaction.Commit()
            End Using
            Return Empty()
        End Function

        ' T-SQL to SQLite. Literals and quoted names are set aside first so that the rewrites only see code.
        Private Shared Function Translate(sql As String, ByRef usesCatalog As Boolean) As String
            Dim vKept As New List(Of String)
            Dim vCode As New Text.StringBuilder
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If c = "'"c OrElse c = "["c OrElse c = """"c Then
                    Dim vClose As Char = If(c = "["c, "]"c, c)
                    Dim j As Integer = i + 1
                    While j < sql.Length
                        If sql(j) = vClose Then
                            If j + 1 < sql.Length AndAlso sql(j + 1) = vClose Then
                                j += 2
                                Continue While
                            End If
                            Exit While
                        End If
                        j += 1
                    End While
                    Dim vInner As String = sql.Substring(i + 1, Math.Min(j, sql.Length) - i - 1)
                    If c = "'"c Then
                        ' N'text' is 'text' in SQLite.
                        Dim k As Integer = vCode.Length
                        If k > 0 AndAlso Char.ToUpperInvariant(vCode(k - 1)) = "N"c AndAlso (k = 1 OrElse Not (Char.IsLetterOrDigit(vCode(k - 2)) OrElse vCode(k - 2) = "_"c)) Then vCode.Length = k - 1
                        vKept.Add("'" & vInner & "'")
                    Else
                        vKept.Add(Quote(vInner.Replace(vClose & vClose, vClose)))
                    End If
                    vCode.Append(ChrW(1)).Append(vKept.Count - 1).Append(ChrW(2))
                    i = j + 1
                Else
                    vCode.Append(c)
                    i += 1
                End If
            End While
            Dim s As String = vCode.ToString
            s = Regex.Replace(s, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bDB_ID\s*\(([^()]*)\)", "(SELECT database_id FROM sys.databases WHERE name = $1 COLLATE NOCASE)", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bSERVERPROPERTY\s*\(([^()]*)\)", "(SELECT value FROM sys.server_properties WHERE name = $1 COLLATE NOCASE)", RegexOptions.IgnoreCase)
            Dim vTop As Match = Regex.Match(s, "^(SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)
            If vTop.Success Then s = vTop.Groups(1).Value & s.Substring(vTop.Length) & " LIMIT " & vTop.Groups(2).Value
            usesCatalog = Regex.IsMatch(s, "\bsys\s*\.", RegexOptions.IgnoreCase)
            Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(m) vKept(CInt(m.Groups(1).Value)))
        End Function

        ' The catalog, schema "sys" (an attached in-memory database), built anew from the server folder and
        ' the session's database each time a command reads it.
        Private Sub BuildCatalog(db As SqliteConnection)
            If Not Connection.CatalogAttached Then
                Exec(db, "ATTACH DATABASE ':memory:' AS sys")
                Connection.CatalogAttached = True
            End If
            For Each vTable As String In {"databases", "master_files", "tables", "dm_server_services", "server_properties"}
                Exec(db, "DROP TABLE IF EXISTS sys." & vTable)
            Next
            Exec(db, "CREATE TABLE sys.databases (database_id int, name nvarchar, physical_name nvarchar)")
            Exec(db, "CREATE TABLE sys.master_files (database_id int, file_id int, type int, name nvarchar, physical_name nvarchar, size int)")
            ' Here sys.tables has only name and object_id, with object_id being the SQLite root
            ' page, while SQL Server's view has many more columns.
            Exec(db, "CREATE TABLE sys.tables AS SELECT name, rootpage AS object_id FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!'")
            Exec(db, "CREATE TABLE sys.dm_server_services (servicename nvarchar, status_desc nvarchar, process_id int, service_account nvarchar, filename nvarchar)")
            Exec(db, "CREATE TABLE sys.server_properties (name nvarchar, value nvarchar)")
            Dim vFolder As String = Connection.ServerPath
            Dim vNames As List(Of String) = SqlClientStandIn.Databases(vFolder)
            For n As Integer = 0 To vNames.Count - 1
                Dim vFile As String = SqlClientStandIn.DatabaseFile(vFolder, vNames(n))
                Dim vPages As Long = CLng(Math.Ceiling(New FileInfo(vFile).Length / 8192.0))
                ' sys.databases lists only the folder's databases, numbered from 5 in name order.
                ' There are no rows for master, tempdb, model or msdb as on SQL Server, so a
                ' database's id can change when another is created or dropped.
                Exec(db, "INSERT INTO sys.databases VALUES (@v0, @v1, @v2)", n + 5, vNames(n), vFile)
                Exec(db, "INSERT INTO sys.master_files VALUES (@v0, 1, 0, @v1, @v2, @v3)", n + 5, vNames(n), vFile, vPages)
            Next
            Dim vProcess As Process = Process.GetCurrentProcess
            Exec(db, "INSERT INTO sys.dm_server_services VALUES ('SQL Server (SQLite stand-in)', 'Running', @v0, @v1, @v2)", vProcess.Id, Environment.UserName, vFolder)
            ' SERVERPROPERTY answers only these six names, and ProductVersion gives the SQLite
            ' version rather than a SQL Server one; any other name gives NULL.
            Dim vProperties As New Dictionary(Of String, String) From {
                    {"ServerName", Path.GetFileName(vFolder)}, {"MachineName", Environment.MachineName},
                    {"InstanceDefaultDataPath", vFolder & Path.DirectorySeparatorChar}, {"InstanceDefaultLogPath", vFolder & Path.DirectorySeparatorChar},
                    {"ProductVersion", SqliteConnection.SQLiteVersion}, {"Edition", "SQLite stand-in"}}
            For Each vProperty As KeyValuePair(Of String, String) In vProperties
                Exec(db, "INSERT INTO sys.server_properties VALUES (@v0, @v1)", vProperty.Key, vProperty.Value)
            Next
        End Sub
    End Class
End Namespace
