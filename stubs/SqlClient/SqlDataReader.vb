' Stand-in for Microsoft.Data.SqlClient, handing on to SQLite (Mono.Data.Sqlite): the reader and the
' adapter over the rows SQLite returns.
Namespace Microsoft.Data.SqlClient

    Public NotInheritable Class SqlDataReader
        Implements IDisposable

        Private ReadOnly _inner As DbDataReader
        Private ReadOnly _owner As IDisposable

        Friend Sub New(inner As DbDataReader, owner As IDisposable)
            _inner = inner
            _owner = owner
        End Sub

        Public Function Read() As Boolean
            Try
                Return _inner.Read
            Catch ex As SqliteException
                Throw New SqlException(ex.Message.Split({ChrW(10)}, StringSplitOptions.RemoveEmptyEntries).Last.Trim, ex)
            End Try
        End Function

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _inner.FieldCount
            End Get
        End Property

        Default Public ReadOnly Property Item(i As Integer) As Object
            Get
                Return _inner.GetValue(i)
            End Get
        End Property

        Public Function GetName(i As Integer) As String
            Return _inner.GetName(i)
        End Function

        Public Function GetString(i As Integer) As String
            Return _inner.GetString(i)
        End Function

        Public Function GetValue(i As Integer) As Object
            Return _inner.GetValue(i)
        End Function

        ''' <summary>The value as SQLite holds it (SQL Server would give its SqlTypes value).</summary>
        Public Function GetSqlValue(i As Integer) As Object
            Return _inner.GetValue(i)
        End Function

        Friend Function GetFieldType(i As Integer) As Type
            Return _inner.GetFieldType(i)
        End Function

        Public Sub Close()
            _inner.Close()
            If _owner IsNot Nothing Then _owner.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public NotInheritable Class SqlDataAdapter
        Implements IDisposable

        Public Sub New()
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
            SelectCommand = New SqlCommand(selectCommandText, selectConnection)
        End Sub

        Public Property SelectCommand As SqlCommand

        ''' <summary>Adds the columns the table lacks and the rows; opens and closes a closed connection.</summary>
        Public Function Fill(dataTable As DataTable) As Integer
            Dim vConnection As SqlConnection = SelectCommand.Connection
            Dim vOpened As Boolean = Not vConnection.IsOpen
            If vOpened Then vConnection.Open()
            Dim vCount As Integer = 0
            Try
                Using vReader As SqlDataReader = SelectCommand.ExecuteReader
                    For i As Integer = 0 To vReader.FieldCount - 1
                        If Not dataTable.Columns.Contains(vReader.GetName(i)) Then dataTable.Columns.Add(vReader.GetName(i), vReader.GetFieldType(i))
                    Next
                    While vReader.Read
                        Dim vRow As DataRow = dataTable.NewRow
                        For i As Integer = 0 To vReader.FieldCount - 1
                            vRow(vReader.GetName(i)) = vReader.GetValue(i)
                        Next
                        ' Rows are always appended. If the table has a primary key, the library's
                        ' Fill would refresh a row whose key matches, while here a duplicate key
                        ' makes Rows.Add throw.
                        dataTable.Rows.Add(vRow)
                        vCount += 1
                    End While
                End Using
            Finally
                If vOpened Then vConnection.Close()
            End Try
            Return vCount
        End Function

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Return Fill(If(dataSet.Tables.Contains(srcTable), dataSet.Tables(srcTable), dataSet.Tables.Add(srcTable)))
        End Function

        ''' <summary>
        ''' An empty body in this stub; the adapter holds nothing to free.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
