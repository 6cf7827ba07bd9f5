' The library's short example: writes two customers through SqlHelper, reads one back with a
' QSelect filtered by a FilterSet, and validates a row with a configured "Require" validator.
Imports System.Data.SqlClient
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Validation

''' <summary>
''' Each step runs on the state the step before left, in order. The inserts need the table, the
''' query reads the two rows just written, and the validation row is added to the table that the
''' query returned.
''' </summary>
Module Program

    Sub Main()
        SqlHelper.ExecSQL("CREATE TABLE Customers (ID INTEGER, Name TEXT, City TEXT)")
        For Each customer As Object() In {New Object() {1, "Acme", "Oslo"}, New Object() {2, "Globex", "Lima"}}
            ' Each customer gets its own command. The values travel as parameters rather than
            ' being spliced into the SQL text.
            Dim insert As New SqlCommand("INSERT INTO Customers (ID, Name, City) VALUES (@id, @name, @city)")
            insert.Parameters.AddWithValue("@id", customer(0))
            insert.Parameters.AddWithValue("@name", customer(1))
            insert.Parameters.AddWithValue("@city", customer(2))
            SqlHelper.ExecSQL(insert)
        Next

        Dim query As New QSelect()
        query.Fields = New QExpr() {New QAsterisk()}
        query.From = "Customers"
        ' FilterSet turns the column/value pair into SQL text, and QSelect takes that text as a
        ' literal expression for its WHERE clause.
        query.Where = New QLiteralExpr(New FilterSet From {{"City", "Lima"}}.ToSqlFilter())
        Console.WriteLine(query)
        ' ExecSelect stores its result in a DataSet under the table name passed in, and the same
        ' name takes the table back out.
        Dim customers As DataTable = SqlHelper.ExecSelect(New SqlCommand(query.ToString()), "Customers").Tables("Customers")
        For Each row As DataRow In customers.Rows
            Console.WriteLine("{0} {1} {2}", row("ID"), row("Name"), row("City"))
        Next

        Dim require As New LibObjectInfo()
        require.Name = "Require"
        require.Properties = {New LibPropertyInfo() With {.Name = "Target", .Value = "Customers"}, _
                              New LibPropertyInfo() With {.Name = "Fields", .Value = "Name, City"}}
        Dim info As New ObjectInfo()
        info.Validators = {require}
        Dim validator As IValidator = ValidatorLoader.Load(info)
        Try
            ' Rows.Add appends the new row to customers and returns it, so the validator gets a
            ' row with the queried columns and a DBNull City.
            validator.Validate(customers.Rows.Add(3, "Initech", DBNull.Value))
        Catch ex As ValidationException
            Console.WriteLine(New ErrorBase(ex).Message)
        End Try
    End Sub

End Module
