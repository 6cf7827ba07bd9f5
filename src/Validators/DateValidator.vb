' Checks that a DateTime column of a row satisfies a filter expression in which the text Now
' stands for today's date. The row's values are copied into an empty clone of its table, and the
' condition runs as a DataView filter on that lone copy, so the original table is not filtered or
' changed. A DBNull value raises MissingValue and an unmatched condition raises OutOfRange.
Imports EnterpriseCommon.Validation
Namespace Validators
<Validator("Date")> _
  Public Class DateValidator
        Inherits TableSpecificValidator

        Private m_Field As String = Nothing
        Private m_Condition As String = Nothing

        Public Sub New()

        End Sub

        Public Property [Field]() As String
            Get
                Return m_Field
            End Get
            Set(ByVal value As String)
                m_Field = value
                Diagnostics.Diag.Dbg("value field validatior: <{0}>", m_Field)
            End Set
        End Property

        Public Property Condition() As String
            Get
                Return m_Condition
            End Get
            Set(ByVal value As String)
                m_Condition = value
            End Set
        End Property


        Protected Overrides Sub ValidateSpecific(ByVal row As DataRow)
            Diagnostics.Diag.Trace(row)
            Diagnostics.Diag.Dbg("field to validate: <{0}>", m_Field)
            Diagnostics.Diag.Assert(row.Table.Columns.Contains(m_Field), "field to validate is absent in the passed row")
            Diagnostics.Diag.Assert(row.Table.Columns(m_Field).DataType Is GetType(DateTime), "inproper type of field to validate: {0}", row.Table.Columns(m_Field).DataType.Name)

            If (IsDBNull(row(m_Field))) Then
                Throw New EnterpriseCommon.Validation.ValidationException("required value(s) not specified", ProblemType.MissingValue, row.Table.TableName, m_Field)
            End If

            Dim validationPassed As Boolean = False
            Dim tbl As DataTable = row.Table.Clone
            ' LoadDataRow with acceptChanges True adds the copy as an Unchanged row, which the
            ' CurrentRows view below includes.
            tbl.LoadDataRow(row.ItemArray, True)

            ' Every occurrence of the text Now becomes today's date as a quoted invariant
            ' yyyy/MM/dd literal with no time of day. For example, "DueDate >= Now" turns into
            ' DueDate >= '<today as yyyy/MM/dd>'.
            Dim filter As String = m_Condition.Replace("Now", "'" & DateTime.Now.ToString("yyyy/MM/dd", Globalization.CultureInfo.InvariantCulture) & "'")
            Dim dv As DataView = New DataView(tbl, filter, Nothing, DataViewRowState.CurrentRows)
            ' The view holds at most the one copied row, so a count above zero means the condition
            ' matched.
            If (dv.Count > 0) Then
                validationPassed = True
            End If
            If (Not validationPassed) Then
                Throw New EnterpriseCommon.Validation.ValidationException("value is out of range", ProblemType.OutOfRange, row.Table.TableName, m_Field)
            End If
        End Sub

    End Class
End Namespace
