' Sends debug output lines to Debug.WriteLine, which only produces output when the DEBUG symbol is
' defined.
Imports System.Diagnostics

Namespace Diagnostics
Public Class StandardOutputMethod
    Implements IDebugOutputMethod


    Public Sub WriteLine(ByVal line As String) Implements IDebugOutputMethod.WriteLine
        Debug.WriteLine(line)
    End Sub

End Class
End Namespace
