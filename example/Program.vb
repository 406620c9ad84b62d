' Composes a one-track song through MIDIData and writes it to the .mid file named by the argument.
Module Program
    Sub Main(ByVal Args As String())
        Dim Data As New OutMIDI.GetData
        Dim Events As New OutMIDI.Track
        Dim Song As String = Data.DeltaTime(0) + " " + New OutMIDI.Track.MetaEvent().SequenceName("Example")
        Song += " " + Data.DeltaTime(0) + " " + Events.Instrument(0, 0)
        For Each Key As Integer In {60, 62, 64, 65, 67}
            Song += " " + Data.DeltaTime(240) + " " + Events.Note(0, Key, 100, 480)
        Next
        Dim Text As String = New OutMIDI().MidiHeader(0, 1) + " " + Events.Header(Song)
        System.IO.File.WriteAllBytes(Args(0), Data.BinaryToByte(Text))
    End Sub
End Module
