' Checks that each configured column of a row holds a value, counting DBNull as missing in any
' column and an empty string as missing in string columns. All missing fields are gathered first,
' then one ValidationException with MissingValue lists them together.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports EnterpriseCommon.Util
Imports EnterpriseCommon.Validation

Namespace Validators
    <Validator("Require")> _
    Public Class RequiredFieldValidator
        Inherits TableSpecificValidator

        Private m_Fields As String() = {}

        Public Sub New()

        End Sub

        Public Property Fields() As String
            Get
                Return String.Join(",", m_Fields)
            End Get
            Set(ByVal value As String)
                ' When Nihil(value, False) is true the list is emptied, so no field is checked.
                ' Otherwise the text splits on commas with their surrounding whitespace, so "Name
                ' , Code" gives Name and Code and reads back as "Name,Code".
                If Util.StringHelper.Nihil(value, False) Then
                    m_Fields = {}
                Else
                    m_Fields = Regex.Split(value, "\s*,\s*")
                End If
                Diagnostics.Diag.Dbg("required fields: <{0}>", String.Join(", ", m_Fields))
            End Set
        End Property

        Protected Overrides Sub ValidateSpecific(ByVal row As DataRow)
            Diagnostics.Diag.Trace(row)
            Diagnostics.Diag.Dbg("required fields: <{0}>", String.Join(", ", m_Fields))
            Dim nullFields As New List(Of String)()
            For Each field As String In m_Fields
                ' Each name must be a column of the row's table, or the indexer throws before any
                ' ValidationException.
                If ((IsDBNull(row(field))) OrElse (row.Table.Columns(field).DataType Is GetType(String) AndAlso row(field).ToString() = "")) Then
                    Diagnostics.Diag.Dbg("missing value: {0}", field)
                    nullFields.Add(field)
                End If
            Next field

            If (nullFields.Count > 0) Then
                Throw New EnterpriseCommon.Validation.ValidationException("required value(s) not specified", ProblemType.MissingValue, row.Table.TableName, nullFields.ToArray())
            End If
        End Sub
    End Class
End Namespace
