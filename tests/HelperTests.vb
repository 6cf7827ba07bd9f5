Imports EnterpriseCommon.Util
Imports InternalErrorException = EnterpriseCommon.Diagnostics.InternalErrorException

Public Class HelperTests

    ''' <summary>
    ''' Lines is a child of Orders through OrderID, with one order (7) and two lines.
    ''' </summary>
    Private Shared Function OrdersAndLines() As DataSet
        Dim ds As New DataSet()
        Dim orders As DataTable = ds.Tables.Add("Orders")
        orders.Columns.Add("OrderID", GetType(Integer))
        orders.Rows.Add(7)
        Dim lines As DataTable = ds.Tables.Add("Lines")
        lines.Columns.Add("OrderID", GetType(Integer))
        lines.Columns.Add("Line", GetType(Integer))
        ds.Relations.Add(orders.Columns("OrderID"), lines.Columns("OrderID"))
        lines.Rows.Add(7, 1)
        lines.Rows.Add(7, 2)
        Return ds
    End Function

    <Fact>
    Public Sub RowViewsAreFoundAndCreatedUnderTheirParent()
        Dim lines As DataTable = OrdersAndLines().Tables("Lines")
        Assert.Equal(2, DataHelper.FindRowView(lines.DefaultView, New Hashtable From {{"OrderID", 7}, {"Line", 2}})("Line"))
        Assert.Null(DataHelper.FindRowView(lines.DefaultView, New Hashtable From {{"Line", 3}}))
        ' An empty hashtable finds nothing. Passing True turns a miss into a DataException.
        Assert.Null(DataHelper.FindRowView(lines.DefaultView, New Hashtable()))
        Assert.Throws(Of DataException)(Function() DataHelper.FindRowView(lines.DefaultView, New Hashtable From {{"Line", 3}}, True))

        Assert.Null(DataHelper.GetNewRowView(lines.DefaultView))
        ' The new detail row takes OrderID from its parent, 7. GetNewRowView then returns that
        ' same pending row.
        Dim added As DataRowView = DataHelper.NewDetailRowView(lines.DefaultView)
        Assert.Equal(7, added("OrderID"))
        Assert.Same(added, DataHelper.GetNewRowView(lines.DefaultView))

        ' The check ignores case. Line takes no part in the relation, so it returns False.
        Assert.True(DataHelper.IsLinkedKeyField(lines, "orderid"))
        Assert.False(DataHelper.IsLinkedKeyField(lines, "Line"))
    End Sub

    <Fact>
    Public Sub ConversionsFallBackOnBadValues()
        Assert.Equal(2.5, DataHelper.ToDouble(2.5F))
        Assert.Equal(9.0, DataHelper.ToDouble("x", 9))
        Assert.Equal(9.0, DataHelper.ToDouble(DBNull.Value, 9))
        ' ToCurrency rounds to two places: 1.239 becomes 1.24. Nothing falls back to the given
        ' value.
        Assert.Equal(1.24, DataHelper.ToCurrency(1.239))
        Assert.Equal(1.5, DataHelper.ToCurrency(Nothing, 1.5))
        Assert.Equal(12, DataHelper.ToInt("12"))
        Assert.Equal(5, DataHelper.ToInt("x", 5))
        Assert.Equal(5, DataHelper.ToInt(DBNull.Value, 5))
        Assert.Equal(0.0, StringHelper.ToDouble("x"))
        ' SafeString turns Nothing into "<null>" before joining.
        Assert.Equal("1, <null>", StringHelper.Join(", ", {"1", StringHelper.SafeString(Nothing)}))
        ' Only with True does whitespace count as empty.
        Assert.True(StringHelper.Nihil(" ", True))
        Assert.False(StringHelper.Nihil(" "))
    End Sub

    ''' <summary>
    ''' Test subject for the reflection helpers. It mixes a public field with properties and an
    ''' enum.
    ''' </summary>
    Public Class Item
        Public Code As String
        Private m_Count As Integer
        Private m_Kind As DataRowState

        Public Property Count() As Integer
            Get
                Return m_Count
            End Get
            Set(ByVal value As Integer)
                m_Count = value
            End Set
        End Property

        Public Property Kind() As DataRowState
            Get
                Return m_Kind
            End Get
            Set(ByVal value As DataRowState)
                m_Kind = value
            End Set
        End Property

        Public Function Describe(ByVal prefix As String) As String
            Return prefix & Code & m_Count
        End Function
    End Class

    <Fact>
    Public Sub ReflectionIndexesSetsAndInvokesByName()
        Dim item As New Item()
        item.Code = "A"
        ' The string values are converted to the property types: "5" to Integer and "Deleted" to
        ' the enum.
        ReflectionHelper.SetProperty(item, "Count", "5")
        ReflectionHelper.SetProperty(item, "Kind", "Deleted")
        Assert.Equal(DataRowState.Deleted, item.Kind)
        ' Describe joins prefix, Code and Count, giving "#A5".
        Assert.Equal("#A5", ReflectionHelper.InvokeMethod(item, "Describe", New Object() {"#"}))
        Assert.Throws(Of InternalErrorException)(Sub() ReflectionHelper.SetProperty(item, "Missing", "1"))

        Dim other As New Item()
        other.Code = "B"
        Dim byCode As New Dictionary(Of String, Item)
        ' The key can be a field (Code) or a property (Count). The Hashtable below is keyed by the
        ' boxed Integer 5.
        Indexer.FillDictionary(byCode, New Item() {item, other}, "Code")
        Assert.Same(other, byCode("B"))
        Dim byCount As New Hashtable()
        Indexer.FillDictionary(Of Item)(byCount, New List(Of Item) From {item}, "Count")
        Assert.Same(item, byCount(5))
        ' A member name that does not exist throws.
        Assert.Throws(Of InternalErrorException)(Sub() Indexer.FillDictionary(byCode, New Item() {item}, "Missing"))

        Assert.Equal("xs:int", XsdType.TypeToXsdDataType(GetType(Integer)))
        ' A type with no XSD mapping becomes xs:anyType. In the other direction, a name without
        ' the xs: prefix or an unknown name throws.
        Assert.Equal("xs:anyType", XsdType.TypeToXsdDataType(GetType(Item)))
        Assert.Equal(GetType(DateTime), XsdType.XsdDataTypeToType("xs:dateTime"))
        Assert.Throws(Of InternalErrorException)(Function() XsdType.XsdDataTypeToType("int"))
        Assert.Throws(Of InternalErrorException)(Function() XsdType.XsdDataTypeToType("xs:nothing"))
    End Sub

End Class
