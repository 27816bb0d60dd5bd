Imports Xunit

''' <summary>
''' Builds a small vsqx in a fresh temp folder, runs Save on it and checks the exact bytes and the
''' output paths it produces.
''' </summary>
Public Class VsqxToMidiTests
    ''' <summary>
    ''' Writes a 4/4 vsq3 file: resolution 480, one pre-measure, tempos 120 at 0 and 150 at 3840, and a
    ''' track "Vocal" whose part at 1920 holds, in this document order, PBS 2 at 0, DYN 80 at 0,
    ''' PIT 100 at 200 and a note (0, 480 long, 60, あ).
    ''' </summary>
    Private Function WriteVsqx(pName As String) As String
        ' A random folder name keeps each call's files apart, so the two writes in one test and
        ' tests run side by side do not clash.
        Dim PathVsqx As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), pName)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(PathVsqx))
        IO.File.WriteAllText(PathVsqx,
            "<vsq3><masterTrack><resolution>480</resolution><preMeasure>1</preMeasure>" &
            "<timeSig><posMes>0</posMes><nume>4</nume><denomi>4</denomi></timeSig>" &
            "<tempo><posTick>0</posTick><bpm>12000</bpm></tempo>" &
            "<tempo><posTick>3840</posTick><bpm>15000</bpm></tempo></masterTrack>" &
            "<vsTrack><trackName>Vocal</trackName><musicalPart><posTick>1920</posTick>" &
            "<mCtrl><posTick>0</posTick><attr id=""PBS"">2</attr></mCtrl>" &
            "<mCtrl><posTick>0</posTick><attr id=""DYN"">80</attr></mCtrl>" &
            "<mCtrl><posTick>200</posTick><attr id=""PIT"">100</attr></mCtrl>" &
            "<note><posTick>0</posTick><durTick>480</durTick><noteNum>60</noteNum><lyric>あ</lyric></note>" &
            "</musicalPart></vsTrack></vsq3>")
        Return PathVsqx
    End Function

    <Fact>
    Sub Save_WritesTempoMapAndSortedTrackEvents()
        Dim PathVsqx As String = WriteVsqx("song.vsqx")
        Dim PathMidi As String = IO.Path.Combine(IO.Path.GetDirectoryName(PathVsqx), "out.mid")
        Dim objVsqxToMidi As New VsqxToMidi

        ' Program number 5 shows up as the 04 data byte after C0, because SmfWriter writes
        ' ProgramNo minus 1.
        objVsqxToMidi.ProgramNo = 5
        objVsqxToMidi.Save(PathVsqx, PathMidi)

        ' Worked values: 01-E0 is resolution 480; 07-A1-20 is 500000, which is 60000000\120; the
        ' second tempo's delta 8F-00 is 1920, which is tick 3840 less one pre-measure of 4*480;
        ' the note at part tick 1920 lands at 0; PIT 100 plus 8192 is 8292, split into 64 and 40;
        ' delta 81-48 is 200, and 82-18 is the remaining 280 to the note off at 480.
        Assert.Equal(
            "4D-54-68-64-00-00-00-06-00-01-00-02-01-E0-" &
            "4D-54-72-6B-00-00-00-1B-" &
            "00-FF-58-04-04-02-18-08-" &
            "00-FF-51-03-07-A1-20-" &
            "8F-00-FF-51-03-06-1A-80-" &
            "00-FF-2F-00-" &
            "4D-54-72-6B-00-00-00-34-" &
            "00-FF-03-05-56-6F-63-61-6C-" &
            "00-C0-04-" &
            "00-FF-05-02-82-A0-" &
            "00-90-3C-6E-" &
            "00-B0-0B-50-" &
            "00-B0-65-00-00-B0-64-00-00-B0-06-02-" &
            "81-48-E0-64-40-" &
            "82-18-80-3C-00-" &
            "00-FF-2F-00",
            BitConverter.ToString(IO.File.ReadAllBytes(PathMidi)))
    End Sub

    <Fact>
    Sub Save_WithoutOutputPath_WritesBesideTheInput()
        Dim PathVsqx As String = WriteVsqx("x.vsqx")

        Call New VsqxToMidi().Save(PathVsqx)

        ' With no output path, the name is the input's base name plus a tilde, beside the input.
        Assert.True(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(PathVsqx), "x~.mid")))

        ' An upper-case extension must not make the output path the input path.
        PathVsqx = WriteVsqx("Y.VSQX")
        Call New VsqxToMidi().Save(PathVsqx)
        ' The input must still hold the vsqx text and must not have been overwritten with MIDI
        ' bytes.
        Assert.StartsWith("<vsq3>", IO.File.ReadAllText(PathVsqx))
        Assert.True(IO.File.Exists(IO.Path.Combine(IO.Path.GetDirectoryName(PathVsqx), "Y~.mid")))
    End Sub
End Class
