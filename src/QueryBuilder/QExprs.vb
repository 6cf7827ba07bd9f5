' Defines the concrete nodes of a SQL expression tree: raw fragments, quoted strings, numbers,
' parameters, special names, unary and multi-argument operators, and SELECT, INSERT, UPDATE and
' EXEC statements. Each node renders itself as SQL text through ToString, and composite nodes
' render their children through ToString or the base SubExprToString, so a whole tree renders from
' its root. Clone builds a new node and passes child nodes through the base CloneExpr and
' CloneExprs helpers instead of sharing them. Where IsSafe is overridden, it returns False when a
' required part is unset and otherwise combines the children's results. QNumber can hold its value
' as text plus a TypeCode and converts that pair only when it is first needed.
Imports System.Data
Imports System.Text
Imports System.Xml.Serialization

Namespace QueryBuilder

    ''' <summary>
    ''' Raw SQL fragment emitted exactly as given, with no quoting or escaping, unlike QStringExpr
    ''' which wraps and quote-doubles its text.
    ''' </summary>
    <Serializable()> _
  Public Class QLiteralExpr
    Inherits QExpr

#Region " Constants "

#End Region

#Region " Fields "

    Private m_Text As String

#End Region

#Region " Constructors "

    Sub New()
      m_Text = Nothing
    End Sub

    Sub New(ByVal text As String)
      m_Text = text
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' XmlText makes the fragment serialize as the element's inner text rather than as a child
    ''' element.
    ''' </summary>
    <XmlText()> _
    Public Overridable Property Text() As String
      Get
        Return Me.m_Text
      End Get
      Set(ByVal Value As String)
        Me.m_Text = Value
      End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Text must be set; it is returned unchanged, so a fragment such as "GETDATE()" goes into the
    ''' SQL verbatim.
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Require(m_Text)

      Return m_Text
    End Function

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Return New QLiteralExpr(m_Text)
    End Function

#End Region

  End Class

#Region " QMultiExpr "

  ''' <summary>
  ''' Base for operators that join a list of argument expressions with a fixed operator string;
  ''' subclasses only choose the kind and the operator text.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class QMultiExpr
    Inherits QExpr

    Public Sub New(ByVal kind As Kind, ByVal op As String)
      MyBase.New(kind)
      m_Operator = op
    End Sub

    ''' <summary>
    ''' Each argument is turned into a QExpr node by the base GetExprs helper.
    ''' </summary>
    Public Sub New(ByVal kind As Kind, ByVal op As String, _
                     ByVal ParamArray arguments As Object())

      MyBase.New(kind)
      m_Operator = op
      m_Arguments = GetExprs(arguments)
    End Sub

#Region " Fields "

    Private m_Operator As String
    Private m_Arguments As QExpr() = Nothing
    ''' <summary>
    ''' When True, ToString always joins and then appends the marker "@@@", even when there is only
    ''' one argument.
    ''' </summary>
    Private m_ExtendForSearch As Boolean

#End Region

#Region " Properties "

    ''' <summary>
    ''' A lone argument is rendered bare by ToString, so the node reports that argument's kind
    ''' instead of its own; for example QAnd wrapping a single Or-node reports Or.
    ''' </summary>
    Public Overrides Function GetKind() As QueryBuilder.QExpr.Kind
      If m_Arguments.Length = 1 Then
        Return m_Arguments(0).GetKind
      Else
        Return MyBase.GetKind
      End If
    End Function

    Public Property ExtendForSearch() As Boolean
      Get
        Return Me.m_ExtendForSearch
      End Get
      Set(ByVal Value As Boolean)
        Me.m_ExtendForSearch = Value
      End Set
    End Property

    ''' <summary>
    ''' The setter stores the array itself; the subclasses' Clone replaces it with the result of
    ''' CloneExprs rather than sharing it.
    ''' </summary>
    Public Property Arguments() As QExpr()
      Get
        Return Me.m_Arguments
      End Get
      Set(ByVal Value As QExpr())
        Me.m_Arguments = Value
      End Set
    End Property

#End Region

#Region " Overridable methods "

    ''' <summary>
    ''' Separator placed between the rendered arguments, including its surrounding spaces.
    ''' </summary>
    Protected Function [Operator]() As String
      Return m_Operator
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' With one argument and no ExtendForSearch, the argument's own text is returned. Otherwise
    ''' each argument goes through SubExprToString, the results are joined with the operator, and
    ''' "@@@" is appended when ExtendForSearch is set. Example: QAnd(a, b) gives "a AND b", and with
    ''' ExtendForSearch it gives "a AND b@@@", with no space before the marker.
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Require(m_Arguments)
      Diagnostics.Diag.Assert(m_Arguments.Length > 0, _
                 "no arguments specified for QMultiExpr")

      If m_Arguments.Length = 1 AndAlso Not m_ExtendForSearch Then
        Return m_Arguments(0).ToString
      End If

      Dim exprs As New List(Of String)
      For Each argument As QExpr In m_Arguments
        exprs.Add(SubExprToString(argument))
      Next

      Dim str As String
      str = EnterpriseCommon.Util.StringHelper.Join([Operator], exprs)
      If ExtendForSearch Then
        str = str & "@@@"
      End If

      Return str
    End Function

    ''' <summary>
    ''' A null or empty argument list returns False; otherwise every argument must pass, and the
    ''' loop stops at the first one that fails.
    ''' </summary>
    Public Overrides Function IsSafe(ByVal fieldChecker As QueryBuilder.IFieldChecker) As Boolean
      If m_Arguments Is Nothing OrElse m_Arguments.Length = 0 Then
        Return False
      End If

      For Each argument As QExpr In m_Arguments
        If Not argument.IsSafe(fieldChecker) Then
          Return False
        End If
      Next

      Return True
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Conjunction whose arguments are joined with " AND ".
  ''' </summary>
  <Serializable()> _
  Public Class QAnd
    Inherits QMultiExpr

    Sub New()
      MyBase.New(QExpr.Kind.And, " AND ")
    End Sub

    Sub New(ByVal ParamArray args As Object())
      MyBase.New(QExpr.Kind.And, " AND ", args)
    End Sub

    ''' <summary>
    ''' Built with the parameterless constructor and then filled in; the arguments go through
    ''' CloneExprs and the ExtendForSearch flag is carried over.
    ''' </summary>
    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QAnd()
      expr.Arguments = CloneExprs(Arguments)
      expr.ExtendForSearch = ExtendForSearch
      Return expr
    End Function
  End Class

  ''' <summary>
  ''' Disjunction whose arguments are joined with " OR "; Clone follows the same pattern as QAnd.
  ''' </summary>
  <Serializable()> _
  Public Class QOr
    Inherits QMultiExpr

    Sub New()
      MyBase.New(QExpr.Kind.Or, " OR ")
    End Sub

    Sub New(ByVal ParamArray args As Object())
      MyBase.New(QExpr.Kind.Or, " OR ", args)
    End Sub

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QOr()
      expr.Arguments = CloneExprs(Arguments)
      expr.ExtendForSearch = ExtendForSearch
      Return expr
    End Function
  End Class

  ''' <summary>
  ''' Joins its arguments with "; ", placing several expressions one after another in a single text.
  ''' </summary>
  <Serializable()> _
  Public Class QCombine
    Inherits QMultiExpr


    Sub New()
      MyBase.New(QExpr.Kind.Combine, "; ")
    End Sub

    Sub New(ByVal ParamArray args As Object())
      MyBase.New(QExpr.Kind.Combine, "; ", args)
    End Sub
    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QCombine()
      expr.Arguments = CloneExprs(Arguments)
      expr.ExtendForSearch = ExtendForSearch
      Return expr
    End Function
  End Class


