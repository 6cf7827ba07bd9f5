Imports EnterpriseCommon.Configuration
Imports System.Data.SqlClient
Imports EnterpriseCommon.Data
Imports EnterpriseCommon.Diagnostics

Namespace Util

  Public Class SqlHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each argument is passed as a parameter (see ToParameters), so {0} stands unquoted where a
    ''' value goes, text as well as numbers; a table or column name cannot be an argument.
    ''' </summary>
    Public Shared Function ExecSQL( _
        ByVal commandText As String, _
        ByVal ParamArray args() As Object _
        ) As Integer
      Dim params() As SqlParameter = ToParameters(args)
      Dim sql As String = String.Format(commandText, params)
      Diag.Dbg("{0}", sql)

      Dim cmd As New SqlCommand(sql, ConnectionManager.Connection)
      cmd.Parameters.AddRange(params)
      cmd.CommandTimeout = ConfigSettings.SqlCommandTimeout

      ConnectionManager.EnsureConnectionOpen()
      Return cmd.ExecuteNonQuery()
    End Function

    Public Shared Function ExecSQL( _
        ByVal cmd As SqlCommand _
        ) As Integer
      ConnectionManager.EnsureConnectionOpen()

      cmd.CommandTimeout = ConfigSettings.SqlCommandTimeout

      cmd.Connection = ConnectionManager.Connection
      Return cmd.ExecuteNonQuery()
    End Function

    ''' <summary>
    ''' Takes its arguments as ExecSQL does.
    ''' </summary>
    Public Shared Function ExecScalar( _
          ByVal commandText As String, _
          ByVal ParamArray args() As Object _
          ) As Object
      Dim params() As SqlParameter = ToParameters(args)
      Dim sql As String = String.Format(commandText, params)
      Diag.Dbg("{0}", sql)

      Dim cmd As New SqlCommand(sql, ConnectionManager.Connection)
      cmd.Parameters.AddRange(params)
      cmd.CommandTimeout = ConfigSettings.SqlCommandTimeout

      ConnectionManager.EnsureConnectionOpen()
      Return cmd.ExecuteScalar()
    End Function

    Public Shared Function ExecSelect( _
        ByVal cmd As SqlCommand _
        ) As DataTable

      ConnectionManager.EnsureConnectionOpen()

      cmd.CommandTimeout = ConfigSettings.SqlCommandTimeout

      cmd.Connection = ConnectionManager.Connection
      Dim da As New SqlDataAdapter(cmd)
      Dim dt As New DataTable()
      da.Fill(dt)

      Return dt
    End Function

    Public Shared Function ExecSelect( _
         ByVal cmd As SqlCommand, _
         ByVal TableName As String _
         ) As DataSet

      ConnectionManager.EnsureConnectionOpen()

      cmd.CommandTimeout = ConfigSettings.SqlCommandTimeout

      cmd.Connection = ConnectionManager.Connection
      Dim da As New SqlDataAdapter(cmd)
      Dim ds As New DataSet
      da.Fill(ds, TableName)

      Return ds
    End Function

    ''' <summary>
    ''' The format arguments of ExecSQL and ExecScalar are passed as parameters @p0, @p1, ...: a
    ''' placeholder {n} in the command text becomes the name of parameter @pn (a SqlParameter's
    ''' ToString), never its value pasted in.
    ''' </summary>
    Private Shared Function ToParameters(ByVal args() As Object) As SqlParameter()
      Dim params(args.Length - 1) As SqlParameter
      For i As Integer = 0 To args.Length - 1
        params(i) = New SqlParameter("@p" & i, args(i))
      Next
      Return params
    End Function

  End Class

End Namespace
