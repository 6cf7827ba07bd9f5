Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports EnterpriseCommon.Diagnostics
Imports System.Web

Namespace Configuration

Public Class Config
    REM Machine-specific config file name (e.g. CONF_<MACHINENAME>.xml)

    Private Const MaxAscendLevel As Integer = 4 
        REM max ascend level while searching for the machine specific config file (from within currently
        REM executing assembly)

    Private Shared s_Settings As IDictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Taken around InitSettings, so that other threads wait until the machine file is read.
    ''' </summary>
    Private Shared ReadOnly s_SettingsLock As New Object()
    ''' <summary>
    ''' Built once per AppDomain from the machine name, so each machine loads only its own file; a
    ''' machine named SRV1 looks for CONF_SRV1.xml.
    ''' </summary>
    Private Shared s_ConfigFileName As String = String.Format("CONF_{0}.xml", Environment.MachineName)

    Private Sub New()
        REM Purely contains static methods now
    End Sub

    ''' <summary>
    ''' Fills s_Settings, so InitSettings must create the dictionary first. Only /config/add
    ''' elements are read. A missing or empty key, a missing value, or a repeated key is passed to
    ''' Assert as a failed condition.
    ''' </summary>
    Private Shared Sub LoadSettings(ByVal fileName As String)
        Diag.Trace(fileName)

        Dim doc As XmlDocument = New XmlDocument()
        doc.Load(fileName)

        For Each node As XmlElement In doc.SelectNodes("/config/add")
            Assert(node.HasAttribute("key"), "setting key not specified")
            Assert(node.HasAttribute("value"), "setting value not specified")

            Dim name As String = node.GetAttribute("key")
            Dim value As String = node.GetAttribute("value")

            Assert(name <> "", "empty setting name")
            ' Dictionary.Add would throw on a duplicate anyway; this check puts the key name in
            ' the message.
            Assert(Not s_Settings.ContainsKey(name), "duplicate setting: {0}", name)

            s_Settings.Add(name, value)
        Next
    End Sub

    ''' <summary>
    ''' The separator is appended only when missing, so "C:\app" and "C:\app\" both give
    ''' "C:\app\CONF_SRV1.xml". Returns True only when the file existed and LoadSettings ran.
    ''' </summary>
    Private Shared Function TryDirectory(ByVal dir As String) As Boolean
        If Not dir.EndsWith("\") Then
            dir = dir & "\"
        End If

        Dim fileName As String = dir & s_ConfigFileName
        Dbg("trying: {0}", fileName)

        If File.Exists(fileName) Then
            LoadSettings(fileName)
            Return True
        Else
            Return False
        End If
    End Function

    Private Shared Sub InitSettings()
        Diag.Trace()

        ' s_Settings is assigned before the search. A failed search still leaves an empty
        ' dictionary, so later calls do not search again and every name falls through to
        ' AppSettings.
        If Not s_Settings Is Nothing Then
            REM Already initialised
            Return
        End If

        ' Search order is the ASP.NET root and its parent, then the assembly folder upwards, then
        ' the .config file's folder. The first file found ends the search.
        s_Settings = New Dictionary(Of String, String)

        REM Find where the file is - looking in folders above /bin

        Dbg("looking for config file: {0}", s_ConfigFileName)

        If Not HttpContext.Current Is Nothing Then
            REM ASP.NET - first try the application path specified in
            REM the HTTP request
            Dim root As DirectoryInfo

            REM HttpContext.Request.ApplicationPath is not the physical path but a
            REM virtual one - so use PhysicalApplicationPath instead
            root = New DirectoryInfo(HttpContext.Current.Request.PhysicalApplicationPath)

            If (Not root Is Nothing) AndAlso (TryDirectory(root.FullName) OrElse _
                ((Not root.Parent Is Nothing) AndAlso TryDirectory(root.Parent.FullName))) Then
                REM Machine specific config file found
                Return
            Else
                Dbg("unable to locate config via ASP.NET application root path")
            End If
        End If

        REM Can't find in ASP.NET context - try looking up from the assembly location
        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dbg("executing assembly location: {0}", asm.Location)

        Dim dir As DirectoryInfo = New DirectoryInfo(Path.GetDirectoryName(asm.Location))

        ' With MaxAscendLevel = 4 the loop tries the assembly folder and three ancestors, e.g.
        ' bin, the app folder, its parent and its grandparent.
        Dim level As Integer = MaxAscendLevel
        While (Not dir Is Nothing) AndAlso level > 0
            If TryDirectory(dir.FullName) Then
                REM Found!
                Return
            End If

            REM Ascend one level in the hierarchy
            dir = dir.Parent
            level = level - 1
        End While

        Dbg("unable to locate the file by ascending from bin/")

        REM ************************************************************************

        REM Not found yet - try the configuration file location next

        REM Hooray - this seems to work for both VS2005 and ASP.NET apps
        If Not AppDomain.CurrentDomain.SetupInformation.ConfigurationFile Is Nothing Then
            Dbg("trying config file path; configuration file: {0}", 
                AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)

            Dim configDir As String
            configDir = Path.GetDirectoryName(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
            If Not configDir Is Nothing Then
                ' The result is ignored because this is the last place tried; if the file is not
                ' here, s_Settings stays empty.
                TryDirectory(configDir)
            End If
        End If

        REM No machine specific config found; fall back on AppSettings
        Dbg("no machine specific config found")
    End Sub

    REM Returns defaultValue if setting not found
    Public Shared Function GetSetting(ByVal name As String, 
            Optional ByVal defaultValue As String = Nothing) As String
        Diag.Trace(name, defaultValue)
        SyncLock s_SettingsLock
            InitSettings()
        End SyncLock

        ' A key in the machine file always wins over AppSettings, and AppSettings wins over
        ' defaultValue.
        If Not s_Settings.ContainsKey(name) Then
            Dbg("trying to use AppSettings")
            GetSetting = ConfigurationManager.AppSettings(name)
        Else
            Dbg("got value from machine-specific settings")
            GetSetting = s_Settings(name)
        End If 

        ' An empty string from either source is returned as is; only a missing key falls back to
        ' defaultValue.
        If GetSetting Is Nothing Then
            REM Fall back on the default value
            Dbg("using default value")
            GetSetting = defaultValue
        End If

        If GetSetting Is Nothing Then
            Dbg("returning Nothing")
        Else
            Dbg("returning value of {0}", name)
        End If
    End Function

    REM Returns defaultValue if setting not present
    Public Shared Function GetBoolSetting(ByVal name As String, 
            Optional ByVal defaultValue As Boolean = False) As Boolean
        Dim value As String = GetSetting(name)

        If value Is Nothing Then
            Return defaultValue
        Else
            value = value.Trim.ToLower
            ' Parsing leans toward the default, ignoring case and surrounding spaces. "yes" gives
            ' True when defaultValue is True, and False when it is False.
            If defaultValue Then
                REM If default value is true, we check for false
                Return value <> "false"
            Else
                REM Otherwise check for true
                Return value = "true"
            End If
        End If
    End Function
End Class
End Namespace
