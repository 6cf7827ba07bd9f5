Imports System
Imports System.Data
Imports System.Collections.Generic
Imports EnterpriseCommon.Diagnostics

Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.ErrorHandling
Imports EnterpriseCommon.QueryBuilder


Namespace Core

REM Base implementation of IDataPump interface
Public MustInherit Class DataPumpBase
    Implements IDataPump

    ''' <summary>
    ''' Filter sets start empty rather than Nothing, so they can be used without a null check. The
    ''' setters accept any value, including Nothing.
    ''' </summary>
    Private m_SessionFilters As FilterSet = new FilterSet
    Private m_FormFilters As FilterSet = new FilterSet
    ''' <summary>
    ''' Unlike the filter sets, SearchExpr starts as Nothing.
    ''' </summary>
    Private m_SearchExpr As QExpr = Nothing
    Private m_ExtraFilters As FilterSet = new FilterSet

    REM Contains info about the only record that's currently
    REM displayed in the table - this information is present
    REM for every single table involved in the query and
    REM so an individual PositionInfo objects (with
    REM different table names) will be associated with
    REM every table
    REM Key: table name
    REM Value: associated PositionInfo object
    Private m_PositionInfos As New Dictionary(Of String, PositionInfo)

    Public MustOverride ReadOnly Property Filters As EnterpriseCommon.Meta.FilterInfo() _
        Implements IDataPump.Filters

    Public MustOverride Sub Fill(ByVal dataSet As DataSet, 
            Optional ByVal lookupOnly As Boolean = False, 
            Optional ByVal tableToFill As String = Nothing) _
        Implements IDataPump.Fill

    Public MustOverride Sub PopulateDefaultValues(ByVal dataSet As DataSet) _
        Implements IDataPump.PopulateDefaultValues

    Public MustOverride Function Update(
        ByVal dataSet As DataSet, 
        Optional ByVal inPlace As Boolean = True) As DataSet _
        Implements IDataPump.Update

    ''' <summary>
    ''' commandTimeout defaults to 0; its meaning is left to each implementation.
    ''' </summary>
    Public MustOverride Function ExecuteStoredProc(
            ByVal name As String, ByVal messageParamName As String,
        ByRef messageParamOut As String,
        ByVal args As FilterSet, ByRef outputArgs As FilterSet,
        ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True,
        Optional ByVal commandTimeout As Integer = 0) As DataSet _
        Implements IDataPump.ExecuteStoredProc

    Public MustOverride Function ExecuteStoredProcReturningDataSet(
            ByVal name As String, ByVal messageParamName As String,
        ByRef messageParamOut As String,
        ByVal args As FilterSet, ByRef outputArgs As FilterSet,
        ByVal dataSet As DataSet, Optional ByVal inPlace As Boolean = True) _
        As DataSet _
        Implements IDataPump.ExecuteStoredProcReturningDataSet

    Public Sub New()
        REM Do nothing
    End Sub

    REM ******************************** Properties ********************************

    Public Property SessionFilters As FilterSet _
        Implements IDataPump.SessionFilters
        Get
            Return m_SessionFilters
        End Get
        Set(ByVal value As FilterSet)
            m_SessionFilters = value
        End Set
    End Property

    Public Property FormFilters As FilterSet _
        Implements IDataPump.FormFilters
        Get
            Return m_FormFilters
        End Get
        Set(ByVal value As FilterSet)
            m_FormFilters = value
        End Set
    End Property

    Public Property ExtraFilters As FilterSet _
        Implements IDataPump.ExtraFilters
        Get
            Return m_ExtraFilters
        End Get
        Set(ByVal value As FilterSet)
            m_ExtraFilters = value
        End Set
    End Property

    Public Property SearchExpr As QExpr _
        Implements IDataPump.SearchExpr
        Get
            Return m_SearchExpr
        End Get
        Set(ByVal value As QExpr)
            m_SearchExpr = value
        End Set
    End Property

    REM Tells whether the table takes part in the query
    REM (used by GetPositionInfo)
    Protected Overridable Function HasTable(ByVal tableName As String) As Boolean
        ' The default counts every table as part of the query, so every requested PositionInfo is
        ' cached. Returning False keeps other tables out of the dictionary.
        Return True
    End Function

    ''' <summary>
    ''' While the table is cached, every call returns the same object, so changes made to it
    ''' persist. For a table where HasTable is False, each call builds a fresh object and earlier
    ''' changes are lost.
    ''' </summary>
    Public Function GetPositionInfo(ByVal tableName As String) As PositionInfo _
            Implements IDataPump.GetPositionInfo

        REM Find the PositionInfo object for the given table
        REM (will be returning dummy objects for nonexistent keys!)
        If m_PositionInfos.ContainsKey(tableName) Then
            Return m_PositionInfos(tableName)
        End If

        Dim res As PositionInfo
        res = New PositionInfo
        res.TableName = tableName

        REM Add to the PositionInfo objects dictionary only if
        REM the table belongs to the query (otherwise 
        REM SELECT * aka null table query 
        REM would always retrieve record #1 since the first table
        REM would be in the position info dictionary)
        If HasTable(tableName) Then
            ' HasTable is consulted only on the first request. Once cached, an entry stays even if
            ' HasTable would later return False.
            m_PositionInfos.Add(tableName, res)
        End If 

        Return res
    End Function
End Class
End Namespace
