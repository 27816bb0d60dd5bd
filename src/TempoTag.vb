''' <summary>
''' Tempo change record: the tick where it begins and its whole-number beats per minute.
''' </summary>
Public Structure TempoTag
    Public postTick As Long
    Public bpm As Integer
End Structure
