Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Namespace Core
    ''' <summary>
    ''' Loads and saves an object's tables under session, form and extra filters and a search
    ''' expression.
    ''' </summary>
    Public Interface IDataPump
        ReadOnly Property Filters() As FilterInfo()
        Property SessionFilters() As FilterSet
        Property FormFilters() As FilterSet
        Property ExtraFilters() As FilterSet
        Property SearchExpr() As QExpr

        ''' <summary>
        ''' Position information is looked up per table name.
        ''' </summary>
        Function GetPositionInfo(ByVal tableName As String) As PositionInfo

        ''' <summary>
        ''' Fill the given dataset with filtered data
        ''' </summary>
        ''' <param name="dataSet">Result dataset</param>
        ''' <param name="lookupOnly">If true, load data for lookup-tables only</param>
        ''' <param name="tableToFill">Table to load data for, load all tables if NULL</param>
        ''' <remarks></remarks>
        Sub Fill(ByVal dataSet As DataSet, Optional ByVal lookupOnly As Boolean = False, Optional ByVal tableToFill As String = Nothing)
        ''' <summary>
        ''' Put updated dataset to database
        ''' </summary>
        ''' <param name="dataSet">Dataset to update</param>
        ''' <remarks></remarks>
        Function Update(ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet
        ''' <summary>
        ''' Update dataset with default values for identity fields
        ''' </summary>
        ''' <param name="dataSet"></param>
        ''' <remarks></remarks>
        Sub PopulateDefaultValues(ByVal dataSet As DataSet)

        ''' <summary>
        ''' messageParamOut and outputArgs are ByRef so the procedure's message and output values
        ''' come back to the caller; commandTimeout defaults to 0.
        ''' </summary>
        Function ExecuteStoredProc(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef outputArgs As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True, Optional ByVal commandTimeout As Integer = 0) As DataSet

        ''' <summary>
        ''' Same arguments as ExecuteStoredProc except that no command timeout is taken.
        ''' </summary>
        Function ExecuteStoredProcReturningDataSet(ByVal name As String, ByVal messageParamName As String, ByRef messageParamOut As String, ByVal args As FilterSet, ByRef outputArgs As FilterSet, ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) As DataSet

    End Interface
End Namespace
