' Stand-in for Microsoft.Data.SqlClient, handing on to SQLite (Mono.Data.Sqlite): a folder stands for each
' server and one SQLite file for each of its databases. Only the members lib.net's obj_Database calls.
Namespace Microsoft.Data.SqlClient

    ''' <summary>
    ''' Where the stand-in keeps its servers: under <see cref="Root"/>, one folder per server name (the
    ''' connection string's Server or Data Source, lower case; "", ".", "(local)" and "127.0.0.1" are
    ''' "localhost"). A database is the SQLite file "name.mdf" in that folder, or the file that "name.link"
    ''' there names (CREATE DATABASE ... FILENAME = '...').
    ''' </summary>
    Public NotInheritable Class SqlClientStandIn
        Private Sub New()
        End Sub

        Private Shared _root As String

        ''' <summary>The folder of all servers: the value set here, else the environment variable
        ''' SQLCLIENT_STANDIN_ROOT, else "SqlClientStandIn" in the temp folder.</summary>
        Public Shared Property Root As String
            Get
                If Not String.IsNullOrWhiteSpace(_root) Then Return _root
                Dim vEnv As String = Environment.GetEnvironmentVariable("SQLCLIENT_STANDIN_ROOT")
                Return If(String.IsNullOrWhiteSpace(vEnv), Path.Combine(Path.GetTempPath, "SqlClientStandIn"), vEnv)
            End Get
            Set(value As String)
                _root = value
            End Set
        End Property

        ''' <summary>The folder that stands for the server, made when missing.</summary>
        Public Shared Function ServerFolder(server As String) As String
            Dim vName As String = If(server, "").Trim.ToLowerInvariant
            If vName = "" OrElse vName = "." OrElse vName = "(local)" OrElse vName = "127.0.0.1" Then vName = "localhost"
            Dim vFolder As String = Path.Combine(Root, SafeName(vName))
            Directory.CreateDirectory(vFolder)
            Return vFolder
        End Function

        Friend Shared Function SafeName(name As String) As String
            For Each c As Char In Path.GetInvalidFileNameChars.Concat({"\"c, ":"c})
                name = name.Replace(c, "_"c)
            Next
            Return name
        End Function

        Friend Shared Function LinkFile(serverFolder As String, name As String) As String
            Return Path.Combine(serverFolder, SafeName(name) & ".link")
        End Function

        ''' <summary>The SQLite file of a database: the path its link names, else name.mdf.</summary>
        Friend Shared Function DatabaseFile(serverFolder As String, name As String) As String
            Dim vLink As String = LinkFile(serverFolder, name)
            If File.Exists(vLink) Then Return File.ReadAllText(vLink).Trim
            Return Path.Combine(serverFolder, SafeName(name) & ".mdf")
        End Function

        ''' <summary>The names of the databases on a server whose file is there.</summary>
        Friend Shared Function Databases(serverFolder As String) As List(Of String)
            Return Directory.GetFiles(serverFolder).
                Where(Function(f) Path.GetExtension(f) = ".mdf" OrElse Path.GetExtension(f) = ".link").
                Select(Function(f) Path.GetFileNameWithoutExtension(f)).
                Where(Function(n) File.Exists(DatabaseFile(serverFolder, n))).
                Distinct.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList
        End Function
    End Class

    ''' <summary>A session on a server folder: master (an in-memory SQLite database that only sees the
    ''' catalog) or one database's SQLite file, by Database/Initial Catalog, ChangeDatabase or
    ''' AttachDbFilename. User and password are not checked.</summary>
    Public NotInheritable Class SqlConnection
        Implements IDisposable

        Private ReadOnly _server As String
        Private ReadOnly _database As String
        Private ReadOnly _attachFile As String
        Private _sqlite As SqliteConnection
        Private _open As Boolean
        Friend ServerPath As String
        Friend CurrentDatabase As String
        Friend CatalogAttached As Boolean

        Public Sub New(connectionString As String)
            Dim vBuilder As New DbConnectionStringBuilder With {.ConnectionString = connectionString}
            _server = Key(vBuilder, "Server", "Data Source", "Address", "Addr", "Network Address")
            _database = Key(vBuilder, "Database", "Initial Catalog")
            _attachFile = Key(vBuilder, "AttachDbFilename", "Initial File Name")
        End Sub

        Private Shared Function Key(builder As DbConnectionStringBuilder, ParamArray names() As String) As String
            Dim vValue As Object = Nothing
            For Each vName As String In names
                If builder.TryGetValue(vName, vValue) AndAlso Not String.IsNullOrWhiteSpace(CStr(vValue)) Then Return CStr(vValue).Trim
            Next
            Return Nothing
        End Function

        Public Sub Open()
            If _open Then Throw New InvalidOperationException("The connection was not closed. The connection's current state is open.")
            ServerPath = SqlClientStandIn.ServerFolder(_server)
            If _attachFile IsNot Nothing Then
                If Not File.Exists(_attachFile) Then Throw New SqlException($"An attempt to attach an auto-named database for file {_attachFile} failed. The file cannot be opened.")
                Use(Path.GetFileNameWithoutExtension(_attachFile), _attachFile)
            Else
                Use(If(_database, "master"))
            End If
            _open = True
        End Sub

        Public Sub ChangeDatabase(database As String)
            If Not _open Then Throw New InvalidOperationException("Invalid operation. The connection is closed.")
            Use(database)
        End Sub

        ' Points the session at master (in memory) or at the database's SQLite file.
        Private Sub Use(name As String, Optional dbFile As String = Nothing)
            If dbFile Is Nothing AndAlso Not String.Equals(name, "master", StringComparison.OrdinalIgnoreCase) Then
                dbFile = SqlClientStandIn.DatabaseFile(ServerPath, name)
                If Not File.Exists(dbFile) Then Throw New SqlException($"Cannot open database ""{name}"" requested by the login. The login failed.")
            End If
            Release()
            _sqlite = New SqliteConnection("Data Source=" & If(dbFile, ":memory:"))
            _sqlite.Open()
            CurrentDatabase = If(dbFile Is Nothing, Nothing, name)
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return _open
            End Get
        End Property

        Friend ReadOnly Property Sqlite As SqliteConnection
            Get
                If Not _open Then Throw New InvalidOperationException("The command requires an open and available Connection. The connection's current state is closed.")
                Return _sqlite
            End Get
        End Property

        Private Sub Release()
            If _sqlite IsNot Nothing Then _sqlite.Dispose()
            _sqlite = Nothing
            CatalogAttached = False
        End Sub

        Public Sub Close()
            Release()
            _open = False
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>Every error the server (here SQLite or the server folder) reports.</summary>
    Public NotInheritable Class SqlException
        Inherits DbException

        Friend Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
