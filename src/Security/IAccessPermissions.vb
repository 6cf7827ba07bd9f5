' Declares the answers to permission questions for data access. These are table-wide flags for
' select, insert, update and delete, per-row checks for insert, update and delete, a stored
' procedure check and a flag saying whether a session check is needed.
Namespace Security
    Public Interface IAccessPermissions
        ReadOnly Property NeedSessionCheck() As Boolean
        ReadOnly Property CanSelect() As Boolean
        ReadOnly Property CanInsert() As Boolean
        ReadOnly Property CanUpdate() As Boolean
        ReadOnly Property CanDelete() As Boolean

        Function CanInsertRow(ByVal row As DataRow) As Boolean

        Function CanUpdateRow(ByVal row As DataRow) As Boolean

        Function CanDeleteRow(ByVal row As DataRow) As Boolean

        Function CanExecuteStoredProc(ByVal procName As String) As Boolean
    End Interface
End Namespace
