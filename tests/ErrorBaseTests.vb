Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Security
Imports EnterpriseCommon.Validation

''' <summary>
''' Translates by bracketing the text, so a test sees what went through the translator.
''' </summary>
Public Class BracketTranslator
    Implements ITranslator

    Public Property Language() As SupportedLanguage Implements ITranslator.Language

    ''' <summary>
    ''' Wraps the text in brackets, so a test can see which parts of a message were translated.
    ''' </summary>
    Public Function Translate(ByVal ObjID As String) As String Implements ITranslator.Translate
        Return "[" & ObjID & "]"
    End Function

    ''' <summary>
    ''' The default value is ignored, so a translated text is always bracketed.
    ''' </summary>
    Public Function Translate(ByVal ObjID As String, ByVal DefValue As String) As String Implements ITranslator.Translate
        Return Translate(ObjID)
    End Function

    Public Function TranslateLabel(ByVal LabelName As String) As String Implements ITranslator.TranslateLabel
        Return Translate(LabelName)
    End Function

    ''' <summary>
    ''' Left empty: DataSet translation plays no part in these tests.
    ''' </summary>
    Public Sub Translate(ByVal ds As DataSet) Implements ITranslator.Translate
    End Sub

    Public Function GetLanguageList() As DataSet Implements ITranslator.GetLanguageList
        Return Nothing
    End Function
End Class

