Imports EnterpriseCommon.Meta
Imports EnterpriseCommon.Validation

Public Class ValidationTests

    Private Shared Function Orders() As DataTable
        Dim ds As New DataSet()
        ' Constraints are not enforced, so rows that break the Code rules can be added and the
        ' validators have to catch them.
        ds.EnforceConstraints = False
        Dim t As DataTable = ds.Tables.Add("Orders")
        ' Code is non-null here and made unique below, and these are the rules StandardValidator
        ' checks.
        t.Columns.Add("Code", GetType(String)).AllowDBNull = False
        t.Columns.Add("Name", GetType(String))
        t.Columns.Add("Due", GetType(DateTime))
        t.Columns.Add("Qty", GetType(Integer))
        t.Constraints.Add(New UniqueConstraint(t.Columns("Code")))
        t.Rows.Add("A1", "first", #1/1/2030#, 3)
        Return t
    End Function

    Private Shared Function Failure(ByVal validator As IValidator, ByVal row As DataRow) As ValidationException
        Return Assert.Throws(Of ValidationException)(Sub() validator.Validate(row))
    End Function

    <Fact>
    Public Sub NamedValidatorsRunAfterTheStandardOne()
        Dim info As New ObjectInfo()
        ' Target is in lower case while the table is Orders, and Fields has spaces around its
        ' comma; the message below shows both are accepted. The unknown name adds nothing.
        info.Validators = New LibObjectInfo() {Entry("Require", "Target", "orders", "Fields", "Name , Qty"), Entry("NoSuchValidator")}
        Dim validator As IValidator = ValidatorLoader.Load(info)
        Dim row As DataRow = Orders().Rows(0)
        validator.Validate(row)

        ' An empty string counts as missing, just like DBNull.
        row("Name") = ""
        row("Qty") = DBNull.Value
        Dim ex As ValidationException = Failure(validator, row)
        Assert.Equal(ProblemType.MissingValue, ex.ProblemType)
        Assert.Equal("Validation error: table Orders, field(s) Name, Qty: required value(s) not specified", ex.Message)

        row("Code") = DBNull.Value
        ' With Code also null, the failure is the standard non-null one, so the standard check
        ' runs before Require.
        Assert.Equal("non-null constraint violation", Failure(validator, row).DetailMessage)
    End Sub

    <Fact>
    Public Sub LoaderSkipsAnAssemblyStillBeingBuilt()
        ' A dynamic assembly holding an uncreated type is present in the AppDomain while
        ' ValidatorLoader.Load runs, and Load must still return the standard validator. CreateType
        ' in Finally completes the type.
        Dim builder As Reflection.Emit.AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New Reflection.AssemblyName("unfinished"), Reflection.Emit.AssemblyBuilderAccess.Run)
        Dim unfinished As Reflection.Emit.TypeBuilder = builder.DefineDynamicModule("unfinished").DefineType("Unfinished")
        Try
            Dim info As New ObjectInfo()
            info.Validators = New LibObjectInfo() {Entry("NoSuchValidator")}
            Assert.IsType(Of StandardValidator)(ValidatorLoader.Load(info))
        Finally
            unfinished.CreateType()
        End Try
    End Sub

    <Fact>
    Public Sub StandardValidatorChecksNullsLengthAndUniqueness()
        Assert.IsType(Of StandardValidator)(ValidatorLoader.Load(New ObjectInfo()))
        Dim info As New ObjectInfo()
        info.Validators = New LibObjectInfo() {Entry("NoSuchValidator")}
        Dim validator As IValidator = ValidatorLoader.Load(info)
        Assert.IsType(Of StandardValidator)(validator)

        Dim t As DataTable = Orders()
        ' A second row with the same Code, A1, breaks uniqueness, and its Due and Qty are left
        ' null.
        Dim other As DataRow = t.Rows.Add("A1", "second")
        Assert.Equal(ProblemType.NonUniqueValue, Failure(validator, other).ProblemType)
        t.Rows(0).AcceptChanges()
        ' Once the first row is deleted it no longer counts, so the duplicate passes.
        t.Rows(0).Delete()
        validator.Validate(other)

        t.Columns("Name").MaxLength = 6
        ' Six characters fit a MaxLength of 6 exactly. With a MaxLength of 3, the same value is
        ' oversized.
        other("Name") = "sixsix"
        validator.Validate(other)
        other.Table.Columns("Name").MaxLength = 3
        Assert.Equal(ProblemType.OversizedValue, Failure(validator, other).ProblemType)
    End Sub

    <Fact>
    Public Sub DateAndNumericValidatorsApplyTheirConditions()
        Dim info As New ObjectInfo()
        info.Validators = New LibObjectInfo() {
            Entry("Date", "Target", "Orders", "Field", "Due", "Condition", "Due > Now"),
            Entry("NumericFieldValue", "Target", "Orders", "Field", "Qty", "Condition", "Qty > 0 AND Qty < 10")}
        Dim validator As IValidator = ValidatorLoader.Load(info)
        Dim row As DataRow = Orders().Rows(0)
        validator.Validate(row)

        ' A Qty of 10 fails the condition Qty < 10 and is reported as OutOfRange on Qty alone.
        row("Qty") = 10
        Dim ex As ValidationException = Failure(validator, row)
        Assert.Equal(ProblemType.OutOfRange, ex.ProblemType)
        Assert.Equal(New String() {"Qty"}, ex.FieldNames)

        row("Due") = DateTime.Today
        ' Qty is still 10, yet only Due is reported, because the date validator is listed first
        ' and fails first. Today at midnight is not after Now.
        Assert.Equal(New String() {"Due"}, Failure(validator, row).FieldNames)
        row("Due") = DBNull.Value
        ' A null Due is reported as a missing value, not as out of range.
        Assert.Equal(ProblemType.MissingValue, Failure(validator, row).ProblemType)
    End Sub

End Class
