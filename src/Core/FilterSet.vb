' Holds named filter values in a string-keyed dictionary with value equality, so sets can be
' compared, hashed and used as keys. Consolidate merges values from extra, form and session sets
' and from the defaults described by FilterInfo entries, converting each one to its declared type.
' PopulateFieldFilters then fills the field-kind filters from dataset rows. The remaining methods
' turn a set into other forms: string triplets for the audit trail (with the reverse conversion),
' a URL-encoded command key for security checks, and a WHERE condition built from query
' expressions. Sets can also be created from a row's primary key.
Imports System.Collections
Imports System.Data
Imports EnterpriseCommon.Diagnostics
Imports EnterpriseCommon.Meta
Imports System.Web
Imports System.Text
Imports System.Globalization
Imports EnterpriseCommon.QueryBuilder

Namespace Core

    ''' <summary>
    ''' Set of named values to filter on
    ''' Two name spaces exist: session filters and field filters
    ''' </summary>
    <Serializable()> _
    Public Class FilterSet
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Every key of dict must be a string, because the loop casts each key. The values
        ''' themselves are not copied; both dictionaries refer to the same objects.
        ''' </summary>
        Public Sub New(ByVal dict As IDictionary)
            MyBase.New()
            For Each key As String In dict.Keys
                Me.Add(key, dict(key))
            Next
        End Sub

#Region " serialization "

        ''' <summary>
        ''' The dictionary base type needs this constructor to rebuild a FilterSet during
        ''' deserialization.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " value semantics "

        ''' <summary>
        ''' Produces a new set with the same keys and the same value references.
        ''' </summary>
        Public Function Clone() As FilterSet
            Return New FilterSet(Me)
        End Function

        ''' <summary>
        ''' Two sets are equal when they have the same count and, for every key, both values are
        ''' Nothing or the values are equal by Equals. Types matter: an Integer 5 and a Long 5 are
        ''' not equal, so a converted set and an unconverted one can differ.
        ''' </summary>
        Public Overrides Function Equals(ByVal other As Object) As Boolean
            If Not (TypeOf other Is FilterSet) Then
                Return False
            End If
            Dim otherFS As FilterSet = CType(other, FilterSet)
            If Not Count = otherFS.Count Then
                Return False
            End If
            Dim myval, otherval As Object
            For Each key As String In Me.Keys
                myval = Me(key)
                If Not otherFS.ContainsKey(key) Then Return False
                otherval = otherFS(key)
                If myval Is Nothing Then
                    If Not otherval Is Nothing Then
                        Return False
                    End If
                ElseIf otherval Is Nothing OrElse Not myval.Equals(otherval) Then
                    Return False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' For example, {CompanyID → "A1", X → Nothing} gives "#&lt;FILTERSET :CompanyID A1 :X
        ''' &lt;null&gt;&gt;". Entries appear in the dictionary's enumeration order.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder("#<FILTERSET")
            For Each key As String In Me.Keys
                If Me(key) Is Nothing Then
                    sb.AppendFormat(" :{0} <null>", key)
                Else
                    sb.AppendFormat(" :{0} {1}", key, Me(key))
                End If
            Next
            sb.Append(">")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' XOR does not depend on order, so two sets that are equal under Equals hash alike even
        ''' when their keys were added in a different order. A Nothing value adds only its key's
        ''' hash.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim result As Integer = 0
            For Each key As String In Me.Keys
                result = result Xor key.GetHashCode()
                Dim val As Object = Me(key)
                If Not val Is Nothing Then
                    result = result Xor val.GetHashCode()
                End If
            Next
            Return result
        End Function

#End Region

