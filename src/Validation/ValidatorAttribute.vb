' Names a validator class under the category "validator", the same string ValidatorLoader gives
' its ObjectLoader.
Namespace Validation
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class ValidatorAttribute : Inherits Discovery.LibAttribute
        Public Sub New(ByVal name As String)
            MyBase.New("validator", name)
        End Sub
    End Class
End Namespace
