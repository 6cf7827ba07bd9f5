Imports EnterpriseCommon.Diagnostics

Namespace Util

  ''' <summary>
  ''' Two-way mapping between CLR types and XSD built-in type names carrying the "xs:" prefix.
  ''' </summary>
  Public Class XsdType

    ''' <summary>
    ''' Each row pairs a Type with an XSD name, and this one table feeds both lookup directions.
    ''' </summary>
    Private Shared s_TypeMap(,) As Object = { _
        {GetType(String), "string"}, _
        {GetType(Int32), "int"}, _
      {GetType(Int64), "long"}, _
      {GetType(Boolean), "boolean"}, _
      {GetType(Single), "float"}, _
      {GetType(Double), "double"}, _
      {GetType(Decimal), "decimal"}, _
      {GetType(Int16), "short"}, _
      {GetType(UInt16), "unsignedShort"}, _
      {GetType(UInt32), "unsignedInt"}, _
      {GetType(UInt64), "unsignedLong"}, _
      {GetType(SByte), "byte"}, _
      {GetType(Byte), "unsignedByte"}, _
      {GetType(Char), "_"}, _
      {GetType(Byte()), "base64Binary"}, _
      {GetType(System.DateTime), "dateTime"}, _
      {GetType(System.TimeSpan), "duration"}, _
      {GetType(System.Uri), "anyURI"}, _
      {GetType(Object), "anyType"} _
      }

    ''' <summary>
    ''' Both dictionaries are built lazily on the first call that needs them.
    ''' </summary>
    Private Shared s_TypeToString As Dictionary(Of Type, String)
    Private Shared s_StringToType As Dictionary(Of String, Type)

    Public Shared Function TypeToXsdDataType(ByVal type As Type) As String
      If s_TypeToString Is Nothing Then
        s_TypeToString = New Dictionary(Of Type, String)
        For i = 0 To s_TypeMap.GetLength(0) - 1
          ' The indexer assignment means a repeated row would overwrite an earlier one instead of
          ' throwing.
          s_TypeToString(CType(s_TypeMap(i, 0), Type)) = CStr(s_TypeMap(i, 1))
        Next i
      End If
      ' For example, Int32 maps to "xs:int".
      If s_TypeToString.ContainsKey(type) Then
        Return "xs:" & s_TypeToString(type)
      End If
      ' Any class not in the table, such as List(Of String), maps to anyType. A value type not in
      ' the table reaches Diag.Fail, and the method then returns "".
      If type.IsClass Then
        Return "xs:anyType"
      End If
      Diag.Fail("cannot map type to XSD: {0}", type.ToString())
      Return ""
    End Function

    Public Shared Function XsdDataTypeToType(ByVal name As String) As Type
      ' The prefix is stripped, so "xs:int" becomes "int". A name without the prefix reaches
      ' Diag.Fail and is then looked up unchanged.
      If name.StartsWith("xs:") Then
        name = name.Substring(3)
      Else
        Diag.Fail("unknown XSD data type: {0}", name)
      End If
      If s_StringToType Is Nothing Then
        s_StringToType = New Dictionary(Of String, Type)
        For i = 0 To s_TypeMap.GetLength(0) - 1
          s_StringToType(CStr(s_TypeMap(i, 1))) = CType(s_TypeMap(i, 0), Type)
        Next i
      End If
      If s_StringToType.ContainsKey(name) Then
        ' For example, "anyType" maps back to Object.
        Return s_StringToType(name)
      End If
      Diag.Fail("cannot map type from XML: {0}", name)
      ' An unknown name comes back as Object after Diag.Fail.
      Return GetType(Object)
    End Function

  End Class
End Namespace
