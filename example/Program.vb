''' <summary>
''' Usage: VsqxToMidiExample.exe song.vsqx [out.mid] [programNo]
''' With no out.mid the library writes song~.mid beside song.vsqx.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim objVsqxToMidi As New VsqxToMidiLib.VsqxToMidi

        If args.Length > 2 Then
            objVsqxToMidi.ProgramNo = args(2)
        End If
        If args.Length > 1 Then
            objVsqxToMidi.Save(args(0), args(1))
        Else
            objVsqxToMidi.Save(args(0))
        End If
    End Sub
End Module
