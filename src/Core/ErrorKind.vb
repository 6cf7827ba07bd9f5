' Classifies messages as errors, informational notes or warnings, with Error as zero.
Namespace Core
    Public Enum ErrorKind
        [Error] = 0
        Info = 1
        Warning = 2
    End Enum
End Namespace
