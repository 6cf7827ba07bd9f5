Namespace Discovery
''' <summary>
''' Registers a class under a category and a name, by which ObjectLoader finds it.
''' </summary>
<AttributeUsage(AttributeTargets.Class)> _
Public Class LibAttribute
    Inherits Attribute
    Implements ILibAttribute

    ''' <summary>
    ''' ObjectLoader.FindType returns the first loaded class whose attribute has both the requested
    ''' category and the entry's name. If two classes carry the same pair, only the one found first
    ''' is ever created.
    ''' </summary>
    Private m_Category As String
    Private m_Name As String

    Public Sub New(ByVal category As String, ByVal name As String)
        m_Category = category
        m_Name = name
    End Sub

    Public Property Category() As String Implements ILibAttribute.Category
        Get
            Return m_Category
        End Get
        Set(ByVal value As String)
            m_Category = value
        End Set
    End Property

    Public Property Name() As String Implements ILibAttribute.Name
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property
End Class
End Namespace
