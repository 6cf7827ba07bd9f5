Imports System.Text

Namespace Util

  ''' <summary>
  ''' Shared string utilities for joining, null-tolerant formatting, emptiness checks and parsing.
  ''' </summary>
  Public Class StringHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Puts the separator only between items, so an empty collection gives "" and {1,2,3} with ", "
    ''' gives "1, 2, 3". Every item must be non-Nothing because each one has ToString called on it.
    ''' </summary>
    Public Shared Function Join( _
        ByVal separator As String, _
        ByVal collection As IEnumerable _
        ) As String

      Dim sb As New StringBuilder()
      Dim first As Boolean = True
      For Each obj As Object In collection
        If Not first Then
          sb.Append(separator)
        End If
        first = False
        sb.Append(obj.ToString())
      Next obj

      Return sb.ToString()
    End Function

    Public Shared Function SafeString(ByVal obj As Object) As String
      If obj Is Nothing Then
        Return "<null>"
      End If
      Return obj.ToString()
    End Function

    ''' <summary>
    ''' Returns True for Nothing or "". It also returns True for whitespace-only text when trim is
    ''' set: "  " gives False without trim and True with it.
    ''' </summary>
    Public Shared Function Nihil(ByVal str As String, Optional ByVal trim As Boolean = False) As Boolean
      If str Is Nothing OrElse str = "" OrElse (trim AndAlso str.Trim() = "") Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Any conversion failure returns 0.
    ''' </summary>
    Public Shared Function ToDouble(ByVal val As String) As Double
      Try
        Return CDbl(val)

      Catch ex As Exception

      End Try
      Return 0.0F
    End Function

  End Class

End Namespace
