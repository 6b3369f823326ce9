''' <summary>
''' Five comparison operators, numbered from LessThan as 0 to GreaterThan as 4.
''' </summary>
Public Enum Condition
    LessThan = 0
    LessThanOrEquals = 1
    Equals = 2
    GreaterThanOrEquals = 3
    GreaterThan = 4
End Enum
