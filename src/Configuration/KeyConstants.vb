Namespace Configuration
''' <summary>
''' The appSettings keys read by ConfigSettings.AppSettings.vb; each constant is the key's own
''' name.
''' </summary>
Public Class KeyConstants
    Public Const ServiceMode As String = "ServiceMode"
    Public Const USPSURL As String = "USPSURL"
    Public Const USPSUserID As String = "USPSUserID"
    Public Const USPSPassword As String = "USPSPassword"
    Public Const ServerVersion As String = "ServerVersion"
    Public Const SafeNetSMTPServer As String = "SafeNetSMTPServer"
    Public Const SafeNetUserId As String = "SafeNetUserId"
    Public Const SafeNetPassword As String = "SafeNetPassword"
End Class
End Namespace
