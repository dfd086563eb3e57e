''' <summary>
''' Five value kinds numbered 1 through 5, so no member equals the default value 0.
''' </summary>
Friend Enum KeyType As Integer
    Int = 1
    Hex = 2
    Real = 3
    Bool = 4
    [Str] = 5
End Enum
