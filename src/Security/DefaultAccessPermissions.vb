' Permission set that allows every operation, every row and every stored procedure and never asks
' for a session check. PermissionLoader falls back to it when an object names no permissions or
' when none of them load. Each member is Overridable, so a subclass can restrict only the checks
' it changes and inherit the rest.
Option Strict On

Namespace Security

  '
  ' Default implementation for the access permissions. This class
  ' is used when the permissions are not explicitly specified for
  ' the hosted classes.
  '
  Public Class DefaultAccessPermissions

    Implements IAccessPermissions

    Public Overridable ReadOnly Property NeedSessionCheck() As Boolean Implements IAccessPermissions.NeedSessionCheck
      Get
        Return False
      End Get
    End Property

    Public Overridable ReadOnly Property CanSelect() As Boolean Implements IAccessPermissions.CanSelect
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property CanInsert() As Boolean Implements IAccessPermissions.CanInsert
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property CanUpdate() As Boolean Implements IAccessPermissions.CanUpdate
      Get
        Return True
      End Get
    End Property

    Public Overridable ReadOnly Property CanDelete() As Boolean Implements IAccessPermissions.CanDelete
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' The row is ignored, so any row, including Nothing, is allowed.
    ''' </summary>
    Public Overridable Function CanInsertRow(ByVal row As System.Data.DataRow) As Boolean Implements IAccessPermissions.CanInsertRow
      Return True
    End Function

    Public Overridable Function CanUpdateRow(ByVal row As System.Data.DataRow) As Boolean Implements IAccessPermissions.CanUpdateRow
      Return True
    End Function

    Public Overridable Function CanDeleteRow(ByVal row As System.Data.DataRow) As Boolean Implements IAccessPermissions.CanDeleteRow
      Return True
    End Function

    Public Overridable Function CanExecuteStoredProc(ByVal procName As String) As Boolean _
        Implements IAccessPermissions.CanExecuteStoredProc
      Return True
    End Function
  End Class


End Namespace
