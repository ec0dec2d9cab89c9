''' <summary>
''' Runs SqlHelper against the People table (Anna with Id 1 and Age 30, Ben with Id 2 and a NULL
''' Age) that StandInFixture creates once and shares across the "StandIn" collection. The tests
''' check the rows and values that GetReader, GetDataSet, ExecuteScalar and ExecuteNonQuery return,
''' and who owns a passed SqlConnection: it is closed after use or failure unless a final True asks
''' for it to stay open. The People rows are only read, while the Orders table is created and
''' changed in the same shared database.
''' </summary>
<Collection("StandIn")>
Public Class SqlHelperTests
    Private ReadOnly connectionString As String

    Public Sub New(fixture As StandInFixture)
        ' The connection string comes from the collection fixture, so every test here uses the
        ' same server and data.
        connectionString = fixture.ConnectionString
    End Sub

    <Fact>
    Public Sub GetReaderReadsTheRowsOfAParameterizedSelect()
        ' Id >= 1 matches both rows and ORDER BY Id returns Anna and then Ben, and the third Read
        ' returning False shows there are exactly two rows.
        Using reader = SqlHelper.GetReader(connectionString, "SELECT Id, Name FROM People WHERE Id >= @min ORDER BY Id", {New SqlParameter("@min", 1)})
            Assert.True(reader.Read())
            Assert.Equal(Of Object)(1, reader("Id"))
            Assert.Equal(Of Object)("Anna", reader("Name"))
            Assert.True(reader.Read())
            Assert.Equal(Of Object)("Ben", reader("Name"))
            Assert.False(reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheReaderClosesTheConnectionUnlessLeftOpen()
        ' The connection is passed closed, and GetReader opens it, so closing the reader must
        ' close it again.
        Dim conn As New SqlConnection(connectionString)
        Dim reader = SqlHelper.GetReader(conn, "SELECT Name FROM People WHERE Id = @id", New List(Of SqlParameter) From {New SqlParameter("@id", 2)})
        Assert.True(reader.Read())
        reader.Close()
        Assert.Equal(ConnectionState.Closed, conn.State)

        Dim cmd As New SqlCommand("SELECT Name FROM People")
        ' With True, the connection stays open after the reader is closed, so the test closes it
        ' itself.
        reader = SqlHelper.GetReader(conn, cmd, True)
        reader.Close()
        Assert.Equal(ConnectionState.Open, conn.State)
        conn.Close()
    End Sub

    <Fact>
    Public Sub BadSqlThrowsAndClosesThePassedConnectionUnlessLeftOpen()
        Dim conn As New SqlConnection(connectionString)
        ' Even when the SQL fails, the passed connection ends up Closed, but with True it stays
        ' Open and the caller must close it.
        Assert.Throws(Of SqlException)(Function() SqlHelper.GetReader(conn, "SELECT * FROM NoSuchTable", New SqlParameter() {}))
        Assert.Equal(ConnectionState.Closed, conn.State)

        Assert.Throws(Of SqlException)(Function() SqlHelper.GetReader(conn, "SELECT * FROM NoSuchTable", New SqlParameter() {}, True))
        Assert.Equal(ConnectionState.Open, conn.State)
        conn.Close()

        ' GetDataSet, ExecuteScalar and ExecuteNonQuery follow the same rule on failure when the
        ' last argument is left out.
        Assert.Throws(Of SqlException)(Function() SqlHelper.GetDataSet(conn, "SELECT * FROM NoSuchTable", New SqlParameter() {}))
        Assert.Equal(ConnectionState.Closed, conn.State)
        Assert.Throws(Of SqlException)(Function() SqlHelper.ExecuteScalar(conn, "SELECT * FROM NoSuchTable", New SqlParameter() {}))
        Assert.Equal(ConnectionState.Closed, conn.State)
        Assert.Throws(Of SqlException)(Function() SqlHelper.ExecuteNonQuery(conn, "DELETE FROM NoSuchTable", New SqlParameter() {}))
        Assert.Equal(ConnectionState.Closed, conn.State)
    End Sub

    <Fact>
    Public Sub GetDataSetFillsOneTableABatchResult()
        Dim conn As New SqlConnection(connectionString)
        ' A batch of two SELECTs fills two tables named "Table" and "Table1": the first holds both
        ' Ids, and the second holds Anna's row for @id 1.
        Dim ds = SqlHelper.GetDataSet(conn, "SELECT Id FROM People; SELECT Name FROM People WHERE Id = @id", {New SqlParameter("@id", 1)})
        Assert.Equal(2, ds.Tables("Table").Rows.Count)
        Assert.Equal(Of Object)("Anna", ds.Tables("Table1").Rows(0)("Name"))
        Assert.Equal(ConnectionState.Closed, conn.State)

        SqlHelper.GetDataSet(conn, "SELECT Id FROM People", New List(Of SqlParameter), True)
        Assert.Equal(ConnectionState.Open, conn.State)
        conn.Close()
    End Sub

    <Fact>
    Public Sub ExecuteScalarGivesTheFirstValueNothingOrDBNull()
        ' ExecuteScalar returns the first column of the first row, so Ben's Name rather than his
        ' Id. No row gives Nothing, while a NULL column gives DBNull.Value, which keeps the two
        ' cases apart.
        Assert.Equal(Of Object)(2, SqlHelper.ExecuteScalar(connectionString, "SELECT COUNT(*) FROM People", New SqlParameter() {}))
        Assert.Equal(Of Object)("Ben", SqlHelper.ExecuteScalar(connectionString, "SELECT Name, Id FROM People WHERE Id = @id", {New SqlParameter("@id", 2)}))
        Assert.Null(SqlHelper.ExecuteScalar(connectionString, "SELECT Name FROM People WHERE Id = @id", {New SqlParameter("@id", 99)}))
        Assert.Same(DBNull.Value, SqlHelper.ExecuteScalar(connectionString, "SELECT Age FROM People WHERE Id = @id", {New SqlParameter("@id", 2)}))
    End Sub

    <Fact>
    Public Sub ExecuteNonQueryGivesRowsAffectedAndStoresNoValueAsNull()
        Dim shipped As Date? = Nothing
        SqlHelper.ExecuteNonQuery(connectionString, "CREATE TABLE Orders (Id INT, Amount DECIMAL(10,2), Shipped DATETIME)", New SqlParameter() {})
        ' DBNullOrValue turns the Shipped value that has no value into DBNull, so the column is
        ' stored as NULL.
        Dim inserted = SqlHelper.ExecuteNonQuery(connectionString, "INSERT INTO Orders (Id, Amount, Shipped) VALUES (@id, @amount, @shipped)",
            {New SqlParameter("@id", 1), New SqlParameter("@amount", 12.5D), New SqlParameter("@shipped", NullableType.DBNullOrValue(shipped))})
        Assert.Equal(1, inserted)
        SqlHelper.ExecuteNonQuery(connectionString, "INSERT INTO Orders (Id, Amount) VALUES (2, 3)", New SqlParameter() {})
        ' The UPDATE touches both rows, so 2 rows are affected, and row 1 goes from 12.5 + 1 to
        ' 13.5. Finding it with Shipped IS NULL confirms that the NULL was stored.
        Assert.Equal(2, SqlHelper.ExecuteNonQuery(connectionString, "UPDATE Orders SET Amount = Amount + @add", New List(Of SqlParameter) From {New SqlParameter("@add", 1)}))
        Assert.Equal(Of Object)(13.5D, SqlHelper.ExecuteScalar(connectionString, "SELECT Amount FROM Orders WHERE Shipped IS NULL AND Id = 1", New SqlParameter() {}))
    End Sub
End Class
