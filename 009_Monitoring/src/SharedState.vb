''' <summary>
''' Holds a single shared copy of eight Int64 slots, a Boolean flag and an Integer count, which any
''' code in this assembly can read and write.
''' </summary>
Friend Module SharedState
    Public LongSlotOne As Int64
    Public LongSlotTwo As Int64
    Public LongSlotThree As Int64
    Public LongSlotFour As Int64
    Public LongSlotFive As Int64
    Public LongSlotSix As Int64
    Public LongSlotSeven As Int64
    Public LongSlotEight As Int64
    Public FlagValue As Boolean
    Public CountValue As Integer
End Module
