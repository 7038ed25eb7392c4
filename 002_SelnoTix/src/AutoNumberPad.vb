''' <summary>
''' How a format assigns its numbers (AUTONUMBER.NUMBERASSIGNMENTTYPE); NormalNumber is the
''' ordinary counter.
''' </summary>
Friend Enum AutoNumberPad
    NormalNumber = 0
End Enum
