Namespace Configuration

REM Use this to access global `static' config settings that form the
REM basis for our custom web site builder
Partial Public Class ConfigSettings
    REM Defaults
    Private Const DefaultPageSize As Integer = 10
    REM Thus block size will be 10 pages and then one `More...' page
    Private Const DefaultPagesPerBlock As Integer = 10

    REM The EnterpriseServerPath config setting must be set to
    REM get this working. No default is assumed here,
    REM hence by default an exception will be thrown
    Private Const DefaultEnterpriseServerPath As String = Nothing

    Private Const DefaultSqlCommandTimeout As Integer = 200

    REM Used in CalcLength
    Private Const DefaultApproxRecords As Integer = 203

    REM Can be overriden by the user to define a custom value for this program
    Private Shared s_PageSize As Integer = 0
    ''' <summary>
    ''' Zero means no override. The properties return a positive override before reading config.
    ''' </summary>
    Private Shared s_PagesPerBlock As Integer = 0

    REM **********************************************************************

    Public Shared ReadOnly Property PageSize As Integer
        Get
            ' Setting 0 or a negative value falls back to config. A non-numeric or empty setting
            ' makes Integer.Parse throw instead of using the default.
            If s_PageSize > 0 Then Return s_PageSize

            Dim value As String = Config.GetSetting("PageSize")
            If value Is Nothing Then
                Return DefaultPageSize
            Else
                Return Integer.Parse(value)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property PagesPerBlock As Integer
        Get
            If s_PagesPerBlock > 0 Then Return s_PagesPerBlock

            Dim value As String = Config.GetSetting("PagesPerBlock")
            If value Is Nothing Then
                Return DefaultPagesPerBlock
            Else
                Return Integer.Parse(value)
            End If
        End Get
    End Property
    Public Shared ReadOnly Property BlockSize As Integer
        Get
            ' Pages of the block plus one extra slot, e.g. 10 * 10 + 1 = 101 with the defaults.
            Return PageSize * PagesPerBlock + 1
        End Get
    End Property

    REM Use with care (make sure to call RestorePageSize afterwards)
    Public Shared Sub SetPageSize(ByVal pageSize As Integer)
        ' The override is Shared, so every caller in the AppDomain sees it until RestorePageSize
        ' sets it back to 0.
        s_PageSize = pageSize
    End Sub
    ''' <summary>
    ''' Same contract as SetPageSize; pair it with RestorePagesPerBlock.
    ''' </summary>
    Public Shared Sub SetPagesPerBlock(ByVal pagesPerBlock As Integer)
        s_PagesPerBlock = pagesPerBlock
    End Sub
    Public Shared Sub RestorePageSize()
        s_PageSize = 0
    End Sub
    Public Shared Sub RestorePagesPerBlock()
        s_PagesPerBlock = 0
    End Sub

    REM Must be specified, otherwise XSL stylesheets simply won't work
    Public Shared ReadOnly Property EnterpriseServerPath As String
        Get
            REM Can't find in config file - throw an exception
            Dim value As String = Config.GetSetting("EnterpriseServerPath")
            ' There is no fallback, so XSLPath, all Schema paths and ServerAssemblyPath throw as
            ' well when this is unset.
            If value Is Nothing Then
                Throw New ApplicationException("EnterpriseServerPath not specified")
            End If

            Return value
        End Get
    End Property

    REM Always derived from EnterpriseServerPath
    Public Shared ReadOnly Property XSLPath As String
        Get
            ' Plain concatenation, e.g. D:\srv gives D:\srv\XSL.
            Return EnterpriseServerPath & "\XSL"
        End Get
    End Property

    REM Always derived from EnterpriseServerPath
    Public Shared ReadOnly Property SchemaPath As String
        Get
            Return EnterpriseServerPath & "\Schema"
        End Get
    End Property

    REM Always derived from SchemaPath
    Public Shared ReadOnly Property SchemaTablesPath As String
        Get
            ' Two levels down, e.g. D:\srv gives D:\srv\Schema\Tables.
            Return SchemaPath & "\Tables"
        End Get
    End Property

    REM Always derived from SchemaPath
    Public Shared ReadOnly Property SchemaCachePath As String
        Get
            Return SchemaPath & "\Cache"
        End Get
    End Property

    REM Always derived from SchemaPath
    Public Shared ReadOnly Property SchemaObjectsPath As String
        Get
            Return SchemaPath & "\Objects"
        End Get
    End Property

    REM Always derived from SchemaPath
    Public Shared ReadOnly Property SchemaAssembledPath As String
        Get
            Return SchemaPath & "\Assembled"
        End Get
    End Property

    Public Shared ReadOnly Property ServerAssemblyPath As String
        Get
            Dim value As String = Config.GetSetting("ServerAssembly")
            If value Is Nothing Then
                ' ServerAssembly is relative to EnterpriseServerPath. Unset, the result is
                ' D:\srv\bin\Debug\EnterpriseServer.dll for D:\srv.
                value = "bin\Debug\EnterpriseServer.dll"
            End If
            Return EnterpriseServerPath & "\" & value
        End Get
    End Property

    Public Shared ReadOnly Property ConnectionString As String
        Get
            REM This one is thrown, too (make it mandatory)
            Dim value As String = Config.GetSetting("ConnectionString")
            If value Is Nothing Then
                Throw New ApplicationException("connection string not specified")
            End If

            Return value
        End Get
    End Property

    REM If set to a true value, ALL client side DBG() calls
    REM will end up being printed on screen
    Public Shared ReadOnly Property DebugPrint As Boolean
        Get
            ' False when unset; only "true" (any case, trimmed) gives True. NoCallbacks and
            ' NoCaptcha read the same way.
            Return Config.GetBoolSetting("DebugPrint")
        End Get
    End Property

    REM If not null, DebugLog is considered as a path to the log file
    Public Shared ReadOnly Property DebugLog As String
        Get
            ' Nothing when unset. An empty value is returned as an empty string, not Nothing.
            Return Config.GetSetting("DebugLog")
        End Get
    End Property

    Public Shared ReadOnly Property NoCallbacks As Boolean
        Get
            Return Config.GetBoolSetting("NoCallbacks")
        End Get
    End Property

    REM If set, no captcha checking will be enforced for user registration
    Public Shared ReadOnly Property NoCaptcha As Boolean
        Get
            Return Config.GetBoolSetting("NoCaptcha")
        End Get
    End Property

    Public Shared ReadOnly Property SqlCommandTimeout As Integer
        Get
            Dim s As String = Config.GetSetting("SqlCommandTimeout")
            If s Is Nothing Then
                Return DefaultSqlCommandTimeout
            Else
                ' A non-numeric value throws here instead of falling back to 200.
                Return Integer.Parse(s)
            End If
        End Get
    End Property

    Public Shared ReadOnly Property DebugMethodFilterRegexp As String
        Get
            Return Config.GetSetting("DebugMethodFilterRegexp")
        End Get
    End Property

    REM CALC_LENGTH: Approximative number of records in the original table (in fact
    REM it can be larger, too - it defines the number of times the main query will
    REM be divided to partial componets prior to COUNT(*) operation is executed)
    Public Shared ReadOnly Property ApproxRecords As Integer
        Get
            Dim s As String = Config.GetSetting("ApproxRecords")
            If s Is Nothing Then
                Return DefaultApproxRecords
            Else
                Return Integer.Parse(s)
            End If
        End Get
    End Property
End Class
End Namespace
