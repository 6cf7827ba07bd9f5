' Checks that a numeric column of a row satisfies a DataView filter expression taken unchanged
' from Condition. The row's values are copied into an empty clone of its table so the filter runs
' against that single row alone. A DBNull value raises MissingValue and a non-matching row raises
' OutOfRange, both as a ValidationException naming the table and field.
Imports EnterpriseCommon.Validation
Namespace Validators
<Validator("NumericFieldValue")> _
Public Class NumericFieldValueValidator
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

            ' Only Double, Single, Decimal, Short and Integer columns pass this assertion; other
            ' types, Long among them, do not.
            Dim numeric As Boolean = (row.Table.Columns(m_Field).DataType Is GetType(Double) OrElse row.Table.Columns(m_Field).DataType Is GetType(Single) OrElse row.Table.Columns(m_Field).DataType Is GetType(Decimal) OrElse _
                row.Table.Columns(m_Field).DataType Is GetType(Short) OrElse row.Table.Columns(m_Field).DataType Is GetType(Integer))
            Diagnostics.Diag.Assert(numeric, "inproper type of field to validate: {0}", row.Table.Columns(m_Field).DataType.Name)

            If (IsDBNull(row(m_Field))) Then
                Throw New EnterpriseCommon.Validation.ValidationException("required value(s) not specified", ProblemType.MissingValue, row.Table.TableName, m_Field)
            End If

            Dim validationPassed As Boolean = False
            Dim tbl As DataTable = row.Table.Clone
            ' acceptChanges True makes the copy Unchanged, so the CurrentRows view below sees it.
            tbl.LoadDataRow(row.ItemArray, True)

            ' For example, Condition "Qty > 0 AND Qty <= 100" with Qty 150 leaves the view empty
            ' and raises OutOfRange, while Qty 20 gives a count of 1 and passes.
            Dim dv As DataView = New DataView(tbl, Condition, Nothing, DataViewRowState.CurrentRows)
            If dv.Count > 0 Then
                validationPassed = True
            End If

            If (Not validationPassed) Then
                Throw New EnterpriseCommon.Validation.ValidationException("value is out of range", ProblemType.OutOfRange, row.Table.TableName, m_Field)
            End If
            If (dv.Count = 0) Then
                Throw New EnterpriseCommon.Validation.ValidationException("value is out of range", ProblemType.OutOfRange, row.Table.TableName, m_Field)
            End If
        End Sub

    End Class
End Namespace
