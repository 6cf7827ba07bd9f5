Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta

''' <summary>
''' A pump as a caller writes one: only its own tables take part in the query.
''' </summary>
Public Class OrdersPump
    Inherits DataPumpBase

    Public Overrides ReadOnly Property Filters() As FilterInfo()
        Get
            Return New FilterInfo() {}
        End Get
    End Property

    Protected Overrides Function HasTable(ByVal tableName As String) As Boolean
        ' Every table except Lookup counts as the pump's own, and that decides which position
        ' entries are kept.
        Return tableName <> "Lookup"
    End Function

    Public Overrides Sub Fill(ByVal dataSet As DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing)
    End Sub

    Public Overrides Sub PopulateDefaultValues(ByVal dataSet As DataSet)
    End Sub

    Public Overrides Function Update(ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
        Return dataSet
    End Function

    Public Overrides Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, _
            ByRef outputArgs As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = 0) As DataSet
        Return dataSet
    End Function

    Public Overrides Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, _
            ByVal args As FilterSet, ByRef outputArgs As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
        Return dataSet
    End Function
End Class

Public Class PagingTests

    <Fact>
    Public Sub PositionsAreKeptForQueryTablesAndCarriedAsJaggedArrays()
        Dim pump As New OrdersPump()
        ' A new pump starts with no session filters and no search expression.
        Assert.Empty(pump.SessionFilters)
        Assert.Null(pump.SearchExpr)
        pump.GetPositionInfo("Orders").StartRecord = 20
        pump.GetPositionInfo("Lookup").StartRecord = 20
        Assert.Equal(20, pump.GetPositionInfo("Orders").StartRecord)
        ' The Lookup entry is not kept. Its StartRecord of 20 is lost, and a later lookup yields a
        ' fresh entry at -1.
        Assert.Equal(-1, pump.GetPositionInfo("Lookup").StartRecord)

        Dim ds As New DataSet()
        ds.Tables.Add("Orders")
        ds.Tables.Add("Lookup")
        Dim grabbed() As PositionInfo = PositionHelper.GrabPositionInfos(pump, ds)
        grabbed(0).MaxRecords = 10
        grabbed(0).OrderBy = "Date"
        Dim jagged()() As String = PositionHelper.ToJaggedArray(grabbed)
        ' A row holds the name, StartRecord, MaxRecords, a further number left at 0, then OrderBy,
        ' all as strings: Orders, 20, 10, 0, Date.
        Assert.Equal(New String() {"Orders", "20", "10", "0", "Date"}, jagged(0))

        Dim other As New OrdersPump()
        ' Applying the parsed rows to a second pump and turning its Orders entry back into a row
        ' reproduces the same strings, so the round trip loses nothing.
        PositionHelper.ApplyPositionInfos(other, PositionHelper.FromJaggedArray(jagged))
        Assert.Equal(New String()() {jagged(0)}, PositionHelper.ToJaggedArray(New PositionInfo() {other.GetPositionInfo("Orders")}))
    End Sub

    <Fact>
    Public Sub BadJaggedRowsAreSkippedOrDefaulted()
        ' The unparseable x and the Nothing both default to -1, and 99999999999, which does not
        ' fit, defaults to 0. The one-element row is dropped, leaving a single entry.
        Dim infos() As PositionInfo = PositionHelper.FromJaggedArray({New String() {"Orders", "x", Nothing, "99999999999", "Id"}, New String() {"Short"}})
        Assert.Single(infos)
        Assert.Equal(New String() {"Orders", "-1", "-1", "0", "Id"}, PositionHelper.ToJaggedArray(infos)(0))
    End Sub

End Class
