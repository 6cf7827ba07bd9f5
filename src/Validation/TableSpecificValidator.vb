Imports EnterpriseCommon.Diagnostics

Namespace Validation
  ''' <summary>
  ''' Base for validators that apply to one named table: Validate filters rows by table name and
  ''' passes matches to ValidateSpecific.
  ''' </summary>
  Public MustInherit Class TableSpecificValidator : Implements IValidator

    ''' <summary>
    ''' Left unset, Target matches only a table whose name is empty.
    ''' </summary>
    Private m_Target As String = ""
    Public Property Target() As String
      Get
        Return m_Target
      End Get
      Set(ByVal Value As String)
        m_Target = Value
      End Set
    End Property

    Public Sub Validate(ByVal row As DataRow) Implements IValidator.Validate
      Diag.Trace(row)
      ' The comparison ignores case, and rows from other tables pass without any check.
      If row.Table.TableName.ToLower() = m_Target.ToLower() Then
        Diag.Dbg("table matched ({0})", m_Target)
        ValidateSpecific(row)
      Else
        Diag.Dbg("table mismatch (expected {0}, got {1})", m_Target, row.Table.TableName)
      End If
    End Sub

    ''' <summary>
    ''' Subclasses put their checks here; it is called only for rows of the target table.
    ''' </summary>
    Protected MustOverride Sub ValidateSpecific(ByVal row As DataRow)

  End Class

End Namespace
