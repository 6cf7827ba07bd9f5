' Reports a duplicate primary key as an exception whose text lives only in m_DetailMessage.
' Message returns it, serialization stores it under DetailMessage, and ToXml writes it as an
' attribute.
Imports System
Imports System.Xml
Imports EnterpriseCommon.ErrorHandling

Namespace Core

<Serializable()> _
<EnterpriseCommon.ErrorHandling.ServerException("DuplicateKeyException")> _
Public Class DuplicateKeyException
    Inherits ApplicationException
    Implements IServerException

    ''' <summary>
    ''' Default text used by the parameterless constructor; the string constructor and the setter
    ''' replace it.
    ''' </summary>
    Dim m_DetailMessage As String = "Duplicate primary key value encountered"

    ''' <summary>
    ''' Reads the key that GetObjectData writes, so both key names must stay equal.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, 
            ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
        m_DetailMessage = info.GetString("DetailMessage")
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, 
            ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("DetailMessage", m_DetailMessage)
    End Sub

    Public Sub New() 
        MyBase.New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New()
        m_DetailMessage = message
    End Sub

    ''' <summary>
    ''' Callers see the detail text, including one given to the string constructor or set later.
    ''' </summary>
    Public Overrides ReadOnly Property Message As String
        Get
            Return m_DetailMessage
        End Get
    End Property

    Public Property DetailMessage As String
        Get
            Return m_DetailMessage
        End Get
        Set(ByVal value As String)
            m_DetailMessage = value
        End Set
    End Property

    Public Function ToXml(ByVal doc As XmlDocument) As XmlElement _
        Implements IServerException.ToXml

        Dim node As XmlElement = doc.CreateElement("DuplicateKeyException")
        ' A Nothing message yields a bare element without the attribute.
        If Not m_DetailMessage Is Nothing Then
            node.SetAttribute("DetailMessage", m_DetailMessage)
        End If
        Return node
    End Function
End Class
End Namespace
