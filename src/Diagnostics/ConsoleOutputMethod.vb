' Sends debug output lines to the console through IDebugOutputMethod.
Namespace Diagnostics
Public Class ConsoleOutputMethod
    Implements IDebugOutputMethod


    Public Sub WriteLine(ByVal line As String) Implements IDebugOutputMethod.WriteLine
        Console.WriteLine(line)
    End Sub

End Class
End Namespace
