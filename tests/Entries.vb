Imports EnterpriseCommon.Meta

Public Module Entries

    ''' <summary>
    ''' A configured object for ObjectInfo: its registered name and property name/value pairs.
    ''' </summary>
    Public Function Entry(ByVal name As String, ByVal ParamArray namesAndValues() As String) As LibObjectInfo
        Dim result As New LibObjectInfo()
        result.Name = name
        Dim properties As New List(Of LibPropertyInfo)
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            Dim p As New LibPropertyInfo()
            p.Name = namesAndValues(i)
            p.Value = namesAndValues(i + 1)
            properties.Add(p)
        Next
        result.Properties = properties.ToArray()
        Return result
    End Function

End Module
