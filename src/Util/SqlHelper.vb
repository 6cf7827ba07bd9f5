Imports EnterpriseCommon.Configuration
Imports System.Data.SqlClient
Imports EnterpriseCommon.Data
Imports EnterpriseCommon.Diagnostics

Namespace Util

  Public Class SqlHelper

    Private Sub New()
    End Sub

    Public Shared Function ExecSQL( _
        ByVal commandText As String, _
        ByVal ParamArray args() As Object _
        ) As Integer
      Dim sql As String = String.Format(commandText, args)
      Diag.Dbg("{0}", sql)

      Dim cmd As New SqlCommand(sql, ConnectionManager.Connection)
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

    Public Shared Function ExecScalar( _
          ByVal commandText As String, _
          ByVal ParamArray args() As Object _
          ) As Object
      Dim sql As String = String.Format(commandText, args)
      Diag.Dbg("{0}", sql)

      Dim cmd As New SqlCommand(sql, ConnectionManager.Connection)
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

  End Class

End Namespace
