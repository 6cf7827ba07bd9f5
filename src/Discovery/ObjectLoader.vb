Imports System.Reflection
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Util

Namespace Discovery
''' <summary>
''' Creates the configured objects of one category: for each entry, the class whose LibAttribute
''' has that category and the entry's name, among the assemblies loaded in the application, with
''' the entry's properties set. A name that matches no class is skipped.
''' </summary>
Public Class ObjectLoader(Of T)

    Private m_Category As String

    Public Sub New(ByVal category As String)
        m_Category = category
    End Sub

    Public Function LoadObjects(ByVal entries() As LibObjectInfo) As T()
        Dim result As New List(Of T)
        For Each entry As LibObjectInfo In entries
            Dim objType As Type = FindType(entry.Name)
            If objType Is Nothing Then
                Diag.Dbg("no {0} class named {1}", m_Category, entry.Name)
                Continue For
            End If

            Dim obj As Object = Activator.CreateInstance(objType)
            If entry.Properties IsNot Nothing Then
                For Each prop As LibPropertyInfo In entry.Properties
                    ReflectionHelper.SetProperty(obj, prop.Name, prop.Value)
                Next
            End If
            result.Add(CType(obj, T))
        Next
        Return result.ToArray()
    End Function

    Private Function FindType(ByVal name As String) As Type
        For Each asm As Assembly In AppDomain.CurrentDomain.GetAssemblies()
            ' an assembly still being emitted (such as XmlSerializer's) can't list its types
            If asm.IsDynamic Then Continue For
            For Each candidate As Type In asm.GetTypes()
                For Each attr As LibAttribute In candidate.GetCustomAttributes(GetType(LibAttribute), False)
                    If attr.Category = m_Category AndAlso attr.Name = name Then Return candidate
                Next
            Next
        Next
        Return Nothing
    End Function

End Class
End Namespace
