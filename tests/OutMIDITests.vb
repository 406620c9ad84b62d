' Expected bytes are worked out from the Standard MIDI File format.
Public Class OutMIDITests
    Private ReadOnly Data As New OutMIDI.GetData
    Private ReadOnly Events As New OutMIDI.Track

    <Fact>
    Public Sub HeaderChunkHoldsFormatTrackCountAndDivision()
        ' The last two bytes, 01 E0, are the division of 480 ticks. The two words before them are
        ' the format (0) and the track count (1).
        Assert.Equal("4D 54 68 64 00 00 00 06 00 00 00 01 01 E0", New OutMIDI().MidiHeader(0, 1))
    End Sub

    <Fact>
    Public Sub DeltaTimeWritesVariableLengthQuantities()
        Assert.Equal("00", Data.DeltaTime(0))
        Assert.Equal("7F", Data.DeltaTime(127))
        ' Each byte carries seven bits, high groups first, with 0x80 set on all but the last. So
        ' 128 = 1×128 + 0 gives 81 00, and 16384 = 1×128×128 gives 81 80 00.
        Assert.Equal("81 00", Data.DeltaTime(128))
        Assert.Equal("81 80 00", Data.DeltaTime(16384))
    End Sub

    <Fact>
    Public Sub TrackChunkCountsEventsAndEndOfTrack()
        ' The length 0D is 13 bytes. That is the nine bytes passed in, plus the 00 delta and FF 2F
        ' 00 end-of-track that Header appends.
        Assert.Equal("4D 54 72 6B 00 00 00 0D 00 90 3C 64 83 60 80 3C 00 00 FF 2F 00",
                     Events.Header("00 " + Events.Note(0, 60, 100, 480)))
    End Sub

    <Fact>
    Public Sub NoteWritesNoteOnLengthAndNoteOff()
        ' The length 480 is written as a variable-length delta, 3×128 + 96 = 83 60. It sits
        ' between the note-on and the note-off, whose velocity is 00.
        Assert.Equal("90 3C 64 83 60 80 3C 00", Events.Note(0, 60, 100, 480))
    End Sub

    <Fact>
    Public Sub ChannelEventsCarryStatusChannelAndData()
        ' The channel fills the low nibble of the status byte, so channel 1 with A0 gives A1.
        ' Instrument and ChannelPressure carry one data byte, the others two.
        Assert.Equal("A1 3C 32", Events.PolyphonicKyePressure(1, 60, 50))
        Assert.Equal("B2 07 64", Events.Control(2, 7, 100))
        Assert.Equal("C3 0A", Events.Instrument(3, 10))
        Assert.Equal("D4 14", Events.ChannelPressure(4, 20))
    End Sub

    <Fact>
    Public Sub EndOfTrackIsMetaEvent2F()
        Assert.Equal("FF 2F 00", New OutMIDI.Track.MetaEvent().EndOfTrack())
    End Sub

    <Fact>
    Public Sub BinaryToByteGivesTheFileBytes()
        Dim Text As String = New OutMIDI().MidiHeader(0, 1) + " " + Events.Header("00 " + Events.Note(0, 60, 100, 480))
        ' Each spaced hex pair becomes one byte, in order. The 14 header bytes come first, then
        ' the 21-byte track chunk.
        Assert.Equal(New Byte() {&H4D, &H54, &H68, &H64, 0, 0, 0, 6, 0, 0, 0, 1, 1, &HE0,
                                 &H4D, &H54, &H72, &H6B, 0, 0, 0, &HD,
                                 0, &H90, &H3C, &H64, &H83, &H60, &H80, &H3C, 0, 0, &HFF, &H2F, 0},
                     Data.BinaryToByte(Text))
    End Sub

    <Fact>
    Public Sub TextMetaEventsCarryTypeShiftJisLengthAndText()
        Dim Meta As New OutMIDI.Track.MetaEvent
        Assert.Equal("FF 01 05 68 65 6C 6C 6F", Meta.Text("hello"))
        Assert.Equal("FF 02 03 61 62 63", Meta.Copyright("abc"))
        ' Length is counted in Shift JIS bytes, so three kana give 06.
        Assert.Equal("FF 03 06 82 B3 82 AD 82 E7", Meta.SequenceName("さくら"))
        Assert.Equal("FF 05 03 61 62 63", Meta.Lyrics("abc"))
        Assert.Equal("FF 06 03 61 62 63", Meta.Marker("abc"))
        Assert.Equal("FF 07 03 61 62 63", Meta.CuePoint("abc"))
        Assert.Equal("FF 7F 03 61 62 63", Meta.PeculiarMetaEvent("abc"))
        ' A 130-byte text needs a two-byte length, since 130 = 128 + 2 gives 81 02.
        Assert.StartsWith("FF 01 81 02 61 ", Meta.Text(New String("a"c, 130)))
    End Sub

    <Fact>
    Public Sub ChannelPrefixHasLengthOne()
        Assert.Equal("FF 20 01 05", New OutMIDI.Track.MetaEvent().MidiChannelPrefix(5))
    End Sub

    <Fact>
    Public Sub ExclusiveMessageLengthCountsDataAndClosingF7()
        ' The length 05 counts the four data bytes and the closing F7, but not F0.
        Assert.Equal("F0 05 7E 7F 09 01 F7", New OutMIDI.Track.MetaEvent().ExclusiveMessage("7E 7F 09 01"))
    End Sub

    <Fact>
    Public Sub HeaderWritesTrackCountInHex()
        ' The track count 12 appears as 00 0C, in hex.
        Assert.Equal("4D 54 68 64 00 00 00 06 00 01 00 0C 01 E0", New OutMIDI().MidiHeader(1, 12))
    End Sub

    <Fact>
    Public Sub PitchBendSplitsValuePlus8192IntoLowAndHigh7Bits()
        ' The value is offset by 8192 and split into low then high seven bits. For -100, 8092 =
        ' 63×128 + 28 gives 1C 3F, and channel 9 gives E9.
        Assert.Equal("E0 00 40", Events.PitchBendChange(0, 0))
        Assert.Equal("E0 01 40", Events.PitchBendChange(0, 1))
        Assert.Equal("E0 7F 3F", Events.PitchBendChange(0, -1))
        Assert.Equal("E0 7F 7F", Events.PitchBendChange(0, 8191))
        Assert.Equal("E0 00 00", Events.PitchBendChange(0, -8192))
        Assert.Equal("E9 1C 3F", Events.PitchBendChange(9, -100))
    End Sub

    <Fact>
    Public Sub ByteToBinaryPadsEachByteToTwoDigits()
        ' Values below 0x10 keep a leading zero.
        Assert.Equal("4D 0A 00 FF", Data.ByteToBinary(New Byte() {&H4D, &HA, 0, &HFF}))
    End Sub
End Class
