' Declares a check of whether a named field of a named table is allowed.
Namespace QueryBuilder
    Public Interface IFieldChecker
        Function FieldAllowed(ByVal tableName As String, ByVal fieldName As String) As Boolean
    End Interface
End Namespace
