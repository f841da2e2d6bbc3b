Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports Microsoft.Data.SqlClient
Imports Microsoft.Win32.SafeHandles
''' <summary>
''' Holds one Setup and a cached list of database names and keeps no open connection between calls;
''' Dispose releases only _handle and leaves Setup and the list untouched.
''' </summary>
Public Class obj_Database
    Implements IDisposable
    '******************************************************************************
    '* PROPERTIES
    '******************************************************************************
    Private _disposed As Boolean = False
    ''' <summary>
    ''' A SafeFileHandle wrapping a zero handle and owning it (second argument True); only
    ''' Dispose(Boolean) refers to it.
    ''' </summary>
    Private _handle As SafeFileHandle = New SafeFileHandle(IntPtr.Zero, True)

    ''' <summary>
    ''' Connection settings read by every database method; methods also overwrite its Server,
    ''' Database, Table and File fields as side effects of ordinary calls.
    ''' </summary>
    Private _Setup As obj_DatabaseSetup
    ''' <summary>
    ''' Cache of database names filled by DatabaseQuery and kept in step by DatabaseAdd and
    ''' DatabaseDelete; those two and DatabaseAddRange reload it only when it is Nothing or empty,
    ''' so databases created or dropped by other clients stay invisible until the next
    ''' DatabaseQuery.
    ''' </summary>
    Private _DatabaseList As List(Of String)

    ''' <summary>
    ''' Get and Set hand over the reference itself, so edits made by the caller and the Setup fields
    ''' this class rewrites are seen by both sides.
    ''' </summary>
    Public Property Setup As obj_DatabaseSetup
        Get
            Return _Setup
        End Get
        Set(value As obj_DatabaseSetup)
            _Setup = value
        End Set
    End Property

    ''' <summary>
    ''' DatabaseQuery replaces this list with the one it returns, so the caller's list and the cache
    ''' can be the same object.
    ''' </summary>
    Public Property DatabaseList As List(Of String)
        Get
            Return _DatabaseList
        End Get
        Set(value As List(Of String))
            _DatabaseList = value
        End Set
    End Property

    '******************************************************************************
    '* CONSTRUCTORS & DISPOSE
    '******************************************************************************
    Public Sub New(Optional optToDefault As Boolean = True)
        ' With the default True the instance gets the Setup and empty list built by ToDefault;
        ' False leaves both Nothing, which DefaultProperties relies on so that building its
        ' template does not call ToDefault again and recurse without end.
        Try
            If optToDefault Then ToDefault(Me)
        Catch ex As Exception
            ' If ToDefault fails, Setup stays Nothing and later database methods fail on their
            ' first _Setup access, reporting it through their error text.
            _Setup = Nothing
        End Try
    End Sub

    Public Sub New(item As obj_Database)
        Try
            ' A Nothing source exits before ToDefault, leaving both Setup and DatabaseList
            ' Nothing.
            If item Is Nothing Then Exit Try
            ToDefault(Me)
            ' Setup is rebuilt through the obj_DatabaseSetup constructor that takes the source's
            ' Setup rather than sharing that reference, and the names are appended to the new list
            ' ToDefault just created, so the source's list object is not shared.
            If Not item.Setup Is Nothing Then _Setup = New obj_DatabaseSetup(item.Setup)
            If Not item.DatabaseList Is Nothing AndAlso item.DatabaseList.Count > 0 Then _DatabaseList.AddRange(item.DatabaseList)
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub

    Public Sub New(ivSetup As obj_DatabaseSetup)
        Try
            ' A Nothing setup exits before ToDefault, so both Setup and DatabaseList stay Nothing.
            If ivSetup Is Nothing Then Exit Try
            ToDefault(Me)
            _Setup = New obj_DatabaseSetup(ivSetup)
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub

    Public Sub New(ivDatabaseFile As FileInfo)
        Try
            ' A Nothing file exits before ToDefault, so Setup and DatabaseList stay Nothing.
            If ivDatabaseFile Is Nothing Then Exit Try
            ToDefault(Me)
            ' File mode with Windows authentication: ServerConnection then targets the LocalDB
            ' instance and DatabaseConnection attaches this file with Integrated Security.
            _Setup.Enabled = True
            _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.File
            ' A new FileInfo built from the full path, so Setup does not hold the caller's
            ' FileInfo instance.
            _Setup.File = New FileInfo(ivDatabaseFile.FullName)
            _Setup.AuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Windows
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub

    Public Sub New(ivDatabaseFile As FileInfo, ivUser As String, ivPassword As String)
        Try
            If ivDatabaseFile Is Nothing Then Exit Try
            ToDefault(Me)
            _Setup.Enabled = True
            _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.File
            _Setup.File = New FileInfo(ivDatabaseFile.FullName)
            ' Server authentication makes the connection builders put User and Password into the
            ' connection string instead of Integrated Security.
            _Setup.AuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Server
            _Setup.User = ivUser
            _Setup.Password = ivPassword
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub

    Public Sub New(ivDatabaseServer As String)
        Try
            ' A blank or whitespace name exits before ToDefault, leaving Setup and DatabaseList
            ' Nothing.
            If String.IsNullOrWhiteSpace(ivDatabaseServer) Then Exit Try
            ToDefault(Me)
            _Setup.Enabled = True
            ' Server mode with Windows authentication: connection strings use this server name and
            ' Integrated Security.
            _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server
            _Setup.Server = ivDatabaseServer
            _Setup.AuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Windows
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub

    Public Sub New(ivDatabaseServer As String, ivUser As String, ivPassword As String)
        Try
            ' Same blank-name exit as the single-argument server constructor; the user and
            ' password are kept for SQL Server authentication.
            If String.IsNullOrWhiteSpace(ivDatabaseServer) Then Exit Try
            ToDefault(Me)
            _Setup.Enabled = True
            _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server
            _Setup.Server = ivDatabaseServer
            _Setup.AuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Server
            _Setup.User = ivUser
            _Setup.Password = ivPassword
        Catch ex As Exception
            _Setup = Nothing
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) releases the handle and SuppressFinalize tells the runtime no finalization
        ' is needed afterwards.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(disposing As Boolean)
        ' _disposed turns every call after the first into a no-op, and the handle is released only
        ' when disposing is True, which is the path through Dispose().
        If Not _disposed Then
            If disposing Then _handle.Dispose()
            _disposed = True
        End If
    End Sub

    '******************************************************************************
    '* FUNCTIONS - Database
    '******************************************************************************
    Public Function IsConnected(ByRef iovErrDescription As String, ivServer As String) As Boolean
        ' Succeeds only when the server answers a ping (skipped for the exact text "localhost")
        ' and a server-level connection opens; the connection is closed at once. Connection and
        ' authentication type, user and password still come from Setup, and ivServer is not
        ' written back into Setup.
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vReturn As Boolean = True
        Try
            If String.IsNullOrWhiteSpace(ivServer) Then Throw New Exception("Server=Nothing")
            'Check if the server is online
            If ivServer <> "localhost" AndAlso Not PingServidor(ivServer) Then Throw New Exception("The server is unreachable")
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, ivServer, _Setup.User, _Setup.Password)
            ' ServerConnection cleared and possibly set this same variable; a non-empty value is
            ' rethrown so the general catch below reports it with the "Exception: " prefix.
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
        Catch ex As SqlException
            ' The prefix names the exception type, letting callers tell a SQL error from an
            ' argument problem in the connection string or any other failure.
            iovErrDescription = "SqlException: " & ex.Message
            vReturn = False
        Catch ex As ArgumentException
            iovErrDescription = "ArgumentException: " & ex.Message
            vReturn = False
        Catch ex As Exception
            iovErrDescription = "Exception: " & ex.Message
            vReturn = False
        End Try
        ' Cleanup runs after the Try whether it failed or not; vConnection is still Nothing when
        ' the failure came before the SqlConnection was built, such as an unreachable server.
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturn
    End Function

    Public Function IsConnected(ByRef iovErrDescription As String) As Boolean
        iovErrDescription = Nothing
        Dim vReturn As Boolean = True
        Try
            ' Uses Setup.Server; a Nothing Setup throws here and the catch returns False with the
            ' raw message and no type prefix.
            vReturn = IsConnected(iovErrDescription, _Setup.Server)
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturn = False
        End Try
        Return vReturn
    End Function

    ''' <summary>
    ''' Returns one value per row of sys.dm_server_services for the named column;
    ''' SetDirectoryPermissions asks for "service_account" to get the account of each SQL Server
    ''' service.
    ''' </summary>
    Public Function SqlVariable(ByRef iovErrDescription As String, ivColumnName As String) As List(Of String)
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vList As List(Of String) = Nothing
        Try
            ' The column name goes into the SQL text through QuoteName because identifiers cannot
            ' be parameters; a NULL or non-text value makes GetString throw, and the whole result
            ' becomes Nothing.
            If String.IsNullOrWhiteSpace(ivColumnName) Then Throw New Exception("ColumnName=Nothing")
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = "SELECT " & QuoteName(ivColumnName) & " FROM sys.dm_server_services"
            }
            ' The list is created only after the connection opened, so an empty list means the
            ' query ran and returned no rows while Nothing means failure.
            vList = New List(Of String)
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    vList.Add(dr.GetString(0))
                End While
            End Using
        Catch ex As Exception
            iovErrDescription = ex.Message
            vList = Nothing
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vList
    End Function

    ''' <summary>
    ''' Reads one SERVERPROPERTY value as text; the property name is sent as a parameter, so it
    ''' stays data and never becomes SQL text. DatabaseDelete uses it to find
    ''' "InstanceDefaultDataPath".
    ''' </summary>
    Public Function ServerProperty(ByRef iovErrDescription As String, ivPropertyName As String) As String
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As String = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivPropertyName) Then Throw New Exception("PropertyName=Nothing")
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = "SELECT SERVERPROPERTY(@PropertyName)"
            }
            vCommand.Parameters.AddWithValue("@PropertyName", ivPropertyName)
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    ' SERVERPROPERTY yields a single row; the value goes through its SqlTypes form
                    ' before ToString.
                    vReturnValue = dr.GetSqlValue(0).ToString
                End While
            End Using
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = Nothing
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns 1 when the database is already in the cache or was created and, by default, switched
    ''' to simple recovery, and 0 when validation or the connection fails. The name is matched
    ''' against the cache by IndexOf, which compares case-sensitively.
    ''' </summary>
    Public Function DatabaseAdd(ByRef iovErrDescription As String, ivDatabaseName As String, Optional optSimpleRecovery As Boolean = True) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            'Get the database existing dababases
            If _DatabaseList Is Nothing OrElse _DatabaseList.Count = 0 Then
                ' DatabaseQuery clears the shared error variable before it runs, so only a failure
                ' of this load can trigger the check below.
                DatabaseQuery(iovErrDescription)
                If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            End If
            'Already exist
            If _DatabaseList.IndexOf(ivDatabaseName) >= 0 Then
                ' A cached name counts as success without contacting the server.
                vReturnValue = 1
                Exit Try
            End If
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            ' Setup.Database takes the new name before the CREATE runs, so it holds that name even
            ' when creation fails.
            _Setup.Database = ivDatabaseName
            ' Runs on a server-level connection because the database does not exist yet; the name
            ' is bracket-quoted since CREATE DATABASE takes no parameters.
            vCommand = New SqlCommand(String.Format("CREATE DATABASE {0};", QuoteName(ivDatabaseName)), vConnection)
            vConnection.Open()
            ' ExecuteNonQuery reports -1 for statements other than INSERT, UPDATE and DELETE, so a
            ' normal CREATE moves on; only a result of exactly 0 stops here and returns 0.
            vReturnValue = vCommand.ExecuteNonQuery
            'If create the database success update the database list
            If vReturnValue = 0 Then Exit Try
            ' The cache gains the name only after the CREATE returned, keeping later IndexOf
            ' checks in step without another server query.
            _DatabaseList.Add(ivDatabaseName)
            'If the option to set the recovery mode to simple
            If optSimpleRecovery Then
                ' Reuses the open connection; pass False to keep whatever recovery model the new
                ' database starts with.
                vCommand = New SqlCommand(String.Format("ALTER DATABASE {0} SET RECOVERY SIMPLE;", QuoteName(ivDatabaseName)), vConnection)
                vReturnValue = vCommand.ExecuteNonQuery
                If vReturnValue = 0 Then Exit Try
            End If
            ' Both steps passed, so whatever ExecuteNonQuery reported is replaced by 1.
            vReturnValue = 1
        Catch ex As Exception
            ' If the ALTER throws after a successful CREATE, the database exists and is cached,
            ' and the method returns the CREATE's result together with this error text.
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Creates a database on explicit files: ivFile is the data file and a log file with the same
    ''' base name and the extension .ldf sits beside it. There is no cache check, and the raw
    ''' ExecuteNonQuery result is returned.
    ''' </summary>
    Public Function DatabaseAdd(ByRef iovErrDescription As String, ivFile As FileInfo, ivDatabaseName As String) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If ivFile Is Nothing Then Throw New Exception("File=Nothing")
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            ' Setup.File and Setup.Database are rewritten before the CREATE, so later
            ' DatabaseConnection calls in File mode attach this file even if creation failed.
            _Setup.File = New FileInfo(ivFile.FullName)
            _Setup.Database = ivDatabaseName
            Dim vsqlCreateDBQuery As String = "CREATE DATABASE {0} ON PRIMARY (NAME={1}, FILENAME='{2}') LOG ON (NAME={3}, FILENAME='{4}')"
            ' The log path swaps the extension: D:\Db\Sales.mdf gives D:\Db\Sales.ldf.
            Dim vLogFile As FileInfo = New FileInfo(ivFile.DirectoryName & "\" & ivFile.Name.Replace(ivFile.Extension, ".ldf"))
            ' Names are bracket-quoted and the paths go in as SQL string literals with apostrophes
            ' doubled. For Sales at D:\Db\Sales.mdf this gives CREATE DATABASE [Sales] ON PRIMARY
            ' (NAME=[Sales_Data], FILENAME='D:\Db\Sales.mdf') LOG ON (NAME=[Sales_Log],
            ' FILENAME='D:\Db\Sales.ldf'). The server resolves these paths on its own machine.
            vsqlCreateDBQuery = String.Format(vsqlCreateDBQuery, QuoteName(ivDatabaseName), QuoteName(ivDatabaseName & "_Data"), ivFile.FullName.Replace("'", "''"), QuoteName(ivDatabaseName & "_Log"), vLogFile.FullName.Replace("'", "''"))
            vCommand = New SqlCommand(vsqlCreateDBQuery, vConnection)
            vConnection.Open()
            vReturnValue = vCommand.ExecuteNonQuery()
            ' The name joins the cache only when the CREATE returned without an exception.
            _DatabaseList.Add(ivDatabaseName)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns how many requested names ended up present: 1 for each name already cached plus
    ''' DatabaseAdd's result for each new one. Example: A cached, B created, C failing gives 1 + 1 +
    ''' 0 = 2, with C's message in the error text.
    ''' </summary>
    Public Function DatabaseAddRange(ByRef iovErrDescription As String, ivDatabases As List(Of String)) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If ivDatabases Is Nothing Then Throw New Exception("Database=Nothing")
            'Get the database existing dababases
            If _DatabaseList Is Nothing OrElse _DatabaseList.Count = 0 Then
                ' The cache is loaded once here; the DatabaseAdd calls below then find it filled
                ' and skip their own load.
                DatabaseQuery(iovErrDescription)
                If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            End If
            For i As Integer = 0 To ivDatabases.Count - 1
                'Already exist
                If _DatabaseList.IndexOf(ivDatabases(i)) >= 0 Then
                    ' A name repeated in ivDatabases also lands here after its first copy was
                    ' created, because DatabaseAdd appends to the cache, so it counts again.
                    vReturnValue += 1
                    Continue For
                End If
                ' DatabaseAdd clears iovErrDescription on entry, so a failure's message survives
                ' only until the next name is tried; the loop carries on past failures.
                Dim vResult As Integer = DatabaseAdd(iovErrDescription, ivDatabases(i))
                If vResult >= 0 AndAlso String.IsNullOrWhiteSpace(iovErrDescription) Then vReturnValue += vResult
            Next i
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Writes ivServerName into Setup.Server and resets the cache to an empty list before
    ''' connecting, so a failure leaves the cache empty rather than stale. On success the cache and
    ''' the returned list are one object.
    ''' </summary>
    Public Function DatabaseQuery(ByRef iovErrDescription As String, ivServerName As String) As List(Of String)
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vList As List(Of String) = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivServerName) Then Throw New Exception("ServerName=Nothing")
            _Setup.Server = ivServerName
            _DatabaseList = New List(Of String)
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.StoredProcedure,
                .CommandText = "sp_databases"
            }
            vList = New List(Of String)
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    vList.Add(dr.GetString(0))
                End While
            End Using
            ' The reader has finished at this point, so the cache switches to the complete list in
            ' one assignment.
            _DatabaseList = vList
        Catch ex As Exception
            iovErrDescription = ex.Message
            vList = Nothing
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vList
    End Function

    Public Function DatabaseQuery(ByRef iovErrDescription As String) As List(Of String)
        iovErrDescription = Nothing
        Dim vList As List(Of String) = Nothing
        Try
            ' Passes the current Setup.Server, which DatabaseQuery then writes back unchanged.
            vList = DatabaseQuery(iovErrDescription, _Setup.Server)
        Catch ex As Exception
            iovErrDescription = ex.Message
            vList = Nothing
        End Try
        Return vList
    End Function

    ''' <summary>
    ''' Returns True when the name is not cached, since there is nothing to do, or after the drop.
    ''' The steps are: switch to single-user mode with immediate rollback so other sessions are
    ''' disconnected and cannot hold the database open, drop it, then delete the .mdf and .ldf files
    ''' under the instance's default data path.
    ''' </summary>
    Public Function DatabaseDelete(ByRef iovErrDescription As String, ivDatabaseName As String) As Boolean
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Boolean = True
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            'Get the database existing dababases
            If _DatabaseList Is Nothing OrElse _DatabaseList.Count = 0 Then
                ' The cache is loaded only when empty; a name absent from it returns True without
                ' contacting the server, even if the database exists there.
                _DatabaseList = DatabaseQuery(iovErrDescription)
                If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            End If
            'Database does not exist
            If _DatabaseList.IndexOf(ivDatabaseName) < 0 Then Exit Try
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
            'Set the database in single user mode
            vCommand = New SqlCommand($"ALTER DATABASE {QuoteName(ivDatabaseName)} set single_user with rollback immediate", vConnection)
            vReturnValue = vCommand.ExecuteNonQuery <> 0
            'Drop the database
            vCommand = New SqlCommand($"DROP DATABASE IF EXISTS {QuoteName(ivDatabaseName)}", vConnection)
            vReturnValue = vCommand.ExecuteNonQuery <> 0
            'Get the default data location for the database
            Dim vDefaultDataLocation As String = ServerProperty(iovErrDescription, "InstanceDefaultDataPath")
            If Not String.IsNullOrWhiteSpace(vDefaultDataLocation) Then
                Dim vDataDirectory As DirectoryInfo = New DirectoryInfo(vDefaultDataLocation)
                If vDataDirectory.Exists Then
                    'Delete the database files
                    Dim vDbFile As FileInfo = New FileInfo(vDataDirectory.FullName & ivDatabaseName & ".mdf")
                    If vDbFile.Exists Then vDbFile.Delete()
                    Dim vDbLogFile As FileInfo = New FileInfo(vDataDirectory.FullName & ivDatabaseName & ".ldf")
                    If vDbLogFile.Exists Then vDbLogFile.Delete()
                End If
            End If
            ' Remove drops the first matching entry and does nothing if the name is absent.
            _DatabaseList.Remove(ivDatabaseName)
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = False
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns the total size in megabytes of the database's data files; log files are left out by
    ''' type = 0 in sys.master_files.
    ''' </summary>
    Public Function DatabaseSize(ByRef iovErrDescription As String, ivDatabaseName As String) As Double
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Double
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            ' Setup.Database is updated even though the query runs on a server-level connection
            ' and picks the database through DB_ID.
            _Setup.Database = ivDatabaseName
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = "SELECT SUM(size) * 8 * 1024 FROM sys.master_files WHERE type = 0 AND database_id = DB_ID(@DatabaseName)"
            }
            vCommand.Parameters.AddWithValue("@DatabaseName", ivDatabaseName)
            ' size counts 8-KB pages, so SUM * 8 * 1024 is bytes and dividing by 1048576 gives MB:
            ' 1280 pages become 10,485,760 bytes, i.e. 10 MB. An unknown name makes SUM NULL,
            ' Convert.ToInt64 throws on DBNull, and the result is NaN.
            vReturnValue = Convert.ToInt64(vCommand.ExecuteScalar()) / 1048576
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = Double.NaN
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Writes a compressed full backup to &lt;directory&gt;\&lt;name&gt;.bak after creating the
    ''' directory if needed and deleting an earlier file of that name. The server service writes the
    ''' file, so its account needs access to the directory; SetDirectoryPermissions passes those
    ''' accounts to lib_FileIO.
    ''' </summary>
    Public Function DatabaseBackup(ByRef iovErrDescription As String, ivDatabaseName As String, ivDirectory As DirectoryInfo) As Boolean
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Boolean = True
        Try
            If ivDirectory Is Nothing Then Throw New Exception("Directory=Nothing")
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            'Refresh the directory object
            If Not ivDirectory.Exists Then ivDirectory.Create()
            ' DirectoryInfo caches Exists, so Refresh is needed before the check below; without it
            ' the object would still report the state from before Create.
            ivDirectory.Refresh()
            If Not ivDirectory.Exists Then Throw New Exception($"Unable to create the directory '{ivDirectory.FullName}'")
            'Set the backup file name
            Dim vFileInfo As FileInfo = New FileInfo(ivDirectory.FullName & "\" & ivDatabaseName & ".bak")
            If vFileInfo.Exists Then vFileInfo.Delete()
            'Refresh the file object
            vFileInfo.Refresh()
            ' Refresh again, so a file that survived Delete is detected here rather than by
            ' BACKUP.
            If vFileInfo.Exists Then Throw New Exception($"Unable to delete the file '{vFileInfo.FullName}'")
            'Backup the database
            Dim vSqlCommand = $"BACKUP DATABASE {QuoteName(ivDatabaseName)} TO DISK = @BackupFile WITH COMPRESSION"
            ' The database name is bracket-quoted in the text, while the target path travels as
            ' the @BackupFile parameter.
            vCommand = New SqlCommand(vSqlCommand, vConnection)
            vCommand.Parameters.AddWithValue("@BackupFile", vFileInfo.FullName)
            vConnection.Open()
            'Execute the command
            If vCommand.ExecuteNonQuery() >= 0 Then vReturnValue = False
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = False
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Restores &lt;directory&gt;\&lt;name&gt;.bak over an existing database with REPLACE, between
    ''' a switch to single-user mode with immediate rollback and a switch back to multi-user mode.
    ''' </summary>
    Public Function DatabaseRestore(ByRef iovErrDescription As String, ivDatabaseName As String, ivDirectory As DirectoryInfo) As Boolean
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Boolean = True
        Try
            If ivDirectory Is Nothing Then Throw New Exception("Directory=Nothing")
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            'Check if the backup file exists
            Dim vBackupFile As FileInfo = New FileInfo(ivDirectory.FullName & "\" & ivDatabaseName & ".bak")
            ' The existence test runs on this machine, while RESTORE reads the same path on the
            ' server.
            If Not vBackupFile.Exists Then Throw New Exception($"Unable to find the file '{vBackupFile.FullName}'")
            'Get the server connection
            Dim vServerConnection As String = ServerConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vServerConnection)
            vConnection.Open()
            'Set the database in single user mode
            vCommand = New SqlCommand($"ALTER DATABASE {QuoteName(ivDatabaseName)} SET SINGLE_USER WITH Rollback Immediate", vConnection)
            If vCommand.ExecuteNonQuery >= 0 Then
                vReturnValue = False
                Exit Try
            End If
            'Restore the database
            Dim vSqlCommand = $"RESTORE DATABASE {QuoteName(ivDatabaseName)} FROM DISK = @BackupFile WITH REPLACE"
            vCommand = New SqlCommand(vSqlCommand, vConnection)
            ' The backup path is sent as a parameter; only the database name is written into the
            ' SQL text.
            vCommand.Parameters.AddWithValue("@BackupFile", vBackupFile.FullName)
            'Execute the command
            If vCommand.ExecuteNonQuery() >= 0 Then
                vReturnValue = False
                Exit Try
            End If
            'Set the database in multi user mode
            vCommand = New SqlCommand($"ALTER DATABASE {QuoteName(ivDatabaseName)} SET MULTI_USER", vConnection)
            If vCommand.ExecuteNonQuery >= 0 Then vReturnValue = False
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = False
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    '******************************************************************************
    '* FUNCTIONS - Tables
    '******************************************************************************
    Public Function TableAdd(ByRef iovErrDescription As String, ivDatabaseName As String, ivDataTable As DataTable) As Integer
        ' Turns a DataTable's schema into one CREATE TABLE statement: names are bracket-quoted,
        ' each type comes from SqlTypesToString, and columns listed in PrimaryKey get an inline
        ' PRIMARY KEY. No rows are copied.
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If ivDataTable Is Nothing Then Throw New Exception("DataTable=Nothing")
            ' CREATE TABLE needs at least one column, so an empty column set fails before any
            ' connection opens.
            If ivDataTable.Columns Is Nothing OrElse ivDataTable.Columns.Count = 0 Then Throw New Exception("Columns=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            ' In Server mode the connection string already names the database and ChangeDatabase
            ' repeats it on the open connection; in File mode the attached file decides the
            ' database and ivDatabaseName is only stored in Setup. The row and table methods below
            ' follow the same pattern.
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            'Write the query
            Dim vSqlCreateTable As String = "CREATE TABLE " & QuoteName(ivDataTable.TableName) & " (" 'Begin
            For vc As Integer = 0 To ivDataTable.Columns.Count - 1
                Dim vColumnSqlCommand As String = Nothing
                If vc > 0 Then vColumnSqlCommand &= ", "
                vColumnSqlCommand &= QuoteName(ivDataTable.Columns(vc).ColumnName) & " " 'Adjust column name
                ' A type SqlTypesToString does not map comes back as Nothing, which concatenates
                ' as empty text and leaves the column without a type in the statement.
                vColumnSqlCommand &= SqlTypesToString(ivDataTable.Columns(vc)) & " " 'Add the column type
                'Check if the column is primary key
                Dim vIsPrimaryKey As Boolean = False
                If ivDataTable.PrimaryKey IsNot Nothing AndAlso ivDataTable.PrimaryKey.Length > 0 Then
                    For p As Integer = 0 To ivDataTable.PrimaryKey.Length - 1
                        ' Columns are matched to PrimaryKey entries by ColumnName.
                        If ivDataTable.Columns(vc).ColumnName = ivDataTable.PrimaryKey(p).ColumnName Then
                            vIsPrimaryKey = True
                            Exit For
                        End If
                    Next
                End If
                If vIsPrimaryKey Then vColumnSqlCommand &= "PRIMARY KEY " 'Identify the primary key column
                ' Trim drops the trailing space after the type or PRIMARY KEY but keeps the
                ' leading ", " of later columns.
                vColumnSqlCommand = vColumnSqlCommand.Trim
                vSqlCreateTable &= vColumnSqlCommand
            Next
            ' Example: Id (Int32, AllowDBNull False, in PrimaryKey) and Name (String, MaxLength
            ' 50) in table People give CREATE TABLE [People] ([Id] int NOT NULL PRIMARY KEY,
            ' [Name] nvarchar(50)).
            vSqlCreateTable &= ")" 'End
            vCommand = New SqlCommand(vSqlCreateTable, vConnection)
            ' A CREATE TABLE that succeeds reports -1, so success normally returns -1, and failure
            ' returns 0 with error text.
            vReturnValue = vCommand.ExecuteNonQuery()
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function TableAdd(ByRef iovErrDescription As String, ivTable As DataTable) As Integer
        iovErrDescription = Nothing
        Dim vReturn As Integer = 0
        Try
            ' Takes the database from Setup, which holds whatever the last call that stored a
            ' database left there.
            vReturn = TableAdd(iovErrDescription, _Setup.Database, ivTable)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturn
    End Function

    ''' <summary>
    ''' Lists the table names in sys.tables of the chosen database, without schema; DISTINCT merges
    ''' tables of the same name in different schemas.
    ''' </summary>
    Public Function TablesQuery(ByRef iovErrDescription As String, ivDatabaseName As String) As List(Of String)
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vList As List(Of String) = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = "Select DISTINCT(name) FROM sys.Tables"
            }
            vList = New List(Of String)
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    vList.Add(dr.GetString(0))
                End While
            End Using
        Catch ex As Exception
            iovErrDescription = ex.Message
            vList = Nothing
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vList
    End Function

    ''' <summary>
    ''' Uses Setup.Database, so the result follows whichever database an earlier call stored.
    ''' </summary>
    Public Function TablesQuery(ByRef iovErrDescription As String) As List(Of String)
        iovErrDescription = Nothing
        Dim vList As List(Of String) = Nothing
        Try
            vList = TablesQuery(iovErrDescription, _Setup.Database)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vList
    End Function

    ''' <summary>
    ''' Loads every row of the table into a new DataTable. The first connection only checks that the
    ''' string opens and reaches the database; it is closed and a fresh unopened one is handed to
    ''' SqlDataAdapter, which opens and closes it itself during Fill.
    ''' </summary>
    Public Function TableSelect(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String) As DataTable
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vAdapter As SqlDataAdapter = Nothing
        Dim vReturnValue As DataTable = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            'Write the query
            Dim vSqlQueryTable As String = "SELECT * FROM " & QuoteName(ivTableName)
            vConnection.Close()
            vConnection = New SqlConnection(vDatabaseConnection)
            vAdapter = New SqlDataAdapter(vSqlQueryTable, vConnection)
            vReturnValue = New DataTable
            ' vReturnValue already holds an empty DataTable, so a Fill failure returns that table
            ' along with the error text; callers must test the text, not Nothing.
            vAdapter.Fill(vReturnValue)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        If Not vAdapter Is Nothing Then vAdapter.Dispose()
        Return vReturnValue
    End Function

    Public Function TableSelect(ByRef iovErrDescription As String, ivTableName As String) As DataTable
        iovErrDescription = Nothing
        Dim vReturn As DataTable = Nothing
        Try
            ' Takes the database from Setup; the table name is given explicitly.
            vReturn = TableSelect(iovErrDescription, _Setup.Database, ivTableName)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturn
    End Function

    ''' <summary>
    ''' Renames a table through sp_rename with both names sent as parameters. Setup.Table takes the
    ''' new name before the rename runs, so it changes even when the rename fails. Returns True
    ''' unless an exception occurred.
    ''' </summary>
    Public Function TableRename(ByRef iovErrDescription As String, ivDatabaseName As String, ivOldTableName As String, ivTableName As String) As Boolean
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReader As SqlDataReader = Nothing
        Dim vReturnValue As Boolean = True
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivOldTableName) Then Throw New Exception("Table=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            'Write the query
            vCommand = New SqlCommand("EXEC sp_rename @OldName, @NewName", vConnection)
            vCommand.Parameters.AddWithValue("@OldName", ivOldTableName)
            vCommand.Parameters.AddWithValue("@NewName", ivTableName)
            ' ExecuteReader runs the procedure; the reader is later disposed without its rows
            ' being read.
            vReader = vCommand.ExecuteReader
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = False
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vReader Is Nothing Then vReader.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' VB stores True as -1, so negating the Boolean result gives 1 for True and 0 for False, which
    ''' convert back to True and False on return.
    ''' </summary>
    Public Function TableRename(ByRef iovErrDescription As String, ivOldTableName As String, ivTableName As String) As Boolean
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            vReturnValue = -TableRename(iovErrDescription, _Setup.Database, ivOldTableName, ivTableName)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Drops one table and returns 1 on success and 0 on failure.
    ''' </summary>
    Public Function TableDelete(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the server connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            vCommand = New SqlCommand("DROP TABLE " & QuoteName(ivTableName), vConnection)
            vReturnValue = vCommand.ExecuteNonQuery
            ' DROP TABLE reports -1 from ExecuteNonQuery, mapped to 1 so success reads as a
            ' positive count.
            If vReturnValue = -1 Then vReturnValue = 1
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function TableDelete(ByRef iovErrDescription As String, ivTableName As String) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            ' Takes the database from Setup.
            vReturnValue = TableDelete(iovErrDescription, _Setup.Database, ivTableName)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Writes the table to a text file: a header line of column names, then one line per row with
    ''' each value's ToString joined by optColumnSeparator and written as-is. StreamWriter(path)
    ''' overwrites an existing file and writes UTF-8.
    ''' </summary>
    Public Function TableExport(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivFileInf As FileInfo, Optional optColumnSeparator As String = ";") As Boolean
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vWriter As StreamWriter = Nothing
        Dim vReturnValue As Boolean = True
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivFileInf Is Nothing Then Throw New Exception("File=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            'Write the query
            Dim vSqlQueryTable As String = "SELECT *  FROM " & QuoteName(ivTableName)
            vCommand = New SqlCommand(vSqlQueryTable, vConnection)
            ' The writer is created before the Using blocks, so if ExecuteReader throws it is
            ' closed only by the cleanup after the Try.
            vWriter = New StreamWriter(ivFileInf.FullName)
            Using vConnection
                Dim vRow As String = Nothing
                Using dr As SqlDataReader = vCommand.ExecuteReader
                    Using vWriter
                        ' vTable serves only to fix the number of fields written per row.
                        Dim vTable As DataTable = New DataTable
                        For i As Integer = 0 To dr.FieldCount - 1
                            vRow &= dr.GetName(i) & optColumnSeparator
                            vTable.Columns.Add(dr.GetName(i))
                        Next
                        ' Removes one character when the line ends with the separator: "Id;Name;"
                        ' becomes "Id;Name".
                        If vRow.EndsWith(optColumnSeparator) Then vRow = vRow.Substring(0, vRow.Length - 1)
                        vWriter.WriteLine(vRow)
                        While dr.Read
                            vRow = Nothing
                            For i As Integer = 0 To vTable.Columns.Count - 1
                                ' A NULL value is DBNull, whose ToString is empty, so a row 7,
                                ' NULL is written as "7;".
                                vRow &= dr(i).ToString & optColumnSeparator
                            Next
                            If vRow.EndsWith(optColumnSeparator) Then vRow = vRow.Substring(0, vRow.Length - 1)
                            vWriter.WriteLine(vRow)
                        End While
                    End Using
                End Using
            End Using
        Catch ex As Exception
            iovErrDescription = ex.Message
            vReturnValue = False
        End Try
        ' After the Using blocks have already disposed the writer and connection, these calls only
        ' matter on paths where an exception struck before those blocks ended them.
        If vWriter IsNot Nothing Then vWriter.Close()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function TableExport(ByRef iovErrDescription As String, ivTableName As String, ivFileInf As FileInfo, Optional optColumnSeparator As String = ";") As Boolean
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            ' Same Boolean negation as the short TableRename: -True is 1 and -False is 0,
            ' converted back to Boolean on return.
            vReturnValue = -TableExport(iovErrDescription, _Setup.Database, ivTableName, ivFileInf, optColumnSeparator)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    '******************************************************************************
    '* FUNCTIONS - Columns
    '******************************************************************************
    Public Function ColumnAdd(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivColumn As DataColumn) As Integer
        ' Adds one column with ALTER TABLE; Age as Int32 with AllowDBNull False in table People
        ' gives ALTER TABLE [People] ADD [Age] int NOT NULL. Returns ExecuteNonQuery's value, -1
        ' for this statement on success.
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivColumn Is Nothing Then Throw New Exception("DataColumn=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            'Write the query
            Dim vSqlQuery As String = "ALTER TABLE " & QuoteName(ivTableName) & " ADD " & QuoteName(ivColumn.ColumnName) & " "
            vSqlQuery &= SqlTypesToString(ivColumn)
            vCommand = New SqlCommand(vSqlQuery, vConnection)
            vReturnValue = vCommand.ExecuteNonQuery()
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function ColumnAdd(ByRef iovErrDescription As String, ivColumn As DataColumn) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            ' Both the database and the table come from Setup, so the target is whatever the last
            ' call stored.
            vReturnValue = ColumnAdd(iovErrDescription, _Setup.Database, _Setup.Table, ivColumn)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns the table's columns, with names and .NET types as SqlDataAdapter fills them, by
    ''' running SELECT * into a DataSet, so every row is read just to learn the schema.
    ''' </summary>
    Public Function ColumnsQuery(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String) As List(Of DataColumn)
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vColumns As List(Of DataColumn) = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            vCommand = New SqlCommand("SELECT * FROM " & QuoteName(ivTableName), vConnection)
            Dim vDataAdapter As SqlDataAdapter = New SqlDataAdapter With {
                .SelectCommand = vCommand
            }
            Dim vDS As DataSet = New DataSet
            vDataAdapter.Fill(vDS, ivTableName)
            vColumns = New List(Of DataColumn)
            ' Each returned DataColumn still belongs to vDS.Tables(0); adding it to another
            ' DataTable throws, so callers must build new columns from its properties.
            For Each vColumn As DataColumn In vDS.Tables(0).Columns
                vColumns.Add(vColumn)
            Next
            vDataAdapter.Dispose()
            vDS.Dispose()
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vColumns
    End Function

    Public Function ColumnsQuery(ByRef iovErrDescription As String) As List(Of DataColumn)
        iovErrDescription = Nothing
        Dim vReturnValue As List(Of DataColumn) = Nothing
        Try
            ' Database and table both come from Setup.
            vReturnValue = ColumnsQuery(iovErrDescription, _Setup.Database, _Setup.Table)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    '******************************************************************************
    '* FUNCTIONS - Rows
    '******************************************************************************
    Public Function RowInsert(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivData As List(Of obj_DatabaseQuery)) As Integer
        ' Inserts one row: each obj_DatabaseQuery supplies a column name and a value, the values
        ' go in as string parameters @p0, @p1, … in list order, and the server converts them to
        ' the column types. Returns the affected row count, 1 on success.
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivData Is Nothing OrElse ivData.Count = 0 Then Throw New Exception("DatabaseQuery=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            ' The first connection only verified that the database opens; it is closed and a fresh
            ' one opened for the insert.
            vConnection.Close()
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            'Write the query
            Dim vSqlInsertQuery As String = "INSERT INTO " & QuoteName(ivTableName) & " (" 'Begin
            For i As Integer = 0 To ivData.Count - 1
                vSqlInsertQuery &= QuoteName(ivData(i).Column) & ", "
            Next
            ' The loop leaves "[A], [B], "; cutting two characters and appending gives INSERT INTO
            ' [T] ([A], [B]) VALUES (.
            vSqlInsertQuery = vSqlInsertQuery.Substring(0, vSqlInsertQuery.Length - 2) & ") VALUES ("
            For i As Integer = 0 To ivData.Count - 1
                vSqlInsertQuery &= "@p" & i.ToString & ", "
            Next
            vSqlInsertQuery = vSqlInsertQuery.Substring(0, vSqlInsertQuery.Length - 2) & ")"
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandText = vSqlInsertQuery
            }
            For i As Integer = 0 To ivData.Count - 1
                ' CStr of a missing value gives Nothing, which If turns into "", so the parameter
                ' is always a String; an absent value is stored as empty text for the server to
                ' convert, never as NULL.
                vCommand.Parameters.AddWithValue("@p" & i.ToString, If(CStr(ivData(i).Value), ""))
            Next
            vReturnValue = vCommand.ExecuteNonQuery
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Database and table come from Setup.
    ''' </summary>
    Public Function RowInsert(ByRef iovErrDescription As String, ivData As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            vReturnValue = RowInsert(iovErrDescription, _Setup.Database, _Setup.Table, ivData)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Writes one row keyed on the first entry of ivData: a SELECT on that column decides between
    ''' an UPDATE of every listed column on all rows with that key and an INSERT of a new row. The
    ''' check and the write are separate commands on separate connections with no transaction around
    ''' them.
    ''' </summary>
    Public Function RowInsertOrUpdate(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivData As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReader As SqlDataReader = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivData Is Nothing OrElse ivData.Count = 0 Then Throw New Exception("DatabaseQuery=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            'Check if the data exists
            Dim vSqlCheckQuery As String = "SELECT * FROM " & QuoteName(ivTableName) & " WHERE " & QuoteName(ivData(0).Column) & "=@Key"
            ' ivData(0) is the key column, so callers must put the key first in the list.
            Dim vExist As Boolean = False
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandText = vSqlCheckQuery
            }
            vCommand.Parameters.AddWithValue("@Key", If(CStr(ivData(0).Value), ""))
            vReader = vCommand.ExecuteReader
            ' Any returned row sets vExist; reading on to the end only finishes the reader.
            While vReader.Read
                vExist = True
            End While
            ' Reader, command and connection are closed before the write, which runs on a fresh
            ' connection.
            vReader.Close()
            vCommand.Dispose()
            vConnection.Close()
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            Dim vSqlQuery As String = Nothing
            If vExist Then
                vSqlQuery = "UPDATE " & QuoteName(ivTableName) & " SET "
                For i As Integer = 0 To ivData.Count - 1
                    vSqlQuery &= QuoteName(ivData(i).Column) & "=@p" & i.ToString & ", "
                Next
                ' For Id=7 and Name="Ann" the update is UPDATE [T] SET [Id]=@p0, [Name]=@p1 WHERE
                ' [Id]=@Key, where @Key and @p0 both carry "7", so the key is set to its own
                ' value.
                vSqlQuery = vSqlQuery.Substring(0, vSqlQuery.Length - 2) & " WHERE " & QuoteName(ivData(0).Column) & "=@Key"
            Else
                vSqlQuery = "INSERT INTO " & QuoteName(ivTableName) & " ("
                For i As Integer = 0 To ivData.Count - 1
                    vSqlQuery &= QuoteName(ivData(i).Column) & ", "
                Next
                vSqlQuery = vSqlQuery.Substring(0, vSqlQuery.Length - 2) & ") VALUES ("
                For i As Integer = 0 To ivData.Count - 1
                    vSqlQuery &= "@p" & i.ToString & ", "
                Next
                vSqlQuery = vSqlQuery.Substring(0, vSqlQuery.Length - 2) & ")"
            End If
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandText = vSqlQuery
            }
            ' @Key is added only for the UPDATE, the only statement that references it; the INSERT
            ' uses @p0 for the key.
            If vExist Then vCommand.Parameters.AddWithValue("@Key", If(CStr(ivData(0).Value), ""))
            For i As Integer = 0 To ivData.Count - 1
                vCommand.Parameters.AddWithValue("@p" & i.ToString, If(CStr(ivData(i).Value), ""))
            Next
            ' Returns the rows affected: 1 for an insert, or the number of rows sharing the key
            ' for an update.
            vReturnValue = vCommand.ExecuteNonQuery
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vReader Is Nothing Then vReader.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowInsertOrUpdate(ByRef iovErrDescription As String, ivData As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            ' Database and table come from Setup.
            vReturnValue = RowInsertOrUpdate(iovErrDescription, _Setup.Database, _Setup.Table, ivData)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Inserts many rows with multi-row INSERT … VALUES statements of up to 1000 rows each, all on
    ''' one connection. Column names come from the first row only, so every row must list its values
    ''' in the same order and count. Returns the total rows inserted.
    ''' </summary>
    Public Function RowInsertRange(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivData As List(Of List(Of obj_DatabaseQuery))) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivData Is Nothing OrElse ivData.Count = 0 Then Throw New Exception("DatabaseQuery=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            vConnection.Close()
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            Dim vProgress As Integer = 0
            Do
                'Write the query
                Dim vSqlInsertQuery As String = "INSERT INTO " & QuoteName(ivTableName) & " ("
                ' The column list is rebuilt from ivData(0) for every batch, so all batches share
                ' one column order.
                For i As Integer = 0 To ivData(0).Count - 1
                    vSqlInsertQuery &= QuoteName(ivData(0)(i).Column) & ", "
                Next
                vSqlInsertQuery = vSqlInsertQuery.Substring(0, vSqlInsertQuery.Length - 2) & ") VALUES ("
                Dim vLineCounter As Integer = 0
                ' vProgress is where the current batch starts; it begins at 0 and then takes the
                ' index after the previous batch's last row.
                For n As Integer = vProgress To ivData.Count - 1
                    For i As Integer = 0 To ivData(n).Count - 1
                        ' Each value goes in as a quoted Unicode string literal with apostrophes
                        ' doubled, so O'Brien becomes N'O''Brien'. A missing value ends up as N''
                        ' and not NULL, and the server converts the text to each column's type.
                        vSqlInsertQuery &= "N'" & Replace(CStr(ivData(n)(i).Value), "'", "''") & "', "
                    Next
                    vSqlInsertQuery = vSqlInsertQuery.Substring(0, vSqlInsertQuery.Length - 2) & "), ("
                    vLineCounter += 1
                    ' 1000 is the most rows SQL Server accepts in one VALUES list. With 2500 rows
                    ' the batches are 0–999, 1000–1999 and 2000–2499, and vProgress ends at 2500,
                    ' which stops the loop.
                    If vLineCounter >= 1000 OrElse n = ivData.Count - 1 Then
                        vProgress = n + 1
                        Exit For
                    End If
                Next
                ' Dropping the last three characters turns "... (N'a', N'b'), (" into "... (N'a',
                ' N'b')".
                vSqlInsertQuery = vSqlInsertQuery.Substring(0, vSqlInsertQuery.Length - 3)
                vCommand = New SqlCommand With {
                    .Connection = vConnection,
                    .CommandText = vSqlInsertQuery
                }
                ' Counts add up per batch; if a later batch fails, earlier ones remain in the
                ' table and the returned number is their total, with error text set.
                vReturnValue += vCommand.ExecuteNonQuery
            Loop While ivData.Count > vProgress
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Loads a delimited file with BULK INSERT and returns the number of rows loaded. The server
    ''' opens the path, so it must be valid on the server's machine; the Exists check only sees this
    ''' machine's view of it. Pass optFirstRow 2 to skip a header line such as the one TableExport
    ''' writes.
    ''' </summary>
    Public Function RowAddFile(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivInfFile As FileInfo, Optional optFieldTerminator As String = ";", Optional optRowTerminator As String = "\n", Optional optFirstRow As Integer = 1) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivInfFile Is Nothing OrElse Not ivInfFile.Exists Then Throw New Exception("File=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            vConnection.Close()
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            Dim vSqlBulkInsertQuery As String = "BULK INSERT " & QuoteName(ivTableName) & " FROM '" & ivInfFile.FullName.Replace("'", "''")
            ' CODEPAGE='RAW' loads bytes without code page conversion, and the default row
            ' terminator is the two characters \n, which BULK INSERT reads as a newline. Example:
            ' BULK INSERT [People] FROM 'D:\in\p.csv' WITH (FIELDTERMINATOR=';',
            ' ROWTERMINATOR='\n', CODEPAGE='RAW', FIRSTROW=1).
            vSqlBulkInsertQuery &= "' WITH (FIELDTERMINATOR='" & Replace(optFieldTerminator, "'", "''") & "', ROWTERMINATOR='" & Replace(optRowTerminator, "'", "''") & "', CODEPAGE='RAW', FIRSTROW=" & optFirstRow.ToString & ")"
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandText = vSqlBulkInsertQuery
            }
            vReturnValue = vCommand.ExecuteNonQuery
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowAddFile(ByRef iovErrDescription As String, ivInfFile As FileInfo, Optional optFieldTerminator As String = ";", Optional optRowTerminator As String = "\n", Optional optFirstRow As Integer = 1) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            ' Database and table come from Setup.
            vReturnValue = RowAddFile(iovErrDescription, _Setup.Database, _Setup.Table, ivInfFile, optFieldTerminator, optRowTerminator, optFirstRow)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns every row matching all criteria as a list of values in column order, with
    ''' DBNull.Value for NULL; Nothing or an empty criteria list selects the whole table.
    ''' </summary>
    Public Function RowsQuery(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivCriteria As List(Of obj_DatabaseQuery)) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            Dim vSqlQueryTable As String = Nothing
            If ivCriteria Is Nothing OrElse ivCriteria.Count = 0 Then
                vSqlQueryTable = "SELECT * FROM " & QuoteName(ivTableName)
            Else
                vSqlQueryTable = "SELECT * FROM " & QuoteName(ivTableName) & " WHERE "
                For i As Integer = 0 To ivCriteria.Count - 1
                    vSqlQueryTable &= QuoteName(ivCriteria(i).Column) & "=@c" & i.ToString & " AND "
                Next
                ' The loop leaves "[A]=@c0 AND [B]=@c1 AND "; cutting five characters removes the
                ' trailing " AND ".
                vSqlQueryTable = vSqlQueryTable.Substring(0, vSqlQueryTable.Length - 5)
            End If
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = vSqlQueryTable
            }
            ' Only Nothing is tested here, since an empty list adds no parameters and its query
            ' has no WHERE.
            If ivCriteria IsNot Nothing Then
                For i As Integer = 0 To ivCriteria.Count - 1
                    ' Values are sent as strings and a missing value becomes "", so a criterion
                    ' can never select NULL values.
                    vCommand.Parameters.AddWithValue("@c" & i.ToString, If(CStr(ivCriteria(i).Value), ""))
                Next
            End If
            vReturnValue = New List(Of List(Of Object))
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    Dim vData As List(Of Object) = New List(Of Object)
                    For i As Integer = 0 To dr.FieldCount - 1
                        Dim vValue As Object = dr.GetValue(i)
                        vData.Add(vValue)
                    Next
                    vReturnValue.Add(vData)
                End While
            End Using
        Catch ex As Exception
            iovErrDescription = ex.Message
            ' Rows read before a failure are dropped and Nothing is returned.
            vReturnValue = Nothing
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowsQuery(ByRef iovErrDescription As String, ivCriteria As List(Of obj_DatabaseQuery)) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            ' Database and table come from Setup.
            vReturnValue = RowsQuery(iovErrDescription, _Setup.Database, _Setup.Table, ivCriteria)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    Public Function RowsGetAll(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            ' Passing Nothing as criteria makes RowsQuery run SELECT * without WHERE.
            vReturnValue = RowsQuery(iovErrDescription, ivDatabaseName, ivTableName, Nothing)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    Public Function RowsGetAll(ByRef iovErrDescription As String) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            vReturnValue = RowsGetAll(iovErrDescription, _Setup.Database, _Setup.Table)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns the first ivTopRecords rows when sorted ascending on ivColumnToSort, e.g. the five
    ''' earliest dates for TOP 5 on a date column. The count is written into the SQL as a number,
    ''' and the column name is bracket-quoted.
    ''' </summary>
    Public Function RowsGetTop(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivColumnToSort As String, ivTopRecords As Integer) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If String.IsNullOrWhiteSpace(ivColumnToSort) Then Throw New Exception("Column=Nothing")
            If ivTopRecords <= 0 Then Throw New Exception("TopRecords<=0")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            Dim vSqlQueryTable As String = "SELECT TOP " & ivTopRecords.ToString & " * FROM " & QuoteName(ivTableName) & " ORDER BY " & QuoteName(ivColumnToSort) & " ASC"
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = vSqlQueryTable
            }
            vReturnValue = New List(Of List(Of Object))
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    Dim vData As List(Of Object) = New List(Of Object)
                    For i As Integer = 0 To dr.FieldCount - 1
                        Dim vValue As Object = dr.GetValue(i)
                        vData.Add(vValue)
                    Next
                    vReturnValue.Add(vData)
                End While
            End Using
        Catch ex As Exception
            ' The list is not reset here, so a failure during reading returns the rows read so
            ' far, or Nothing if it came before the list existed.
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowsGetTop(ByRef iovErrDescription As String, ivColumnToSort As String, ivTopRecords As Integer) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            vReturnValue = RowsGetTop(iovErrDescription, _Setup.Database, _Setup.Table, ivColumnToSort, ivTopRecords)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Returns the last ivBottomRecords rows by sorting descending, so they come largest first;
    ''' reverse the list for ascending order.
    ''' </summary>
    Public Function RowsGetBottom(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivColumnToSort As String, ivBottomRecords As Integer) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If String.IsNullOrWhiteSpace(ivColumnToSort) Then Throw New Exception("Column=Nothing")
            If ivBottomRecords <= 0 Then Throw New Exception("BottomRecords<=0")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            Dim vSqlQueryTable As String = "SELECT TOP " & ivBottomRecords.ToString & " * FROM " & QuoteName(ivTableName) & " ORDER BY " & QuoteName(ivColumnToSort) & " DESC"
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandType = System.Data.CommandType.Text,
                .CommandText = vSqlQueryTable
            }
            vReturnValue = New List(Of List(Of Object))
            Using dr As SqlDataReader = vCommand.ExecuteReader
                While dr.Read
                    Dim vData As List(Of Object) = New List(Of Object)
                    For i As Integer = 0 To dr.FieldCount - 1
                        Dim vValue As Object = dr.GetValue(i)
                        vData.Add(vValue)
                    Next
                    vReturnValue.Add(vData)
                End While
            End Using
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowsGetBottom(ByRef iovErrDescription As String, ivColumnToSort As String, ivBottomRecords As Integer) As List(Of List(Of Object))
        iovErrDescription = Nothing
        Dim vReturnValue As List(Of List(Of Object)) = Nothing
        Try
            vReturnValue = RowsGetBottom(iovErrDescription, _Setup.Database, _Setup.Table, ivColumnToSort, ivBottomRecords)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Counts all rows of the table; CInt converts the COUNT(*) result to Integer.
    ''' </summary>
    Public Function RowsCounterQuery(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            vCommand = New SqlCommand With {
                .Connection = vConnection,
                .CommandText = "SELECT COUNT(*) FROM " & QuoteName(ivTableName)
            }
            vReturnValue = CInt(vCommand.ExecuteScalar())
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowsCounterQuery(ByRef iovErrDescription As String) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            ' Database and table come from Setup.
            vReturnValue = RowsCounterQuery(iovErrDescription, _Setup.Database, _Setup.Table)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Counts the rows matching all criteria, each an equality on a string parameter. ivCriteria
    ''' must not be Nothing: its Count is read without a check, and the resulting exception returns
    ''' 0 with error text.
    ''' </summary>
    Public Function RowsCounterQuery(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivCriteria As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            Dim vSqlQueryTable As String = "SELECT COUNT(*) FROM " & QuoteName(ivTableName) & " WHERE "
            For i As Integer = 0 To ivCriteria.Count - 1
                vSqlQueryTable &= QuoteName(ivCriteria(i).Column) & "=@c" & i.ToString & " AND "
            Next
            ' The check removes the trailing " AND " only when at least one criterion was
            ' appended.
            If vSqlQueryTable.EndsWith("AND ") Then vSqlQueryTable = vSqlQueryTable.Substring(0, vSqlQueryTable.Length - 5)
            vCommand = New SqlCommand(vSqlQueryTable, vConnection)
            For i As Integer = 0 To ivCriteria.Count - 1
                vCommand.Parameters.AddWithValue("@c" & i.ToString, If(CStr(ivCriteria(i).Value), ""))
            Next
            vReturnValue = CInt(vCommand.ExecuteScalar())
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowsCounterQuery(ByRef iovErrDescription As String, ivCriteria As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            vReturnValue = RowsCounterQuery(iovErrDescription, _Setup.Database, _Setup.Table, ivCriteria)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    ''' <summary>
    ''' Deletes the rows matching all criteria and returns how many went; at least one criterion is
    ''' required, so this method never issues a DELETE without WHERE.
    ''' </summary>
    Public Function RowsDelete(ByRef iovErrDescription As String, ivDatabaseName As String, ivTableName As String, ivCriteria As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vConnection As SqlConnection = Nothing
        Dim vCommand As SqlCommand = Nothing
        Dim vReturnValue As Integer = 0
        Try
            If String.IsNullOrWhiteSpace(ivDatabaseName) Then Throw New Exception("Database=Nothing")
            If String.IsNullOrWhiteSpace(ivTableName) Then Throw New Exception("Table=Nothing")
            If ivCriteria Is Nothing OrElse ivCriteria.Count = 0 Then Throw New Exception("DatabaseQuery=Nothing")
            'Get the database connection
            Dim vDatabaseConnection As String = DatabaseConnection(iovErrDescription, _Setup.ConnectionType, _Setup.AuthenticationType, _Setup.Server, ivDatabaseName, _Setup.File, _Setup.User, _Setup.Password)
            If Not String.IsNullOrWhiteSpace(iovErrDescription) Then Throw New Exception(iovErrDescription)
            vConnection = New SqlConnection(vDatabaseConnection)
            vConnection.Open()
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then vConnection.ChangeDatabase(ivDatabaseName)
            _Setup.Database = ivDatabaseName
            _Setup.Table = ivTableName
            Dim vSqlQueryTable As String = "DELETE FROM " & QuoteName(ivTableName) & " WHERE "
            For i As Integer = 0 To ivCriteria.Count - 1
                vSqlQueryTable &= QuoteName(ivCriteria(i).Column) & "=@c" & i.ToString & " AND "
            Next
            If vSqlQueryTable.EndsWith("AND ") Then vSqlQueryTable = vSqlQueryTable.Substring(0, vSqlQueryTable.Length - 5)
            vCommand = New SqlCommand(vSqlQueryTable, vConnection)
            For i As Integer = 0 To ivCriteria.Count - 1
                ' As in RowsQuery, values are strings and a missing value becomes "", so NULL
                ' values never match a criterion.
                vCommand.Parameters.AddWithValue("@c" & i.ToString, If(CStr(ivCriteria(i).Value), ""))
            Next
            vReturnValue = vCommand.ExecuteNonQuery()
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        If Not vCommand Is Nothing Then vCommand.Dispose()
        If Not vConnection Is Nothing Then
            vConnection.Close()
            vConnection.Dispose()
        End If
        Return vReturnValue
    End Function

    Public Function RowsDelete(ByRef iovErrDescription As String, ivCriteria As List(Of obj_DatabaseQuery)) As Integer
        iovErrDescription = Nothing
        Dim vReturnValue As Integer = 0
        Try
            vReturnValue = RowsDelete(iovErrDescription, _Setup.Database, _Setup.Table, ivCriteria)
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vReturnValue
    End Function

    '******************************************************************************
    '* FUNCTIONS - Others
    '******************************************************************************
    Public Function IsValid(ivTryConnection As Boolean) As Boolean
        ' Checks that Setup is complete for its connection type: a disabled Setup counts as valid
        ' with no further checks, File needs File, Database and Table, and Server needs Server,
        ' Database and Table. With ivTryConnection True it also lists databases through
        ' DatabaseQuery, which rewrites Setup.Server and replaces DatabaseList.
        Dim vReturn As Boolean
        Try
            'Check if it contains a Setup object
            Dim vErrDescription As String = Nothing
            If _Setup Is Nothing Then Throw New Exception("Setup=Nothing")
            'Check if Setup is enabled
            If Not _Setup.Enabled Then
                vReturn = True
                Exit Try
            End If
            'Check if the connection type is not nothing
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Unset Then Throw New Exception("ConnectionType=Unknow")
            'Check if the file is not nothing and it is possible to open a sql connection
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.File Then
                If _Setup.File Is Nothing Then Throw New Exception("File=Nothing")
                If String.IsNullOrWhiteSpace(_Setup.Database) Then Throw New Exception("Database=Nothing")
                If String.IsNullOrWhiteSpace(_Setup.Table) Then Throw New Exception("Table=Nothing")
                'Check if the database is reachable
                If ivTryConnection Then
                    DatabaseQuery(vErrDescription)
                    If Not String.IsNullOrWhiteSpace(vErrDescription) Then Throw New Exception(vErrDescription)
                End If
                vReturn = True
                Exit Try
            End If
            'Check if the server is not nothing and it is possible to open a sql connection
            If _Setup.ConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then
                If String.IsNullOrWhiteSpace(_Setup.Server) Then Throw New Exception("Server=Nothing")
                If String.IsNullOrWhiteSpace(_Setup.Database) Then Throw New Exception("Database=Nothing")
                If String.IsNullOrWhiteSpace(_Setup.Table) Then Throw New Exception("Table=Nothing")
                'Check if the database is reachable
                If ivTryConnection Then
                    DatabaseQuery(vErrDescription)
                    If Not String.IsNullOrWhiteSpace(vErrDescription) Then Throw New Exception(vErrDescription)
                End If
            End If
            vReturn = True
        Catch ex As Exception
            ' The reason for a failure is dropped; callers get only False.
            vReturn = False
        End Try
        Return vReturn
    End Function

    ''' <summary>
    ''' Passes each account in the service_account column of sys.dm_server_services to
    ''' lib_FileIO.AddDirectorySecurity with FullControl and Allow, for directories the server
    ''' itself reads or writes, such as backup targets or BULK INSERT sources. Returns False without
    ''' changes when the directory is Nothing or absent, the query fails or finds no account; an
    ''' exception partway returns False after earlier accounts were already handled.
    ''' </summary>
    Public Function SetDirectoryPermissions(ivDirectoryInfo As DirectoryInfo) As Boolean
        Try
            'Check the directory
            If ivDirectoryInfo Is Nothing Then Exit Try
            If Not ivDirectoryInfo.Exists Then Exit Try
            'Get the Server Service Accounts
            Dim vErrDescription As String = Nothing
            Dim vServerServices As List(Of String) = SqlVariable(vErrDescription, "service_account")
            If Not String.IsNullOrWhiteSpace(vErrDescription) Then Exit Try
            'Check if the services account exist
            If vServerServices Is Nothing OrElse vServerServices.Count = 0 Then Exit Try
            'Call the method to add SQL Service Account to directory access control
            For i As Integer = 0 To vServerServices.Count - 1
                lib_FileIO.AddDirectorySecurity(ivDirectoryInfo, vServerServices(i), FileSystemRights.FullControl, AccessControlType.Allow)
            Next i
            Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Maps a DataColumn's .NET or SqlTypes type to SQL Server column type text for TableAdd and
    ''' ColumnAdd, appending NOT NULL when AllowDBNull is False. Types not listed, and any
    ''' exception, give Nothing.
    ''' </summary>
    Public Shared Function SqlTypesToString(ivColumn As DataColumn) As String
        Try
            Dim vTypeReturn As String = ""
            ' Types are matched by DataType.Name without the namespace, so System.String and
            ' SqlString both map to nvarchar. Byte maps to varbinary, while SqlByte maps to tinyint.
            If ivColumn.DataType.Name = "SqlBinary" Or ivColumn.DataType.Name = "SqlBytes" Or ivColumn.DataType.Name = "Byte" Then
                vTypeReturn = "binary"
                ' Lengths from 1 to 8000 are written out. The DataColumn default of -1, zero and
                ' larger values fall back to varbinary(MAX), as binary takes no (MAX).
                If ivColumn.MaxLength > 0 And ivColumn.MaxLength <= 8000 Then
                    vTypeReturn &= "(" & ivColumn.MaxLength.ToString & ")"
                Else
                    vTypeReturn = "varbinary(MAX)"
                End If
            ElseIf ivColumn.DataType.Name = "SqlBoolean" Or ivColumn.DataType.Name = "Boolean" Then
                vTypeReturn = "bit"
            ElseIf ivColumn.DataType.Name = "SqlByte" Then
                vTypeReturn = "tinyint"
            ElseIf ivColumn.DataType.Name = "SqlChars" Or ivColumn.DataType.Name = "Char" Then
                vTypeReturn = "char"
                ' Same length rule as binary: char(1) to char(8000), otherwise varchar(MAX).
                If ivColumn.MaxLength > 0 And ivColumn.MaxLength <= 8000 Then
                    vTypeReturn &= "(" & ivColumn.MaxLength.ToString & ")"
                Else
                    vTypeReturn = "varchar(MAX)"
                End If
            ElseIf ivColumn.DataType.Name = "SqlDateTime" Or ivColumn.DataType.Name = "DateTime" Then
                vTypeReturn = "datetime"
            ElseIf ivColumn.DataType.Name = "SqlDecimal" Or ivColumn.DataType.Name = "Decimal" Then
                ' Decimal is fixed at 38 digits with 18 after the point, leaving 20 before it
                ' whatever the column's values.
                vTypeReturn = "numeric(38,18)"
            ElseIf ivColumn.DataType.Name = "SqlDouble" Or ivColumn.DataType.Name = "Double" Then
                vTypeReturn = "float"
            ElseIf ivColumn.DataType.Name = "SqlFileStream" Then
                vTypeReturn = "varbinary"
                ' Lengths from 1 to 8000 are kept; every other value gives varbinary(MAX).
                If ivColumn.MaxLength > 0 And ivColumn.MaxLength <= 8000 Then
                    vTypeReturn &= "(" & ivColumn.MaxLength.ToString & ")"
                Else
                    vTypeReturn &= "(MAX)"
                End If
            ElseIf ivColumn.DataType.Name = "SqlGuid" Or ivColumn.DataType.Name = "Guid" Then
                vTypeReturn = "uniqueidentifier"
            ElseIf ivColumn.DataType.Name = "SqlInt16" Or ivColumn.DataType.Name = "Int16" Then
                vTypeReturn = "smallint"
            ElseIf ivColumn.DataType.Name = "SqlInt32" Or ivColumn.DataType.Name = "Int32" Then
                vTypeReturn = "int"
            ElseIf ivColumn.DataType.Name = "SqlInt64" Or ivColumn.DataType.Name = "Int64" Then
                vTypeReturn = "bigint"
            ElseIf ivColumn.DataType.Name = "SqlMoney" Then
                vTypeReturn = "money"
            ElseIf ivColumn.DataType.Name = "SqlSingle" Or ivColumn.DataType.Name = "Single" Then
                vTypeReturn = "real"
            ElseIf ivColumn.DataType.Name = "SqlString" Or ivColumn.DataType.Name = "String" Then
                vTypeReturn = "nvarchar"
                ' nvarchar allows at most 4000 as a length because each character takes two bytes;
                ' MaxLength 64 gives nvarchar(64), while -1 or Integer.MaxValue gives
                ' nvarchar(MAX).
                If ivColumn.MaxLength > 0 And ivColumn.MaxLength <= 4000 Then
                    vTypeReturn &= "(" & ivColumn.MaxLength.ToString & ")"
                Else
                    vTypeReturn &= "(MAX)"
                End If
            ElseIf ivColumn.DataType.Name = "SqlXml" Then
                vTypeReturn = "xml"
            Else
                vTypeReturn = Nothing
            End If
            ' Example: Int32 with AllowDBNull False gives "int NOT NULL"; an unmapped type stays
            ' Nothing and gets no suffix.
            If Not vTypeReturn Is Nothing AndAlso Not ivColumn.AllowDBNull Then vTypeReturn &= " NOT NULL"
            Return vTypeReturn
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an empty DataTable with one SqlString column per property, in array order, so
    ''' TableAdd creates text columns sized for the strings ToDbQuery produces. Unless
    ''' optSetPrimaryKey is False the first column becomes non-null, unique and the primary key.
    ''' Returns Nothing for a blank name, no properties or any exception.
    ''' </summary>
    Public Shared Function TableFromObject(ivTableName As String, ivProperties() As PropertyInfo, Optional optSetPrimaryKey As Boolean = True) As DataTable
        Try
            'Check the object to convert
            If String.IsNullOrWhiteSpace(ivTableName) Then Exit Try
            If ivProperties Is Nothing OrElse ivProperties.Count = 0 Then Exit Try
            'Create the datatable obj
            Dim vTable As DataTable = New DataTable(ivTableName)
            For i As Integer = 0 To ivProperties.Length - 1
                Dim vColumn As DataColumn = Nothing
                Dim vPropType As Type = ivProperties(i).PropertyType
                If vPropType.IsEnum Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 64
                ElseIf vPropType.IsArray Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 64
                ElseIf vPropType.FullName = "System.String" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 64
                ElseIf vPropType.FullName = "System.Guid" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    ' A Guid's ToString has 36 characters, which fits in 37.
                    vColumn.MaxLength = 37
                ElseIf vPropType.FullName = "System.DateTime" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    ' 34 characters hold ToDbQuery's default date format of 19 characters and
                    ' leave room for longer formats.
                    vColumn.MaxLength = 34
                ElseIf vPropType.FullName = "System.Drawing.Color" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    ' ToDbQuery writes colors as A,R,G,B, at most "255,255,255,255", 15
                    ' characters.
                    vColumn.MaxLength = 16
                ElseIf vPropType.FullName = "System.Byte" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 4
                ElseIf vPropType.FullName = "System.Double" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    ' ToDbQuery caps Double text at 22 characters, within this 24.
                    vColumn.MaxLength = 24
                ElseIf vPropType.FullName = "System.Int32" OrElse vPropType.FullName = "System.Int64" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 16
                ElseIf vPropType.FullName = "System.Boolean" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    ' Boolean text is "True" or "False", at most 5 characters.
                    vColumn.MaxLength = 8
                ElseIf vPropType.FullName.StartsWith("System.Collections.Generic.List") Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 254
                ElseIf vPropType.FullName = "System.Object" Then
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = 8
                Else
                    ' Types not listed above, including nullable value types whose FullName starts
                    ' with System.Nullable, get Integer.MaxValue, which SqlTypesToString turns
                    ' into nvarchar(MAX).
                    vColumn = New DataColumn(ivProperties(i).Name, GetType(SqlTypes.SqlString))
                    vColumn.MaxLength = Integer.MaxValue
                End If
                If Not vColumn Is Nothing Then vTable.Columns.Add(vColumn)
            Next
            'Set the primary key
            If optSetPrimaryKey AndAlso vTable.Columns.Count > 0 Then
                ' AllowDBNull False makes SqlTypesToString add NOT NULL and PrimaryKey makes
                ' TableAdd add PRIMARY KEY. Properties Id As Guid, Name As String and Count As
                ' Integer give [Id] nvarchar(37) NOT NULL PRIMARY KEY, [Name] nvarchar(64),
                ' [Count] nvarchar(16).
                vTable.Columns(0).AllowDBNull = False
                vTable.Columns(0).Unique = True
                vTable.PrimaryKey = {vTable.Columns(0)}
            End If
            Return vTable
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Turns one property value into an obj_DatabaseQuery of property name and text, formatted to
    ''' fit the columns TableFromObject makes. A Nothing value or any exception returns Nothing, so
    ''' callers building a row list must skip or handle those entries.
    ''' </summary>
    Public Shared Function ToDbQuery(ivPropertyInfo As PropertyInfo, ivPropertyValue As Object, Optional optDoubleResolution As Integer = 9, Optional optDateFormat As String = "yyyy/MM/dd HH:mm:ss") As obj_DatabaseQuery
        Try
            'Check if the related value is Nothing
            If ivPropertyValue Is Nothing Then Exit Try
            Dim vStrTmp As String = Nothing 'Definition of the filter string value
            'Check for string, guid and standard types
            If TypeOf ivPropertyValue Is String _
            OrElse TypeOf ivPropertyValue Is Guid _
            OrElse TypeOf ivPropertyValue Is Boolean _
            OrElse TypeOf ivPropertyValue Is Integer _
            OrElse TypeOf ivPropertyValue Is Long _
            OrElse TypeOf ivPropertyValue Is Byte _
            OrElse ivPropertyInfo.PropertyType.IsEnum Then
                ' Enum values give their member name, since the property's declared type is
                ' checked rather than the boxed value; Boolean gives True or False.
                vStrTmp = ivPropertyValue.ToString
            ElseIf TypeOf ivPropertyValue Is Double Then
                Dim dVal As Double = CType(ivPropertyValue, Double)
                vStrTmp = FormatBigNumber(dVal, optDoubleResolution)
                ' Decimals are dropped one at a time until the text fits 22 characters: 1e15 with
                ' 9 decimals is 26 characters, and at 5 decimals it becomes
                ' "1000000000000000.00000", exactly 22.
                While vStrTmp.Length > 22 And optDoubleResolution > 0
                    optDoubleResolution -= 1
                    vStrTmp = FormatBigNumber(dVal, optDoubleResolution)
                End While
                ' Only an integer part longer than 22 characters, such as 1e22, gets here; NaN or
                ' infinity make FormatBigNumber return Nothing, the Length test above throws, and
                ' the method returns Nothing.
                If vStrTmp.Length > 22 Then vStrTmp = "9999999999999999999999"
            ElseIf TypeOf ivPropertyValue Is DateTime Then
                ' The slash and colon in the default format are the current culture's date and
                ' time separators, so the text depends on that culture.
                vStrTmp = CType(ivPropertyValue, DateTime).ToString(optDateFormat)
            ElseIf TypeOf ivPropertyValue Is Drawing.Color Then
                Dim vColor As Drawing.Color = CType(ivPropertyValue, Drawing.Color)
                ' Each channel is written as a decimal byte, so opaque red gives 255,255,0,0.
                vStrTmp = vColor.A.ToString & "," & vColor.R.ToString & "," & vColor.G.ToString & "," & vColor.B.ToString
            ElseIf TypeOf ivPropertyValue Is List(Of String) Then
                vStrTmp = lib_Convert.ToText(CType(ivPropertyValue, List(Of String)))
                ' The list text from lib_Convert.ToText loses its trailing white space.
                If Not String.IsNullOrWhiteSpace(vStrTmp) Then vStrTmp = vStrTmp.TrimEnd
            ElseIf TypeOf ivPropertyValue Is List(Of Integer) Then
                vStrTmp = lib_Convert.ToText(CType(ivPropertyValue, List(Of Integer)))
                If Not String.IsNullOrWhiteSpace(vStrTmp) Then vStrTmp = vStrTmp.TrimEnd
            ElseIf TypeOf ivPropertyValue Is List(Of Guid) Then
                vStrTmp = lib_Convert.ToText(CType(ivPropertyValue, List(Of Guid)))
                If Not String.IsNullOrWhiteSpace(vStrTmp) Then vStrTmp = vStrTmp.TrimEnd
            Else
                vStrTmp = ivPropertyValue.ToString
            End If
            Dim vReturnValue As obj_DatabaseQuery = New obj_DatabaseQuery(ivPropertyInfo.Name, vStrTmp)
            Return vReturnValue
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts names of 1 to 128 characters after trimming that start with a letter or underscore
    ''' and continue with letters, digits, @, $, # or _: "_id2" passes, while "2id" and "Order Date"
    ''' fail. A Nothing name throws on Trim and returns False.
    ''' </summary>
    Public Shared Function IsNameValid(ivColumnName As String) As Boolean
        Try
            Dim vPattern As String = "^[\p{L}_][\p{L}\p{N}@$#_]{0,127}$"
            Dim vResult As Boolean = System.Text.RegularExpressions.Regex.IsMatch(ivColumnName.Trim, vPattern)
            Return vResult
        Catch ex As Exception
            Return False
        End Try
    End Function

    '******************************************************************************
    '* METHODS
    '******************************************************************************
    Friend Shared Function DefaultProperties() As obj_Database
        ' New(False) skips ToDefault, since ToDefault calls this function and would otherwise
        ' recurse without end; the template then receives a fresh Setup and an empty list.
        DefaultProperties = New obj_Database(False) With {
            .Setup = New obj_DatabaseSetup(True),
            .DatabaseList = New List(Of String)
        }
    End Function

    ''' <summary>
    ''' Gives item the Setup and list built by DefaultProperties, replacing any it had; the template
    ''' instance itself is discarded.
    ''' </summary>
    Friend Shared Sub ToDefault(ByRef item As obj_Database)
        With DefaultProperties()
            item.Setup = .Setup
            item.DatabaseList = .DatabaseList
        End With
    End Sub

    ''' <summary>
    ''' Builds a connection string with no database, for server-level work such as listing,
    ''' creating, dropping, backing up and restoring databases and reading server properties. File
    ''' mode connects to the LocalDB instance (LocalDB)\MSSQLLocalDB and ignores ivServer; Server
    ''' mode requires a non-blank server. Windows authentication uses Integrated Security; otherwise
    ''' user and password are inserted as-is, and TrustServerCertificate=True accepts the server's
    ''' certificate without validating it.
    ''' </summary>
    Private Function ServerConnection(ByRef iovErrDescription As String, ivConnectionType As obj_DatabaseSetup.eDBConnectionType, ivAuthenticationType As obj_DatabaseSetup.eDBAuthenticationType, ivServer As String, ivUser As String, ivPassword As String) As String
        iovErrDescription = Nothing
        Dim vConnString As String = Nothing
        Try
            'Check connection type
            If ivConnectionType = obj_DatabaseSetup.eDBConnectionType.Unset Then Throw New Exception("ConnectionType=" & ivConnectionType.ToString)
            If ivAuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Unset Then Throw New Exception("AuthenticationType=" & ivAuthenticationType.ToString)
            'Compose connection string
            If ivConnectionType = obj_DatabaseSetup.eDBConnectionType.File Then
                If ivAuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Windows Then
                    vConnString = "Data Source=(LocalDB)\MSSQLLocalDB;Integrated Security=True;Connect Timeout=30"
                Else
                    vConnString = "Data Source=(LocalDB)\MSSQLLocalDB;User Id=" & ivUser & ";Password=" & ivPassword & ";Connect Timeout=30;TrustServerCertificate=True"
                End If
            ElseIf ivConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then
                If String.IsNullOrWhiteSpace(ivServer) Then Throw New Exception("Server=Nothing")
                If ivAuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Windows Then
                    ' For server dbhost with Windows authentication the result is "Server =
                    ' dbhost;Integrated Security=True;Connect Timeout=30", where the timeout is 30
                    ' seconds.
                    vConnString = "Server = " & ivServer & ";Integrated Security=True;Connect Timeout=30"
                Else
                    vConnString = "Server=" & ivServer & ";User Id=" & ivUser & ";Password=" & ivPassword & ";Connect Timeout=30;TrustServerCertificate=True"
                End If
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vConnString
    End Function

    ''' <summary>
    ''' Same rules as ServerConnection but aimed at one database: File mode attaches ivFile through
    ''' AttachDbFilename, so that file decides the database and ivDatabase is ignored; Server mode
    ''' adds Database=ivDatabase and requires it to be non-blank.
    ''' </summary>
    Private Function DatabaseConnection(ByRef iovErrDescription As String, ivConnectionType As obj_DatabaseSetup.eDBConnectionType, ivAuthenticationType As obj_DatabaseSetup.eDBAuthenticationType, ivServer As String, ivDatabase As String, ivFile As FileInfo, ivUser As String, ivPassword As String) As String
        iovErrDescription = Nothing
        Dim vConnString As String = Nothing
        Try
            'Check connection type
            If ivConnectionType = obj_DatabaseSetup.eDBConnectionType.Unset Then Throw New Exception("ConnectionType=" & ivConnectionType.ToString)
            If ivAuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Unset Then Throw New Exception("AuthenticationType=" & ivAuthenticationType.ToString)
            'Compose connection string
            If ivConnectionType = obj_DatabaseSetup.eDBConnectionType.File Then
                If ivFile Is Nothing Then Throw New Exception("File=Nothing")
                If ivAuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Windows Then
                    ' The file path sits between apostrophes inside the connection string, e.g.
                    ' AttachDbFilename='D:\Db\Sales.mdf'.
                    vConnString = "Data Source=(LocalDB)\MSSQLLocalDB;AttachDbFilename='" & ivFile.FullName & "';Integrated Security=True;Connect Timeout=30"
                Else
                    vConnString = "Data Source=(LocalDB)\MSSQLLocalDB;AttachDbFilename='" & ivFile.FullName & "';User Id=" & ivUser & ";Password=" & ivPassword & ";Connect Timeout=30;TrustServerCertificate=True"
                End If
            ElseIf ivConnectionType = obj_DatabaseSetup.eDBConnectionType.Server Then
                If String.IsNullOrWhiteSpace(ivServer) Then Throw New Exception("Server=Nothing")
                If String.IsNullOrWhiteSpace(ivDatabase) Then Throw New Exception("Database=Nothing")
                If ivAuthenticationType = obj_DatabaseSetup.eDBAuthenticationType.Windows Then
                    vConnString = "Server = " & ivServer & "; Database=" & ivDatabase & ";Integrated Security=True;Connect Timeout=30"
                Else
                    vConnString = "Server=" & ivServer & ";Database=" & ivDatabase & ";User Id=" & ivUser & ";Password=" & ivPassword & ";Connect Timeout=30;TrustServerCertificate=True"
                End If
            End If
        Catch ex As Exception
            iovErrDescription = ex.Message
        End Try
        Return vConnString
    End Function

    ''' <summary>
    ''' Formats a Double as plain fixed-point text with the invariant "." and exactly resolution
    ''' decimals, cutting extra digits off rather than rounding. NaN and infinity return Nothing.
    ''' </summary>
    Private Shared Function FormatBigNumber(value As Double, resolution As Integer, Optional thousands_separator As Boolean = False, Optional trailing_zeros As Boolean = True) As String
        Try
            'Check for infinite values
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Exit Try
            'Get the canonic representation of a floating point number
            'NOTE: "F99" could lead to numeric rounding but it is required here in order to avoid exponential presentation
            Dim num_str As String = value.ToString("F99", Globalization.CultureInfo.InvariantCulture).TrimEnd("0"c).TrimEnd("."c)
            'Parse number
            Dim int_part As String, frac_part As String = ""
            ' The F99 text has trailing zeros and then a bare point trimmed: 1.5 gives "1.5", 100
            ' gives "100", 0 gives "0".
            If num_str.Contains("."c) Then
                Dim parts As String() = num_str.Split("."c)
                int_part = parts(0)
                If parts.Length > 1 Then frac_part = parts(1)
            Else
                int_part = num_str
            End If
            'Handle integer part
            If thousands_separator AndAlso int_part.Length > 3 Then int_part = Long.Parse(int_part).ToString("#,##0")
            'Handle fraction part
            If resolution = 0 Then
                ' Resolution 0 drops the fraction and its point, so 12.75 gives "12".
                frac_part = ""
            Else
                ' Truncation, not rounding: 1.25 with resolution 1 gives "1.2". With
                ' trailing_zeros, 1.5 with resolution 3 is padded to "1.500".
                If frac_part.Length > resolution Then frac_part = frac_part.Substring(0, resolution)
                'Handle trailing zeros
                If trailing_zeros Then frac_part = frac_part.PadRight(resolution, "0"c)
            End If
            'Format number string
            Dim result As String = int_part
            ' The invariant culture's decimal separator is always ".", so the text does not depend
            ' on the machine's culture.
            If frac_part.Length > 0 Then result &= Globalization.CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator & frac_part
            'Check for [.xxxx] instead of [0.xxxx]
            If result.StartsWith(".") Then result = "0" & result
            Return result
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Called by IsConnected before any connection is tried; a host that does not answer ping fails
    ''' that check even if SQL Server is running on it.
    ''' </summary>
    Private Function PingServidor(ivServer As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(ivServer) Then Exit Try
            Dim vObjPing As Ping = New Ping
            ' Only the host is pinged, without a named instance (host\instance) or a port
            ' (host,port). Send waits up to 1000 ms. A timeout, an unknown host or any exception
            ' all return False.
            If vObjPing.Send(ivServer.Split("\"c, ","c)(0), 1000).Status = IPStatus.Success Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Brackets an identifier and doubles any ']' inside, so the name cannot end the bracket early:
    ''' a]b becomes [a]]b], and Nothing becomes []. Table, column and database names placed into SQL
    ''' text go through here because identifiers cannot be sent as parameters.
    ''' </summary>
    Private Shared Function QuoteName(ivName As String) As String
        Return "[" & If(ivName, "").Replace("]", "]]") & "]"
    End Function
End Class
