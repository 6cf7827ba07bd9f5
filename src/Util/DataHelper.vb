Imports EnterpriseCommon.Diagnostics

Namespace Util

  ''' <summary>
  ''' Shared helpers for finding and creating row views and for lenient numeric conversion; the
  ''' private constructor means the class is never instantiated.
  ''' </summary>
  Public Class DataHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Scans the view in order and returns the first row view whose every key column equals the
    ''' dictionary value under Object.Equals. That comparison is type-sensitive: a boxed Integer 5
    ''' does not equal a Long 5L, so the key values must use the column's data type.
    ''' </summary>
    Public Shared Function FindRowView( _
        ByVal view As DataView, _
        ByVal key As IDictionary, _
        Optional ByVal throwOnError As Boolean = False _
        ) As DataRowView

      Diag.Trace(view.Table.TableName, key)
      Diag.Assert(view IsNot Nothing, "view not specified")
      Diag.Assert(key IsNot Nothing, "key not specified")

      ' An empty key returns Nothing straight away, even when throwOnError is True.
      If key.Count = 0 Then
        Return Nothing
      End If

      For Each item As DataRowView In view
        Dim match As Boolean = True
        For Each keyColumnName As String In key.Keys
          Diag.Dbg("rowView[{0}] = '{1}', key[{0}] = '{2}'", keyColumnName, item(keyColumnName), key(keyColumnName))
          ' The first mismatching column ends the inner loop, so the remaining key columns of that
          ' row are not compared.
          If Not item(keyColumnName).Equals(key(keyColumnName)) Then
            Diag.Dbg("match failed")
            match = False
            Exit For
          End If
        Next keyColumnName
        If match Then
          Return item
        End If
      Next item

      Diag.Dbg("unknown key: {0}", key)
      ' This is reached only when no row matched; otherwise the caller gets Nothing.
      If throwOnError Then
        Throw New DataException("Requested object not found")
      End If
      Return Nothing

    End Function

    '-----------------------------------------------------------------------------------------------
    ' create a new row view in a table that may or may not have a parent table
    '-----------------------------------------------------------------------------------------------
    Public Shared Function NewDetailRowView(ByVal view As DataView) As DataRowView

      ' A table without a parent relation just gets a plain AddNew row.
      If view.Table.ParentRelations.Count = 0 Then
        Return view.AddNew()
      End If

      Diag.Assert(view.Table.ParentRelations.Count = 1, "child table should have exactly one parent relation")
      Dim rel As DataRelation = view.Table.ParentRelations(0)

      Dim parentTable As DataTable = rel.ParentTable
      ' The parent row is always taken from position 0 of the parent's DefaultView, so that view
      ' must already be filtered down to the intended parent.
      Diag.Assert(parentTable.DefaultView.Count = 1, "DefaultView of parent table should contain exactly one RowView")
      Dim parentRowView As DataRowView = parentTable.DefaultView(0)

      Dim childRowView As DataRowView = view.AddNew()

      Dim i As Integer
      ' Parent and child columns are paired by position, and each child column receives its
      ' parent's value. For a relation Parent.Id → Child.ParentId, the new row's ParentId is set
      ' to the current parent's Id, linking it to that parent.
      For i = 0 To rel.ParentColumns.Length - 1
        childRowView(rel.ChildColumns(i).ColumnName) = parentRowView(rel.ParentColumns(i).ColumnName)
      Next

      Return childRowView

    End Function

    '-----------------------------------------------------------------------------------------------
    ' Tries to find a row that was just added to the DataView but has not yet been committed.
    ' Returns Nothing if such a row cannot be found.
    '-----------------------------------------------------------------------------------------------
    Public Shared Function GetNewRowView(ByVal view As DataView) As DataRowView
      ' The backward scan returns the last IsNew row in view order, or Nothing if no row is new.
      For i As Integer = view.Count - 1 To 0 Step -1
        If view(i).IsNew Then
          Return view(i)
        End If
      Next i
      Return Nothing
    End Function

    Public Shared Function ToDouble(ByVal val As Object, Optional ByVal defaultValue As Double = 0) As Double
      ' Nothing and DBNull skip the conversion and go straight to the default.
      If val Is Nothing OrElse IsDBNull(val) Then GoTo LN_Error
      Try
        ' Any conversion exception, such as a non-numeric string, is swallowed, and the default is
        ' returned.
        Return CDbl(val)

      Catch ex As Exception

      End Try
      Return defaultValue

LN_Error:
      Return defaultValue
    End Function

    Public Shared Function ToCurrency(ByVal val As Object, Optional ByVal defaultValue As Double = 0) As Double
      If val Is Nothing OrElse IsDBNull(val) Then GoTo LN_Error
      Try
        ' Math.Round uses round-half-to-even, so 0.125 becomes 0.12, not 0.13.
        Return Math.Round(CDbl(val), 2)

      Catch ex As Exception

      End Try
      Return defaultValue

LN_Error:
      Return defaultValue
    End Function

    Public Shared Function ToInt(ByVal val As Object, Optional ByVal defaultValue As Integer = 0) As Integer
      If val Is Nothing OrElse IsDBNull(val) Then GoTo LN_Error
      Try
        ' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. Out-of-range values throw
        ' OverflowException, which is caught and gives the default.
        Return CInt(val)

      Catch ex As Exception

      End Try
      Return defaultValue

LN_Error:
      Return defaultValue
    End Function

    ''' <summary>
    ''' Reports whether the field is a child-side column of any parent relation, meaning it holds a
    ''' key that links to a parent table. The name comparison ignores case.
    ''' </summary>
    Public Shared Function IsLinkedKeyField(ByVal table As DataTable, ByVal fieldName As String) As Boolean
      For Each rel As DataRelation In table.ParentRelations
        For Each parentKeyColumn As DataColumn In rel.ChildColumns
          If parentKeyColumn.ColumnName.ToLower() = fieldName.ToLower() Then
            Return True
          End If
        Next parentKeyColumn
      Next rel
      Return False
    End Function


  End Class

End Namespace
