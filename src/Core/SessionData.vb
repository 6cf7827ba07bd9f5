' Holds per-session login state: employee ID and password, a permission-name-to-flag dictionary,
' the user's filter choices and a logged-in flag. Each instance takes a serial number from a
' shared counter under a lock. Reset clears the login state in place but keeps the serial number
' and the same dictionary and filter objects. ActiveInstance returns the current instance through
' Util.InterningSessionWrapper.
Namespace Core
<Serializable()> _
Public Class SessionData
    ' the counter assigns numbers to the instances for presentation of information
    Private Shared s_Num As Integer = 0
    ''' <summary>
    ''' Maps a permission name to whether it is granted; the constructor starts it as an empty
    ''' Dictionary.
    ''' </summary>
    Private m_Permissions As IDictionary(Of String, Boolean)
    Private m_LoggedIn As Boolean = False
    Private m_EmployeeID As String

    ''' <summary>Keeps track of user's Filter choices</summary>
    Private m_SessionFilters As FilterSet

    Private m_EmployeePassword As String
    Private m_SerialNumber As Integer

    Public Sub New()
        m_Permissions = New Dictionary(Of String, Boolean)
        m_EmployeeID = Nothing
        m_SessionFilters = New FilterSet()

        ' get the serial number
        SyncLock GetType(SessionData)
            ' The lock on the type makes reading and incrementing the counter one step, so
            ' concurrent constructors get distinct numbers: the first instance gets 0, the next 1,
            ' and so on.
            m_SerialNumber = s_Num
            s_Num += 1
        End SyncLock
    End Sub

    Public ReadOnly Property SerialNumber() As Integer
        Get
            Return m_SerialNumber
        End Get
    End Property

    Public Property SessionFilters() As FilterSet
        Get
            Return m_SessionFilters
        End Get
        Set(ByVal value As FilterSet)
            m_SessionFilters = value
        End Set
    End Property


    '
    ' Next, the login information for the current login
    '
    Public Property EmployeeID() As String
        Get
            Return m_EmployeeID
        End Get
        Set(ByVal value As String)
            m_EmployeeID = value
        End Set
    End Property


    Public Property EmployeePassword() As String
        Get
            Return m_EmployeePassword
        End Get
        Set(ByVal value As String)
            m_EmployeePassword = value
        End Set
    End Property


    '
    ' what about the permissions for the login?
    '
    Public Property Permissions() As IDictionary(Of String, Boolean)
        Get
            Return m_Permissions
        End Get
        Set(ByVal value As IDictionary(Of String, Boolean))
            m_Permissions = value
        End Set
    End Property


    Public Property LoggedIn() As Boolean
        Get
            Return m_LoggedIn
        End Get
        Set(ByVal value As Boolean)
            m_LoggedIn = value
        End Set
    End Property


    ''' <summary>
    ''' The dictionary and filter set are cleared in place, so any caller holding references to them
    ''' sees them emptied; the serial number stays unchanged.
    ''' </summary>
    Public Sub Reset()
        '
        ' remove login information
        '
        m_LoggedIn = False
        m_EmployeeID = Nothing
        m_EmployeePassword = Nothing
        m_Permissions.Clear()
        m_SessionFilters.Clear()
    End Sub


    '
    ' Store the current instance of the session data here
    '
    Public Shared ReadOnly Property ActiveInstance() As SessionData
        Get
            ' The instance comes from Util.InterningSessionWrapper(Of SessionData).Item rather
            ' than from a field of this class.
            Return Util.InterningSessionWrapper(Of SessionData).Item
        End Get
    End Property


End Class
End Namespace
