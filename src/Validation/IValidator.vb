' Declares a check of one data row; the validators here report failures by throwing
' ValidationException.
Namespace Validation
    Public Interface IValidator
        Sub Validate(ByVal row As DataRow)
    End Interface
End Namespace
