Imports System.Globalization
Imports System.Threading
Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.QueryBuilder
Imports EnterpriseCommon.Util
Imports InternalErrorException = EnterpriseCommon.Diagnostics.InternalErrorException

Public Class QueryBuilderTests

    ''' <summary>
    ''' This query is shared by several tests: a distinct select with a qualified spaced name, a
    ''' cast with an alias, an asterisk and a three-part AND.
    ''' </summary>
    Private Shared Function OrderQuery() As QSelect
        Dim q As New QSelect()
        q.Distinct = True
        ' A two-argument QField renders as qualifier.name, and the spaced name is bracketed.
        q.Fields = New QExpr() {New QField("o", "Order Id"), New QAs(New QStringCast(New QField("Qty"), False), "QtyText"), New QAsterisk()}
        q.From = "Order Lines"
        ' The apostrophe in O'Neil is doubled in the output, and QNot wraps the IS NULL test in
        ' parentheses.
        q.Where = New QAnd(New QEquals(New QField("Qty"), New QNumber(1.5)), _
            New QLike(New QField("Name"), New QStringExpr("O'Neil%")), New QNot(New QIsNull(New QField("Due"))))
        q.OrderBy = "Qty"
        Return q
    End Function

    <Fact>
    Public Sub RendersStatements()
        Assert.Equal("SELECT DISTINCT o.[Order Id], CAST(Qty AS NVARCHAR) AS QtyText, * FROM [Order Lines] " & _
            "WHERE Qty = 1.5 AND Name LIKE 'O''Neil%' AND NOT (Due IS NULL) ORDER BY Qty", OrderQuery().ToString())

        Dim insert As New QInsert()
        insert.Into = "Orders"
        insert.Fields = New QExpr() {New QField("ID"), New QField("Name")}
        ' The second QParamExpr argument is a prefix placed after the @, giving @p_Name.
        insert.Values = New QExpr() {New QParamExpr("ID"), New QParamExpr("Name", "p_")}
        Dim update As New QUpdate()
        update.Table = "Orders"
        update.Fields = New QExpr() {New QField("Qty")}
        update.Values = New QExpr() {New QNeg(New QNumber(2))}
        ' QSpecial adds the @@ prefix, rendering @@IDENTITY.
        update.Where = New QNotEquals(New QField("ID"), New QSpecial("IDENTITY"))
        Dim delete As New QDelete()
        delete.Table = "Orders"
        delete.Where = New QOr(New QLess("Qty", New QNumber(0)), New QGreater("Qty", New QNumber(10)))
        ' QCombine joins its statements with a semicolon and a space, with no separator after the
        ' last one.
        Assert.Equal("INSERT INTO Orders (ID, Name) VALUES (@ID, @p_Name); UPDATE Orders SET Qty = -2 WHERE ID <> @@IDENTITY; " & _
            "DELETE FROM Orders WHERE Qty < 0 OR Qty > 10", New QCombine(insert, update, delete).ToString())
        ' WrapValue quotes the string and writes the Long as a bare number. EXEC separates its
        ' arguments with commas.
        Assert.Equal("EXEC CloseOrder @ID, 'x', 7", New QStoredProcedureCall("CloseOrder", New QParamExpr("ID"), QExpr.WrapValue("x"), QExpr.WrapValue(7L)).ToString())
    End Sub

    <Fact>
    Public Sub ParenthesesFollowPrecedence()
        ' An OR inside an AND gets parentheses, while an AND inside an OR does not, matching SQL
        ' precedence.
        Assert.Equal("(a OR b) AND c", New QAnd(New QOr("a", "b"), "c").ToString())
        Assert.Equal("a AND b OR c", New QOr(New QAnd("a", "b"), "c").ToString())
        Assert.Equal("NOT (a AND b)", New QNot(New QAnd("a", "b")).ToString())
        Assert.Equal("(a OR b) = c", New QEquals(New QOr("a", "b"), "c").ToString())
        ' A one-argument QAnd adds nothing of its own: it renders as its argument, which is still
        ' parenthesised inside the outer AND.
        Assert.Equal("(a OR b) AND c", New QAnd(New QAnd(New QOr("a", "b")), "c").ToString())
        Assert.Equal("(x IS NULL) AND -y", New QAnd(New QIsNull("x"), New QNeg("y")).ToString())
        ' Nested object arrays are flattened into the argument list, so all three operands come
        ' out at one level.
        Assert.Equal("a AND b AND c", New QAnd("a", New Object() {"b", New Object() {"c"}}).ToString())
    End Sub

    <Fact>
    Public Sub NamesAreBracketedAndValuesWrapped()
        ' Names with a space, a leading digit or a closing bracket are bracketed, with ] doubled.
        ' A name of only letters, digits and underscores is left bare.
        Assert.Equal("[Order Date]|[a]]b]|[1st]|_ok1", String.Join("|", QExpr.EscapeName("Order Date"), QExpr.EscapeName("a]b"), QExpr.EscapeName("1st"), QExpr.EscapeName("_ok1")))
        ' Dates are written as month/day/year in quotes, and the time of day is dropped.
        Assert.Equal("'03/04/2020'", QExpr.WrapValue(#3/4/2020 10:30:00 AM#).ToString())
        Dim previous As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under a culture whose decimal separator is a comma, the output still uses a dot, so
        ' number formatting does not follow the thread culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            Assert.Equal("3.25", QExpr.WrapValue(3.25D).ToString())
        Finally
            Thread.CurrentThread.CurrentCulture = previous
        End Try
        ' Unsupported value types such as Short, and a null expression, raise
        ' InternalErrorException. A QNumber built from a string fails at construction, while a
        ' one-operand QEquals fails only when rendered.
        Assert.Throws(Of InternalErrorException)(Sub() QExpr.WrapValue(CShort(1)))
        Assert.Throws(Of InternalErrorException)(Sub() QExpr.GetExpr(Nothing))
        Assert.Throws(Of ApplicationException)(Function() New QNumber("1"))
        Assert.Throws(Of InternalErrorException)(Function() New QEquals("a").ToString())
    End Sub

    Private Class OrdersOnly
        Implements IFieldChecker

        Public Function FieldAllowed(ByVal tableName As String, ByVal fieldName As String) As Boolean Implements IFieldChecker.FieldAllowed
            Return tableName = "Orders" AndAlso fieldName <> "Secret"
        End Function
    End Class

    <Fact>
    Public Sub IsSafeAsksTheFieldChecker()
        Dim checker As New OrdersOnly()
        Dim qty As New QField("Orders", "Qty")
        ' Every field here is table-qualified and accepted by the checker, and the cast, LIKE, NOT
        ' and string constant around them are accepted too.
        Assert.True(New QAnd(New QEquals(qty, New QNumber(1)), New QNot(New QLike(New QStringCast(qty, False), New QStringExpr("1%")))).IsSafe(checker))

        Assert.False(New QEquals(New QField("Orders", "Secret"), New QNumber(1)).IsSafe(checker))
        ' A field without a table is rejected, and so are a cast with its flag True, a comparison
        ' missing an operand and an empty AND.
        Assert.False(New QEquals(New QField("Qty"), New QNumber(1)).IsSafe(checker))
        Assert.False(New QStringCast(qty, True).IsSafe(checker))
        Assert.False(New QEquals(qty).IsSafe(checker))
        Assert.False(New QAnd().IsSafe(checker))
        ' Asterisks, literal SQL, parameters and whole SELECT statements are rejected outright.
        For Each unsafe As QExpr In New QExpr() {New QAsterisk(), New QLiteralExpr("1=1"), New QParamExpr("p"), OrderQuery()}
            Assert.False(unsafe.IsSafe(checker))
        Next
    End Sub

    <Fact>
    Public Sub ClonesAreIndependentCopies()
        Dim original As QSelect = OrderQuery()
        ' ExtendForSearch is set before the text is captured, so the clone must carry that flag as
        ' well.
        CType(original.Where, QAnd).ExtendForSearch = True
        Dim text As String = original.ToString()
        Dim copy As QSelect = CType(original.Clone(), QSelect)
        Assert.Equal(text, copy.ToString())

        ' Changing the copy's nested number and field name must leave the original's text
        ' unchanged, which shows the clone is deep.
        CType(CType(copy.Where, QAnd).Arguments(0), QEquals).Arguments(1) = New QNumber(2)
        CType(copy.Fields(0), QField).Name = "Other"
        Assert.Equal(text, original.ToString())
        Dim search As New QSelect() With {.Fields = New QExpr() {New QAsterisk()}, .ExtendForSearch = True}
        ' ExtendForSearch on a select appends $$$ to the rendered text, and Clone keeps it.
        Assert.Equal("SELECT *$$$", search.Clone().ToString())
        Assert.Null(QExpr.CloneExpr(Nothing))
        Assert.Null(QExpr.CloneExprs(Nothing))
    End Sub

    <Fact>
    Public Sub QueryTreesAndMetadataRoundTripThroughXml()
        ' The tree mixes most expression kinds and several numeric types (Double, Decimal, Single,
        ' Long, Byte), so the XML round trip covers each of them.
        Dim where As New QOr(New QAnd(New QEquals(New QField("t", "a"), New QNumber(1.5)), New QNotEquals("b", New QParamExpr("p", "x_"))), _
            New QLike(New QStringCast(New QField("c"), True), New QStringExpr("a'b")), New QLess(New QNeg(New QNumber(2)), New QNumber(5D)), _
            New QGreater(New QSpecial("ROWCOUNT"), New QNumber(CSng(0.5))), New QEquals(New QNumber(7L), New QNumber(CByte(8))))
        Dim q As New QSelect()
        q.Fields = New QExpr() {New QAs(New QLiteralExpr("COUNT(*)"), "n"), New QAsterisk()}
        q.From = "T"
        q.Where = where
        Dim delete As New QDelete()
        delete.Table = "T"
        delete.Where = New QIsNull("a")
        Dim tree As New QCombine(q, delete)

        ' Cloning the deserialised tree before rendering checks that it is complete enough to
        ' copy, not only to print.
        Dim back As QExpr = SimpleXmlSerializer.Deserialize(Of QExpr)(SimpleXmlSerializer.Serialize(Of QExpr)(tree))
        Assert.Equal(tree.ToString(), back.Clone().ToString())

        Dim filter As New FilterInfo()
        filter.Name = "Year"
        filter.Kind = FilterKind.Session
        filter.Type = GetType(Integer)
        filter.DefaultValue = "2020"
        Dim pump As New TablePumpInfo()
        pump.Name = "Orders"
        pump.Filters = New FilterInfo() {filter}
        Dim element As Xml.XmlElement = SimpleXmlSerializer.Serialize(pump)
        ' The filter's CLR type is written as an XML Schema type name, here xs:int for Integer,
        ' and read back to the same type.
        Assert.Contains("DataType=""xs:int""", element.OuterXml)
        Dim filterBack As FilterInfo = SimpleXmlSerializer.Deserialize(Of TablePumpInfo)(element).Filters(0)
        Assert.Equal(GetType(Integer), filterBack.Type)
        Assert.Equal(FilterKind.Session, filterBack.Kind)
        Assert.Equal("2020", filterBack.DefaultValue)
    End Sub

End Class