#Region " consolidate "

        ''' <summary>
        ''' consolidate filtersets 
        ''' </summary>
        ''' <param name="fillFieldFitlersFromSession">controls whether to look for missing filter values in session</param>
        Public Shared Function Consolidate( _
                ByVal filterInfos() As FilterInfo, _
                ByVal sessionFilters As FilterSet, _
                ByVal formFilters As FilterSet, _
                ByVal extraFilters As FilterSet, _
                Optional ByVal fillFieldFitlersFromSession As Boolean = False) As FilterSet
            ' filterInfos must not be Nothing, because the loop below enumerates it. Any of the
            ' three sets may be Nothing.
            Diag.Trace(filterInfos, sessionFilters, formFilters, extraFilters)
            Dim result As New FilterSet
            ' Extra filters are copied first. A filter described in filterInfos that resolves to a
            ' value overwrites an extra entry with the same name.
            If Not extraFilters Is Nothing Then
                For Each key As String In extraFilters.Keys
                    result(key) = extraFilters(key)
                Next
            End If
            Dim value As Object
            ' The order of precedence is: a form value for Form filters, then a session value for
            ' Session and Form filters (and for Field filters only when
            ' fillFieldFitlersFromSession is True), then the default value for any non-Field kind.
            ' A Field filter with no session value gets nothing here; PopulateFieldFilters fills
            ' those later.
            For Each inf As FilterInfo In filterInfos
                value = Nothing
                If Not formFilters Is Nothing AndAlso inf.Kind = FilterKind.Form AndAlso formFilters.ContainsKey(inf.Name) Then
                    Diag.Dbg("using form filter value from info for {0}", inf.Name)
                    value = formFilters(inf.Name)
                ElseIf Not sessionFilters Is Nothing AndAlso _
                        (inf.Kind = FilterKind.Session _
                        OrElse inf.Kind = FilterKind.Form _
                        OrElse (inf.Kind = FilterKind.Field AndAlso fillFieldFitlersFromSession)) _
                        AndAlso sessionFilters.ContainsKey(inf.Name) Then
                    Diag.Dbg("using session filter value from info for {0}", inf.Name)
                    value = sessionFilters(inf.Name)
                ElseIf Not inf.Kind = FilterKind.Field Then
                    Diag.Dbg("using default value from info for {0}", inf.Name)
                    value = inf.DefaultValue
                End If
                If value Is Nothing Then
                    Diag.Dbg("Note: no value provided for filter - {0}", inf.Name)
                Else
                    Diag.Dbg("filter {0} = '{1}'", inf.Name, value)
                End If
                If Not value Is Nothing Then
                    ' Converts to the declared type using the invariant culture. For example, a
                    ' form value "42" with Type Int32 is stored as 42. A value that cannot be
                    ' converted throws out of Consolidate.
                    result(inf.Name) = System.Convert.ChangeType(value, inf.Type, CultureInfo.InvariantCulture)
                End If
            Next
            Diag.Dbg("result: {0}", result)
            Return result
        End Function


        ''' <summary>
        ''' Only Field-kind filters are handled. Each one reads TargetField from the first row of
        ''' the target table's DefaultView, so any row filter or sort on the view decides which row
        ''' is used. With more than one row, the first row wins after a warning. With no rows, the
        ''' column's DefaultValue is used.
        ''' </summary>
        Public Function PopulateFieldFilters(ByVal filterInfos() As FilterInfo, ByVal dataSet As DataSet) As Boolean
            ' returns True if a field filter was detected in filterInfos
            Dim found As Boolean = False
            For Each filterInfo As FilterInfo In filterInfos
                If filterInfo.Kind = FilterKind.Field Then
                    found = True
                    ' The target table must exist in the dataset. The lookup on the next line
                    ' depends on it.
                    Diag.Assert(dataSet.Tables.Contains(filterInfo.TargetTable), "no such table -- {0}", filterInfo.TargetTable)
                    Dim t As DataTable = dataSet.Tables(filterInfo.TargetTable)
                    If t.DefaultView.Count = 0 Then
                        ' no rows at all -- we need to use the default value thing
                        If t.Columns(filterInfo.TargetField).DefaultValue IsNot Nothing Then
                            Me(filterInfo.Name) = t.Columns(filterInfo.TargetField).DefaultValue
                        Else
                            Diag.Dbg("WARNING: Nothing detected in DefaultValue for {0} of filtering table {1} without rows", filterInfo.TargetField, t.TableName)
                        End If
                    Else
                        If t.DefaultView.Count > 1 Then
                            Diag.Dbg("WARNING: more than 1 row in filtering table {0}", t.TableName)
                        End If
                        Me(filterInfo.Name) = t.DefaultView.Item(0)(filterInfo.TargetField)
                    End If
                End If
            Next
            Return found
        End Function

#End Region

