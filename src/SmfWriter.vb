''' <summary>
''' Writes a standard MIDI file, format 1: a conductor track, then one track per vocal track.
''' </summary>
Public Class SmfWriter
#Region "Property"
    Private _TrackList As List(Of TrackTag)
    Private _Track As List(Of Byte)
    Private _LastTick As Long
    ''' <summary>
    ''' 1-based General MIDI program number.
    ''' </summary>
    Property ProgramNo As Short = 1
    Property Resolution As Integer
    Property preMeasure As Integer
#End Region
#Region "Method"
    ''' <summary>
    ''' ボーカルトラックのリストを受け取る。
    ''' </summary>
    Sub SetNormalTack(pTrackList As List(Of TrackTag))
        _TrackList = pTrackList
    End Sub

    ''' <summary>
    ''' Writes the header, the conductor track and one track per vocal track to pPathMidi.
    ''' </summary>
    Sub SaveMidi(pPathMidi As String, pTempoList As List(Of TempoTag))
        Dim objEnum As New HisK2Lib.Info.EnumMemberInfo
        Dim objSjis As System.Text.Encoding = System.Text.Encoding.GetEncoding(932)
        Dim pOut As New List(Of Byte)
        Dim TrackNo As Integer = 0
        Dim Ch As Integer
        Dim CC As eCC

        'ヘッダー: format 1, トラック数, 分解能
        NewTrack()
        _Track.AddRange(BigEndian(1, 2))
        _Track.AddRange(BigEndian(_TrackList.Count + 1, 2))
        _Track.AddRange(BigEndian(Resolution, 2))
        AddChunk(pOut, "MThd")

        'コンダクタートラック
        NewTrack()
        AddMeta(0, &H58, New Byte() {4, 2, &H18, 8})
        For Each pTempo In pTempoList
            AddMeta(pTempo.postTick, &H51, BigEndian(60000000 \ pTempo.bpm, 3))
        Next
        EndTrack(pOut)

        For Each pTrackTag In _TrackList
            Ch = TrackNo Mod 16
            NewTrack()
            AddMeta(0, 3, objSjis.GetBytes(pTrackTag.trackName))
            AddEvent(0, &HC0 Or Ch, ProgramNo - 1)
            For Each pPart In pTrackTag.musicalPart
                CC = objEnum.GetEnumValue(Of eCC)(pPart.Control)
                Select Case CC
                    Case eCC.NOTEON
                        AddMeta(pPart.KeyTick, 5, objSjis.GetBytes(pPart.lyric))
                        AddEvent(pPart.KeyTick, &H90 Or Ch, pPart.noteNum, pPart.velocity)
                    Case eCC.NOTEOFF
                        AddEvent(pPart.KeyTick, &H80 Or Ch, pPart.noteNum, pPart.velocity)
                    Case eCC.PIT
                        AddEvent(pPart.KeyTick, &HE0 Or Ch, (pPart.AttrVal + 8192) And &H7F, (pPart.AttrVal + 8192) >> 7)
                    Case eCC.PBS
                        'RPN 0 (ピッチベンドセンシティビティ)
                        AddEvent(pPart.KeyTick, &HB0 Or Ch, 101, 0)
                        AddEvent(pPart.KeyTick, &HB0 Or Ch, 100, 0)
                        AddEvent(pPart.KeyTick, &HB0 Or Ch, 6, pPart.AttrVal)
                    Case Else
                        AddEvent(pPart.KeyTick, &HB0 Or Ch, CC, pPart.AttrVal)
                End Select
            Next
            EndTrack(pOut)
            TrackNo += 1
        Next

        IO.File.WriteAllBytes(pPathMidi, pOut.ToArray)
    End Sub

    Private Sub NewTrack()
        _Track = New List(Of Byte)
        _LastTick = 0
    End Sub

    ''' <summary>
    ''' Writes the delta time and the event; the pre-measures are taken off pTick, and a tick
    ''' below 0 is 0.
    ''' </summary>
    Private Sub AddEvent(pTick As Long, ParamArray pData() As Byte)
        Dim FileTick As Long = Math.Max(0, pTick - preMeasure * 4 * Resolution)

        _Track.AddRange(VarLen(FileTick - _LastTick))
        _Track.AddRange(pData)
        _LastTick = FileTick
    End Sub

    Private Sub AddMeta(pTick As Long, pType As Byte, pData() As Byte)
        AddEvent(pTick, &HFF, pType)
        _Track.AddRange(VarLen(pData.Length))
        _Track.AddRange(pData)
    End Sub

    ''' <summary>
    ''' End of Track, right after the last event.
    ''' </summary>
    Private Sub EndTrack(pOut As List(Of Byte))
        _Track.AddRange(New Byte() {0, &HFF, &H2F, 0})
        AddChunk(pOut, "MTrk")
    End Sub

    Private Sub AddChunk(pOut As List(Of Byte), pId As String)
        pOut.AddRange(System.Text.Encoding.ASCII.GetBytes(pId))
        pOut.AddRange(BigEndian(_Track.Count, 4))
        pOut.AddRange(_Track)
    End Sub

    ''' <summary>
    ''' Variable-length quantity: 7 bits a byte, highest first, bit 7 set on all but the last.
    ''' </summary>
    Private Function VarLen(pValue As Long) As Byte()
        Dim pReturn As New List(Of Byte)

        pReturn.Add(pValue And &H7F)
        pValue >>= 7
        Do While pValue > 0
            pReturn.Insert(0, (pValue And &H7F) Or &H80)
            pValue >>= 7
        Loop
        Return pReturn.ToArray
    End Function

    Private Function BigEndian(pValue As Integer, pSize As Integer) As Byte()
        Dim pReturn(pSize - 1) As Byte
        For i = 0 To pSize - 1
            pReturn(i) = (pValue >> (8 * (pSize - 1 - i))) And &HFF
        Next
        Return pReturn
    End Function
#End Region

End Class