#End Region

#Region " QNumber "

  ''' <summary>
  ''' Numeric constant that holds either a typed value or a text-plus-TypeCode pair; InitValue
  ''' converts the pair to a value on first use.
  ''' </summary>
  <Serializable()> _
  Public Class QNumber
    Inherits QExpr

#Region " Constructors "

    Sub New()
    End Sub

    ''' <summary>
    ''' The value is stored before it is validated, so the exception message can include it. Nothing
    ''' passes IsValid and leaves the node empty, while New QNumber(CShort(5)) throws because Int16
    ''' is not accepted.
    ''' </summary>
    Sub New(ByVal val As Object)
      m_Value = val
      If Not IsValid(Value) Then
        Throw New ApplicationException(String.Format("invalid number value: <{0}> ({1})", Value, Value.GetType))
      End If
    End Sub

#End Region

#Region " Fields "

    Private m_Value As Object = Nothing
    ''' <summary>
    ''' Text form of the number, used only while m_Value is Nothing and normally set together with
    ''' m_ValueType.
    ''' </summary>
    Private m_StringValue As String = Nothing
    ''' <summary>
    ''' TypeCode.Empty means unset; InitValue converts nothing until a numeric code is supplied.
    ''' </summary>
    Private m_ValueType As TypeCode = System.TypeCode.Empty

