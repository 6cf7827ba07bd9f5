' Lists the kinds a filter can be: form, session, field or fixed.
Namespace Meta
Public Enum FilterKind
        Form
        Session
        Field
        [Fixed]
    End Enum
End Namespace
