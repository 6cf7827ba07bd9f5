' Chooses the IAccessPermissions for an ObjectInfo: the default set when it names no permissions
' or none of them load, the object itself when exactly one loads, or a CompositeAccessPermissions
' that requires agreement from all of them.
Option Strict On


Imports EnterpriseCommon.Discovery
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta

Namespace Security


    Public Class PermissionLoader
        ''' <summary>
        ''' The private constructor prevents instances, so only the shared Load is used.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Function Load(ByVal objectInfo As ObjectInfo) As IAccessPermissions
            Diag.Assert(objectInfo IsNot Nothing, "null objectInfo")

            If objectInfo.AccessPemissions Is Nothing Then
                Return New DefaultAccessPermissions()
            End If

            Dim objectLoader As New ObjectLoader(Of IAccessPermissions)("access-permissions")

            Dim p As IAccessPermissions() = objectLoader.LoadObjects(objectInfo.AccessPemissions)

            If p.Length = 0 Then
                Return New DefaultAccessPermissions()
            ElseIf p.Length = 1 Then
                Return p(0)
            Else
                Dim cp As New CompositeAccessPermissions()
                cp.Permissions = p
                Return cp
            End If
        End Function
    End Class


End Namespace
