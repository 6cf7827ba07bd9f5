' Declares how callers obtain per-object services: data pumps and schemas for an object's list or
' detail table, object metadata, row lockers keyed by a filter set and user, a translator, a
' security manager and the list of object names.
Imports EnterpriseCommon.Meta
Namespace Core

    Public Enum DBTableType
        List
        Detail
    End Enum


    Public Interface IDataAccessor
        Function GetDataPump(ByVal objectName As String, ByVal type As DBTableType) As IDataPump
        Function GetSchema(ByVal objectName As String, ByVal type As DBTableType) As DataSet
        Function GetObjectInfo(ByVal objectName As String) As ObjectInfo
        Function GetLocker(ByVal [key] As FilterSet, ByVal objectName As String, ByVal tableName As String, ByVal userName As String) As ILocker
        Function GetTranslator() As ITranslator
        Function GetSecurityManager() As ISecurityManager
        Function GetObjectNames() As String()
    End Interface
End Namespace
