''' <summary>
''' obj_Database against the SQL Server stand-in (stubs/SqlClient, SQLite files): each test gets its own
''' server folder through SQLCLIENT_STANDIN_ROOT.
''' </summary>
Public Class DatabaseTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own server folder.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath, "lsdb_" & Guid.NewGuid.ToString("N"))

    Public Sub New()
        ' The variable is process-wide. It is set before any obj_Database is made, and the tests
        ' of this class run one after another.
        Environment.SetEnvironmentVariable("SQLCLIENT_STANDIN_ROOT", _root)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Removing the folder drops every database, file and backup the test created.
        If Directory.Exists(_root) Then Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' The table has an Integer primary key Id and a Name of at most 64 characters, so the tests
    ''' can update by key.
    ''' </summary>
    Private Shared Function Shoes() As DataTable
        Dim table As New DataTable("Shoes")
        table.Columns.Add("Id", GetType(Integer))
        table.Columns.Add(New DataColumn("Name", GetType(String)) With {.MaxLength = 64})
        table.PrimaryKey = {table.Columns(0)}
        Return table
    End Function

    Private Shared Function Row(id As Integer, name As String) As List(Of obj_DatabaseQuery)
        ' Each column is paired with its value as text, so Id is passed as its string.
        Return New List(Of obj_DatabaseQuery) From {New obj_DatabaseQuery("Id", id.ToString), New obj_DatabaseQuery("Name", name)}
    End Function

    ' A server "localhost" (Windows login) holding the database Shop with the table Shoes.
    Private Shared Function ShopWithShoes() As obj_Database
        Dim err As String = Nothing
        Dim db As New obj_Database("localhost")
        ' DatabaseAdd reports 1 when the database is there.
        Assert.Equal(1, db.DatabaseAdd(err, "Shop"))
        Assert.Null(err)
        ' TableAdd reports -1 on success and 0 on failure, as the repeated add later shows.
        Assert.Equal(-1, db.TableAdd(err, "Shop", Shoes()))
        Assert.Null(err)
        Return db
    End Function

    <Fact>
    Public Sub Databases_AddQueryAndDelete()
        Dim err As String = Nothing
        Using db As New obj_Database("localhost")
            Assert.True(db.IsConnected(err), err)
            Assert.Equal(1, db.DatabaseAdd(err, "Shop"))
            ' Adding an existing database again still reports 1, not an error.
            Assert.Equal(1, db.DatabaseAdd(err, "Shop"))
            ' AddRange counts every name handed in, including Shop, which already exists.
            Assert.Equal(2, db.DatabaseAddRange(err, New List(Of String) From {"Shop", "Factory"}))
            ' The order of DatabaseQuery is not relied on, so the names are sorted first.
            Assert.Equal({"Factory", "Shop"}, db.DatabaseQuery(err).OrderBy(Function(n) n))
            Assert.True(Directory.Exists(db.ServerProperty(err, "InstanceDefaultDataPath")))
            Assert.True(db.DatabaseSize(err, "Shop") >= 0, err)
            ' The size of a database that does not exist comes back as NaN.
            Assert.True(Double.IsNaN(db.DatabaseSize(err, "Nowhere")))
            Assert.True(db.DatabaseDelete(err, "Factory"), err)
            Assert.Equal({"Shop"}, db.DatabaseQuery(err))
            Assert.Null(err)
        End Using
        ' A named instance is reached through its host.
        Using db As New obj_Database("localhost\SQLEXPRESS")
            Assert.True(db.IsConnected(err), err)
        End Using
    End Sub

    <Fact>
    Public Sub Tables_AddSelectRenameAndDelete()
        Dim err As String = Nothing
        Using db = ShopWithShoes()
            ' The overloads without database or table names work on those named by an earlier call
            ' on the same object.
            Assert.Equal({"Shoes"}, db.TablesQuery(err, "Shop"))
            Assert.Equal(1, db.RowInsert(err, "Shop", "Shoes", Row(1, "Oxford")))
            Dim table = db.TableSelect(err, "Shop", "Shoes")
            Assert.Null(err)
            Assert.Equal({"Id", "Name"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
            Assert.Equal("Oxford", table.Rows(0)("Name"))
            Assert.True(db.TableRename(err, "Shop", "Shoes", "Boots"), err)
            ' Without a database name, TablesQuery lists the tables of Shop, now holding the
            ' renamed table.
            Assert.Equal({"Boots"}, db.TablesQuery(err))
            ' The old name is gone, so the select fails and leaves its message in err.
            db.TableSelect(err, "Shop", "Shoes")
            Assert.NotNull(err)
            ' After the rename the name Shoes is free, so the first add succeeds (-1) and the
            ' second fails (0 with err).
            Assert.Equal(-1, db.TableAdd(err, "Shop", Shoes()))
            Assert.Equal(0, db.TableAdd(err, "Shop", Shoes()))
            Assert.NotNull(err)
            Assert.Equal(1, db.TableDelete(err, "Shop", "Boots"))
            Assert.Equal({"Shoes"}, db.TablesQuery(err, "Shop"))
        End Using
        ' Byte and Char columns get a valid T-SQL type, Decimal columns keep their fractions.
        Assert.Equal("varbinary(MAX)", obj_Database.SqlTypesToString(New DataColumn("Sole", GetType(Byte))))
        Assert.Equal("varchar(MAX)", obj_Database.SqlTypesToString(New DataColumn("Size", GetType(Char))))
        ' numeric(38,18) keeps 38 digits in all, 18 of them after the point.
        Assert.Equal("numeric(38,18)", obj_Database.SqlTypesToString(New DataColumn("Price", GetType(Decimal))))
    End Sub

    <Fact>
    Public Sub Columns_AddAndQuery()
        Dim err As String = Nothing
        Using db = ShopWithShoes()
            ' ColumnAdd reports -1 on success; the next call without names adds to Shop.Shoes
            ' again.
            Assert.Equal(-1, db.ColumnAdd(err, "Shop", "Shoes", New DataColumn("Size", GetType(Double))))
            Assert.Equal(-1, db.ColumnAdd(err, New DataColumn("Notes", GetType(String))))
            Dim columns = db.ColumnsQuery(err)
            Assert.Null(err)
            ' New columns follow the existing ones in the order they were added.
            Assert.Equal({"Id", "Name", "Size", "Notes"}, columns.Select(Function(c) c.ColumnName))
            Assert.Equal(GetType(Double), columns(2).DataType)
            ' Adding a column to an unknown table reports 0 and an error text.
            Assert.Equal(0, db.ColumnAdd(err, "Shop", "Nowhere", New DataColumn("Size", GetType(Double))))
            Assert.NotNull(err)
        End Using
    End Sub

    <Fact>
    Public Sub Rows_InsertUpdateQueryAndDelete()
        Dim err As String = Nothing
        Using db = ShopWithShoes()
            Assert.Equal(1, db.RowInsert(err, "Shop", "Shoes", Row(1, "Oxford")))
            ' Without names, RowInsert goes to the Shop.Shoes table named by the previous call.
            Assert.Equal(1, db.RowInsert(err, Row(2, "Derby")))
            ' Id 1 exists, so this call updates its Name to Brogue; Id 3 does not, so the next
            ' call inserts it. Both report one row.
            Assert.Equal(1, db.RowInsertOrUpdate(err, Row(1, "Brogue")))
            Assert.Equal(1, db.RowInsertOrUpdate(err, Row(3, "Loafer")))
            Dim found = db.RowsQuery(err, "Shop", "Shoes", New List(Of obj_DatabaseQuery) From {New obj_DatabaseQuery("Id", "1")})
            ' Each row comes back as an object array, with Id as an Integer.
            Assert.Equal({CObj(1), "Brogue"}, found.Single)
            Assert.Equal(3, db.RowsCounterQuery(err))
            ' RowsGetTop sorts ascending by Id and takes 2 (1, 2); RowsGetBottom sorts descending
            ' (3, 2).
            Assert.Equal({1, 2}, db.RowsGetTop(err, "Id", 2).Select(Function(r) CInt(r(0))))
            Assert.Equal({3, 2}, db.RowsGetBottom(err, "Id", 2).Select(Function(r) CInt(r(0))))
            ' Rows can be matched on any column; here on Name.
            Assert.Equal(1, db.RowsDelete(err, "Shop", "Shoes", New List(Of obj_DatabaseQuery) From {New obj_DatabaseQuery("Name", "Derby")}))
            Assert.Null(err)
            Assert.Equal(1, db.RowsCounterQuery(err, New List(Of obj_DatabaseQuery) From {New obj_DatabaseQuery("Name", "Loafer")}))
            ' After Derby is deleted, only Brogue and Loafer remain, in Id order.
            Assert.Equal({"Brogue", "Loafer"}, db.RowsGetAll(err).Select(Function(r) CStr(r(1))))
            ' The error text comes back to the caller (ByRef).
            Assert.Equal(0, db.RowsDelete(err, "Shop", "Nowhere", Row(1, "Brogue")))
            Assert.NotNull(err)
            Assert.Equal(0, db.RowsCounterQuery(err, "Shop", "Nowhere", Row(1, "Brogue")))
            Assert.NotNull(err)
        End Using
        ' A Double's text keeps the period under a culture with a decimal comma.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' TotalDays is a Double property. Its value is written with a period and nine
            ' decimals, so 42.5 becomes "42.500000000".
            Assert.Equal("42.500000000", obj_Database.ToDbQuery(GetType(TimeSpan).GetProperty("TotalDays"), 42.5).Value)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub Rows_LoadInBatchesAndFromAFile()
        Dim err As String = Nothing
        Using db = ShopWithShoes()
            ' Every name holds an apostrophe, which must survive the insert, and the count must
            ' cover all 1500 rows.
            Dim rows = Enumerable.Range(1, 1500).Select(Function(i) Row(i, "Last '" & i.ToString)).ToList
            Assert.Equal(1500, db.RowInsertRange(err, "Shop", "Shoes", rows))
            ' The highest Id is 1500, so the bottom row carries that row's name.
            Assert.Equal("Last '1500", db.RowsGetBottom(err, "Id", 1).Single()(1))
            Dim csv = Path.Combine(Path.GetTempPath, "lsdb_" & Guid.NewGuid.ToString("N") & ".csv")
            ' The file has a header line and two data lines, with ";" between fields and LF at
            ' each line end.
            File.WriteAllText(csv, "Id;Name" & vbLf & "2001;Chelsea" & vbLf & "2002;Monk" & vbLf)
            Try
                ' Fields split on ";" and rows on the "\n" text. Starting at row 2 leaves the
                ' header out, so two rows are loaded.
                Assert.Equal(2, db.RowAddFile(err, "Shop", "Shoes", New FileInfo(csv), ";", "\n", 2))
            Finally
                File.Delete(csv)
            End Try
            ' The 1500 inserted rows plus the 2 rows from the file give 1502.
            Assert.Equal(1502, db.RowsCounterQuery(err))
            Assert.Null(err)
        End Using
    End Sub

    <Fact>
    Public Sub Databases_BackupAndRestoreBringBackTheRows()
        Dim err As String = Nothing
        ' Keeping the backups under the test's root lets Dispose remove them.
        Dim folder As New DirectoryInfo(Path.Combine(_root, "backups"))
        Using db = ShopWithShoes()
            db.RowInsert(err, "Shop", "Shoes", Row(1, "Oxford"))
            db.RowInsert(err, "Shop", "Shoes", Row(2, "Derby"))
            ' DatabaseBackup writes "<database>.bak" into the folder given.
            Assert.True(db.DatabaseBackup(err, "Shop", folder), err)
            Assert.True(File.Exists(Path.Combine(folder.FullName, "Shop.bak")))
            ' Dropping the table shows that the restore, not the old data, brings the rows back.
            Assert.Equal(1, db.TableDelete(err, "Shop", "Shoes"))
            Assert.True(db.DatabaseRestore(err, "Shop", folder), err)
            Assert.Equal({"Oxford", "Derby"}, db.RowsGetAll(err, "Shop", "Shoes").Select(Function(r) CStr(r(1))))
            ' A folder with no backup makes the restore fail with an error text.
            Assert.False(db.DatabaseRestore(err, "Shop", New DirectoryInfo(Path.Combine(_root, "none"))))
            Assert.NotNull(err)
        End Using
    End Sub

    <Fact>
    Public Sub FileMode_KeepsTheDatabaseInItsFile()
        Dim err As String = Nothing
        Dim mdf As New FileInfo(Path.Combine(_root, "data", "Shop.mdf"))
        ' A file database made with a login uses Server authentication.
        Using db As New obj_Database(mdf, "sa", "secret")
            Assert.Equal(obj_DatabaseSetup.eDBAuthenticationType.Server, db.Setup.AuthenticationType)
            ' Made from a file, DatabaseAdd reports -1 rather than the 1 seen for a named
            ' database.
            Assert.Equal(-1, db.DatabaseAdd(err, mdf, "Shop"))
            Assert.True(File.Exists(mdf.FullName), err)
            Assert.Equal(-1, db.TableAdd(err, "Shop", Shoes()))
            Assert.Equal(1, db.RowInsert(err, "Shop", "Shoes", Row(7, "Oxford")))
            Assert.Equal({"Shoes"}, db.TablesQuery(err))
            Assert.Equal(1, db.RowsCounterQuery(err))
            Assert.Contains("Shop", db.DatabaseQuery(err))
            ' Deleting the database also removes its file.
            Assert.True(db.DatabaseDelete(err, "Shop"), err)
            Assert.False(File.Exists(mdf.FullName))
        End Using
    End Sub

    <Fact>
    Public Sub Setup_XmlNeedsDatabaseAndTable()
        ' Both a server setup and a file setup must keep the same rule.
        For Each setup In {New obj_DatabaseSetup("localhost"), New obj_DatabaseSetup(New FileInfo(Path.Combine(_root, "Shop.mdf")))}
            Dim back As obj_DatabaseSetup = Nothing
            setup.Database = "Shop"
            ' With only Database set, the XML does not parse back; a Table is needed as well.
            Assert.False(obj_DatabaseSetup.ParseXML(setup.ToXML(Nothing), back, Nothing))
            setup.Table = "Shoes"
            Assert.True(obj_DatabaseSetup.ParseXML(setup.ToXML(Nothing), back, Nothing))
            ' After a full round trip, the parsed setup matches the original.
            Assert.True(setup.IsEqual(back))
        Next
    End Sub
End Class
