''' <summary>
''' The values follow the order of ModeCombo's items "Disk", "Time" and "Both".
''' </summary>
Friend Enum HighlightMode
    None
    BestChoice
    TopTwo
End Enum
