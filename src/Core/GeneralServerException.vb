' Defines a serializable application exception whose Message is a detail string kept in its own
' field rather than in the base exception. The serialization constructor and GetObjectData store
' and restore that field under one shared key, and ToXml turns it into an XML element for the
' IServerException contract.
Imports System.Runtime.Serialization

Imports EnterpriseCommon.ErrorHandling

Namespace Core

<ServerException("GeneralServerException")> _
<Serializable()> _
Public Class GeneralServerException : Inherits ApplicationException : Implements IServerException

    ''' <summary>
    ''' Restores DetailMessage under the same key GetObjectData writes; renaming the key on one side
    ''' only would break deserialization.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        m_DetailMessage = info.GetString("DetailMessage")
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("DetailMessage", m_DetailMessage)
    End Sub

    ''' <summary>
    ''' With this constructor Message returns an empty string, because the field starts as "".
    ''' </summary>
    Public Sub New()
    End Sub


    Private m_DetailMessage As String = ""


    ''' <summary>
    ''' The message is not passed to the base constructor; the Message override below returns it
    ''' from m_DetailMessage instead.
    ''' </summary>
    Public Sub New(ByVal message As String)
        '
        ' Let's keep the detailed message in a place...
        '
        m_DetailMessage = message
    End Sub


    '
    ' Now, let's override the base exception so that the returned message is our detailed message
    '
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_DetailMessage
        End Get
    End Property


    Public Property DetailMessage() As String
        Get
            Return m_DetailMessage
        End Get
        Set(ByVal value As String)
            m_DetailMessage = value
        End Set
    End Property


    ''' <summary>
    ''' The attribute is skipped only when DetailMessage was set to Nothing through the setter,
    ''' since both constructors leave it non-null unless given Nothing.
    ''' </summary>
    Public Function ToXml(ByVal doc As System.Xml.XmlDocument) As System.Xml.XmlElement Implements EnterpriseCommon.ErrorHandling.IServerException.ToXml
        Dim gse As System.Xml.XmlElement = doc.CreateElement("GeneralServerException")
        If Not (m_DetailMessage Is Nothing) Then
            gse.SetAttribute("DetailMessage", m_DetailMessage)
        End If

        Return gse
    End Function


End Class
End Namespace
