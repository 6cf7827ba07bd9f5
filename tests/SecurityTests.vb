Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Security

''' <summary>
''' The name given in AccessPermissions is what a loader entry refers to. This class denies deletes
''' and asks for a session check.
''' </summary>
<AccessPermissions("NoDelete")>
Public Class NoDeletePermissions
    Inherits DefaultAccessPermissions

    Public Overrides ReadOnly Property CanDelete() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property NeedSessionCheck() As Boolean
        Get
            Return True
        End Get
    End Property
End Class

<AccessPermissions("NoProcedures")>
Public Class NoProcedurePermissions
    Inherits DefaultAccessPermissions

    ''' <summary>
    ''' This value comes from the entry's Allowed setting, and only the one procedure it names may
    ''' run.
    ''' </summary>
    Private m_Allowed As String = ""

    Public Property Allowed() As String
        Get
            Return m_Allowed
        End Get
        Set(ByVal value As String)
            m_Allowed = value
        End Set
    End Property

    Public Overrides Function CanExecuteStoredProc(ByVal procName As String) As Boolean
        Return procName = m_Allowed
    End Function
End Class

Public Class SecurityTests

    Private Shared Function Load(ByVal ParamArray entries() As LibObjectInfo) As IAccessPermissions
        Dim info As New ObjectInfo()
        info.AccessPemissions = entries
        Return PermissionLoader.Load(info)
    End Function

    <Fact>
    Public Sub NamedPermissionsAreLoadedAndCombined()
        ' No entries, or only an unknown name, fall back to DefaultAccessPermissions. A single
        ' known name yields that class itself.
        Assert.IsType(Of DefaultAccessPermissions)(PermissionLoader.Load(New ObjectInfo()))
        Assert.IsType(Of DefaultAccessPermissions)(Load(Entry("NoSuchPermissions")))
        Assert.IsType(Of NoDeletePermissions)(Load(Entry("NoDelete")))

        ' Two entries are wrapped in a composite. An action is allowed only when every member
        ' allows it (delete is denied, Report is allowed, Purge is denied), while a session check
        ' is needed when any member needs one.
        Dim combined As IAccessPermissions = Load(Entry("NoDelete"), Entry("NoProcedures", "Allowed", "Report"))
        Assert.IsType(Of CompositeAccessPermissions)(combined)
        Assert.True(combined.CanSelect)
        Assert.False(combined.CanDelete)
        Assert.True(combined.NeedSessionCheck)
        Assert.True(combined.CanExecuteStoredProc("Report"))
        Assert.False(combined.CanExecuteStoredProc("Purge"))
    End Sub

    <Fact>
    Public Sub AccessDeniedMessageNamesTheAccessAndTarget()
        Assert.Equal("No access of type 'DeleteData' to object 'Orders'", New AccessDeniedException("Orders", AccessType.DeleteData).Message)
        ' The third argument switches the message to the session-key wording.
        Assert.Equal("Session key violation during 'UpdateData' for 'Orders'", New AccessDeniedException("Orders", AccessType.UpdateData, True).Message)
    End Sub

End Class
