' Defines a serializable stored-procedure exception that carries a detail message and, optionally,
' the SqlException it came from. Message returns the detail string, not the base exception's
' message. Both fields round-trip through the serialization constructor and GetObjectData under
' matching keys. ToXml exposes only the detail message.
Imports System.Data.SqlClient
Imports System.Runtime.Serialization

Imports EnterpriseCommon.ErrorHandling


Namespace Core

<ServerException("StoredProcedureException")> _
<Serializable()> _
Public Class StoredProcedureException : Inherits ApplicationException : Implements IServerException

    ''' <summary>
    ''' Both keys must match those written in GetObjectData; the SqlException is restored as a
    ''' serialized object graph.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        m_DetailMessage = info.GetString("DetailMessage")
        m_SqlException = CType(info.GetValue("SqlException", GetType(SqlException)), SqlException)
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("DetailMessage", m_DetailMessage)
        info.AddValue("SqlException", m_SqlException)
    End Sub

    Public Sub New()
    End Sub


    Private m_DetailMessage As String = ""
    Private m_SqlException As SqlException


    Public Sub New(ByVal message As String)
        '
        ' Let's keep the detailed message in a place...
        '
        m_DetailMessage = message
    End Sub


    ''' <summary>
    ''' Only the first SQL error's text becomes the message, so this constructor needs e to hold at
    ''' least one error; the full exception is kept for callers who need the rest.
    ''' </summary>
    Public Sub New(ByVal e As SqlException)
        '
        ' Let's keep the detailed message in a place...
        '
        m_DetailMessage = e.Errors(0).Message
        m_SqlException = e
    End Sub


    '
    ' Now, let's override the base exception so that the returned message is our detailed message
    '
    Public Overrides ReadOnly Property Message() As String
        Get
            Return m_DetailMessage
        End Get
    End Property


    ''' <summary>
    ''' Nothing unless the SqlException constructor or deserialization supplied one.
    ''' </summary>
    Public ReadOnly Property SqlException() As SqlException
        Get
            Return m_SqlException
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
    ''' The SqlException is not written to the element; only DetailMessage is, and only when it is
    ''' not Nothing.
    ''' </summary>
    Public Function ToXml(ByVal doc As System.Xml.XmlDocument) As System.Xml.XmlElement Implements EnterpriseCommon.ErrorHandling.IServerException.ToXml
        Dim sp As System.Xml.XmlElement = doc.CreateElement("StoredProcedureException")
        If Not (m_DetailMessage Is Nothing) Then
            sp.SetAttribute("DetailMessage", m_DetailMessage)
        End If

        Return sp
    End Function


End Class

''' <summary>
''' Adds no members beyond ApplicationException.
''' </summary>
Public Class StoredProcedureExceptionWithoutThrow : Inherits ApplicationException
End Class
End Namespace
