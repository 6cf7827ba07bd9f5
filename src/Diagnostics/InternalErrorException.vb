' Defines a serializable application exception that passes its message to the base class and
' supports the standard serialization constructor.
Imports System.Runtime.Serialization

Namespace Diagnostics
<Serializable()> _
Public Class InternalErrorException : Inherits ApplicationException
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
End Namespace
