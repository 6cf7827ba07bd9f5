Imports System.Threading
Imports System.Web
Imports System.Web.SessionState
Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Util

Public Class SessionTests

    <Fact>
    Public Sub WithoutHttpContextOneDictionaryServesTheProcess()
        SessionWrapper.Item("Answer") = 42
        Dim seen As Object = Nothing
        ' Without an HttpContext, the value set on the test thread is visible from a new thread,
        ' so storage is shared by the whole process rather than kept per thread.
        Dim worker As New Thread(Sub() seen = SessionWrapper(Of Integer).Item("Answer"))
        worker.Start()
        worker.Join()
        Assert.Equal(42, seen)
        ' A key that was never set reads as Nothing.
        Assert.Null(SessionWrapper.Item("Unset"))

        Dim data As SessionData = SessionData.ActiveInstance
        ' ActiveInstance returns the same object on repeated calls.
        Assert.Same(data, SessionData.ActiveInstance)
        data.LoggedIn = True
        data.EmployeeID = "E1"
        data.EmployeePassword = "s3cret"
        data.SessionFilters("Year") = 2020
        data.Permissions("Orders") = True
        ' Reset clears the login flag, credentials, session filters and permissions on the same
        ' instance.
        data.Reset()
        Assert.False(data.LoggedIn)
        Assert.Null(data.EmployeeID)
        Assert.Null(data.EmployeePassword)
        Assert.Empty(data.SessionFilters)
        Assert.Empty(data.Permissions)
        ' Each new SessionData gets a higher SerialNumber than the earlier ones.
        Assert.True(New SessionData().SerialNumber > data.SerialNumber)
    End Sub

    Public Shared Sub UseAspNetSession()
        ' Settings are read once, before this bare context (no application path) is current.
        Configuration.Config.GetSetting("DebugPrint")
        Dim context As New HttpContext(New HttpRequest("", "http://localhost/", ""), New HttpResponse(TextWriter.Null))
        Dim items As New SessionStateItemCollection()
        ' The items collection is kept so the test can read what was written into the ASP.NET
        ' session directly.
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("id", items, _
            New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        SessionWrapper(Of String).Item("Name") = "web"
        Dim data As SessionData = SessionData.ActiveInstance
        HttpContext.Current = Nothing
        ' The expected result is web|True|True: the value landed in the session items, SessionData
        ' was stored under its type's full name, and once the context is cleared the process-wide
        ' dictionary does not hold Name.
        Output(String.Join("|", items("Name"), items(GetType(SessionData).ToString()) Is data, SessionWrapper.Item("Name") Is Nothing))
    End Sub

    <Fact>
    Public Sub WithHttpContextTheAspNetSessionIsUsed()
        Dim bin As String = CopyBinaries(Path.Combine(NewTempDir(), "bin"))
        Dim config As String = WriteConfig(Path.Combine(bin, "app.config"))
        ' The expected string is the one UseAspNetSession passes to Output.
        Assert.Equal("web|True|True", Run(bin, config, AddressOf UseAspNetSession))
    End Sub

End Class
