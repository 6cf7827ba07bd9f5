' Lists the access kinds: select, insert, update, delete, modify data and perform action.
Namespace Security
    Public Enum AccessType
        SelectData
        InsertData
        UpdateData
        DeleteData
        ModifyData
        PerformAction
    End Enum
End Namespace
