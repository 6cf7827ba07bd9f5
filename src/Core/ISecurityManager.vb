' Declares login and logout, and permission lookup scoped by company, division, department and
' user. It also lists the companies, the divisions of a company and the departments of a division,
' and reports whether access was granted.
Imports EnterpriseCommon.Meta
Imports System.Collections.Generic

Namespace Core
    Public Interface ISecurityManager
        Function LogIn(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String, ByVal password As String, ByVal machine As String, ByVal ip As String) As Boolean
        Sub LogOut()
        Function GetPermissions(ByVal company As String, ByVal division As String, ByVal department As String, ByVal username As String) As IDictionary(Of String, Boolean)
        Function GetCompanies() As String()
        Function GetDivisions(ByVal company As String) As String()
        Function GetDepartments(ByVal company As String, ByVal division As String) As String()

        ReadOnly Property AccessGranted() As Boolean

    End Interface
End Namespace
