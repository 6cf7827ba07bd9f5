' Declares a readable and writable category and name pair for library attributes.
Namespace Discovery
Public Interface ILibAttribute
    Property Category() As String
    Property Name() As String
End Interface
End Namespace