#Region " support for audit trail "

        ''' <summary>
        ''' Each entry becomes {key, invariant string value, TypeCode name}. For example, Qty → 3.5D
        ''' gives {"Qty", "3.5", "Decimal"}. A Nothing value is stored as DBNull, which gives an
        ''' empty string and "DBNull", so it round-trips as DBNull and not as Nothing.
        ''' </summary>
        Public Function ToJaggedArray() As String()()
            Dim result(Me.Count - 1)() As String
            Dim index As Integer = 0
            For Each key As String In Me.Keys
                Dim val As Object = Me(key)
                If val Is Nothing Then
                    Diag.Dbg("warning: FilterSet.ToJaggedArray() doesn't support Nothing")
                    val = DBNull.Value
                End If
                result(index) = New String() {key, _
                    Convert.ToString(val, CultureInfo.InvariantCulture), _
                    Type.GetTypeCode(val.GetType()).ToString()}
                index += 1
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reverses ToJaggedArray. Items with fewer than three strings are skipped. The type name
        ''' is parsed as a TypeCode name, so {"Qty", "3.5", "Decimal"} gives 3.5D. An unknown type
        ''' name or a value that fails with FormatException is stored as DBNull. Other conversion
        ''' exceptions propagate.
        ''' </summary>
        Public Shared Function CreateFromJaggedArray(ByVal jarr()() As String) As FilterSet
            Dim result As New FilterSet
            For Each subarr() As String In jarr
                If subarr.Length < 3 Then
                    Diag.Dbg("WARNING: invalid jagged array item detected ({0} subitems)", subarr.Length)
                    Continue For
                End If
                Dim key As String = subarr(0)
                Dim strVal As String = subarr(1)
                Dim strType As String = subarr(2)
                ' An incomplete triplet is only reported here. Processing continues with the
                ' values as they are.
                If key Is Nothing OrElse strVal Is Nothing OrElse strType Is Nothing Then
                    Diag.Dbg("invalid triplet: <{0}>, <{1}>, <{2}>", key, strVal, strType)
                End If
                Dim code As TypeCode
                Try
                    code = CType([Enum].Parse(GetType(TypeCode), strType), TypeCode)
                    If code = TypeCode.DBNull Then
                        result(key) = DBNull.Value
                    Else
                        Try
                            result(key) = Convert.ChangeType(strVal, code, CultureInfo.InvariantCulture)
                        Catch ex As FormatException
                            Diag.Dbg("unable to convert <{0}> to {1}", strVal, code)
                            result(key) = DBNull.Value
                        End Try
                    End If
                Catch ex As ArgumentException
                    Diag.Dbg("unable to parse type code: <{0}>", strType)
                    result(key) = DBNull.Value
                End Try
            Next
            Return result
        End Function

#End Region

#Region " support for filtering cache "

        ''' <summary>
        ''' Gives one entry per primary-key column, keyed by the column name. A table without a
        ''' primary key gives an empty set.
        ''' </summary>
        Public Shared Function CreateFromPrimaryKey(ByVal row As DataRow) As FilterSet
            Dim result As New FilterSet()
            For Each col As DataColumn In row.Table.PrimaryKey
                result(col.ColumnName) = row(col)
            Next col
            Return result
        End Function

#End Region

#Region " support for stored procedures - strips '_' from PK names "

        Public Shared Function CreateFromPrimaryKeyForSP(ByVal row As DataRow) As FilterSet
            Dim result As New FilterSet()
            Dim strippedKey As String
            For Each col As DataColumn In row.Table.PrimaryKey
                ' Removes only one leading underscore, so "_OrderID" becomes "OrderID" and "__X"
                ' becomes "_X". If "_ID" and "ID" are both key columns, the later one overwrites
                ' the earlier entry.
                If col.ColumnName.StartsWith("_") Then
                    strippedKey = col.ColumnName.Substring(1)
                Else
                    strippedKey = col.ColumnName
                End If
                result(strippedKey) = row(col)
            Next col
            Return result
        End Function

#End Region

#Region " commands (security) "

#Region " support for command params "

        ' used by security as "command key"
        Public Function ToCommandKey() As String
            Dim sb As New StringBuilder("")
            For Each key As String In Me.Keys
                ' The comparison ignores case, so keys such as "CompanyID" and "COMPANYID" are
                ' left out of the command key.
                Select Case key.ToLower
                    Case "companyid", "divisionid", "departmentid"
                        ' these are covered by GrantCommand containing
                        ' IdentityFilterSet.User.Tag(READ_ACCESS)
                        Continue For
                End Select
                ' Pairs are joined with "&" in the dictionary's enumeration order, so equal sets
                ' filled in a different order can give different keys. For example, {CompanyID →
                ' "A", OrderID → "5 6"} gives "OrderID=5+6" because spaces are URL-encoded as "+".
                If sb.Length > 0 Then sb.Append("&")
                If Me(key) Is Nothing Then
                    sb.AppendFormat(" {0}=<null>", key)
                Else
                    sb.AppendFormat("{0}={1}", key, HttpUtility.UrlEncode(Me(key).ToString()))
                End If
            Next key
            Return sb.ToString()
        End Function

#End Region

#Region " support for filter sets in report info "

        ''' <summary>
        ''' Builds one equality test per non-Nothing entry, each value wrapped by QExpr.WrapValue,
        ''' and chains them left to right with AND. For example, keys a, b and c give ((a = x AND b
        ''' = y) AND c = z). Entries whose value is Nothing are left out of the condition.
        ''' </summary>
        Public Function ToSqlFilter() As String
            ' Actually produces WHERE condition
            Dim result As QExpr = Nothing
            For Each key As String In Me.Keys
                If Me(key) IsNot Nothing Then
                    If result Is Nothing Then
                        result = New QEquals(key, QExpr.WrapValue(Me(key)))
                    Else
                        result = New QAnd(result, New QEquals(key, QExpr.WrapValue(Me(key))))
                    End If
                End If
            Next key
            Return result.ToString()
        End Function

#End Region

#End Region

    End Class

End Namespace