''' <summary>
''' Overrides GetTranslator so that every message ErrorBase builds goes through BracketTranslator.
''' </summary>
Public Class TranslatedError
    Inherits ErrorBase

    Public Sub New(ByVal ex As Exception)
        MyBase.New(ex)
    End Sub

    Public Overrides Function GetTranslator() As ITranslator
        Return New BracketTranslator()
    End Function
End Class

''' <summary>
''' The error log and mail go where tests/run's machine file points: ErrorLogPath, and the mail
''' folder of the SMTP server at SystemSMTPServer.
''' </summary>
Public Class ErrorBaseTests

    ''' <summary>
    ''' Read once per domain from the ErrorLogPath setting, so it points at this domain's log.
    ''' </summary>
    Private Shared ReadOnly LogFile As String = Path.Combine(Config.GetSetting("ErrorLogPath"), "errorlog.txt")

    <Fact>
    Public Sub MessageDependsOnTheExceptionAndIsTranslated()
        Dim missing As New TranslatedError(New ValidationException("x", ProblemType.MissingValue, "Orders", "Name", "Qty"))
        ' The outer brackets show the whole message was translated, and the inner ones show the
        ' field list was too. MissingValue is reported as a Warning.
        Assert.Equal("[Validation error. The following fields must be filled in before saving the form: [Name, Qty]]", missing.Message)
        Assert.Equal(ErrorKind.Warning, missing.Kind)
        Assert.Contains("non-unique", New TranslatedError(New ValidationException("x", ProblemType.NonUniqueValue, "T", "A")).Message)
        Assert.Contains("out of range: [A]", New TranslatedError(New ValidationException("x", ProblemType.OversizedValue, "T", "A")).Message)
        Assert.Contains("out of range: [A]", New TranslatedError(New ValidationException("x", ProblemType.OutOfRange, "T", "A")).Message)
        Assert.Contains("invalid values: [A]", New TranslatedError(New ValidationException("x", ProblemType.InvalidValue, "T", "A")).Message)

        Assert.Equal("[procedure failed]", New TranslatedError(New StoredProcedureException("procedure failed")).Message)
        Assert.Equal("[Duplicate primary key value encountered]", New TranslatedError(New DuplicateKeyException()).Message)
        Dim denied As New TranslatedError(New AccessDeniedException("Orders", AccessType.SelectData))
        Assert.Equal("[You don't have access permission to this function. Press Continue button to continue.]", denied.Message)
        Assert.Equal(ErrorKind.Error, denied.Kind)

        ' Other exceptions get an "ERROR: " prefix before translation.
        Assert.Equal("[ERROR: broken]", New TranslatedError(New InvalidOperationException("broken")).Message)
        Dim longText As String = New String("x"c, 100)
        ' The 100-character message comes back without brackets, unlike the short one above, so
        ' long text skips the translator.
        Assert.Equal("ERROR: " & longText, New TranslatedError(New InvalidOperationException(longText)).Message)
        Assert.Equal(ErrorKind.Info, New ErrorBase("note").Kind)
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedAndTheLogIsEmptiedPastOneMegabyte()
        Dim marker As String = Guid.NewGuid().ToString()
        ' Building the error is enough to log it. The GUID marker makes the entry unique in a log
        ' shared with other runs.
        Dim logged As New TranslatedError(New InvalidOperationException(marker))
        Assert.Contains("[ERROR: " & marker & "]", File.ReadAllText(LogFile))

        ' Stored procedure errors are not written to the log.
        Dim warned As New TranslatedError(New StoredProcedureException("not logged " & marker))
        Assert.DoesNotContain("not logged " & marker, File.ReadAllText(LogFile))

        ' Fills the log to a million characters. The next write must empty it before adding its
        ' own entry, so no run of x's may remain.
        File.WriteAllText(LogFile, New String("x"c, 1000000))
        logged.WriteErrorLog("after " & marker)
        Dim text As String = File.ReadAllText(LogFile)
        Assert.DoesNotContain("xxx", text)
        Assert.Contains("after " & marker, text)
    End Sub

    <Fact>
    Public Sub ErrorMailGoesToTheSystemAddressWithTheCompanyDetails()
        Dim marker As String = Guid.NewGuid().ToString()
        ' The " <b>" suffix checks that the message is HTML-encoded in the mail body.
        Dim report As New TranslatedError(New InvalidOperationException(marker & " <b>"))
        report.CompanyName = "Acme Ltd"
        report.CompanyPhone = "555-0100"
        report.CompanyCity = "Seattle"
        report.CompanyState = "WA"
        report.CompanyZip = "98101"
        report.CompanyCountry = "USA"
        report.SendErrorMessage()

        Dim mail As String = Nothing
        ' Scans the "new" subfolder of the test mail folder for the mail carrying this marker.
        ' Other runs may have left mail there too.
        For Each file As String In Directory.GetFiles(Path.Combine(Config.GetSetting("TestMailDir"), "new"))
            If IO.File.ReadAllText(file).Contains(marker) Then mail = IO.File.ReadAllText(file)
        Next
        Assert.NotNull(mail)
        Assert.Contains("From: errors@example.test", mail)
        Assert.Contains("To: errors@example.test", mail)
        ' The recipient list holds both the To address and the bcc address.
        Assert.Contains("X-RcptTo: errors@example.test, audit@example.test", mail)
        Assert.Contains("Subject: Error Information on Admin Section", mail)
        Assert.Contains("An error occurred in Acme Ltd", mail)
        Assert.Contains("Phone: 555-0100", mail)
        Assert.Contains("Seattle, WA 98101 USA", mail)
        Assert.Contains(marker & " &lt;b&gt;", mail)
    End Sub

    ''' <summary>
    ''' Runs in the isolated domain and reports two errors whose message is the input marker.
    ''' </summary>
    Public Shared Sub ReportTwice()
        For i As Integer = 1 To 2
            Call New ErrorBase(New InvalidOperationException(CStr(Input))).SendErrorMessage()
        Next
    End Sub

    <Fact>
    Public Sub AnEmptyBccStillSendsAndTheLogGoesIntoAFolderNamedWithoutSeparator()
        Dim marker As String = Guid.NewGuid().ToString()
        Dim logDir As String = Path.Combine(NewTempDir(), "log")
        Directory.CreateDirectory(logDir)
        Dim bin As String = CopyBinaries(Path.Combine(NewTempDir(), "bin"))
        ' The bcc setting is empty and ErrorLogPath has no trailing separator. The SMTP server is
        ' copied from this domain's settings so the mail still reaches the test mail folder.
        Dim appConfig As String = WriteConfig(Path.Combine(bin, "app.config"), "SystemEmail", "errors@example.test", "bccsystemEmail", "", _
            "SystemSMTPServer", Config.GetSetting("SystemSMTPServer"), "ErrorLogPath", logDir)
        Run(bin, appConfig, AddressOf ReportTwice, marker)

        ' Both reports must arrive despite the empty bcc.
        Assert.Equal(2, Array.FindAll(Directory.GetFiles(Path.Combine(Config.GetSetting("TestMailDir"), "new")), Function(file) IO.File.ReadAllText(file).Contains(marker)).Length)
        ' The log file must land inside logDir itself, found by joining the path with a separator.
        Assert.Contains(marker, File.ReadAllText(Path.Combine(logDir, "errorlog.txt")))
    End Sub

End Class
