''' <summary>
''' Runs a step of a test in a new AppDomain, so that what the library keeps once per domain (the
''' machine file's settings, the debug sink, the translator) starts afresh. The domain runs copies
''' of the test binaries from binDir with configFile as its .config; the step takes its input and
''' leaves its result as the domain's data "in" and "out".
''' </summary>
Public Module Isolated

    ''' <summary>
    ''' Copies the test binaries to dir (created as needed) and returns it.
    ''' </summary>
    Public Function CopyBinaries(ByVal dir As String) As String
        Directory.CreateDirectory(dir)
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            IO.File.Copy(file, Path.Combine(dir, Path.GetFileName(file)), True)
        Next
        Return dir
    End Function

    Public Function WriteConfig(ByVal file As String, ByVal ParamArray keysAndValues() As String) As String
        Dim settings As New Text.StringBuilder()
        For i As Integer = 0 To keysAndValues.Length - 1 Step 2
            settings.AppendFormat("<add key=""{0}"" value=""{1}"" />", keysAndValues(i), keysAndValues(i + 1))
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, "<configuration><appSettings>" & settings.ToString() & "</appSettings></configuration>")
        Return file
    End Function

    Public Function Run(ByVal binDir As String, ByVal configFile As String, ByVal stepBody As CrossAppDomainDelegate, Optional ByVal input As Object = Nothing) As Object
        Dim setup As New AppDomainSetup()
        setup.ApplicationBase = binDir
        setup.ConfigurationFile = configFile
        Dim domain As AppDomain = AppDomain.CreateDomain("isolated", Nothing, setup)
        Try
            domain.SetData("in", input)
            domain.DoCallBack(stepBody)
            Return domain.GetData("out")
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    Public ReadOnly Property Input() As Object
        Get
            Return AppDomain.CurrentDomain.GetData("in")
        End Get
    End Property

    Public Sub Output(ByVal value As Object)
        AppDomain.CurrentDomain.SetData("out", value)
    End Sub

    ''' <summary>
    ''' A new empty folder under the system's temporary folder.
    ''' </summary>
    Public Function NewTempDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

End Module
