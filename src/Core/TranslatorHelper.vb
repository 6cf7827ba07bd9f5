' Builds and queries a one-table translation DataSet keyed by object ID, and turns label text into
' lookup keys. CreateTranslationDataset produces the schema that AddPhrase and Translate expect, a
' "Translation" table with ObjID as primary key, so those methods rely on a DataSet built by it or
' with the same layout. Normalize and Label2Key both trim the shared UntranslatedChars set, so
' changing it changes both kinds of key. GetLanguageIndex searches LanguageList, which callers
' must set first.
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

Namespace Core
Public Class TranslatorHelper

    ''' <summary>
    ''' The table name and the translation column name are the same string; one names a DataTable
    ''' and the other a column in it.
    ''' </summary>
    Public Const TableTranslation As String = "Translation"
    Public Const ColObjID As String = "ObjID"
    Public Const ColTranslation As String = "Translation"
    Private Shared m_LanguageList() As KeyValuePair(Of String, String)

    ''' <summary>
    ''' The languages GetLanguageIndex searches, each keyed by its SupportedLanguage name; handed in
    ''' by the caller.
    ''' </summary>
    Public Shared Property LanguageList() As KeyValuePair(Of String, String)()
        Get
            Return m_LanguageList
        End Get
        Set(ByVal value As KeyValuePair(Of String, String)())
            m_LanguageList = value
        End Set
    End Property


    ''' <summary>
    ''' The array is shared and writable, and both Normalize and Label2Key trim these characters
    ''' from both ends of their input.
    ''' </summary>
    Public Shared UntranslatedChars As Char() = New Char() {" "c, ":"c, _
                                                           "!"c, _
                                                           ControlChars.Cr, _
                                                           ControlChars.Lf, _
                                                           ControlChars.Tab, _
                                                           "."c, ";"c, "."c}

    '
    ' With help from:
    ' http://regexlib.com/REDetails.aspx?regexp_id=449
    '
    Private Shared WhiteSpacesRegEx As New Regex("[ " & ControlChars.Cr & ControlChars.Lf & ControlChars.Tab & "]+")
    Private Shared UpperCaseEx As New Regex("[a-z][A-Z]")


    ''' <summary>
    ''' ObjID is the primary key so Rows.Find can locate a phrase and the table rejects duplicate
    ''' IDs.
    ''' </summary>
    Public Shared Function CreateTranslationDataset() As DataSet
        Dim ds As New DataSet
        Dim table As DataTable = ds.Tables.Add(TableTranslation)
        table.Columns.Add(New DataColumn(ColObjID, GetType(String)))
        table.Columns.Add(New DataColumn(ColTranslation, GetType(String)))

        '
        ' Set primary key
        '
        table.PrimaryKey = New DataColumn() {table.Columns(ColObjID)}
        Return ds
    End Function


    ''' <summary>
    ''' New rows get an ObjID and a null Translation; an ID already present is skipped, which keeps
    ''' Rows.Add from throwing a constraint error.
    ''' </summary>
    Public Shared Sub AddPhrase(ByVal ObjID As String, ByVal ds As DataSet)
        '
        ' Check if already exists.
        '
        If ds.Tables(TableTranslation).Rows.Find(ObjID) Is Nothing Then
            Dim row As DataRow = ds.Tables(TableTranslation).NewRow
            row(ColObjID) = ObjID
            ds.Tables(TableTranslation).Rows.Add(row)
        End If
    End Sub


    ''' <summary>
    ''' Returns Nothing both for an unknown ID and for a known ID whose Translation is still DBNull,
    ''' so callers cannot tell the two apart.
    ''' </summary>
    Public Shared Function Translate(ByVal ObjId As String, ByVal ds As DataSet) As String
        Dim row As DataRow = ds.Tables(TableTranslation).Rows.Find(ObjId)
        If Not row Is Nothing AndAlso Not row(ColTranslation) Is DBNull.Value Then
            Return row(ColTranslation).ToString
        End If

        Return Nothing
    End Function


    '
    ' -= Trims the ObjID =-
    '
    Public Shared Function Normalize(ByVal ObjID As String) As String
        '
        ' remove meaningless chars
        '
        Dim result As String = ObjID.Trim(UntranslatedChars)

        '
        ' Replace sequences of ws by one space
        '
        result = WhiteSpacesRegEx.Replace(result, " ")

        '
        ' Return result
        '
        Return result
    End Function


    '
    ' -= make key from label =-
    '
    Public Shared Function Label2Key(ByVal LabelName As String) As String
        ' Nothing, an empty string and a string made only of UntranslatedChars (checked after the
        ' trim below) all yield "".
        If LabelName Is Nothing OrElse LabelName.Length = 0 Then
            Return ""
        End If

        ' Traced: "firstName" gives "Name", because the leading lowercase run is dropped; "Save
        ' Order" gives " Save Order", because an uppercase letter that is not preceded by a space
        ' gets one inserted. Digits and punctuation are neither letters nor separators and are
        ' dropped.
        Dim sb As New System.Text.StringBuilder
        Dim labelForming As Boolean = False
        Dim seenSpace As Boolean = False
        Dim i As Integer = 0

        '
        ' Eliminate trailing and starting non-alphanumerics chars
        '
        LabelName = LabelName.Trim(TranslatorHelper.UntranslatedChars)

        If LabelName.Length = 0 Then
            Return ""
        End If

        ' labelForming makes the loop discard lowercase letters until the first uppercase letter
        ' clears it.
        If Char.IsLower(LabelName(0)) Then
            labelForming = True
        End If

        For i = 0 To LabelName.Length - 1
            '
            ' Now eat one by one & see what happens.
            '
            If Char.IsLower(LabelName(i)) Then
                '
                '   lower case
                '
                seenSpace = False
                If Not labelForming Then
                    sb.Append(LabelName(i))
                End If
            ElseIf Char.IsUpper(LabelName(i)) Then
                '
                '   upper case
                '
                If Not seenSpace AndAlso Not labelForming Then
                    ' seenSpace stops a second space from being added when a separator and an
                    ' uppercase letter, or two uppercase letters, come one after another.
                    sb.Append(" ")
                    seenSpace = True
                End If
                sb.Append(LabelName(i))
                labelForming = False
            ElseIf Char.IsSeparator(LabelName(i)) Then
                '
                '   space
                '
                If Not seenSpace Then
                    sb.Append(" ")
                    seenSpace = True
                End If
            End If
        Next

        '
        ' Return the string
        '
        Return sb.ToString
    End Function


    '
    ' -= Returns a language index =-
    '
    Public Shared Function GetLanguageIndex(ByVal lang As SupportedLanguage) As Integer
        ' The result is a position in LanguageList whose key equals the enum member's name; -1
        ' means the list is unset or empty, or no key matched.
        If m_LanguageList Is Nothing OrElse m_LanguageList.Length = 0 Then
            Return -1
        End If

        For i As Integer = 0 To m_LanguageList.Length - 1
            If m_LanguageList(i).Key = lang.ToString Then
                Return i
            End If
        Next

        Return -1

    End Function

End Class
End Namespace
