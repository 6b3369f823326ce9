' Lists six modes for turning a number into a Boolean, either by presence or by comparison.
Namespace Converters
    Public Enum NumberToBooleanConverterMode
        TrueOnNumber
        FalseOnNumber
        TrueWhenBiggerThan
        TrueWhenBiggerThanOrEqual
        TrueWhenSmallerThan
        TrueWhenSmallerThanOrEqual
    End Enum
End Namespace
