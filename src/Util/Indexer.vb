Imports EnterpriseCommon.Diagnostics
Imports System.Reflection

Namespace Util

  ''' <summary>
  ''' Fills a dictionary with elements keyed by the value of a named public property or field on
  ''' each element.
  ''' </summary>
  Public Class Indexer

    ''' <summary>
    ''' The element type comes from the type parameter. A Nothing sequence returns without clearing
    ''' the dictionary.
    ''' </summary>
    Public Overloads Shared Sub FillDictionary(Of EType)( _
        ByVal dict As IDictionary, _
        ByVal elements As IEnumerable, _
        ByVal indexBy As String _
        )
      If elements Is Nothing Then
        Return
      End If

      FillDictionary(dict, elements, GetType(EType), indexBy)
    End Sub

    Public Overloads Shared Sub FillDictionary( _
        ByVal dict As IDictionary, _
        ByVal array As Array, _
        ByVal indexBy As String _
        )

      If array Is Nothing Then
        Return
      End If

      ' The element type is read from the array's runtime type, so a String() array is indexed by
      ' a member of String.
      Dim elementType As Type = array.GetType().GetElementType()
      FillDictionary(dict, array, elementType, indexBy)
    End Sub

    Private Overloads Shared Sub FillDictionary( _
        ByVal dict As IDictionary, _
        ByVal elements As IEnumerable, _
        ByVal elementType As Type, _
        ByVal indexBy As String _
        )

      Dim pInfo As PropertyInfo = Nothing
      Dim fInfo As FieldInfo = Nothing

      ' A property is tried first; a field is looked up only when no public property of that name
      ' exists.
      pInfo = elementType.GetProperty(indexBy)
      If pInfo Is Nothing Then
        fInfo = elementType.GetField(indexBy)
        If fInfo Is Nothing Then
          Diag.Fail("unable to locate field or property named {0} in {1}", indexBy, elementType)
          Return
        End If
      End If

      ' The dictionary is cleared only after the member has been resolved, so a failed lookup
      ' leaves its old contents intact.
      dict.Clear()
      For Each elem In elements
        Dim key As Object
        If pInfo Is Nothing Then
          key = fInfo.GetValue(elem)
        Else
          key = pInfo.GetValue(elem, Nothing)
        End If
        ' With the usual dictionary types, Add throws on a duplicate key. Elements added before
        ' that point stay in the dictionary.
        dict.Add(key, elem)
      Next
    End Sub

  End Class

End Namespace
