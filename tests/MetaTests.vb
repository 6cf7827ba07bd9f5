Imports EnterpriseCommon.Meta

Public Class MetaTests

    <Fact>
    Public Sub TableInfoLooksUpItsRelationsFiltersAndTriggers()
        Dim table As New TableInfo()
        table.Name = "Orders"
        ' GetSqlName falls back to Name while SqlName is unset. Once SqlName is assigned, it takes
        ' precedence.
        Assert.Equal("Orders", table.GetSqlName())
        table.SqlName = "dbo.OrderHeaders"
        Assert.Equal("dbo.OrderHeaders", table.GetSqlName())

        Dim customer As New LookupRelationInfo()
        customer.Name = "Customer"
        table.LookupRelations = {customer}
        Assert.Same(customer, table.GetLookupRelationInfo("Customer"))
        Assert.Null(table.GetLookupRelationInfo("Supplier"))

        ' Asked before ViewFilters is assigned, the lookup returns Nothing rather than failing.
        Assert.Null(table.GetViewFilterInfo("Lines"))
        Dim lines As New ViewFilterInfo()
        lines.TargetTable = "Lines"
        table.ViewFilters = {lines}
        Assert.Same(lines, table.GetViewFilterInfo("Lines"))
        ' Matching is on TargetTable, so the owning table's own name finds nothing.
        Assert.Null(table.GetViewFilterInfo("Orders"))
        Assert.Null(table.GetViewFilterInfo("Notes"))

        Dim first As New LookupTriggerFieldInfo()
        first.Field = "CustomerID"
        first.Table = "Customer"
        Dim second As New LookupTriggerFieldInfo()
        second.Field = "CustomerID"
        second.Table = "Client"
        table.LookupTriggerFields = {first, second}
        ' Both entries name CustomerID, and the expected result is Client, the later one: a later
        ' match overrides an earlier one.
        Assert.Equal("Client", table.GetLookupTriggerTable("CustomerID"))
        Assert.Null(table.GetLookupTriggerTable("Qty"))
    End Sub

End Class
