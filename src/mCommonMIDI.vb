''' <summary>
''' Shared data shapes for the converter: tempo changes, tracks that hold their event lists, and
''' per-event records whose SortKey orders the events. The eCC enum supplies the number added into
''' SortKey for each control name. NOTEOFF is 0 and NOTEON is 1, so at the same tick a note-off
''' sorts ahead of a note-on and of every control.
''' </summary>
Public Module mCommonMIDI
    Public Structure TempoTag
        Public postTick As Long
        Public bpm As Integer
    End Structure
    Public Structure musicalPart
        Public SortKey As Long           'Sort
        Public KeyTick As Long
        Public PartPosTick As Long
        Public posTick As Long
        Public Control As String
        Public durTick As Integer
        Public noteNum As Short
        Public velocity As Short
        Public lyric As String
        Public AttrVal As Integer
    End Structure
    Public Structure TrackTag
        Public trackName As String
        Public musicalPart As HisK2Lib.Dao.ListCus(Of musicalPart)
    End Structure

#Region "MIDI CC"
    Public Enum eCC
        NOTEOFF = 0
        NOTEON = 1
        DYN = 11
        VEL = 71
        BRE = 72
        BRI = 73
        CLE = 91
        OPE = 93
        GEN = 82
        POR = 83
        PIT = 130
        PBS = 151
    End Enum

#End Region

End Module
