Imports System.Data.SqlClient
Imports System.Threading
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Data
Imports EnterpriseCommon.Util

''' <summary>
''' Runs against the SQL Server stand-in that tests/run starts and names in the machine file.
''' </summary>
Public Class SqlTests

    <Fact>
    Public Sub WritesAndReadsRowsThroughTheConfiguredServer()
        SqlHelper.ExecSQL("CREATE TABLE Items (ID INTEGER, Name TEXT)")
        ' The format arguments go in as quoted values, so the apostrophe in one's does not break
        ' the statement. ExecSQL returns the number of affected rows.
        Assert.Equal(1, SqlHelper.ExecSQL("INSERT INTO Items VALUES ({0}, {1})", 1, "one's"))
        Dim insert As New SqlCommand("INSERT INTO Items VALUES (@id, @name)")
        insert.Parameters.AddWithValue("@id", 2)
        insert.Parameters.AddWithValue("@name", "two's")
        Assert.Equal(1, SqlHelper.ExecSQL(insert))

        ' ExecScalar returns COUNT(*) as a Long, hence 1L.
        Assert.Equal(1L, SqlHelper.ExecScalar("SELECT COUNT(*) FROM Items WHERE Name = {0}", "two's"))
        Dim query As New SqlCommand("SELECT Name FROM Items WHERE ID = @id")
        query.Parameters.AddWithValue("@id", 2)
        ' Given only a command, ExecSelect returns a table. Given a table name as well, it returns
        ' a DataSet holding a table of that name.
        Assert.Equal("two's", SqlHelper.ExecSelect(query).Rows(0)("Name"))
        Dim ds As DataSet = SqlHelper.ExecSelect(New SqlCommand("SELECT ID, Name FROM Items ORDER BY ID"), "Items")
        Assert.Equal("one's", ds.Tables("Items").Rows(0)("Name"))

        Dim failure As SqlException = Assert.Throws(Of SqlException)(Sub() SqlHelper.ExecSQL("INSERT INTO Missing VALUES (1)"))
        ' A StoredProcedureException built from a SqlException keeps the server's error text in
        ' its message.
        Assert.Contains("no such table: Missing", New StoredProcedureException(failure).Message)
    End Sub

    <Fact>
    Public Sub EachThreadGetsItsOwnConnectionOpenedAndClosedOnDemand()
        Dim other As SqlConnection = Nothing
        Dim worker As New Thread(Sub() other = ConnectionManager.Connection)
        worker.Start()
        worker.Join()
        ' Each thread gets its own connection, and repeated reads on one thread return the same
        ' object.
        Assert.NotSame(other, ConnectionManager.Connection)
        Assert.Same(ConnectionManager.Connection, ConnectionManager.Connection)

        ' EnsureConnectionOpen and EnsureConnectionClosed change the state of that same per-thread
        ' connection.
        ConnectionManager.EnsureConnectionOpen()
        Assert.Equal(ConnectionState.Open, ConnectionManager.Connection.State)
        ConnectionManager.EnsureConnectionClosed()
        Assert.Equal(ConnectionState.Closed, ConnectionManager.Connection.State)
    End Sub

End Class