#End Region

#Region " Properties "

    ''' <summary>
    ''' Nothing counts as valid and means "no value". Only Int32, Double, Single, Decimal, Byte and
    ''' Int64 are accepted, so an Int16 or a Boolean makes the constructor and the Value setter
    ''' throw.
    ''' </summary>
    Private Function IsValid(ByVal val As Object) As Boolean
      If val Is Nothing Then
        Return True
      End If

      Return (TypeOf val Is Int32 OrElse _
        TypeOf val Is Double OrElse _
        TypeOf val Is Single OrElse _
        TypeOf val Is Decimal OrElse _
        TypeOf val Is Byte OrElse _
        TypeOf val Is Int64)
    End Function

    ''' <summary>
    ''' Excluded from XML; the number is persisted through StringValue and ValueType instead, and
    ''' this getter converts that pair back on demand.
    ''' </summary>
    <XmlIgnore()> _
    Public Property Value() As Object
      Get
        InitValue()
        Return Me.m_Value
      End Get
      Set(ByVal Value As Object)
        ' A new value discards any stored text and type code; assigning Nothing to m_ValueType
        ' sets it to TypeCode.Empty.
        If IsValid(Value) Then
          Me.m_Value = Value
          m_StringValue = Nothing
          m_ValueType = Nothing
        Else
          Throw New ApplicationException(String.Format("invalid number value: <{0}> ({1})", Value, Value.GetType))
        End If
      End Set
    End Property

    ''' <summary>
    ''' The getter prefers the live value, rendered with invariant culture, so Double 1.5 gives
    ''' "1.5" under any locale. The stored text is returned only while no value exists, so setting
    ''' this property has no visible effect once a value is set.
    ''' </summary>
    Public Property StringValue() As String
      Get
        If Me.m_Value IsNot Nothing Then
          Return Convert.ToString(Me.m_Value, System.Globalization.CultureInfo.InvariantCulture)
        End If

        Return Me.m_StringValue
      End Get
      Set(ByVal Value As String)
        Me.m_StringValue = Value
      End Set
    End Property

    ''' <summary>
    ''' Same precedence as StringValue: when a value is present, its runtime type code wins, so 42L
    ''' reports Int64 whatever was stored.
    ''' </summary>
    Public Property ValueType() As TypeCode
      Get
        If m_Value IsNot Nothing Then
          Return Type.GetTypeCode(m_Value.GetType)
        End If

        Return Me.m_ValueType
      End Get
      Set(ByVal Value As TypeCode)
        Me.m_ValueType = Value
      End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' InitValue runs first so that a deserialized text/type pair is converted; the result is False
    ''' when no value exists or the conversion failed.
    ''' </summary>
    Public Overrides Function IsSafe(ByVal fieldChecker As QueryBuilder.IFieldChecker) As Boolean
      InitValue()
      Return m_Value IsNot Nothing
    End Function

    ''' <summary>
    ''' Invariant culture keeps the decimal separator a period, so 3.25 renders as "3.25" even under
    ''' a comma locale.
    ''' </summary>
    Public Overrides Function ToString() As String
      InitValue()
      Diagnostics.Diag.Require(m_Value)

      Return Convert.ToString(m_Value, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reading Value converts any pending text/type pair before it is copied into the new node.
    ''' </summary>
    Public Overrides Function Clone() As QueryBuilder.QExpr
      Return New QNumber(Value)
    End Function

#End Region

#Region " Private methods "

    Private Sub InitValue()
      ' Does nothing if a value is already set, or if the string or the type code is missing. Only
      ' the types IsValid accepts are converted; other type codes leave Value as Nothing.
      If m_Value IsNot Nothing OrElse m_StringValue Is Nothing OrElse _
              m_ValueType = Nothing Then
      ElseIf m_ValueType = TypeCode.Int32 _
            OrElse m_ValueType = TypeCode.Double _
            OrElse m_ValueType = TypeCode.Single _
            OrElse m_ValueType = TypeCode.Decimal _
            OrElse m_ValueType = TypeCode.Byte _
            OrElse m_ValueType = TypeCode.Int64 Then

        ' Example: StringValue "42" with TypeCode.Int32 yields the Int32 value 42. Only
        ' FormatException is caught, which leaves m_Value as Nothing; out-of-range text such as
        ' "300" with Byte makes Convert.ChangeType raise OverflowException, and that propagates
        ' out of here.
        Try
          m_Value = Convert.ChangeType(m_StringValue, _
                              m_ValueType, System.Globalization.CultureInfo.InvariantCulture)
        Catch exc As System.FormatException
          Diagnostics.Diag.Dbg("unable to convert <{0}> To {1}", m_StringValue, m_ValueType)
        End Try
      End If
    End Sub

#End Region

  End Class

#End Region

#Region " QParamExpr "

  ''' <summary>
  ''' Named query parameter rendered as "@", then an optional prefix, then the name.
  ''' </summary>
  <Serializable()> _
  Public Class QParamExpr
    Inherits QExpr
    Sub New()
    End Sub

    Sub New(ByVal name As String)
      m_Name = name
    End Sub

    Sub New(ByVal name As String, ByVal prefix As String)
      m_Prefix = prefix
      m_Name = name
    End Sub

    Private m_Prefix As String = Nothing
    Public Property Name() As String
      Get
        Return Me.m_Name
      End Get
      Set(ByVal Value As String)
        Me.m_Name = Value
      End Set
    End Property

    Public Property Prefix() As String
      Get
        Return Me.m_Prefix
      End Get
      Set(ByVal Value As String)
        Me.m_Prefix = Value
      End Set
    End Property

    Private m_Name As String = Nothing

    Public Overrides Function ToString() As String
      Diagnostics.Diag.Require(m_Name)
      If m_Prefix Is Nothing Then
        Return ("@" + m_Name)
      Else
        Return "@" + m_Prefix + m_Name
      End If
    End Function

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Return New QParamExpr(m_Name, m_Prefix)
    End Function

  End Class

#End Region

#Region " QSelect "

  ''' <summary>
  ''' SELECT statement node; it reports kind Atom.
  ''' </summary>
  <Serializable()> _
    Public Class QSelect
    Inherits QExpr

    Private m_Distinct As Boolean = False
    Private m_Fields As QExpr() = Nothing
    Private m_From As String = Nothing
    Private m_Where As QExpr = Nothing
    ''' <summary>
    ''' When True and no Where is set, ToString appends the marker "$$$" where a WHERE clause would
    ''' go.
    ''' </summary>
    Public Property ExtendForSearch() As Boolean
      Get
        Return Me.m_ExtendForSearch
      End Get
      Set(ByVal Value As Boolean)
        Me.m_ExtendForSearch = Value
      End Set
    End Property

    Public Property Fields() As QExpr()
      Get
        Return Me.m_Fields
      End Get
      Set(ByVal Value As QExpr())
        Me.m_Fields = Value
      End Set
    End Property

    Public Property From() As String
      Get
        Return Me.m_From
      End Get
      Set(ByVal Value As String)
        Me.m_From = Value
      End Set
    End Property

    Public Property Where() As QExpr
      Get
        Return Me.m_Where
      End Get
      Set(ByVal Value As QExpr)
        Me.m_Where = Value
      End Set
    End Property

    Public Property Distinct() As Boolean
      Get
        Return Me.m_Distinct
      End Get
      Set(ByVal Value As Boolean)
        Me.m_Distinct = Value
      End Set
    End Property

    ''' <summary>
    ''' Written verbatim after ORDER BY, without escaping.
    ''' </summary>
    Public Property OrderBy() As String
      Get
        Return Me.m_OrderBy
      End Get
      Set(ByVal Value As String)
        Me.m_OrderBy = Value
      End Set
    End Property

    Private m_OrderBy As String = Nothing
    Private m_ExtendForSearch As Boolean

    Public Sub New()
      MyBase.New(Kind.Atom)
    End Sub

    ''' <summary>
    ''' Clauses come in a fixed order: SELECT, optional DISTINCT, field list, FROM, then either
    ''' WHERE or the "$$$" marker, then ORDER BY. At least one field is asserted. Example: Distinct
    ''' with fields a and b, From "T" and no Where gives "SELECT DISTINCT a, b FROM " followed by
    ''' EscapeName("T"); with ExtendForSearch set, "$$$" follows directly with no space.
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Assert(m_Fields IsNot Nothing AndAlso _
          m_Fields.Length > 0, "no fields specified for SELECT")

      Dim b As New StringBuilder("SELECT ")

      If m_Distinct Then
        b.Append("DISTINCT ")
      End If

      b.Append(Util.StringHelper.Join(", ", m_Fields))

      If m_From IsNot Nothing Then
        ' Only the table name goes through EscapeName; the fields and OrderBy are written as
        ' given.
        b.AppendFormat(" FROM {0}", EscapeName(m_From))
      End If

      If m_Where IsNot Nothing Then
        ' The Where tree is rendered through its own ToString, because AppendFormat formats the
        ' object, not through SubExprToString.
        b.AppendFormat(" WHERE {0}", m_Where)
      ElseIf m_ExtendForSearch Then
        b.Append("$$$")
      End If

      If m_OrderBy IsNot Nothing Then
        b.AppendFormat(" ORDER BY {0}", m_OrderBy)
      End If

      Return b.ToString
    End Function

    ''' <summary>
    ''' String parts are shared, which is harmless because strings are immutable; expression parts
    ''' go through CloneExpr and CloneExprs.
    ''' </summary>
    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QSelect()
      expr.Distinct = m_Distinct
      expr.Fields = CloneExprs(m_Fields)
      expr.From = m_From
      expr.Where = CloneExpr(m_Where)
      expr.OrderBy = m_OrderBy
      expr.ExtendForSearch = m_ExtendForSearch

      Return expr
    End Function
  End Class

#End Region

#Region " QSpecial "

  <Serializable()> _
    Public Class QSpecial
    Inherits QExpr

#Region " Constructors "

    Sub New()
    End Sub

    Sub New(ByVal name As String)
      m_Name = name
    End Sub

#End Region

#Region " Fields "

    Private m_Name As String = Nothing

#End Region

#Region " Properties "

#End Region

    Public Property Name() As String
      Get
        Return Me.m_Name
      End Get
      Set(ByVal Value As String)
        Me.m_Name = Value
      End Set
    End Property

#Region " Methods "

    Public Overrides Function ToString() As String
      Diagnostics.Diag.Require(m_Name)
      Return "@@" + m_Name
    End Function

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Return New QSpecial(m_Name)
    End Function

#End Region

  End Class

#End Region


#Region " QStoredProcedureCall "

  ''' <summary>
  ''' EXEC call node with kind LowestPrecedence.
  ''' </summary>
  Public Class QStoredProcedureCall
    Inherits QueryBuilder.QExpr

    Private m_Name As String
    Private m_Arguments As QueryBuilder.QExpr()

    ' creates an empty instance of a stored procedure call
    Sub New()
      MyBase.New(QueryBuilder.QExpr.Kind.LowestPrecedence)
    End Sub

    ' creates a new stored procedure call with the given name
    ' and list of arguments
    Sub New(ByVal name As String, _
            ByVal ParamArray args As Object())

      ' Chaining to the parameterless constructor sets the kind before the name and arguments are
      ' stored; each argument goes through GetExprs.
      Me.New()

      m_Name = name
      m_Arguments = GetExprs(args)
    End Sub

    ' gets/sets the name of the stored procedure
    Public Property Name() As String
      Get
        Return m_Name
      End Get
      Set(ByVal Value As String)
        m_Name = Value
      End Set
    End Property

    ' gets/sets the list of arguments
    Public Property Arguments() As QueryBuilder.QExpr()
      Get
        Return m_Arguments
      End Get
      Set(ByVal Value As QueryBuilder.QExpr())
        m_Arguments = Value
      End Set
    End Property

#Region " Methods "

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QStoredProcedureCall()

      expr.Name = m_Name
      expr.Arguments = CloneExprs(m_Arguments)

      Return expr
    End Function

    Public Overrides Function ToString() As String
      Diagnostics.Diag.Assert(Not m_Name Is Nothing, "Name not specified")
      Diagnostics.Diag.Assert(Not m_Arguments Is Nothing, "Arguments not specified")
      Diagnostics.Diag.Assert(m_Arguments.Length > 0, _
                 "no arguments specified for QMultiExpr")

      Return String.Format("EXEC {0} {1}", m_Name, _
                           Util.StringHelper.Join(", ", m_Arguments))
    End Function

#End Region

  End Class

#End Region

#Region " QStringExpr "

  '
  ' QStringExpr
  ' Class for literals
  '

  <Serializable()> _
    Public Class QStringExpr
    Inherits QExpr

#Region " Constructors "

    Sub New()
    End Sub

    Sub New(ByVal text As String)
      m_Text = text
    End Sub

#End Region

#Region " Fields "

    Private m_Text As String = Nothing

#End Region

#Region " Properties "

    <XmlText()> _
    Public Overridable Property Text() As String
      Get
        Return Me.m_Text
      End Get
      Set(ByVal Value As String)
        Me.m_Text = Value
      End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Text must be set. Example: O'Neil renders as 'O''Neil'.
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Require(m_Text)

      ' single quotes inside the string are doubled
      Return "'" + m_Text.Replace("'", "''") + "'"
    End Function

    ''' <summary>
    ''' Depends only on the text being set, not on what it contains.
    ''' </summary>
    Public Overrides Function IsSafe(ByVal fieldChecker As QueryBuilder.IFieldChecker) As Boolean
      Return m_Text IsNot Nothing
    End Function

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Return New QStringExpr(m_Text)
    End Function

#End Region

  End Class

#End Region

#Region " Unary expressions "

#Region " QUnaryExpr "

  ''' <summary>
  ''' Base for single-argument operators; each subclass supplies the kind and a composite format
  ''' string with a {0} placeholder.
  ''' </summary>
  <Serializable()> _
    Public MustInherit Class QUnaryExpr
    Inherits QExpr

    Protected MustOverride Function GetFormat() As String

    Public Sub New(ByVal kind As Kind)
      MyBase.New(kind)
    End Sub

    ''' <summary>
    ''' The argument is turned into a QExpr node by the base GetExpr helper.
    ''' </summary>
    Public Sub New(ByVal kind As Kind, ByVal argument As Object)
      MyBase.New(kind)
      m_Argument = GetExpr(argument)
    End Sub

    Private m_Argument As QExpr = Nothing
    Public Property Argument() As QExpr
      Get
        Return Me.m_Argument
      End Get
      Set(ByVal Value As QExpr)
        Me.m_Argument = Value
      End Set
    End Property

    ''' <summary>
    ''' The argument is rendered through SubExprToString and substituted into the subclass format,
    ''' so QNot over x gives "NOT x" and QIsNull over x gives "x IS NULL".
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Require(m_Argument)
      Dim f As String = GetFormat()
      Dim arg As String = SubExprToString(m_Argument)

      Return String.Format(f, arg)
    End Function

    ''' <summary>
    ''' Returns False when no argument is set; otherwise returns the argument's own result.
    ''' </summary>
    Public Overrides Function IsSafe(ByVal fieldChecker As QueryBuilder.IFieldChecker) As Boolean
      If m_Argument Is Nothing Then
        Return False
      End If

      Return m_Argument.IsSafe(fieldChecker)
    End Function

  End Class

#End Region

#Region " QNot "

  ''' <summary>
  ''' Logical negation with kind Not, rendered as "NOT {0}".
  ''' </summary>
  <Serializable()> _
    Public Class QNot
    Inherits QUnaryExpr

    Public Sub New()
      MyBase.New(QExpr.Kind.Not)
    End Sub

    Public Sub New(ByVal argument As Object)
      MyBase.New(QExpr.Kind.Not, argument)
    End Sub

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QNot()
      expr.Argument = CloneExpr(Argument)
      Return expr
    End Function

    Protected Overrides Function GetFormat() As String
      Return "NOT {0}"
    End Function
  End Class

#End Region

#Region " QNeg "

  ''' <summary>
  ''' Arithmetic negation with kind UnaryArith, rendered as "-{0}".
  ''' </summary>
  <Serializable()> _
    Public Class QNeg
    Inherits QUnaryExpr

    Public Sub New()
      MyBase.New(QExpr.Kind.UnaryArith)
    End Sub

    Public Sub New(ByVal argument As Object)
      MyBase.New(QExpr.Kind.UnaryArith, argument)
    End Sub

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QNeg()
      expr.Argument = CloneExpr(Argument)
      Return expr
    End Function
    Protected Overrides Function GetFormat() As String
      Return "-{0}"
    End Function
  End Class

#End Region

#Region " QIsNull "

  ''' <summary>
  ''' IS NULL test; it uses kind LowestPrecedence rather than Atom.
  ''' </summary>
  <Serializable()> _
    Public Class QIsNull
    Inherits QUnaryExpr
    Public Sub New()
      MyBase.New(QExpr.Kind.LowestPrecedence)
    End Sub
#Region " Constructors "

    Public Sub New(ByVal argument As Object)
      MyBase.New(QExpr.Kind.LowestPrecedence, argument)
    End Sub

#End Region

#Region " Methods "

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QIsNull()
      expr.Argument = CloneExpr(Argument)
      Return expr
    End Function
    Protected Overrides Function GetFormat() As String
      Return "{0} IS NULL"
    End Function

#End Region

  End Class

#End Region

#Region " QStringCast "

  ''' <summary>
  ''' Cast to a string in one of two syntaxes chosen by UseClientSide; it reports kind Atom.
  ''' </summary>
  <Serializable()> _
    Public Class QStringCast
    Inherits QUnaryExpr

#Region " Properties "

    ''' <summary>
    ''' Serialized as an XML attribute. True selects Convert({0}, 'System.String') and False selects
    ''' CAST({0} AS NVARCHAR).
    ''' </summary>
    <XmlAttribute()> _
    Public Property UseClientSide() As Boolean
      Get
        Return Me.m_UseClientSide
      End Get
      Set(ByVal Value As Boolean)
        Me.m_UseClientSide = Value
      End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
      MyBase.New(QExpr.Kind.Atom)
      m_UseClientSide = False
    End Sub

    Public Sub New(ByVal useClientSide As Boolean)
      MyBase.New(QExpr.Kind.Atom)
      m_UseClientSide = useClientSide
    End Sub

    Public Sub New(ByVal argument As Object, _
                   ByVal useClientSide As Boolean)
      MyBase.New(QExpr.Kind.Atom, argument)
      m_UseClientSide = useClientSide
    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' The flag is passed through the constructor and the argument goes through CloneExpr.
    ''' </summary>
    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QStringCast(m_UseClientSide)
      expr.Argument = CloneExpr(Argument)
      Return expr
    End Function

    ''' <summary>
    ''' The client-side form always returns False; the server form defers to the argument check in
    ''' QUnaryExpr.
    ''' </summary>
    Public Overrides Function IsSafe(ByVal fieldChecker As QueryBuilder.IFieldChecker) As Boolean
      Return MyBase.IsSafe(fieldChecker) AndAlso Not m_UseClientSide
    End Function

    Protected Overrides Function GetFormat() As String
      If UseClientSide Then
        Return "Convert({0}, 'System.String')"
      Else
        Return "CAST({0} AS NVARCHAR)"
      End If
    End Function

#End Region

#Region " Fields "

    Private m_UseClientSide As Boolean = False

#End Region

  End Class

#End Region

#End Region

#Region " QUpdate "

  ''' <summary>
  ''' UPDATE statement in which Fields and Values are parallel arrays paired by index.
  ''' </summary>
  <Serializable()> _
  Public Class QUpdate
    Inherits QExpr

#Region " Constructors "

    Sub New()
      MyBase.New(Kind.Atom)
    End Sub

#End Region

#Region " Fields "

    Private m_Table As String = Nothing
    Private m_Fields As QExpr() = Nothing
    Private m_Values As QExpr() = Nothing
    Private m_Where As QExpr = Nothing

#End Region

#Region " Properties "

    Public Property Table() As String
      Get
        Return Me.m_Table
      End Get
      Set(ByVal Value As String)
        Me.m_Table = Value
      End Set
    End Property

    Public Property Fields() As QExpr()
      Get
        Return Me.m_Fields
      End Get
      Set(ByVal Value As QExpr())
        Me.m_Fields = Value
      End Set
    End Property

    Public Property Values() As QExpr()
      Get
        Return Me.m_Values
      End Get
      Set(ByVal Value As QExpr())
        Me.m_Values = Value
      End Set
    End Property

    Public Property Where() As QExpr
      Get
        Return Me.m_Where
      End Get
      Set(ByVal Value As QExpr)
        Me.m_Where = Value
      End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Asserts a table, a non-empty field list and the same number of values. Example: Table "T",
    ''' fields a and b, values 1 and 'x', and Where w give "UPDATE " followed by EscapeName("T") and
    ''' then " SET a = 1, b = 'x' WHERE w". The WHERE clause is left out when Where is Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Assert(m_Table IsNot Nothing, _
                 "table not specified for UPDATE")
      Diagnostics.Diag.Assert(m_Fields IsNot Nothing AndAlso _
          m_Fields.Length > 0, "no fields specified for UPDATE")
      Diagnostics.Diag.Assert(m_Values IsNot Nothing AndAlso _
          m_Values.Length = m_Fields.Length, "number of fields must match the number of values")

      Dim b As New StringBuilder()
      b.AppendFormat("UPDATE {0} SET ", EscapeName(m_Table))

      Dim i As Integer
      For i = 0 To m_Fields.Length - 1
        ' A separator goes before every pair except the first.
        If i > 0 Then
          b.Append(", ")
        End If

        b.AppendFormat("{0} = {1}", m_Fields(i), m_Values(i))
      Next

      If m_Where IsNot Nothing Then
        b.AppendFormat(" WHERE {0}", m_Where)
      End If

      Return b.ToString
    End Function

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QUpdate()
      expr.Table = m_Table
      expr.Fields = CloneExprs(m_Fields)
      expr.Values = CloneExprs(m_Values)
      expr.Where = CloneExpr(m_Where)

      Return expr
    End Function

#End Region

  End Class

#End Region

#Region " Insert statements "

#Region " QInsert "

  ''' <summary>
  ''' INSERT statement whose column list is optional.
  ''' </summary>
  <Serializable()> _
  Public Class QInsert
    Inherits QExpr

#Region " Constructors "

    Sub New()
      MyBase.New(Kind.Atom)
    End Sub

#End Region

#Region " Fields "

    Private m_Into As String = Nothing
    Private m_Fields As QExpr() = Nothing
    Private m_Values As QExpr() = Nothing

#End Region

#Region " Properties "

    Public Property Into() As String
      Get
        Return Me.m_Into
      End Get
      Set(ByVal Value As String)
        Me.m_Into = Value
      End Set
    End Property

    Public Property Fields() As QExpr()
      Get
        Return Me.m_Fields
      End Get
      Set(ByVal Value As QExpr())
        Me.m_Fields = Value
      End Set
    End Property

    Public Property Values() As QExpr()
      Get
        Return Me.m_Values
      End Get
      Set(ByVal Value As QExpr())
        Me.m_Values = Value
      End Set
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Into and at least one value are asserted, and Fields must be Nothing or match Values in
    ''' length. Example: Into "T", fields a and b, values 1 and 'x' give "INSERT INTO " followed by
    ''' EscapeName("T") and then " (a, b) VALUES (1, 'x')". With Fields Nothing, the column list in
    ''' parentheses is left out.
    ''' </summary>
    Public Overrides Function ToString() As String
      Diagnostics.Diag.Assert(m_Into IsNot Nothing, _
                 "INTO not specified for INSERT")
      Diagnostics.Diag.Assert(m_Values IsNot Nothing AndAlso _
          m_Values.Length > 0, "no values specified for INSERT")

      Diagnostics.Diag.Assert(m_Fields Is Nothing OrElse _
          m_Fields.Length = m_Values.Length, _
          "number of fields must match the number of values")

      Dim b As New StringBuilder()
      b.AppendFormat("INSERT INTO {0}", EscapeName(m_Into))

      If m_Fields IsNot Nothing AndAlso m_Fields.Length > 0 Then
        b.AppendFormat(" ({0})", Util.StringHelper.Join(", ", m_Fields))
      End If

      b.AppendFormat(" VALUES ({0})", Util.StringHelper.Join(", ", m_Values))

      Return b.ToString
    End Function

    Public Overrides Function Clone() As QueryBuilder.QExpr
      Dim expr As New QInsert()
      expr.Into = m_Into
      expr.Fields = CloneExprs(m_Fields)
      expr.Values = CloneExprs(m_Values)
      Return expr
    End Function

#End Region

  End Class

#End Region

#End Region

End Namespace
