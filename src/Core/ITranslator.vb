' Declares translation of labels, of object identifiers with or without a default text, and of
' whole datasets, for a selectable language.
Namespace Core
    Public Interface ITranslator
        Property Language() As SupportedLanguage
        Function TranslateLabel(ByVal LabelName As String) As String
        Function Translate(ByVal ObjID As String, ByVal DefValue As String) As String
        Function Translate(ByVal ObjID As String) As String
        Sub Translate(ByVal ds As DataSet)
        Function GetLanguageList() As DataSet
    End Interface
End Namespace
