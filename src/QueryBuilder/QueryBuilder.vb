' Builds SQL text from a tree of expression objects. Each QExpr subclass renders itself through
' ToString, and binary operators call SubExprToString, which adds parentheses based on the numeric
' Kind ordering, so the tree's nesting alone decides how the text groups. IsSafe walks the same
' tree and asks an IFieldChecker about each field reference; a node whose class does not override
' IsSafe reports False. Clone makes a deep copy node by node, and the XmlInclude list on QExpr
' lets XmlSerializer read and write the tree through the base type.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports EnterpriseCommon.Diagnostics

Namespace QueryBuilder

#Region "QExpr classes"

    ''' <summary>
    ''' When a member is declared as QExpr, XmlSerializer only accepts derived types listed here, so
    ''' each new subclass needs its own XmlInclude entry to round-trip through XML.
    ''' </summary>
    <Serializable()> _
    <XmlInclude(GetType(QSpecial)), _
        XmlInclude(GetType(QLiteralExpr)), _
        XmlInclude(GetType(QStringExpr)), _
        XmlInclude(GetType(QParamExpr)), _
        XmlInclude(GetType(QNumber)), _
        XmlInclude(GetType(QField)), _
        XmlInclude(GetType(QAsterisk)), _
        XmlInclude(GetType(QAs)), _
        XmlInclude(GetType(QIsNull)), _
        XmlInclude(GetType(QStringCast)), _
        XmlInclude(GetType(QNeg)), _
        XmlInclude(GetType(QEquals)), _
        XmlInclude(GetType(QNotEquals)), _
        XmlInclude(GetType(QLess)), _
        XmlInclude(GetType(QGreater)), _
        XmlInclude(GetType(QLike)), _
        XmlInclude(GetType(QNot)), _
        XmlInclude(GetType(QAnd)), _
        XmlInclude(GetType(QOr)), _
        XmlInclude(GetType(QCombine)), _
        XmlInclude(GetType(QSelect)), _
        XmlInclude(GetType(QInsert)), _
        XmlInclude(GetType(QUpdate)), _
        XmlInclude(GetType(QDelete))> _
    Public MustInherit Class QExpr

        ''' <summary>
        ''' The members run from the tightest binding, Atom with value 0, to the loosest,
        ''' LowestPrecedence with value 10. SubExprToString compares these numeric values, so
        ''' inserting or reordering members changes where parentheses appear.
        ''' </summary>
        Public Enum Kind
            Atom
            UnaryArith
            MulDiv
            PlusMinus
            Comparison
            BitwiseNAry
            [Not]
            [And]
            [Or]
            Combine
            LowestPrecedence
        End Enum

        ''' <summary>
        ''' This field is private, so XmlSerializer does not store it. Each class sets it in its
        ''' constructor, including the parameterless constructor used during deserialization.
        ''' </summary>
        Private m_Kind As Kind

        ''' <summary>
        ''' QField, QAs and QAsterisk call no other base constructor, so they get the Atom kind set
        ''' here.
        ''' </summary>
        Protected Sub New()
            Me.m_Kind = Kind.Atom
        End Sub

        Protected Sub New(ByVal kind As Kind)
            Me.m_Kind = kind
        End Sub

        ' No default implementation to avoid stomping
        Public MustOverride Function Clone() As QExpr

        ' In operator precedence desc order
        Public Overridable Function GetKind() As Kind
            Return m_Kind
        End Function

        ' This doesn't check the kind of expression, i.e. whether this is an update, insert, delete, select...
        Public Overridable Function IsSafe(ByVal fieldChecker As IFieldChecker) As Boolean
            ' Every node is unsafe unless its class overrides this method. QAsterisk, QAs and
            ' QDelete keep this default.
            Return False
        End Function

        ''' <summary>
        ''' A QExpr passes through unchanged, and a String becomes a QLiteralExpr, meaning raw SQL
        ''' text rather than a quoted value; WrapValue is the quoting path. Nothing or any other
        ''' type goes to Diag.Fail, and if that call returns, the result is Nothing.
        ''' </summary>
        Public Shared Function GetExpr(ByVal value As Object) As QExpr
            If TypeOf value Is QExpr Then
                Return CType(value, QExpr)
            ElseIf TypeOf value Is String Then
                Return New QLiteralExpr(CStr(value))
            ElseIf value Is Nothing Then
                Diag.Fail("Bad QExpr spec -- null value encountered")
            Else
                Diag.Fail("Bad QExpr spec -- value of type {0} encountered", value.GetType)
            End If
            Return Nothing
        End Function

        Private Shared Sub DoGetExprs(ByVal value As Object, ByVal target As ArrayList)
            ' Strings are kept out of the enumerable branch because a String enumerates its
            ' characters; any other IEnumerable is flattened recursively in order. Example:
            ' (QField a, {"x", QField b}) becomes [QField a, QLiteralExpr x, QField b].
            If Not (TypeOf value Is String) AndAlso TypeOf value Is IEnumerable Then
                For Each v As Object In CType(value, IEnumerable)
                    DoGetExprs(v, target)
                Next
            Else
                target.Add(GetExpr(value))
            End If
        End Sub

        ''' <summary>
        ''' A child is wrapped in parentheses when it is LowestPrecedence or when its Kind value is
        ''' greater than this node's, meaning it binds more loosely. Example: under a Comparison
        ''' parent (4), a child of kind Or (8) is parenthesized, an Atom (0) is not, and another
        ''' Comparison (4) is not, because equal kinds stay bare.
        ''' </summary>
        Protected Function SubExprToString(ByVal expr As QExpr) As String
            If expr.GetKind = Kind.LowestPrecedence OrElse GetKind() < expr.GetKind Then
                Return "(" + expr.ToString() + ")"
            End If
            Return expr.ToString()
        End Function

        ''' <summary>
        ''' Returns a typed QExpr array in the flattened order; a single value that is not
        ''' enumerable gives a one-element array.
        ''' </summary>
        Public Shared Function GetExprs(ByVal value As Object) As QExpr()
            Dim exprs As ArrayList = New ArrayList
            DoGetExprs(value, exprs)
            Return CType(exprs.ToArray(GetType(QExpr)), QExpr())
        End Function

        ''' <summary>
        ''' Turns a CLR value into a literal. Strings become a QStringExpr, and a Date becomes a
        ''' QStringExpr holding a two-digit month, a two-digit day and a four-digit year, with the
        ''' time part dropped. The quoted slashes keep a slash separator whatever the current
        ''' culture's date separator is. Int32, Double, Single, Decimal, Byte and Int64 become a
        ''' QNumber, and types such as Int16 or Boolean go to Diag.Fail.
        ''' </summary>
        Public Shared Function WrapValue(ByVal value As Object) As QExpr
            Diag.Assert(Not (value Is Nothing), "unable to wrap Nothing")
            If TypeOf value Is String Then
                Return New QStringExpr(CStr(value))
            ElseIf TypeOf value Is Date Then
                Return New QStringExpr(String.Format("{0:MM'/'dd'/'yyyy}", CDate(value)))
            ElseIf TypeOf value Is Int32 OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse _
                    TypeOf value Is Decimal OrElse TypeOf value Is Byte OrElse TypeOf value Is Int64 Then
                Return New QNumber(value)
            Else
                Diag.Fail("unable to wrap value of type {0}: <{1}>", value.GetType, value)
                Return Nothing
            End If
        End Function

        ' Names requiring escaping are escaped with brackets
        Public Shared Function EscapeName(ByVal name As String) As String
            ' Examples: Name passes through unchanged, Order Details becomes [Order Details], 1st
            ' becomes [1st], and a]b becomes [a]]b]. A closing bracket is doubled because inside
            ' brackets it would otherwise end the name.
            If Not NeedsEscaping(name) Then
                Return name
            End If
            Return String.Format("[{0}]", name.Replace("]", "]]"))
        End Function

        Private Shared Function NeedsEscaping(ByVal name As String) As Boolean
            ' Static keeps one compiled Regex shared by all calls. After the first character, \w
            ' also matches digits and Unicode letters. A Nothing name makes IsMatch throw
            ' ArgumentNullException.
            Static plainName As Regex = New Regex("^[A-Za-z_]\w*$")
            Return Not plainName.IsMatch(name)
        End Function

        Public Shared Function CloneExpr(ByVal expr As QExpr) As QExpr
            If expr Is Nothing Then Return Nothing
            Return expr.Clone()
        End Function

        Public Shared Function CloneExprs(ByVal exprs() As QExpr) As QExpr()
            ' Nothing stays Nothing. Otherwise each element is cloned into a new array of the same
            ' length, so the elements must be non-Nothing.
            If exprs Is Nothing Then Return Nothing
            Dim exprsCopy(exprs.Length - 1) As QExpr
            For i As Integer = 0 To exprs.Length - 1
                exprsCopy(i) = exprs(i).Clone()
            Next
            Return exprsCopy
        End Function

    End Class

    <Serializable()> _
    Public Class QField
        Inherits QExpr

        Private m_TableName As String = Nothing
        Private m_Name As String = Nothing

        Public Sub New()
        End Sub

        ' Table name defaults to null
        Public Sub New(ByVal name As String)
            Me.m_Name = name
        End Sub

        Public Sub New(ByVal tableName As String, ByVal name As String)
            Me.m_TableName = tableName
            Me.m_Name = name
        End Sub

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal name As String)
                m_Name = name
            End Set
        End Property

        Public Property TableName() As String
            Get
                Return m_TableName
            End Get
            Set(ByVal tableName As String)
                m_TableName = tableName
            End Set
        End Property

        Public Overrides Function ToString() As String
            Diag.Require(m_Name)
            ' A Nothing or empty TableName gives an unqualified name, and each part is escaped on
            ' its own; for example, table Order Details with field Id renders as [Order
            ' Details].Id.
            If m_TableName Is Nothing OrElse m_TableName = "" Then
                Return QExpr.EscapeName(m_Name)
            Else
                Return QExpr.EscapeName(m_TableName) + "." + QExpr.EscapeName(m_Name)
            End If
        End Function

        Public Overrides Function IsSafe(ByVal fieldChecker As IFieldChecker) As Boolean
            ' A name that StringHelper.Nihil reports as nil is unsafe without asking the checker.
            ' Otherwise the IFieldChecker decides, even when TableName is Nothing.
            If Util.StringHelper.Nihil(m_Name, False) Then Return False
            Return fieldChecker.FieldAllowed(m_TableName, m_Name)
        End Function

        Public Overrides Function Clone() As QExpr
            ' Strings are immutable, so copying the two references gives an independent copy.
            Return New QField(m_TableName, m_Name)
        End Function
    End Class

    <Serializable()> _
    Public Class QAsterisk
        Inherits QExpr

        Public Sub New()
        End Sub

        Public Overrides Function ToString() As String
            Return "*"
        End Function

        Public Overrides Function Clone() As QExpr
            Return New QAsterisk()
        End Function
    End Class

    <Serializable()> _
    Public Class QAs
        Inherits QExpr

        Private m_Expr As QExpr = Nothing
        Private m_Name As String = Nothing

        Public Sub New()
        End Sub

        Public Sub New(ByVal expr As QExpr, ByVal name As String)
            Me.m_Expr = expr
            Me.m_Name = name
        End Sub

        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal name As String)
                m_Name = name
            End Set
        End Property

        Public Property Expression() As QExpr
            Get
                Return m_Expr
            End Get
            Set(ByVal expr As QExpr)
                m_Expr = expr
            End Set
        End Property

        Public Overrides Function ToString() As String
            Diag.Require(m_Expr, m_Name)
            ' Renders the expression followed by AS and the name. The expression is not passed
            ' through SubExprToString, and the name is written exactly as stored.
            Return String.Format("{0} AS {1}", m_Expr.ToString(), m_Name)
        End Function

        Public Overrides Function Clone() As QExpr
            ' Deep-copies the aliased expression; CloneExpr keeps a Nothing expression as Nothing.
            Dim qas As New QAs()
            qas.Expression = CloneExpr(m_Expr)
            qas.Name = m_Name
            Return qas
        End Function
    End Class

    <Serializable()> _
    Public MustInherit Class QBinaryExpr
        Inherits QExpr

        ''' <summary>
        ''' Each subclass constructor fixes the operator text, which is not exposed as a property. A
        ''' deserialized node therefore gets its operator from its parameterless constructor.
        ''' </summary>
        Private m_Operator As String
        Private m_Arguments() As QExpr = Nothing

        Public Sub New(ByVal kind As Kind, ByVal op As String)
            MyBase.New(kind)
            Me.m_Operator = op
        End Sub

        Public Sub New(ByVal kind As Kind, ByVal op As String, ByVal ParamArray args() As Object)
            MyBase.New(kind)
            Me.m_Operator = op
            ' args arrives as the subclass's ParamArray array and is flattened by GetExprs, so
            ' nested arrays add elements. A result other than two elements makes ToString assert
            ' and IsSafe return False.
            Me.m_Arguments = GetExprs(args)
        End Sub

        ' No type checking or validation
        Public Property Arguments() As QExpr()
            Get
                Return m_Arguments
            End Get
            Set(ByVal args() As QExpr)
                m_Arguments = args
            End Set
        End Property

        Public Overrides Function ToString() As String
            Diag.Require(m_Arguments)
            Diag.Assert(m_Arguments.Length = 2, "two arguments must be specified for binary operator")
            ' Example: QEquals(QField a, QField b) renders as a = b. Each side goes through
            ' SubExprToString, so a child that binds more loosely gains parentheses.
            Return String.Format("{0} {1} {2}", SubExprToString(m_Arguments(0)), m_Operator, SubExprToString(m_Arguments(1)))
        End Function

        Public Overrides Function IsSafe(ByVal fieldChecker As IFieldChecker) As Boolean
            ' Safe only when there are exactly two arguments and each of them is safe.
            If m_Arguments Is Nothing OrElse m_Arguments.Length <> 2 Then Return False
            For Each a As QExpr In m_Arguments
                If Not a.IsSafe(fieldChecker) Then Return False
            Next
            Return True
        End Function

    End Class

    <Serializable()> _
    Public Class QEquals
        Inherits QBinaryExpr

        Public Sub New()
            ' Leaves Arguments as Nothing. Clone and XmlSerializer both create the node this way
            ' and then set Arguments.
            MyBase.New(Kind.Comparison, "=")
        End Sub

        Public Sub New(ByVal ParamArray args() As Object)
            MyBase.New(Kind.Comparison, "=", args)
        End Sub

        Public Overrides Function Clone() As QExpr
            ' Building through the parameterless constructor restores the kind and the operator,
            ' and then the arguments are deep-copied.
            Dim cl As New QEquals()
            cl.Arguments = CloneExprs(Arguments)
            Return cl
        End Function

    End Class

    <Serializable()> _
    Public Class QNotEquals
        Inherits QBinaryExpr

        Public Sub New()
            MyBase.New(Kind.Comparison, "<>")
        End Sub

        Public Sub New(ByVal ParamArray args() As Object)
            MyBase.New(Kind.Comparison, "<>", args)
        End Sub

        Public Overrides Function Clone() As QExpr
            Dim cl As New QNotEquals()
            cl.Arguments = CloneExprs(Arguments)
            Return cl
        End Function
    End Class

    <Serializable()> _
    Public Class QLess
        Inherits QBinaryExpr

        Public Sub New()
            MyBase.New(Kind.Comparison, "<")
        End Sub

        Public Sub New(ByVal ParamArray args() As Object)
            MyBase.New(Kind.Comparison, "<", args)
        End Sub

        Public Overrides Function Clone() As QExpr
            Dim cl As New QLess()
            cl.Arguments = CloneExprs(Arguments)
            Return cl
        End Function
    End Class

    <Serializable()> _
    Public Class QGreater
        Inherits QBinaryExpr

        Public Sub New()
            MyBase.New(Kind.Comparison, ">")
        End Sub

        Public Sub New(ByVal ParamArray args() As Object)
            MyBase.New(Kind.Comparison, ">", args)
        End Sub

        Public Overrides Function Clone() As QExpr
            Dim cl As New QGreater()
            cl.Arguments = CloneExprs(Arguments)
            Return cl
        End Function
    End Class

    <Serializable()> _
    Public Class QLike
        Inherits QBinaryExpr

        Public Sub New()
            ' LIKE shares the Comparison kind with =, <>, < and >, so SubExprToString does not
            ' parenthesize one of these nested inside another.
            MyBase.New(Kind.Comparison, "LIKE")
        End Sub

        Public Sub New(ByVal ParamArray args() As Object)
            MyBase.New(Kind.Comparison, "LIKE", args)
        End Sub

        Public Overrides Function Clone() As QExpr
            Dim cl As New QLike()
            cl.Arguments = CloneExprs(Arguments)
            Return cl
        End Function
    End Class

    <Serializable()> _
    Public Class QDelete
        Inherits QExpr

        Private m_Table As String = Nothing
        Private m_Where As QExpr = Nothing

        Public Sub New()
            ' As an Atom, this node is never parenthesized when another node embeds it as a child.
            MyBase.New(Kind.Atom)
        End Sub

        Public Property Table() As String
            Get
                Return m_Table
            End Get
            Set(ByVal value As String)
                m_Table = value
            End Set
        End Property

        Public Property Where() As QExpr
            Get
                Return m_Where
            End Get
            Set(ByVal value As QExpr)
                m_Where = value
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Example: Table Order Details with Where a = b renders as DELETE FROM [Order Details]
            ' WHERE a = b. The WHERE clause is left out when Where is Nothing, and the Where
            ' node's own ToString is used without added parentheses.
            Diag.Assert(Not m_Table Is Nothing, "table not specified for DELETE")
            Dim sb As New StringBuilder
            sb.AppendFormat("DELETE FROM {0}", QExpr.EscapeName(m_Table))
            If Not m_Where Is Nothing Then sb.AppendFormat(" WHERE {0}", m_Where)
            Return sb.ToString()
        End Function

        Public Overrides Function Clone() As QExpr
            ' The table name is copied as a string reference and Where is deep-copied, so the copy
            ' shares no mutable nodes with the original.
            Dim cl As New QDelete()
            cl.Table = m_Table
            cl.Where = CloneExpr(m_Where)
            Return cl
        End Function
    End Class

#End Region

End Namespace
