' Tags a class with a library attribute under the "access-permissions" key, the same key
' PermissionLoader passes to its ObjectLoader.
Imports System


Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Discovery

Namespace Security

    <AttributeUsage(AttributeTargets.Class)> _
    Public Class AccessPermissionsAttribute
        Inherits LibAttribute
        Public Sub New(ByVal name As String)
            MyBase.New("access-permissions", name)
        End Sub
    End Class

End Namespace
