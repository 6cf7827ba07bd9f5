Imports Diag = EnterpriseCommon.Diagnostics.Diag
Imports InternalErrorException = EnterpriseCommon.Diagnostics.InternalErrorException

Public Class DiagTests

    ''' <summary>
    ''' Sends console output and an added Debug listener to separate writers and returns both as
    ''' "console|debug". This shows which sink each setting chooses.
    ''' </summary>
    Public Shared Sub WriteLines()
        Dim console As New StringWriter()
        Dim debug As New StringWriter()
        System.Console.SetOut(console)
        System.Diagnostics.Debug.Listeners.Add(New System.Diagnostics.TextWriterTraceListener(debug))
        Diag.Dbg("line {0}", 1)
        ' The trace line names the calling method and lists its arguments, with Nothing shown as
        ' <null>.
        Diag.Trace("a", Nothing)
        OtherMethod()
        System.Diagnostics.Debug.Flush()
        Output(console.ToString() & "|" & debug.ToString())
    End Sub

    Private Shared Sub OtherMethod()
        Diag.Dbg("from other")
    End Sub

    <Fact>
    Public Sub LinesGoToTheSinkTheSettingsChoose()
        Dim bin As String = CopyBinaries(Path.Combine(NewTempDir(), "bin"))
        Dim nl As String = Environment.NewLine

        Dim config As String = WriteConfig(Path.Combine(bin, "console.config"), "DebugPrint", "true")
        ' With DebugPrint on, all three lines go to the console and the Debug part stays empty.
        Assert.Equal("line 1" & nl & "DiagTests.WriteLines(a, <null>)" & nl & "from other" & nl & "|", Run(bin, config, AddressOf WriteLines))

        Dim log As String = Path.Combine(bin, "debug.log")
        ' The filter lets through only lines from a method whose name ends in .OtherMethod. The
        ' log file gets "from other" alone, and neither console nor Debug gets anything.
        config = WriteConfig(Path.Combine(bin, "file.config"), "DebugLog", log, "DebugMethodFilterRegexp", "\.OtherMethod$")
        Assert.Equal("|", Run(bin, config, AddressOf WriteLines))
        Assert.Equal("from other" & nl, File.ReadAllText(log))

        config = WriteConfig(Path.Combine(bin, "debug.config"))
        ' With no settings, the trace line goes to the Debug listeners, which form the part after
        ' the "|".
        Assert.Contains("DiagTests.WriteLines(a, <null>)", CStr(Run(bin, config, AddressOf WriteLines)).Split("|"c)(1))
    End Sub

    <Fact>
    Public Sub AssertFailAndRequireRaiseInternalError()
        Diag.Assert(True, "not raised")
        Diag.Require("a", 1)
        ' Assert formats its message with the arguments before throwing, giving "bad 7".
        Assert.Equal("bad 7", Assert.Throws(Of InternalErrorException)(Sub() Diag.Assert(False, "bad {0}", 7)).Message)
        Assert.Equal("failed", Assert.Throws(Of InternalErrorException)(Sub() Diag.Fail("failed")).Message)
        Assert.Throws(Of InternalErrorException)(Sub() Diag.Require("a", Nothing))
        Assert.Throws(Of InternalErrorException)(Sub() Diag.Require(CType(Nothing, Object())))
    End Sub

End Class
