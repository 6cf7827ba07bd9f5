' Declares a sink that receives debug output one line at a time.
Namespace Diagnostics
Public Interface IDebugOutputMethod
    Sub WriteLine(ByVal line As String)
End Interface
End Namespace
