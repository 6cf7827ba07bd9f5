#Region " Imports directives "

Imports System
Imports System.Xml

#End Region

Namespace Security

  '
  ' Class that holds information about the access denied error.
  '
  <Serializable(), _
      EnterpriseCommon.ErrorHandling.ServerException("AccessDeniedException")> _
  Public Class AccessDeniedException
    Inherits ApplicationException
    Implements EnterpriseCommon.ErrorHandling.IServerException

    ' gets the name of the property / relation / etc that turned out to be
    ' off limits for the user
    Public Property TargetName() As String
      Get
        Return Me.m_TargetName
      End Get
      Set(ByVal Value As String)
        Me.m_TargetName = Value
      End Set
    End Property

    Public Property IsSessionError() As Boolean
      Get
        Return Me.m_IsSessionError
      End Get
      Set(ByVal Value As Boolean)
        Me.m_IsSessionError = Value
      End Set
    End Property

    ' gets the type of the access that caused the violation
    Public Property AccessType() As AccessType
      Get
        Return Me.m_AccessType
      End Get
      Set(ByVal Value As AccessType)
        Me.m_AccessType = Value
      End Set
    End Property

    ''' <summary>
    ''' Defaults apply when the parameterless constructor is used.
    ''' </summary>
    Private m_TargetName As String = ""
    Private m_AccessType As AccessType = EnterpriseCommon.Security.AccessType.SelectData
    Private m_IsSessionError As Boolean = False

    Sub New()
      MyBase.New()
    End Sub

    ' This constructor is used during deserialization
    ' of an instance of the AccessDeniedException
    ' across an Net remoting channels.
    '
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
    ByVal context As System.Runtime.Serialization.StreamingContext)

      MyBase.New(info, context)
      Me.m_TargetName = info.GetString("TargetName")
      Me.m_AccessType = CType(info.GetInt32("AccessType"), AccessType)
      Me.m_IsSessionError = info.GetBoolean("IsSessionError")
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
    ByVal context As System.Runtime.Serialization.StreamingContext)

      MyBase.GetObjectData(info, context)
      info.AddValue("TargetName", Me.m_TargetName)
      info.AddValue("AccessType", Me.m_AccessType)
      info.AddValue("IsSessionError", Me.m_IsSessionError)
    End Sub

    ' creates a new instance of an AccessDeniedException that
    ' pertains to a specific target name and access type.
    '
    Public Sub New(ByVal targetName As String, ByVal accessType As AccessType, Optional ByVal isSessionError As Boolean = False)
      ' The base constructor gets no message. The Message override below builds the text from
      ' these fields.
      Me.m_TargetName = targetName
      Me.m_AccessType = accessType
      Me.m_IsSessionError = isSessionError
    End Sub

    Public Overrides ReadOnly Property Message() As String
      Get
        ' IIf returns Object, hence the ToString. Both formats take the access type first and the
        ' target second, giving for example "No access of type 'SelectData' to object 'Orders'".
        Return String.Format(IIf(m_IsSessionError, _
          "Session key violation during '{0}' for '{1}'", _
          "No access of type '{0}' to object '{1}'").ToString(), _
          Me.m_AccessType, Me.m_TargetName)
      End Get
    End Property

    Public Function ToXml(ByVal doc As XmlDocument) As XmlElement _
        Implements EnterpriseCommon.ErrorHandling.IServerException.ToXml

      Dim elem As XmlElement = doc.CreateElement("AccessDeniedException")

      ' The TargetName attribute is left out when the target is Nothing. AccessType is always
      ' written.
      If Me.m_TargetName IsNot Nothing Then
        elem.SetAttribute("TargetName", Me.m_TargetName)
      End If
      elem.SetAttribute("AccessType", Me.m_AccessType.ToString())

      Return elem
    End Function
  End Class


End Namespace
