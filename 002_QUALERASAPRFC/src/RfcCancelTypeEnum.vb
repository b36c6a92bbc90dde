''' <summary>
''' Cancel modes passed by their Integer values to the native RfcCancel.
''' </summary>
Friend Enum RfcCancelTypeEnum
    RfcCancelTypeHard = 0
    RfcCancelTypeSoft = 1
    RfcCancelTypeClose = 2
End Enum
