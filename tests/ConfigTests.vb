Imports System.Web
Imports EnterpriseCommon.Configuration

Public Class ConfigTests

    ''' <summary>
    ''' Builds the machine settings file from alternating key and value arguments, so an odd count
    ''' throws on the missing value. The file is named CONF_ plus this machine's name, and its
    ''' folder is created first.
    ''' </summary>
    Private Shared Sub WriteMachineFile(ByVal dir As String, ByVal ParamArray keysAndValues() As String)
        Dim xml As String = "<config>"
        For i As Integer = 0 To keysAndValues.Length - 1 Step 2
            xml &= String.Format("<add key=""{0}"" value=""{1}"" />", keysAndValues(i), keysAndValues(i + 1))
        Next
        Directory.CreateDirectory(dir)
        File.WriteAllText(Path.Combine(dir, String.Format("CONF_{0}.xml", Environment.MachineName)), xml & "</config>")
    End Sub

    ''' <summary>
    ''' Runs inside the isolated domain. It joins six reads with "|" so one string comparison checks
    ''' which source won for each key. C has the default "default". Off and Missing both have True
    ''' as their default.
    ''' </summary>
    Public Shared Sub ReadSettings()
        Output(String.Join("|", Config.GetSetting("A"), Config.GetSetting("B"), Config.GetSetting("C", "default"), _
            Config.GetBoolSetting("Flag"), Config.GetBoolSetting("Off", True), Config.GetBoolSetting("Missing", True)))
    End Sub

    <Fact>
    Public Sub MachineFileComesBeforeAppSettingsAndDefault()
        Dim root As String = NewTempDir()
        Dim bin As String = CopyBinaries(Path.Combine(root, "app", "bin", "Debug"))
        ' The root sits three folders above bin (app, bin, Debug). Flag is given with spaces and
        ' in upper case, so the read must trim it and ignore case.
        WriteMachineFile(root, "A", "machine", "Flag", " TRUE ", "Off", "no")
        Dim config As String = WriteConfig(Path.Combine(bin, "app.config"), "A", "appSettings", "B", "appSettings")

        ' A comes from the machine file over appSettings, B from appSettings, and C from its
        ' default. " TRUE " reads as True. The fifth field shows that "no" for Off still yields
        ' the True default, and Missing also gives its default.
        Assert.Equal("machine|appSettings|default|True|True|True", Run(bin, config, AddressOf ReadSettings))
    End Sub

    <Fact>
    Public Sub MachineFileIsSoughtThreeLevelsUpThenBesideTheConfigFile()
        Dim root As String = NewTempDir()
        ' Four folders lie between bin and root, one more than the search climbs, so the root's
        ' machine file is out of reach.
        Dim bin As String = CopyBinaries(Path.Combine(root, "a", "b", "c", "d"))
        WriteMachineFile(root, "A", "four levels up")
        Dim config As String = WriteConfig(Path.Combine(NewTempDir(), "app.config"), "A", "appSettings")
        ' A falls back to appSettings, and B is empty because nothing sets it. Flag is False
        ' because it is unset and has no default given.
        Assert.Equal("appSettings||default|False|True|True", Run(bin, config, AddressOf ReadSettings))

        ' The machine file now lies in the config file's folder. The next Run starts a new domain,
        ' so the settings are read afresh.
        WriteMachineFile(Path.GetDirectoryName(config), "A", "beside config")
        Assert.StartsWith("beside config|", CStr(Run(bin, config, AddressOf ReadSettings)))
    End Sub

    ''' <summary>
    ''' Eight threads block on one reset event so that their first GetSetting calls start as close
    ''' together as possible. Each loop pass copies i to index so every lambda writes its own slot.
    ''' All threads are joined before Output, so the array is complete.
    ''' </summary>
    Public Shared Sub ReadSettingOnEightThreadsAtOnce()
        Dim start As New Threading.ManualResetEvent(False)
        Dim values(7) As String
        Dim threads As New List(Of Threading.Thread)
        For i As Integer = 0 To values.Length - 1
            Dim index As Integer = i
            threads.Add(New Threading.Thread(Sub()
                                                 start.WaitOne()
                                                 values(index) = Config.GetSetting("A")
                                             End Sub))
            threads(index).Start()
        Next
        start.Set()
        threads.ForEach(Sub(thread) thread.Join())
        Output(values)
    End Sub

    <Fact>
    Public Sub ThreadsReadingAtOnceAllWaitForTheMachineFile()
        Dim root As String = NewTempDir()
        Dim bin As String = CopyBinaries(Path.Combine(root, "app", "bin", "Debug"))
        WriteMachineFile(root, "A", "machine")
        Dim config As String = WriteConfig(Path.Combine(bin, "app.config"), "A", "appSettings")

        ' Every slot must hold the machine file's value. No thread may see the appSettings value
        ' while the machine file is still being loaded.
        Assert.All(CType(Run(bin, config, AddressOf ReadSettingOnEightThreadsAtOnce), String()), Sub(value) Assert.Equal("machine", value))
    End Sub

    ''' <summary>
    ''' Sets the .appPath and .appVPath domain data and an HttpContext built from a
    ''' SimpleWorkerRequest whose physical folder is the input. The library then sees an ASP.NET
    ''' host rooted there.
    ''' </summary>
    Public Shared Sub ReadSettingUnderAspNet()
        AppDomain.CurrentDomain.SetData(".appPath", CStr(Input))
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New Hosting.SimpleWorkerRequest("/", CStr(Input), "page", "", TextWriter.Null))
        Output(Config.GetSetting("A"))
    End Sub

    <Fact>
    Public Sub MachineFileIsSoughtInTheAspNetRootAndItsParent()
        Dim root As String = NewTempDir()
        Dim bin As String = CopyBinaries(Path.Combine(NewTempDir(), "bin"))
        Dim config As String = WriteConfig(Path.Combine(bin, "app.config"), "A", "appSettings")
        ' Every key read stands in the machine file: this bare host has no web.config to read
        ' appSettings from. The filter keeps the console quiet.
        WriteMachineFile(root, "A", "site parent", "DebugPrint", "true", "DebugMethodFilterRegexp", "^$")

        ' The input folder root\site holds no machine file. The value must come from the file in
        ' its parent, root.
        Assert.Equal("site parent", Run(bin, config, AddressOf ReadSettingUnderAspNet, Path.Combine(root, "site")))
    End Sub

    <Fact>
    Public Sub TypedSettingsReadConfigAndOverrides()
        Assert.Equal(15, ConfigSettings.PageSize)
        Assert.Equal(10, ConfigSettings.PagesPerBlock)
        ' The numbers show BlockSize as PageSize times PagesPerBlock plus one: 15 × 10 + 1 = 151,
        ' and below 5 × 3 + 1 = 16.
        Assert.Equal(151, ConfigSettings.BlockSize)
        ConfigSettings.SetPageSize(5)
        ConfigSettings.SetPagesPerBlock(3)
        Try
            Assert.Equal(16, ConfigSettings.BlockSize)
        Finally
            ' The overrides are restored in Finally, so a failed assert cannot leave other tests
            ' in this domain with the changed sizes.
            ConfigSettings.RestorePageSize()
            ConfigSettings.RestorePagesPerBlock()
        End Try
        Assert.Equal(151, ConfigSettings.BlockSize)

        Assert.Equal("D:\srv\Schema\Tables", ConfigSettings.SchemaTablesPath)
        Assert.Equal("D:\srv\bin\Debug\EnterpriseServer.dll", ConfigSettings.ServerAssemblyPath)
        Assert.True(ConfigSettings.NoCallbacks)
        Assert.False(ConfigSettings.NoCaptcha)
        Assert.Equal(30, ConfigSettings.SqlCommandTimeout)
        Assert.Equal(203, ConfigSettings.ApproxRecords)
        For Each key As String In New String() {"ServiceMode", "USPSURL", "USPSUserID", "USPSPassword", "ServerVersion", "SafeNetSMTPServer", "SafeNetUserId", "SafeNetPassword"}
            ' Each shared property is read by reflection and must return a string equal to its own
            ' name.
            Assert.Equal(key, GetType(ConfigSettings).GetProperty(key).GetValue(Nothing, Nothing))
        Next
    End Sub

    ''' <summary>
    ''' Reads each mandatory setting in turn and records the type name of whatever it throws. A read
    ''' that succeeds adds nothing, so the joined list shows which ones failed.
    ''' </summary>
    Public Shared Sub ReadMandatorySettings()
        Dim failures As New List(Of String)
        For Each read As Func(Of Object) In New Func(Of Object)() { _
                Function() ConfigSettings.XSLPath, Function() ConfigSettings.ConnectionString, Function() ConfigSettings.PageSize}
            Try
                read()
            Catch ex As Exception
                failures.Add(ex.GetType().Name)
            End Try
        Next
        Output(String.Join(",", failures))
    End Sub

    <Fact>
    Public Sub MissingMandatoryOrBadNumericSettingsThrow()
        Dim bin As String = CopyBinaries(Path.Combine(NewTempDir(), "bin"))
        Dim config As String = WriteConfig(Path.Combine(bin, "app.config"), "PageSize", "ten")

        ' XSLPath and ConnectionString are absent and throw ApplicationException. PageSize is
        ' present but "ten" cannot be parsed, so it throws FormatException.
        Assert.Equal("ApplicationException,ApplicationException,FormatException", Run(bin, config, AddressOf ReadMandatorySettings))
    End Sub

End Class
