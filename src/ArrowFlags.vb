''' <summary>
''' Bit flags, each a distinct power of two, combinable with Or.
''' </summary>
<Flags()>
Friend Enum ArrowFlags
    Level = 1
    Down = 2
    Up = 4
    Left = 8
    Right = 16
    Center = 32
End Enum
