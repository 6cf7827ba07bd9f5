Imports EnterpriseCommon.Core
Imports EnterpriseCommon.Meta
Imports InternalErrorException = EnterpriseCommon.Diagnostics.InternalErrorException

Public Class FilterSetTests

    ''' <summary>
    ''' Builds a FilterInfo so each case fits on one line.
    ''' </summary>
    Private Shared Function Info(ByVal name As String, ByVal kind As FilterKind, ByVal type As Type, Optional ByVal defaultValue As String = Nothing, _
            Optional ByVal targetTable As String = Nothing, Optional ByVal targetField As String = Nothing) As FilterInfo
        Dim result As New FilterInfo()
        result.Name = name
        result.Kind = kind
        result.Type = type
        result.DefaultValue = defaultValue
        result.TargetTable = targetTable
        result.TargetField = targetField
        Return result
    End Function

    <Fact>
    Public Sub ConsolidateTakesFormThenSessionThenDefault()
        Dim infos() As FilterInfo = {Info("Year", FilterKind.Form, GetType(Integer), "2000"), Info("Region", FilterKind.Session, GetType(String), "North"), _
            Info("Rate", FilterKind.Fixed, GetType(Double), "1.5"), Info("Code", FilterKind.Field, GetType(String), "unused")}
        Dim session As New FilterSet From {{"Year", "1999"}, {"Region", "South"}, {"Code", "S1"}}
        Dim form As New FilterSet From {{"Year", "2021"}, {"Region", "West"}}
        Dim extra As New FilterSet From {{"Extra", 1}, {"Year", 5}}

        Dim result As FilterSet = FilterSet.Consolidate(infos, session, form, extra)
        ' Extra entries come first. Its Year of 5 is replaced by the form's "2021", converted to
        ' Integer. Region is a Session filter, so the session's South beats the form's West. Rate
        ' is Fixed and takes its default. Code is a Field filter and is left out.
        Assert.Equal("#<FILTERSET :Extra 1 :Year 2021 :Region South :Rate 1.5>", result.ToString())
        Assert.IsType(Of Integer)(result("Year"))
        ' The last argument set to True brings Field filters in, here taken from the session.
        Assert.Equal("S1", FilterSet.Consolidate(infos, session, form, extra, True)("Code"))
        Assert.Equal(1999, FilterSet.Consolidate(infos, session, Nothing, Nothing)("Year"))
        ' Without a form, Year comes from the session, 1999. With neither form nor session, it
        ' comes from its default, 2000.
        Assert.Equal(2000, FilterSet.Consolidate(infos, Nothing, Nothing, Nothing)("Year"))
        ' A form value that cannot convert to the filter's type throws FormatException.
        Assert.Throws(Of FormatException)(Function() FilterSet.Consolidate(infos, Nothing, New FilterSet From {{"Year", "abc"}}, Nothing))
    End Sub

    <Fact>
    Public Sub FieldFiltersComeFromTheTargetTable()
        Dim ds As New DataSet()
        Dim customers As DataTable = ds.Tables.Add("Customer")
        customers.Columns.Add("ID", GetType(Integer)).DefaultValue = 7
        Dim infos() As FilterInfo = {Info("CustomerID", FilterKind.Field, GetType(Integer), Nothing, "Customer", "ID")}
        Dim filters As New FilterSet()

        ' The empty table yields the column's DefaultValue of 7. True means at least one Field
        ' filter was filled.
        Assert.True(filters.PopulateFieldFilters(infos, ds))
        Assert.Equal(7, filters("CustomerID"))
        customers.Rows.Add(42)
        customers.Rows.Add(43)
        filters.PopulateFieldFilters(infos, ds)
        ' With rows present, the first row's value, 42, is taken.
        Assert.Equal(42, filters("CustomerID"))

        ' False when there are no Field filters. A target table that does not exist throws.
        Assert.False(filters.PopulateFieldFilters({Info("Year", FilterKind.Form, GetType(Integer))}, ds))
        Assert.Throws(Of InternalErrorException)(Function() filters.PopulateFieldFilters({Info("X", FilterKind.Field, GetType(Integer), Nothing, "Missing", "ID")}, ds))
    End Sub

    <Fact>
    Public Sub JaggedArraysKeepValuesAndTheirTypes()
        Dim filters As New FilterSet From {{"Year", 42}, {"Rate", 1.5}, {"Name", "a b"}, {"When", #1/2/2020#}, {"None", Nothing}}
        ' Each entry becomes its name, its value as text and its type name, in the order added.
        Dim jagged()() As String = filters.ToJaggedArray()
        Assert.Equal(New String() {"Year", "42", "Int32"}, jagged(0))

        Dim back As FilterSet = FilterSet.CreateFromJaggedArray(jagged)
        ' Nothing comes back as DBNull.Value.
        Assert.Equal(New FilterSet From {{"Year", 42}, {"Rate", 1.5}, {"Name", "a b"}, {"When", #1/2/2020#}, {"None", DBNull.Value}}, back)

        ' A value that cannot be parsed and an unknown type both give DBNull. An entry without a
        ' type name is skipped.
        Dim bad As FilterSet = FilterSet.CreateFromJaggedArray({New String() {"A", "x", "Int32"}, New String() {"B", "1", "NoSuchType"}, New String() {"C", "1"}})
        Assert.Equal(DBNull.Value, bad("A"))
        Assert.Equal(DBNull.Value, bad("B"))
        Assert.False(bad.ContainsKey("C"))
    End Sub

    ''' <summary>
    ''' Runs in the isolated domain, which receives the FilterSet as input.
    ''' </summary>
    Public Shared Sub MakeCommandKey()
        Output(CType(Input, FilterSet).ToCommandKey())
    End Sub

    <Fact>
    Public Sub KeysAndTextFollowTheRowAndValues()
        Dim lines As New DataTable("Lines")
        lines.Columns.Add("_ID", GetType(Integer))
        lines.Columns.Add("Line", GetType(Integer))
        lines.Columns.Add("Qty", GetType(Integer))
        lines.PrimaryKey = New DataColumn() {lines.Columns("_ID"), lines.Columns("Line")}
        Dim row As DataRow = lines.Rows.Add(5, 2, 10)
        Assert.Equal(New FilterSet From {{"_ID", 5}, {"Line", 2}}, FilterSet.CreateFromPrimaryKey(row))
        ' The stored procedure form drops the leading underscore from _ID.
        Assert.Equal(New FilterSet From {{"ID", 5}, {"Line", 2}}, FilterSet.CreateFromPrimaryKeyForSP(row))

        Dim filters As New FilterSet From {{"CompanyID", 1}, {"Year", 42}, {"Name", "O'Neil & Co"}}
        ' Under Mono, HttpUtility leaves a domain without its appSettings, so the key is made apart.
        Dim bin As String = CopyBinaries(Path.Combine(NewTempDir(), "bin"))
        ' The command key leaves out CompanyID and URL-encodes the values: ' becomes %27, a space
        ' becomes +, and & becomes %26.
        Assert.Equal("Year=42&Name=O%27Neil+%26+Co", Run(bin, WriteConfig(Path.Combine(bin, "app.config")), AddressOf MakeCommandKey, filters))
        ' The SQL filter keeps every key, quotes strings and doubles the apostrophe.
        Assert.Equal("CompanyID = 1 AND Year = 42 AND Name = 'O''Neil & Co'", filters.ToSqlFilter())

        Dim reordered As New FilterSet From {{"Name", "O'Neil & Co"}, {"Year", 42}, {"CompanyID", 1}}
        ' Equality and hash code ignore order. The next two lines show that the value's type (1L
        ' against 1) and the key names both count.
        Assert.Equal(filters, reordered)
        Assert.Equal(filters.GetHashCode(), reordered.GetHashCode())
        Assert.NotEqual(filters, New FilterSet From {{"CompanyID", 1L}, {"Year", 42}, {"Name", "O'Neil & Co"}})
        Assert.False(filters.Equals(New FilterSet From {{"CompanyID", 1}, {"Year", 42}, {"City", "O'Neil & Co"}}))
        ' The clone has its own entries, so removing a key from it leaves the original intact.
        Dim copy As FilterSet = filters.Clone()
        copy.Remove("Year")
        Assert.True(filters.ContainsKey("Year"))
    End Sub

End Class
