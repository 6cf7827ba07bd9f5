Imports EnterpriseCommon.Diagnostics

Namespace Validation
  ''' <summary>
  ''' Validates a row against its table's schema: non-null columns, maximum length of string
  ''' columns, and unique constraints. It throws a ValidationException at the first violation found.
  ''' </summary>
  Public Class StandardValidator : Implements IValidator

    Private Sub Fail( _
        ByVal cols() As DataColumn, _
        ByVal problemType As ProblemType, _
        ByVal message As String _
        )
      ' The table name comes from the first column, so cols must contain at least one column.
      Throw New ValidationException(message, problemType, cols(0).Table.TableName, cols)
    End Sub

    Private Sub CheckUnique(ByVal row As DataRow, ByVal cols() As DataColumn)
      ' The row is compared with every non-deleted row of its table except itself, so each
      ' constraint costs a full table scan.
      For Each candidate As DataRow In row.Table.Rows
        If candidate.RowState = DataRowState.Deleted Then
          ' ignore deleted rows
        ElseIf candidate IsNot row Then
          Dim differs As Boolean = False
          For Each col As DataColumn In cols
            ' Values are compared with Equals, and DBNull.Value equals itself. Two rows that are
            ' both null in all constrained columns therefore count as duplicates.
            If Not candidate(col).Equals(row(col)) Then
              differs = True
              Exit For
            End If
          Next
          If Not differs Then
            Fail(cols, ProblemType.NonUniqueValue, "unique constraint violation")
          End If
        End If
      Next candidate
    End Sub

    Public Sub Validate(ByVal row As DataRow) Implements IValidator.Validate

      For Each column As DataColumn In row.Table.Columns
        If Not column.AllowDBNull AndAlso IsDBNull(row(column)) Then
          Fail(New DataColumn() {column}, ProblemType.MissingValue, "non-null constraint violation")
        End If

        ' A MaxLength of -1 means unlimited. DBNull turns into "", so null values pass this check.
        ' With MaxLength 5, "abcdef" fails.
        If column.MaxLength >= 0 AndAlso column.DataType Is GetType(String) AndAlso row(column).ToString().Length > column.MaxLength Then
          Fail(New DataColumn() {column}, ProblemType.OversizedValue, _
            String.Format("maximum length of {0} exceeded", column.MaxLength))
        End If

      Next

      ' Only unique constraints, including a primary key, are checked here; foreign-key
      ' constraints are skipped.
      For Each cnstr As Constraint In row.Table.Constraints
        If TypeOf cnstr Is UniqueConstraint Then
          Dim uc As UniqueConstraint = CType(cnstr, UniqueConstraint)
          CheckUnique(row, uc.Columns)
        End If
      Next

    End Sub

  End Class

End Namespace
