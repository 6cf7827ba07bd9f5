Namespace ErrorHandling
''' <summary>
''' Marks a server exception class with the name its XML element carries.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Public Class ServerExceptionAttribute
    Inherits Attribute

    Private m_Name As String

    Public Sub New(ByVal name As String)
        m_Name = name
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property
End Class
End Namespace
