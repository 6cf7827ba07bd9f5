' Lists validation problem kinds; NoProblem is zero and the rest count up from one.
Namespace Validation
    Public Enum ProblemType
        NoProblem = 0
        MissingValue
        NonUniqueValue
        OversizedValue
        InvalidValue
        OutOfRange
    End Enum
End Namespace
