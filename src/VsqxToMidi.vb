' Converts a .vsqx vocal project, read as XML, into a Standard MIDI File through an SmfWriter.
' Save loads the document into shared state and stops on any time signature other than 4/4. It
' then calls SetTempo and SetTrack, which both read that document and fill the tempo and track
' lists. Those lists, with the resolution, pre-measure and program number, go to the writer.
' SetTrack flattens each track's parts into one list of control, note-on and note-off entries,
' keyed by absolute tick.
Imports System.Xml

Public Class VsqxToMidi
#Region "Property"
    ''' <summary>
    ''' Loaded anew on each Save call and read by SetTempo and SetTrack.
    ''' </summary>
    Private _Doc As XmlDocument
    ''' <summary>
    ''' Rebuilt by SetTempo on every Save, with one entry per tempo element of the master track in
    ''' document order.
    ''' </summary>
    Private _tempoList As List(Of TempoTag)
    Private _TrackList As List(Of TrackTag)
    ''' <summary>
    ''' Working list for the track being read; it is replaced for each vsTrack and then stored in
    ''' that track's TrackTag.
    ''' </summary>
    Private _PartList As HisK2Lib.Dao.ListCus(Of musicalPart)
    ''' <summary>
    ''' The property's UShort value is narrowed into this Short field, so only 0 to 32767 can be
    ''' stored.
    ''' </summary>
    Private _ProgramNo As Short = 1
    Property ProgramNo As UShort
        Set(value As UShort)
            _ProgramNo = value
        End Set
        Get
            Return _ProgramNo
        End Get
    End Property
#End Region
#Region "Method"
    Sub New()

    End Sub
    ''' <summary>
    ''' An empty pPathMidi means the output path is derived from the input path.
    ''' </summary>
    Sub Save(pPathVsqx As String, Optional pPathMidi As String = "")
        Dim objSmf As New SmfWriter

        _Doc = New XmlDocument
        _Doc.Load(pPathVsqx)

        Dim PathMidi As String
        Dim NumeNo As Short
        Dim DenomiNo As Short

        ' The text is converted implicitly to Short, so a missing element or non-numeric text
        ' raises an exception before anything is written.
        NumeNo = _Doc("vsq3")("masterTrack")("timeSig")("nume").InnerText
        DenomiNo = _Doc("vsq3")("masterTrack")("timeSig")("denomi").InnerText
        ' After the message the call returns and no file is written.
        If NumeNo <> 4 OrElse DenomiNo <> 4 Then
            '4/4以外は未対応
            MsgBox("4/4以外の拍子はサポート対象外です。")
            Return
        End If

        ' Both read _Doc, so they must follow the Load above; their lists are consumed by the
        ' writer below.
        SetTempo()
        SetTrack()
        PathMidi = ""
        If pPathMidi = "" Then
            PathMidi = pPathVsqx
            ' Case-insensitive and applied to every match: "C:\a.VSQX" becomes "C:\a~.mid".
            PathMidi = Replace(PathMidi, ".vsqx", "~.mid", Compare:=CompareMethod.Text)
        Else
            PathMidi = pPathMidi
        End If

        With objSmf

            If IsNumeric(ProgramNo) = True Then
                .ProgramNo = ProgramNo
            Else
                .ProgramNo = 1
            End If

            ' Resolution and preMeasure come from the master track's text and are set on the
            ' writer before SaveMidi runs.
            .Resolution = _Doc("vsq3")("masterTrack")("resolution").InnerText
            .preMeasure = _Doc("vsq3")("masterTrack")("preMeasure").InnerText
            .SetNormalTack(_TrackList)

            ' The tempo list is handed over apart from the tracks.
            .SaveMidi(PathMidi, _tempoList)

        End With


    End Sub

    ''' <summary>
    ''' ボーカルトラックの、onと音名とlyricを拾う。
    ''' </summary>
    Private Sub SetTrack()
        Dim objEnum As New HisK2Lib.Info.EnumMemberInfo
        Dim pXmlElement As XmlElement
        Dim pXmlElement_mPart As XmlElement
        Dim pXmlElement_mCtrl As XmlElement
        Dim pXmlElement_Note As XmlElement
        Dim pPartCursor As System.Collections.IEnumerator
        Dim pPartCtrlCursor As System.Collections.IEnumerator
        Dim pNoteCursor As System.Collections.IEnumerator
        Dim PartPosTick As Long

        _TrackList = New List(Of TrackTag)

        ' GetElementsByTagName searches the whole document, so every vsTrack at any depth becomes
        ' one TrackTag, in document order.
        For Each pTrack In _Doc.GetElementsByTagName("vsTrack")
            Dim pTrackTag As New TrackTag
            If TypeOf pTrack Is XmlElement Then
                pXmlElement = pTrack

                pTrackTag.trackName = pXmlElement("trackName").InnerText
                ' Only the track's direct musicalPart children are taken, in order.
                pPartCursor = GetXmlElementArray(pXmlElement, "musicalPart").GetEnumerator
                ' One structure is reused for every entry, and each Add stores a copy of its
                ' current values; fields that are not reassigned keep the previous entry's values.
                Dim pPart As New musicalPart
                _PartList = New HisK2Lib.Dao.ListCus(Of musicalPart)

                Do While pPartCursor.MoveNext
                    pXmlElement_mPart = pPartCursor.Current
                    ' Start tick of the part, added to each event's part-relative posTick to give
                    ' KeyTick.
                    PartPosTick = pXmlElement_mPart("posTick").InnerText
                    '制御系リスト
                    pPartCtrlCursor = pXmlElement_mPart.GetElementsByTagName("mCtrl").GetEnumerator
                    Do While pPartCtrlCursor.MoveNext
                        pXmlElement_mCtrl = pPartCtrlCursor.Current
                        pPart.posTick = pXmlElement_mCtrl("posTick").InnerText
                        pPart.Control = pXmlElement_mCtrl("attr").GetAttribute("id")
                        pPart.AttrVal = pXmlElement_mCtrl("attr").InnerText
                        pPart.PartPosTick = PartPosTick
                        pPart.KeyTick = pPart.PartPosTick + pPart.posTick
                        ' Tick times 1000 plus the eCC value of the control gives one sortable
                        ' key; a part at 1920 with a DYN event at 480 gives 2400*1000+11 =
                        ' 2400011.
                        pPart.SortKey = (pPart.KeyTick * 1000) + objEnum.GetEnumValue(Of eCC)(pPart.Control)
                        _PartList.Add(pPart)
                    Loop

                    ' sCtrl elements are handled the same way as the mCtrl ones.
                    pPartCtrlCursor = pXmlElement_mPart.GetElementsByTagName("sCtrl").GetEnumerator
                    Do While pPartCtrlCursor.MoveNext
                        pXmlElement_mCtrl = pPartCtrlCursor.Current
                        pPart.posTick = pXmlElement_mCtrl("posTick").InnerText
                        pPart.Control = pXmlElement_mCtrl("attr").GetAttribute("id")
                        pPart.AttrVal = pXmlElement_mCtrl("attr").InnerText
                        pPart.PartPosTick = PartPosTick
                        pPart.KeyTick = pPart.PartPosTick + pPart.posTick
                        pPart.SortKey = (pPart.KeyTick * 1000) + objEnum.GetEnumValue(Of eCC)(pPart.Control)
                        _PartList.Add(pPart)
                    Loop

                    ' Each note yields a note-on entry and then a note-off entry.
                    pNoteCursor = pXmlElement_mPart.GetElementsByTagName("note").GetEnumerator
                    Do While pNoteCursor.MoveNext
                        pXmlElement_Note = pNoteCursor.Current
                        pPart.Control = eCC.NOTEON.ToString
                        pPart.posTick = pXmlElement_Note("posTick").InnerText
                        pPart.durTick = pXmlElement_Note("durTick").InnerText
                        pPart.noteNum = Val(pXmlElement_Note("noteNum").InnerText)
                        ' Note-on velocity is fixed at 110 and is not read from the note.
                        pPart.velocity = 110
                        pPart.lyric = pXmlElement_Note("lyric").InnerText

                        pPart.PartPosTick = PartPosTick
                        pPart.KeyTick = pPart.PartPosTick + pPart.posTick
                        pPart.SortKey = (pPart.KeyTick * 1000) + objEnum.GetEnumValue(Of eCC)(pPart.Control)
                        _PartList.Add(pPart)


                        pPart.Control = eCC.NOTEOFF.ToString
                        ' End tick relative to the part: posTick 480 with durTick 240 gives 720.
                        pPart.posTick = Val(pPart.posTick) + Val(pPart.durTick)
                        pPart.durTick = pXmlElement_Note("durTick").InnerText
                        pPart.noteNum = Val(pXmlElement_Note("noteNum").InnerText)
                        pPart.velocity = 0
                        pPart.lyric = pXmlElement_Note("lyric").InnerText

                        pPart.PartPosTick = PartPosTick
                        ' KeyTick still holds the note-on value, so adding the duration gives the
                        ' absolute end. With part 1920, posTick 480 and durTick 240, the off key
                        ' is 2640*1000+0, which is below a note-on at the same tick (2640001).
                        pPart.KeyTick = pPart.KeyTick + pPart.durTick
                        pPart.SortKey = (pPart.KeyTick * 1000) + objEnum.GetEnumValue(Of eCC)(pPart.Control)
                        _PartList.Add(pPart)

                    Loop
                Loop
            End If

            ' Sorted per track with SortKey as the key, so entries from all parts and element
            ' kinds can be ordered by absolute tick and then by eCC value.
            _PartList.SortCus("SortKey", HisK2Lib.Dao.eSortType.Asc)

            pTrackTag.musicalPart = _PartList
            _TrackList.Add(pTrackTag)
        Next

    End Sub

    ''' <summary>
    ''' XmlElementの子要素を上から順番になめて、同名のものを返す。
    ''' </summary>
    ''' <returns>同名のXmlElementを格納したArrayList</returns>
    Private Function GetXmlElementArray(pXmlElement As XmlElement, pName As String) As ArrayList
        ' Unlike GetElementsByTagName, this walks only immediate child nodes. It skips non-element
        ' nodes and matches the name exactly, and it returns an empty list when nothing matches.
        Dim pReturn As New ArrayList
        Dim pXmlElement_child As XmlElement
        Dim pCursor As System.Collections.IEnumerator = pXmlElement.GetEnumerator

        Do While pCursor.MoveNext
            If TypeOf pCursor.Current Is XmlElement Then
                pXmlElement_child = pCursor.Current
                If pXmlElement_child.Name = pName Then
                    pReturn.Add(pXmlElement_child)
                End If
            End If
        Loop

        Return pReturn
    End Function

    ''' <summary>
    ''' テンポの変わり目のPostTickとBPMをリストに詰め込む
    ''' </summary>
    Private Sub SetTempo()
        ' One structure is reused, and each Add stores a copy of it.
        Dim objTempoTag As New TempoTag

        _tempoList = New List(Of TempoTag)

        ' Only the master track's direct children are visited.
        For Each pMtrack In _Doc("vsq3")("masterTrack")
            If TypeOf pMtrack Is XmlElement Then
                Dim pXmlElement As XmlElement = pMtrack
                If pXmlElement.Name = "tempo" Then
                    ' The tick is the first child's text and the tempo is the last child's, so the
                    ' reading depends on child order.
                    objTempoTag.postTick = pXmlElement.FirstChild.InnerText
                    ' The stored value is divided by 100 and assigned to an Integer, which rounds
                    ' to even: 12000 gives 120, and 12050 gives 120.
                    objTempoTag.bpm = Val(pXmlElement.LastChild.InnerText) / 100
                    _tempoList.Add(objTempoTag)
                End If
            End If
        Next

    End Sub

#End Region

End Class
