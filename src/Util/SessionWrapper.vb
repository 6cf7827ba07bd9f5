Imports System.Web
Imports EnterpriseCommon.Diagnostics

Namespace Util
''' <summary>
''' Reads and writes ASP.NET session values, and falls back to a static in-process dictionary when
''' there is no current HttpContext, such as code running outside a request.
''' </summary>
Public Class SessionWrapper

  Private Sub New()
  End Sub

  ''' <summary>
  ''' This fallback store is shared by every caller in the AppDomain, not kept per user.
  ''' </summary>
  Private Shared s_SessionDict As New Dictionary(Of String, Object)

  Public Shared Property Item(ByVal key As String) As Object
    Get
      Dim val As Object = Nothing
      If HttpContext.Current Is Nothing Then
        Diag.Dbg("getting {0} from _FAKE_ session", key)
        ' A missing key yields Nothing rather than throwing.
        If s_SessionDict.ContainsKey(key) Then
          val = s_SessionDict(key)
        End If
      Else
        Diag.Dbg("getting {0} from _REAL_ session", key)
        Diag.Assert(HttpContext.Current.Session IsNot Nothing, "no active session")
        val = HttpContext.Current.Session(key)
      End If
      If val Is Nothing Then
        Diag.Dbg("{0} = Nothing", key)
      Else
        Diag.Dbg("{0} = <{1}>", key, val)
      End If
      Return val
    End Get

    Set(ByVal value As Object)
      If value Is Nothing Then
        Diag.Dbg("{0} <- Nothing", key)
      Else
        Diag.Dbg("{0} <- <{1}>", key, value)
      End If
      If HttpContext.Current Is Nothing Then
        ' The indexer assignment adds the key or overwrites an existing value.
        s_SessionDict(key) = value
      Else
        Diag.Assert(HttpContext.Current.Session IsNot Nothing, "no active session")
        HttpContext.Current.Session(key) = value
      End If
    End Set
  End Property

End Class

''' <summary>
''' Typed view over SessionWrapper. Converting a missing entry (Nothing) gives the default of EType,
''' for example 0 for Integer.
''' </summary>
Public Class SessionWrapper(Of EType)

  Private Sub New()
  End Sub

  Public Shared Property Item(ByVal key As String) As EType
    Get
      Return CType(SessionWrapper.Item(key), EType)
    End Get
    Set(ByVal value As EType)
      SessionWrapper.Item(key) = value
    End Set
  End Property

End Class

''' <summary>
''' Keeps one EType instance per session, stored under the type's name and created lazily on first
''' read.
''' </summary>
Public Class InterningSessionWrapper(Of EType As New)
  
  ''' <summary>
  ''' The key is the full type name, so any other SessionWrapper caller that uses that same string
  ''' shares this slot.
  ''' </summary>
  Private Shared s_Name As String = GetType(EType).ToString()

  Public Shared Property Item() As EType
    Get
      Dim obj As EType = SessionWrapper(Of EType).Item(s_Name)
      If obj Is Nothing Then
        Diag.Dbg("creating new {0}", s_Name)
        obj = New EType()
        SessionWrapper(Of EType).Item(s_Name) = obj
      End If
      Return obj
    End Get

    Set(ByVal value As EType)
      ' Assigning Nothing empties the slot, so the next read creates a fresh instance.
      SessionWrapper(Of EType).Item(s_Name) = value
    End Set
  End Property

End Class
End Namespace
