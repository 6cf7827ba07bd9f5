Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports EnterpriseCommon.Configuration
Imports EnterpriseCommon.Util

Namespace Diagnostics
''' <summary>
''' Debug output of the library. The sink is chosen once from ConfigSettings: the console when
''' DebugPrint is true, the DebugLog file when that is set, Debug output otherwise. When
''' DebugMethodFilterRegexp is set, only lines from calling methods ("Type.Method") it matches are
''' written.
''' </summary>
Public Module Diag

    Private s_Output As IDebugOutputMethod = Nothing
    Private s_MethodFilter As Regex = Nothing
    ''' <summary>
    ''' Config calls Diag while the settings are read, so lines written meanwhile are dropped.
    ''' </summary>
    Private s_ReadingSettings As Boolean = False

    Private Function Output() As IDebugOutputMethod
        If s_Output Is Nothing AndAlso Not s_ReadingSettings Then
            s_ReadingSettings = True
            Try
                Dim filter As String = ConfigSettings.DebugMethodFilterRegexp
                If Not StringHelper.Nihil(filter) Then s_MethodFilter = New Regex(filter)

                If ConfigSettings.DebugPrint Then
                    s_Output = New ConsoleOutputMethod()
                ElseIf ConfigSettings.DebugLog IsNot Nothing Then
                    s_Output = New FileOutputMethod(ConfigSettings.DebugLog)
                Else
                    s_Output = New StandardOutputMethod()
                End If
            Finally
                s_ReadingSettings = False
            End Try
        End If
        Return s_Output
    End Function

    ''' <summary>
    ''' The first method on the stack outside this module, as "Type.Method".
    ''' </summary>
    Private Function CallerName() As String
        For Each frame As StackFrame In New StackTrace().GetFrames()
            Dim method As MethodBase = frame.GetMethod()
            If method.DeclaringType IsNot GetType(Diag) Then
                Return method.DeclaringType.Name & "." & method.Name
            End If
        Next
        Return ""
    End Function

    Private Sub Write(ByVal caller As String, ByVal line As String)
        Dim out As IDebugOutputMethod = Output()
        If out Is Nothing Then Return
        If s_MethodFilter IsNot Nothing Then
            If caller Is Nothing Then caller = CallerName()
            If Not s_MethodFilter.IsMatch(caller) Then Return
        End If
        out.WriteLine(line)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub Dbg(ByVal format As String, ByVal ParamArray args() As Object)
        Write(Nothing, String.Format(format, args))
    End Sub

    ''' <summary>
    ''' Writes the calling method with its arguments, e.g. "Config.GetSetting(PageSize, &lt;null&gt;)".
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub Trace(ByVal ParamArray args() As Object)
        Dim caller As String = CallerName()
        Dim values As New List(Of String)
        If args IsNot Nothing Then
            For Each arg As Object In args
                values.Add(StringHelper.SafeString(arg))
            Next
        End If
        Write(caller, String.Format("{0}({1})", caller, StringHelper.Join(", ", values)))
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub Assert(ByVal condition As Boolean, ByVal format As String, ByVal ParamArray args() As Object)
        If Not condition Then Fail(format, args)
    End Sub

    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub Fail(ByVal format As String, ByVal ParamArray args() As Object)
        Dim message As String = String.Format(format, args)
        Write(Nothing, "FAILED: " & message)
        Throw New InternalErrorException(message)
    End Sub

    ''' <summary>
    ''' Fails when any value is Nothing; an array passed alone is checked element by element.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)> _
    Public Sub Require(ByVal ParamArray values() As Object)
        If values Is Nothing Then Fail("required value is Nothing")
        For i As Integer = 0 To values.Length - 1
            If values(i) Is Nothing Then Fail("required value #{0} is Nothing", i)
        Next
    End Sub

End Module
End Namespace
