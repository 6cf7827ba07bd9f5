' Holds the XML-serializable metadata that describes tables, table pumps, filters and configured
' library objects. The classes are property bags: XmlSerializer writes members marked XmlAttribute
' as attributes and writes the arrays and object members as child elements. TableInfo is the one
' class with behavior. It answers lookups over its own arrays, and two of those lookups build a
' dictionary lazily and keep it for the object's lifetime. FilterInfo holds a System.Type that is
' not serialized directly but travels through the DataType string. Once a TableInfo dictionary has
' been built, later reassignments of the array behind it are not seen, so the arrays need to be
' filled before they are queried.
Imports EnterpriseCommon.Util

Namespace Meta

    <Serializable()> _
    Public Class ViewFilterFieldInfo
        ''' <summary>
        ''' Both values are nullable strings written as XML attributes; the class stores them and
        ''' has no behavior of its own.
        ''' </summary>
        Private m_Field As String, m_TargetField As String
        ''' <summary>
        ''' An empty public constructor is what XmlSerializer needs to create instances while
        ''' reading, and the other metadata classes here follow the same pattern.
        ''' </summary>
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property Field() As String
            Get
                Return Me.m_Field
            End Get
            Set(ByVal value As String)
                Me.m_Field = value
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property TargetField() As String
            Get
                Return Me.m_TargetField
            End Get
            Set(ByVal value As String)
                Me.m_TargetField = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Public Class ViewFilterInfo
        ''' <summary>
        ''' TargetTable is the property name that TableInfo.GetViewFilterInfo hands to
        ''' Indexer.FillDictionary, and lookups there match the requested table name against this
        ''' value.
        ''' </summary>
        Private m_TargetTable As String
        Private m_Fields() As ViewFilterFieldInfo
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property TargetTable() As String
            Get
                Return Me.m_TargetTable
            End Get
            Set(ByVal value As String)
                Me.m_TargetTable = value
            End Set
        End Property
        ''' <summary>
        ''' Without XmlAttribute this array is written as a child element holding one entry per
        ''' ViewFilterFieldInfo.
        ''' </summary>
        Public Property Fields() As ViewFilterFieldInfo()
            Get
                Return Me.m_Fields
            End Get
            Set(ByVal value As ViewFilterFieldInfo())
                Me.m_Fields = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Public Class TableInfo
        ''' <summary>
        ''' IsLookup and NoLock start False, and SqlName and every array start Nothing. Each lookup
        ''' method below treats an unset array as having no entries rather than as an error.
        ''' </summary>
        Private m_Name As String, m_IsLookup As Boolean = False, _
            m_SqlName As String = Nothing, m_NoLock As Boolean = False, _
            m_Key() As KeyFieldInfo, m_ViewFilters() As ViewFilterInfo, _
            m_LookupTriggerFields() As LookupTriggerFieldInfo = Nothing, _
            m_LookupRelations() As LookupRelationInfo

        ''' <summary>
        ''' These caches are built on the first lookup and never rebuilt, so reassigning ViewFilters
        ''' or LookupTriggerFields after that leaves the old contents in use.
        ''' </summary>
        Private m_ViewFilterDict As Dictionary(Of String, ViewFilterInfo) = Nothing
        Private m_LookupTriggerDict As Dictionary(Of String, String) = Nothing

        ''' <summary>
        ''' Read only through GetLookupTriggerTable; an assignment made after that method's first
        ''' call is not seen.
        ''' </summary>
        Public Property LookupTriggerFields() As LookupTriggerFieldInfo()
            Get
                Return Me.m_LookupTriggerFields
            End Get
            Set(ByVal value As LookupTriggerFieldInfo())
                Me.m_LookupTriggerFields = value
            End Set
        End Property

        ''' <summary>
        ''' Name is compared against the requested table in GetViewFilterInfo and is the fallback
        ''' result of GetSqlName.
        ''' </summary>
        <Xml.Serialization.XmlAttribute()> Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute()> Public Property NoLock() As Boolean
            Get
                Return Me.m_NoLock
            End Get
            Set(ByVal value As Boolean)
                Me.m_NoLock = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute()> Public Property IsLookup() As Boolean
            Get
                Return Me.m_IsLookup
            End Get
            Set(ByVal value As Boolean)
                Me.m_IsLookup = value
            End Set
        End Property

        ''' <summary>
        ''' Optional database name that GetSqlName returns in place of Name when it is set.
        ''' </summary>
        <Xml.Serialization.XmlAttribute()> Public Property SqlName() As String
            Get
                Return Me.m_SqlName
            End Get
            Set(ByVal value As String)
                Me.m_SqlName = value
            End Set
        End Property

        Public Property Key() As KeyFieldInfo()
            Get
                Return Me.m_Key
            End Get
            Set(ByVal keyFields() As KeyFieldInfo)
                Me.m_Key = keyFields
            End Set
        End Property

        Public Property LookupRelations() As LookupRelationInfo()
            Get
                Return Me.m_LookupRelations
            End Get
            Set(ByVal relations() As LookupRelationInfo)
                Me.m_LookupRelations = relations
            End Set
        End Property

        ''' <summary>
        ''' Read by GetViewFilterInfo, which indexes it into m_ViewFilterDict the first time it is
        ''' non-Nothing during a lookup.
        ''' </summary>
        Public Property ViewFilters() As ViewFilterInfo()
            Get
                Return Me.m_ViewFilters
            End Get
            Set(ByVal filters() As ViewFilterInfo)
                Me.m_ViewFilters = filters
            End Set
        End Property

        ''' <summary>
        ''' Scans the array in order and returns the first entry whose Name equals relationName. An
        ''' unset array or a miss yields Nothing, and every call rescans because no cache is kept.
        ''' </summary>
        Public Function GetLookupRelationInfo(ByVal relationName As String) As LookupRelationInfo
            If Me.m_LookupRelations Is Nothing Then Return Nothing
            For Each i As LookupRelationInfo In Me.m_LookupRelations
                If i.Name = relationName Then Return i
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Asking for this table's own name returns Nothing before any cache work, so a table never
        ''' gets a view filter against itself. While ViewFilters is Nothing, each call returns
        ''' Nothing and the cache stays unbuilt, so a later assignment is still picked up. Example:
        ''' with Name A and filters targeting B and C, asking for A gives Nothing, asking for B
        ''' returns the B filter, and asking for D gives Nothing.
        ''' </summary>
        Public Function GetViewFilterInfo(ByVal tableName As String) As ViewFilterInfo
            If tableName = Me.m_Name Then Return Nothing

            If Me.m_ViewFilterDict Is Nothing Then
                If Me.m_ViewFilters Is Nothing Then Return Nothing
                Me.m_ViewFilterDict = New Dictionary(Of String, ViewFilterInfo)
                ' Indexer.FillDictionary receives the property name TargetTable, and the
                ' ContainsKey check below looks entries up by table name.
                Indexer.FillDictionary(Me.m_ViewFilterDict, Me.m_ViewFilters, "TargetTable")
            End If

            ' Checking ContainsKey before reading Item avoids the KeyNotFoundException that Item
            ' throws for an absent key; a Nothing tableName raises ArgumentNullException here.
            If Me.m_ViewFilterDict.ContainsKey(tableName) Then Return Me.m_ViewFilterDict.Item(tableName)

            Return Nothing
        End Function

        ''' <summary>
        ''' Maps a field name to the table set for it in LookupTriggerFields, or to Nothing when
        ''' there is none. Unlike GetViewFilterInfo, the dictionary is built on the first call even
        ''' when LookupTriggerFields is Nothing, so an empty map can be cached for good.
        ''' </summary>
        Public Function GetLookupTriggerTable(ByVal fieldName As String) As String
            If Me.m_LookupTriggerDict Is Nothing Then
                Me.m_LookupTriggerDict = New Dictionary(Of String, String)
                If Not Me.m_LookupTriggerFields Is Nothing Then
                    For Each i As LookupTriggerFieldInfo In Me.m_LookupTriggerFields
                        ' Item assignment, rather than Add, lets a repeated Field overwrite
                        ' quietly. With entries (X, T1) followed by (X, T2), X resolves to T2. A
                        ' Nothing Field throws ArgumentNullException.
                        Me.m_LookupTriggerDict.Item(i.Field) = i.Table
                    Next
                End If
            End If
            If Not Me.m_LookupTriggerDict.ContainsKey(fieldName) Then Return Nothing
            Return Me.m_LookupTriggerDict.Item(fieldName)
        End Function

        Public Function GetSqlName() As String
            ' SqlName is returned unless StringHelper.Nihil reports it as nil, in which case the
            ' logical Name is the result.
            If StringHelper.Nihil(Me.m_SqlName, False) Then Return Me.m_Name
            Return Me.m_SqlName
        End Function

    End Class

    <Serializable()> _
    Public Class TablePumpInfo
        ''' <summary>
        ''' All five statements and Filters start Nothing, and Lookup, Paged and LoadAtOnce start
        ''' False. IsLazy has no initializer but gets the Boolean default, False. CanDelete is kept
        ''' as a string attribute and is not interpreted by this class.
        ''' </summary>
        Private m_Name As String, m_SelectStatement As StatementInfo = Nothing, _
                m_UpdateStatement As StatementInfo = Nothing, _
                m_InsertStatement As StatementInfo = Nothing, _
                m_DeleteStatement As StatementInfo = Nothing, _
                m_SelectDefaultStatement As StatementInfo = Nothing, _
            m_Filters() As FilterInfo = Nothing, m_Lookup As Boolean = False, _
            m_CanDelete As String = Nothing, m_Paged As Boolean = False, _
            m_IsLazy As Boolean, m_LoadAtOnce As Boolean = False

        <Xml.Serialization.XmlAttribute()> Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute()> Public Property Lookup() As Boolean
            Get
                Return Me.m_Lookup
            End Get
            Set(ByVal value As Boolean)
                Me.m_Lookup = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute()> Public Property CanDelete() As String
            Get
                Return Me.m_CanDelete
            End Get
            Set(ByVal value As String)
                Me.m_CanDelete = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute()> Public Property Paged() As Boolean
            Get
                Return Me.m_Paged
            End Get
            Set(ByVal value As Boolean)
                Me.m_Paged = value
            End Set
        End Property

        ''' <summary>
        ''' Written as a child element list of FilterInfo, each of which carries its type through
        ''' its DataType attribute.
        ''' </summary>
        Public Property Filters() As FilterInfo()
            Get
                Return Me.m_Filters
            End Get
            Set(ByVal filterInfoList() As FilterInfo)
                Me.m_Filters = filterInfoList
            End Set
        End Property

        ''' <summary>
        ''' The statement properties have no XmlAttribute, so each one is written as a child element
        ''' when it is set.
        ''' </summary>
        Public Property SelectStatement() As StatementInfo
            Get
                Return Me.m_SelectStatement
            End Get
            Set(ByVal statementInfo As StatementInfo)
                Me.m_SelectStatement = statementInfo
            End Set
        End Property

        Public Property UpdateStatement() As StatementInfo
            Get
                Return Me.m_UpdateStatement
            End Get
            Set(ByVal statementInfo As StatementInfo)
                Me.m_UpdateStatement = statementInfo
            End Set
        End Property

        Public Property InsertStatement() As StatementInfo
            Get
                Return Me.m_InsertStatement
            End Get
            Set(ByVal statementInfo As StatementInfo)
                Me.m_InsertStatement = statementInfo
            End Set
        End Property

        Public Property DeleteStatement() As StatementInfo
            Get
                Return Me.m_DeleteStatement
            End Get
            Set(ByVal statementInfo As StatementInfo)
                Me.m_DeleteStatement = statementInfo
            End Set
        End Property

        Public Property SelectDefaultStatement() As StatementInfo
            Get
                Return Me.m_SelectDefaultStatement
            End Get
            Set(ByVal statementInfo As StatementInfo)
                Me.m_SelectDefaultStatement = statementInfo
            End Set
        End Property


        <Xml.Serialization.XmlAttribute()> Public Property IsLazy() As Boolean
            Get
                Return Me.m_IsLazy
            End Get
            Set(ByVal value As Boolean)
                Me.m_IsLazy = value
            End Set
        End Property

        <Xml.Serialization.XmlAttribute()> Public Property LoadAtOnce() As Boolean
            Get
                Return Me.m_LoadAtOnce
            End Get
            Set(ByVal value As Boolean)
                Me.m_LoadAtOnce = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' The validators and access permissions configured for an object; each entry names a class
    ''' registered with ValidatorAttribute or AccessPermissionsAttribute.
    ''' </summary>
    <Serializable()> _
    Public Class ObjectInfo
        ''' <summary>
        ''' Both arrays start Nothing. The property names, including the spelling AccessPemissions,
        ''' become the XML element names, so renaming a property changes the stored format.
        ''' </summary>
        Private m_Validators() As LibObjectInfo = Nothing, m_AccessPemissions() As LibObjectInfo = Nothing
        Public Sub New()
        End Sub
        Public Property Validators() As LibObjectInfo()
            Get
                Return Me.m_Validators
            End Get
            Set(ByVal value As LibObjectInfo())
                Me.m_Validators = value
            End Set
        End Property
        Public Property AccessPemissions() As LibObjectInfo()
            Get
                Return Me.m_AccessPemissions
            End Get
            Set(ByVal value As LibObjectInfo())
                Me.m_AccessPemissions = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One configured object for ObjectLoader: the registered name and the properties to set.
    ''' </summary>
    <Serializable()> _
    Public Class LibObjectInfo
        ''' <summary>
        ''' Name is an attribute and Properties is a child list of name/value pairs. Every Value
        ''' stays a string here, and this class does not convert it to the type of the target
        ''' property.
        ''' </summary>
        Private m_Name As String, m_Properties() As LibPropertyInfo = Nothing
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property
        Public Property Properties() As LibPropertyInfo()
            Get
                Return Me.m_Properties
            End Get
            Set(ByVal value As LibPropertyInfo())
                Me.m_Properties = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Public Class LibPropertyInfo
        ''' <summary>
        ''' Both values are plain strings with no default, and this class performs no conversion or
        ''' validation.
        ''' </summary>
        Private m_Name As String, m_Value As String
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property Value() As String
            Get
                Return Me.m_Value
            End Get
            Set(ByVal value As String)
                Me.m_Value = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A filter of a table pump. Type is written to XML as its xs: data type (DataType).
    ''' </summary>
    <Serializable()> _
    Public Class FilterInfo
        ''' <summary>
        ''' Kind defaults to FilterKind.Form and every other field defaults to Nothing. A filter
        ''' read from XML without a Kind attribute therefore becomes a Form filter.
        ''' </summary>
        Private m_Name As String, m_Kind As FilterKind = FilterKind.Form, _
            m_DefaultValue As String = Nothing, m_Type As System.Type = Nothing, _
            m_TargetTable As String = Nothing, m_TargetField As String = Nothing
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property Kind() As FilterKind
            Get
                Return Me.m_Kind
            End Get
            Set(ByVal value As FilterKind)
                Me.m_Kind = value
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property DefaultValue() As String
            Get
                Return Me.m_DefaultValue
            End Get
            Set(ByVal value As String)
                Me.m_DefaultValue = value
            End Set
        End Property
        ''' <summary>
        ''' Excluded from XML because XmlSerializer cannot write a System.Type. DataType below is
        ''' its serialized form, and setting either property changes what the other returns.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()> Public Property Type() As System.Type
            Get
                Return Me.m_Type
            End Get
            Set(ByVal value As System.Type)
                Me.m_Type = value
            End Set
        End Property
        ''' <summary>
        ''' The getter converts the held Type through XsdType.TypeToXsdDataType and returns Nothing
        ''' while Type is unset, which makes XmlSerializer omit the attribute. The setter always
        ''' replaces Type with whatever XsdType.XsdDataTypeToType returns for the given string.
        ''' </summary>
        <Xml.Serialization.XmlAttribute()> Public Property DataType() As String
            Get
                If Me.m_Type Is Nothing Then Return Nothing
                Return XsdType.TypeToXsdDataType(Me.m_Type)
            End Get
            Set(ByVal value As String)
                Me.m_Type = XsdType.XsdDataTypeToType(value)
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property TargetTable() As String
            Get
                Return Me.m_TargetTable
            End Get
            Set(ByVal value As String)
                Me.m_TargetTable = value
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property TargetField() As String
            Get
                Return Me.m_TargetField
            End Get
            Set(ByVal value As String)
                Me.m_TargetField = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Public Class LookupTriggerFieldInfo
        ''' <summary>
        ''' Field becomes the dictionary key in TableInfo.GetLookupTriggerTable, so it must be
        ''' non-Nothing, and a later entry with the same Field replaces an earlier one.
        ''' </summary>
        Private m_Field As String, m_Table As String
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property Field() As String
            Get
                Return Me.m_Field
            End Get
            Set(ByVal value As String)
                Me.m_Field = value
            End Set
        End Property
        <Xml.Serialization.XmlAttribute()> Public Property Table() As String
            Get
                Return Me.m_Table
            End Get
            Set(ByVal value As String)
                Me.m_Table = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Public Class LookupRelationInfo
        ''' <summary>
        ''' Name is the only value TableInfo.GetLookupRelationInfo compares when it searches.
        ''' </summary>
        Private m_Name As String
        Public Sub New()
        End Sub
        <Xml.Serialization.XmlAttribute()> Public Property Name() As String
            Get
                Return Me.m_Name
            End Get
            Set(ByVal value As String)
                Me.m_Name = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Held by TableInfo.Key; nothing reads a member of it yet.
    ''' </summary>
    <Serializable()> _
    Public Class KeyFieldInfo
    End Class

    ''' <summary>
    ''' Held by TablePumpInfo's statements; nothing reads a member of it yet.
    ''' </summary>
    <Serializable()> _
    Public Class StatementInfo
    End Class

End Namespace
