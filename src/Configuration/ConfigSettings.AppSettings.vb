' Exposes named application settings as read-only shared properties of ConfigSettings. Each public
' property passes its key from KeyConstants to Setting, which reads the current
' ConfigurationManager.AppSettings collection, so nothing is cached and each access reads the
' configuration again. A key absent from configuration yields Nothing rather than an error, so
' callers must handle a missing value themselves.
Imports System.Collections.Specialized
Imports System.Configuration

Namespace Configuration
Partial Public Class ConfigSettings

    ''' <summary>
    ''' The constructor is private because the class is only used through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub


    Private Shared ReadOnly Property AppSettings As NameValueCollection
        Get
            Return System.Configuration.ConfigurationManager.AppSettings
        End Get
    End Property


    ''' <summary>
    ''' NameValueCollection.Item returns Nothing for an unknown key, and this property passes that
    ''' straight through to every public setting below.
    ''' </summary>
    Private Shared ReadOnly Property Setting(ByVal name As String) As String
        Get
            Return AppSettings.Item(name)
        End Get
    End Property


    ''' <summary>
    ''' Adding a new setting follows this pattern: a KeyConstants entry plus a property that calls
    ''' Setting with it.
    ''' </summary>
    Public Shared ReadOnly Property ServiceMode As String
        Get
            Return Setting(KeyConstants.ServiceMode)
        End Get
    End Property


    Public Shared ReadOnly Property USPSURL As String
        Get
            Return Setting(KeyConstants.USPSURL)
        End Get
    End Property

    Public Shared ReadOnly Property USPSUserID As String
        Get
            Return Setting(KeyConstants.USPSUserID)
        End Get
    End Property

    Public Shared ReadOnly Property USPSPassword As String
        Get
            Return Setting(KeyConstants.USPSPassword)
        End Get
    End Property

    Public Shared ReadOnly Property ServerVersion As String
        Get
            Return Setting(KeyConstants.ServerVersion)
        End Get
    End Property

    REM Safe Net Connection
    Public Shared ReadOnly Property SafeNetSMTPServer As String
        Get
            Return Setting(KeyConstants.SafeNetSMTPServer)
        End Get
    End Property


    Public Shared ReadOnly Property SafeNetUserId As String
        Get
            Return Setting(KeyConstants.SafeNetUserId)
        End Get
    End Property

    Public Shared ReadOnly Property SafeNetPassword As String
        Get
            Return Setting(KeyConstants.SafeNetPassword)
        End Get
    End Property

End Class
End Namespace
