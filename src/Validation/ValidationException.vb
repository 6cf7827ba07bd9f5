' Carries a validation failure for one table: the problem kind, the affected field names and a
' detail text, which Message combines into one readable line. The class is serializable, so the
' four values are written by GetObjectData and read back by the protected constructor, and the two
' must agree on key names. DateValidator, NumericFieldValueValidator and RequiredFieldValidator
' raise it with MissingValue or OutOfRange.
Imports System.Runtime.Serialization

Namespace Validation

    <Serializable()> _
    Public Class ValidationException : Inherits ApplicationException
        Private m_DetailMessage As String = ""
        Private m_ProblemType As ProblemType = ProblemType.NoProblem
        Private m_TableName As String = ""
        Private m_FieldNames() As String = {}

        ''' <summary>
        ''' Restores the fields from the keys GetObjectData writes, so renaming a key on only one
        ''' side breaks deserialization; ProblemType is read as an Int32 and cast back to the enum.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            m_DetailMessage = info.GetString("DetailMessage")
            m_ProblemType = CType(info.GetInt32("ProblemType"), ProblemType)
            m_TableName = info.GetString("TableName")
            m_FieldNames = CType(info.GetValue("FieldNames", GetType(String())), String())
        End Sub 'New

        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            info.AddValue("DetailMessage", m_DetailMessage)
            info.AddValue("ProblemType", m_ProblemType)
            info.AddValue("TableName", m_TableName)
            info.AddValue("FieldNames", m_FieldNames)
        End Sub

        ''' <summary>
        ''' Builds the field list from column names, so callers can pass the DataColumn objects they
        ''' already hold; the array itself must not be Nothing.
        ''' </summary>
        Public Sub New(ByVal detailMessage As String, ByVal problemType As ProblemType, ByVal tableName As String, ByVal columns As DataColumn())
            MyBase.New(detailMessage)
            m_DetailMessage = detailMessage
            m_ProblemType = problemType
            m_TableName = tableName
            ' For zero columns this ReDim to -1 produces a zero-length array, so Message then
            ' shows an empty field list.
            ReDim m_FieldNames(columns.Length - 1)
            For ind As Integer = 0 To columns.Length - 1
                m_FieldNames(ind) = columns(ind).ColumnName
            Next ind
        End Sub

        Public Sub New(ByVal innerException As Exception, ByVal detailMessage As String, ByVal problemType As ProblemType, ByVal tableName As String, ByVal ParamArray fieldNames() As String)
            MyBase.New(detailMessage, innerException)
            m_DetailMessage = detailMessage
            m_ProblemType = problemType
            m_TableName = tableName
            m_FieldNames = fieldNames
        End Sub 'New

        Public Sub New(ByVal detailMessage As String, ByVal problemType As ProblemType, ByVal tableName As String, ByVal ParamArray fieldNames() As String)
            MyBase.New(detailMessage)
            m_DetailMessage = detailMessage
            m_ProblemType = problemType
            m_TableName = tableName
            m_FieldNames = fieldNames
        End Sub 'New

        Public ReadOnly Property DetailMessage() As String
            Get
                Return m_DetailMessage
            End Get
        End Property

        Public ReadOnly Property ProblemType() As ProblemType
            Get
                Return m_ProblemType
            End Get
        End Property

        Public ReadOnly Property TableName() As String
            Get
                Return m_TableName
            End Get
        End Property

        Public ReadOnly Property FieldNames() As String()
            Get
                Return m_FieldNames
            End Get
        End Property

        ''' <summary>
        ''' Overrides the base message with a combined form. For example, table Orders, fields Qty
        ''' and Price and detail "value is out of range" give "Validation error: table Orders,
        ''' field(s) Qty, Price: value is out of range"; DetailMessage still returns the bare text.
        ''' </summary>
        Public Overrides ReadOnly Property Message() As String
            Get
                Return String.Format("Validation error: table {0}, field(s) {1}: {2}", m_TableName, String.Join(", ", m_FieldNames), m_DetailMessage)
            End Get
        End Property
    End Class
End Namespace
