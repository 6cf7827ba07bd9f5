' Declares a locker whose Lock method takes a flag and returns a Boolean.
Namespace Core
    Public Interface ILocker
        Function Lock(ByVal bLock As Boolean) As Boolean
    End Interface
End Namespace
