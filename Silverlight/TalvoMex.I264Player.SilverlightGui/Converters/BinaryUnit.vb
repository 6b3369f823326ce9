' Numbers four binary unit prefixes, from Kilo as 1 to Tera as 4.
Namespace Converters
    Public Enum BinaryUnit
        Kilo = 1
        Mega = 2
        Giga = 3
        Tera = 4
    End Enum
End Namespace
