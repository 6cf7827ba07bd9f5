' Combines several IAccessPermissions objects into one. Each Can check allows an action only when
' every inner permission allows it, and it stops at the first refusal. NeedSessionCheck is True as
' soon as any inner permission asks for a session check. With the default empty list, every check
' allows the action and no session check is needed. PermissionLoader builds this class when more
' than one permission object is loaded.
Option Strict On

Imports System.Data

Namespace Security


    Public Class CompositeAccessPermissions
        Implements IAccessPermissions

        ''' <summary>
        ''' The setter stores the array as given, so every later check runs over the new set in its
        ''' array order.
        ''' </summary>
        Public Property Permissions() As IAccessPermissions()
            Get
                Return Me.m_Permissions
            End Get
            Set(ByVal Value As IAccessPermissions())
                Me.m_Permissions = Value
            End Set
        End Property

        ''' <summary>
        ''' This check is an OR, unlike the Can checks: one inner True is enough, and an empty list
        ''' gives False.
        ''' </summary>
        Public ReadOnly Property NeedSessionCheck() As Boolean Implements IAccessPermissions.NeedSessionCheck
            Get
                For Each perm As IAccessPermissions In Me.m_Permissions
                    If perm.NeedSessionCheck Then
                        Return True
                    End If
                Next

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Example: inner results [True, False, True] give False after the second element, and the
        ''' third is never queried.
        ''' </summary>
        Public ReadOnly Property CanSelect() As Boolean Implements IAccessPermissions.CanSelect
            Get
                For Each perm As IAccessPermissions In Me.m_Permissions
                    If Not perm.CanSelect Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Public ReadOnly Property CanInsert() As Boolean Implements IAccessPermissions.CanInsert
            Get
                For Each perm As IAccessPermissions In Me.m_Permissions
                    If Not perm.CanInsert Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Public ReadOnly Property CanUpdate() As Boolean Implements IAccessPermissions.CanUpdate
            Get
                For Each perm As IAccessPermissions In Me.m_Permissions
                    If Not perm.CanUpdate Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Public ReadOnly Property CanDelete() As Boolean Implements IAccessPermissions.CanDelete
            Get
                For Each perm As IAccessPermissions In Me.m_Permissions
                    If Not perm.CanDelete Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        ''' <summary>
        ''' The same DataRow is handed to each inner permission in array order; once one refuses,
        ''' the later ones are not consulted.
        ''' </summary>
        Public Function CanInsertRow(ByVal row As DataRow) As Boolean Implements IAccessPermissions.CanInsertRow
            For Each perm As IAccessPermissions In Me.m_Permissions
                If Not perm.CanInsertRow(row) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Function CanUpdateRow(ByVal row As DataRow) As Boolean Implements IAccessPermissions.CanUpdateRow
            For Each perm As IAccessPermissions In Me.m_Permissions
                If Not perm.CanUpdateRow(row) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Function CanDeleteRow(ByVal row As DataRow) As Boolean Implements IAccessPermissions.CanDeleteRow
            For Each perm As IAccessPermissions In Me.m_Permissions
                If Not perm.CanDeleteRow(row) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' The procedure name is passed unchanged to each inner permission, with the same
        ''' first-refusal rule as the row checks.
        ''' </summary>
        Public Function CanExecuteStoredProc(ByVal procName As String) As Boolean _
                Implements IAccessPermissions.CanExecuteStoredProc

            For Each perm As IAccessPermissions In Me.m_Permissions
                If Not perm.CanExecuteStoredProc(procName) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so every check works before Permissions is
        ''' set and allows the action.
        ''' </summary>
        Private m_Permissions As IAccessPermissions() = New IAccessPermissions() {}
    End Class


End Namespace
