' Lists the languages a translator can be set to; Arabic is zero and each later member counts up
' by one.
Namespace Core
    <Serializable()> _
    Public Enum SupportedLanguage
        Arabic=0
        ChineseSimple
        ChineseTrad
        Dutch
        French 
        Fund
        English
        German
        Hindi
        Italian
        Japanese
        Korean
        Portuguese
        Russian
        Spanish
        Swedish
        Thai
    End Enum

End Namespace
