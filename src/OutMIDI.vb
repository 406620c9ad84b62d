' Builds Standard MIDI File data as text, where each byte is a hexadecimal pair and pairs are
' separated by single spaces; callers join these strings into a file image. MidiHeader writes the
' MThd chunk. Track's event methods return channel events with no leading delta time, so the
' caller puts a delta from GetData.DeltaTime before each one. Track.Header then closes the joined
' events with an end-of-track event and wraps them in an MTrk chunk that carries their byte count.
' MetaEvent builds meta and exclusive events whose text is encoded as Shift-JIS (code page 932)
' and whose lengths use the same variable-length encoding as delta times.
Imports System.IO.Ports
Imports System.Text

''' <summary>
''' Holds the file header builder and its encoding; the nested classes hold the byte-level helpers
''' and the track and meta event builders, and each of those keeps its own GetData instance.
''' </summary>
Public Class OutMIDI
    ''' <summary>
    ''' Code page 932 turns the chunk ID "MThd" into its four ASCII bytes; Track and MetaEvent each
    ''' keep their own copy of the same encoding.
    ''' </summary>
    Public Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(932) 'SJIS
    ''' <summary>
    ''' MIDIデータのヘッダー部分を生成します。
    ''' </summary>
    ''' <param name="Format">フォーマットタイプ。0か1</param>
    ''' <param name="Track">トラック数</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MidiHeader(ByVal Format As Integer, ByVal Track As Integer) As String
        ' MidiHeader(1, 2) returns 4D 54 68 64 00 00 00 06 00 01 00 02 01 E0: the chunk ID, the
        ' fixed header length of six, the format, the track count, then the time division.
        Dim RetStr As String = Nothing
        Dim middata As GetData = New GetData
        RetStr += middata.ByteToBinary(Enc.GetBytes("MThd")) + " "
        RetStr += "00 00 00 06 "
        ' CStr writes decimal after a fixed "0", so Format gives one two-digit byte only for 0 to 9.
        RetStr += "00 0" + CStr(Format) + " "
        ' Track count is written as two hex digits after a fixed 00, so counts up to 255 fit; 16
        ' tracks gives 00 10.
        RetStr += "00 " + Convert.ToString(Track, 16).PadLeft(2, "0").ToUpper + " "
        ' Division 01E0 is 480 ticks per quarter note, the unit in which delta times and Note's
        ' NoteLength are counted.
        RetStr += "01 E0"
        Return RetStr
    End Function

    ''' <summary>
    ''' 最も基本的なデータ生成メソッドの格納
    ''' </summary>
    ''' <remarks></remarks>
    Public Class GetData
        ''' <summary>
        ''' 文字列の検索
        ''' </summary>
        ''' <param name="Target">検索を行う文字列</param>
        ''' <param name="Word">検索を行う特定の文字列</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function SerStr(ByVal Target As String, ByVal Word As String) As Boolean
            ' Returns True only when Word occurs somewhere in Target; an empty or Nothing argument
            ' returns False before IndexOf runs. DeltaTime uses this to find the first 7-bit group
            ' that holds a 1 bit.
            If Target = "" Or Word = "" Then
                Return False
            Else
                If Target.IndexOf(Word) > -1 Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' BinaryデータをByteの配列データへ変換します。
        ''' </summary>
        ''' <param name="BinaryData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function BinaryToByte(ByVal BinaryData As String) As Byte()
            'スペース区切りの文字列を一旦配列化
            Dim ValueStr As String() = Split(BinaryData, " ")

            ' Each token gets an &H prefix so that VB's string-to-Byte conversion reads it as
            ' hexadecimal; "4D 54" becomes "&H4D &H54" and then the bytes 77 and 84. The input is
            ' expected to use single spaces with no leading or trailing space, and each token must
            ' fit in a byte.
            Dim CalcData As String = "&H" + ValueStr(0)
            For count As Integer = 1 To ValueStr.Length - 1
                CalcData += " &H" + ValueStr(count)
            Next

            ValueStr = Split(CalcData, " ")

            Dim ByteList As New List(Of Byte)
            For Each data As String In ValueStr
                ' Adding a String to a List(Of Byte) depends on implicit narrowing conversion,
                ' which VB allows only with Option Strict off.
                ByteList.Add(data)
            Next

            Return ByteList.ToArray
        End Function
        ''' <summary>
        ''' Byteの配列データをBinaryデータへ変換します。
        ''' </summary>
        ''' <param name="ByteArray"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ByteToBinary(ByVal ByteArray() As Byte) As String
            ' ByteArray(0) is read first, so an empty array throws, and an empty string passed to
            ' any text meta event does too.
            Dim RetStr As String = Convert.ToString(ByteArray(0), 16).PadLeft(2, "0").ToUpper
            ' Each byte becomes two uppercase hex digits, which is the same layout that
            ' BinaryToByte reads back.
            For count As Integer = 1 To ByteArray.Length - 1
                RetStr += " " + Convert.ToString(ByteArray(count), 16).PadLeft(2, "0").ToUpper
            Next
            Return RetStr
        End Function

        ''' <summary>
        ''' デルタタイムを生成します。
        ''' </summary>
        ''' <param name="Value">デルタタイムの数値データ</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function DeltaTime(ByVal Value As Integer) As String
            '0は0として返す
            If Value = 0 Then Return "00"

            'MIDIデータは7bit×４で構成され、不要な下位数値はトリミングされるため
            'ただ生成して突っ込むだけでは問題が発生するため、慣れないコーデベースで生成
            Dim StrVal As String = Convert.ToString(Value, 16)
            ' Encodes Value as a MIDI variable-length quantity. Zero returns early because no
            ' 7-bit group would contain a 1, and RetStr would otherwise stay Nothing. The value is
            ' padded to eight hex digits, and the next loop puts spaces after digits 2, 5 and 8 of
            ' the growing string.
            StrVal = StrVal.PadLeft(8, "0")
            For count As Integer = 0 To 2
                StrVal = StrVal.Insert((count + 1) * 2 + count, " ")
            Next
            ' This gives four byte pairs; 480 yields 00 00 01 E0.
            Dim StrList As String() = Split(StrVal.ToUpper, " ")

            'まずは2進数変換
            Dim doneStr As String = Nothing
            ' Each pair is expanded to eight binary digits, which builds a 32-bit string.
            For count As Integer = 0 To StrList.Length - 1
                doneStr += Convert.ToString(Convert.ToInt32(StrList(count), 16), 2).PadLeft(8, "0")
            Next
            ' Spaces go in at 4, 12, 20 and 28 of the growing string, which leaves groups of 4, 7,
            ' 7, 7 and 7 bits. The four 7-bit groups hold the 28 bits that a four-byte quantity
            ' can carry, so values up to 0FFFFFFF give at most four bytes.
            For count As Integer = 0 To 3
                doneStr = doneStr.Insert(count * 7 + count + 4, " ")
            Next

            Dim doneDataList As String() = doneStr.Split(" ")

            'さらに7bit*4で区切り有効な部分を取り出す
            Dim RetStr As String = Nothing
            ' Flag drops leading groups that are all zero. Once a group holding a 1 has been seen,
            ' every later group is kept, even an all-zero one, because it still carries place
            ' value.
            Dim Flag As Boolean = False
            For count As Integer = 0 To doneDataList.Length - 1
                If SerStr(doneDataList(count), "1") Then
                    Flag = True
                End If
                If Flag Then
                    RetStr += doneDataList(count) + " "
                End If
            Next

            'さらに１６進数に変換
            Dim MidiDataList As String() = Split(RetStr.TrimEnd.TrimStart, " ")
            ' Each byte except the last gets a leading 1, which marks that another byte follows.
            ' For 480 the kept groups are 0000011 and 1100000; they become 10000011 and 01100000,
            ' so the result is 83 60. Likewise 128 gives 81 00 and 127 gives 7F.
            For count As Integer = 0 To MidiDataList.Length - 1
                If Not count = MidiDataList.Length - 1 Then
                    '下1桁でなければ「1」を追加
                    MidiDataList(count) = "1" + MidiDataList(count)
                Else
                    '下1桁であれば「0」を追加
                    MidiDataList(count) = "0" + MidiDataList(count)
                End If
                MidiDataList(count) = Convert.ToString(Convert.ToInt32(MidiDataList(count), 2), 16).PadLeft(2, "0")
                If MidiDataList(count) = "0" Then MidiDataList(count) = "00"
            Next
            RetStr = Nothing
            For Each HexByte As String In MidiDataList
                RetStr += HexByte + " "
            Next

            ' ToUpper is needed because Convert.ToString produces lowercase hex digits.
            Return RetStr.TrimEnd.ToUpper
        End Function


        ''' <summary>
        ''' トラックの各データを生成
        ''' </summary>
        ''' <param name="Movement">このトラックに含まれているデータ</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TrackHeader(ByVal Movement As String) As String
            '文字列をByte配列化
            Dim length As Integer = (Movement.Replace(" ", Nothing).Length) / 2
            '16進数へ変換
            Dim StrData As String = Convert.ToString(length, 16).PadLeft(8, "0")
            '3byte後に区切り文字挿入
            For count As Integer = 0 To 2
                ' Length is the byte count of Movement: the hex digits with spaces removed,
                ' halved. "00 FF 2F 00" has eight digits, so the length is 4, written as the
                ' four-byte big-endian field 00 00 00 04. Spaces go in after digits 2, 5 and 8 of
                ' the growing string.
                StrData = StrData.Insert((count + 1) * 2 + count, " ")
            Next
            Return StrData.ToUpper
        End Function
    End Class

    ''' <summary>
    ''' トラックのデータ生成メソッドの格納
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Track
        'Data Get
        Private middata As New OutMIDI.GetData
        ''' <summary>
        ''' The track chunk ID "MTrk" encodes to 4D 54 72 6B.
        ''' </summary>
        Private Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(932) 'SJIS
        ''' <summary>
        ''' トラックの先頭データ生成
        ''' </summary>
        ''' <param name="Movement"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Header(ByVal Movement As String) As String
            ' End of track is appended with a zero delta before the length is measured, so the
            ' chunk length includes these four bytes. A Movement that already ends with
            ' MetaEvent.EndOfTrack would therefore get a second one.
            Movement += " 00 FF 2F 00"
            ' For Movement "00 90 3C 64" the chunk holds eight bytes, so the output starts 4D 54
            ' 72 6B 00 00 00 08.
            Return middata.ByteToBinary(Enc.GetBytes("MTrk")) + " " + middata.TrackHeader(Movement) + " " + Movement
        End Function


        '-----------------トラックイベント関係のメソッド-----------------
        ''' <summary>
        ''' ノートイベントを生成します。
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <param name="Key"></param>
        ''' <param name="Velocity"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Note(ByVal Channel As Integer, ByVal Key As Integer, ByVal Velocity As Integer, ByVal NoteLength As Integer) As String
            ' Writes a note-on, the NoteLength delta time, then a note-off with velocity 00, so
            ' one call yields a whole note lasting NoteLength ticks; the caller still supplies the
            ' delta before the note-on. Note(0, 60, 100, 480) gives 90 3C 64 83 60 80 3C 00.
            Dim RetStr As String = Nothing

            ' Channel is appended as a single hex digit after the status nibble, so it must be 0
            ' to 15 to stay one byte. The same rule holds in every event below.
            RetStr += "9" + Convert.ToString(Channel, 16) + " "
            ' Key and velocity are padded to two digits, so values from 0 to 127 give one data
            ' byte each.
            RetStr += Convert.ToString(Key, 16).PadLeft(2, "0") + " "
            RetStr += Convert.ToString(Velocity, 16).PadLeft(2, "0") + " "

            RetStr += middata.DeltaTime(NoteLength) + " "

            RetStr += "8" + Convert.ToString(Channel, 16) + " "
            RetStr += Convert.ToString(Key, 16).PadLeft(2, "0") + " 00"

            Return RetStr.ToUpper.TrimStart.TrimEnd
        End Function
        ''' <summary>
        ''' ポリフォニックキープレッシャーイベントを生成します。
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <param name="NoteNumber"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PolyphonicKyePressure(ByVal Channel As Integer, ByVal NoteNumber As Integer, ByVal Value As Integer) As String
            ' Builds a key pressure event: status An, the note number, then the pressure.
            ' PolyphonicKyePressure(0, 60, 10) gives A0 3C 0A.
            Dim RetStr As String = Nothing

            RetStr += "A" + Convert.ToString(Channel, 16) + " "
            RetStr += Convert.ToString(NoteNumber, 16).PadLeft(2, "0") + " "
            RetStr += Convert.ToString(Value, 16).PadLeft(2, "0") + " "

            Return RetStr.ToUpper.TrimStart.TrimEnd
        End Function
        ''' <summary>
        ''' コントロールチェンジイベントを生成します。
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <param name="ControlNumber"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Control(ByVal Channel As Integer, ByVal ControlNumber As Integer, ByVal Value As Integer) As String
            ' Builds a control change: status Bn, the controller number, then the value.
            ' Control(0, 7, 100) gives B0 07 64.
            Dim RetStr As String = Nothing

            RetStr += "B" + Convert.ToString(Channel, 16) + " "
            RetStr += Convert.ToString(ControlNumber, 16).PadLeft(2, "0") + " "
            RetStr += Convert.ToString(Value, 16).PadLeft(2, "0")

            Return RetStr.ToUpper.TrimStart.TrimEnd
        End Function


        ''' <summary>
        ''' 音色の定義を生成します。
        ''' </summary>
        ''' <param name="Channel">チャンネル数</param>
        ''' <param name="InstrumentNumber">音色番号</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function Instrument(ByVal Channel As Integer, ByVal InstrumentNumber As Integer) As String
            ' Builds a program change, which carries a single data byte, so the result is two
            ' bytes; Instrument(1, 0) gives C1 00.
            Dim RetStr As String = Nothing

            RetStr += "C" + Convert.ToString(Channel, 16) + " "
            RetStr += Convert.ToString(InstrumentNumber, 16).PadLeft(2, "0") + " "

            Return RetStr.ToUpper.TrimStart.TrimEnd
        End Function


        ''' <summary>
        ''' チャンネルプレッシャーイベントを生成します。
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ChannelPressure(ByVal Channel As Integer, ByVal Value As Integer) As String
            ' Builds a channel pressure event: status Dn plus one pressure byte that applies to
            ' the whole channel.
            Dim RetStr As String = Nothing

            RetStr += "D" + Convert.ToString(Channel, 16) + " "
            RetStr += Convert.ToString(Value, 16).PadLeft(2, "0") + " "

            Return RetStr.ToUpper.TrimStart.TrimEnd
        End Function

        ''' <summary>
        ''' ピッチベンドチェンジイベントを生成します。
        ''' </summary>
        ''' <param name="Channel"></param>
        ''' <param name="Value"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PitchBendChange(ByVal Channel As Integer, ByVal Value As Integer) As String
            Dim RetStr As String = Nothing
            'デフォルトの値の分を加算
            Value = Value * 2 + 16384

            '16進数4桁に変換してから前後の2つに分離
            Dim 前 As String
            Dim 後 As String
            ' Value 0 becomes 4000 and is written E0 00 40, the centre position. The sum must stay
            ' within 0 to FFFF, that is Value from -8192 to 24575, or the four-digit split takes
            ' the wrong digits. The low two digits hold the low 7 bits doubled, so they are halved.
            Dim HexValue As String = Convert.ToString(Value, 16).PadLeft(4, "0")

            前 = HexValue.Substring(0, 2).PadLeft(2, "0")
            後 = Convert.ToString(Convert.ToInt32(HexValue.Substring(2, 2), 16) \ 2, 16).PadLeft(2, "0")

            ' Pitch bend sends the low seven bits before the high seven, which is why 後 is written
            ' before 前. The earlier doubling put the upper seven bits of the 14-bit value into the
            ' high hex pair, so Value 64 gives 4080 and then E0 40 40.
            RetStr += "E" + Convert.ToString(Channel, 16) + " "
            RetStr += 後 + " "
            RetStr += 前 + " "

            Return RetStr.ToUpper.TrimStart.TrimEnd
        End Function

        ''' <summary>
        ''' Meta events start with FF and a type byte. Their length is written with DeltaTime's
        ''' variable-length encoding, and, like Track's events, they carry no delta time of their
        ''' own.
        ''' </summary>
        Public Class MetaEvent
            'Data Get
            Private middata As New OutMIDI.GetData
            ''' <summary>
            ''' Text values are counted and written in Shift-JIS, so a double-byte character adds
            ''' two to the length.
            ''' </summary>
            Private Enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(932) 'SJIS

            ''' <summary>
            ''' MIDIチャンネルプレフィックスを生成します。
            ''' </summary>
            ''' <param name="Channel"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function MidiChannelPrefix(ByVal Channel As Integer) As String
                Dim RetStr As String = Nothing

                ' Always a single data byte. Unlike the other builders, the digits here are not
                ' uppercased.
                RetStr += "FF 20 01 " + Convert.ToString(Channel, 16).PadLeft(2, "0")

                Return RetStr
            End Function
            ''' <summary>
            ''' テキストイベントを生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function Text(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' The length counts encoded bytes, not characters: "ABC" gives FF 01 03 41 42 43.
                RetStr += "FF 01 " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' コピーライト表示を生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function Copyright(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' Same layout as Text, with type 02.
                RetStr += "FF 02 " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' 楽曲の名前を生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function SequenceName(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' Same layout as Text, with type 03.
                RetStr += "FF 03 " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' 歌詞を生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function Lyrics(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' Same layout as Text, with type 05; each lyric syllable is its own event.
                RetStr += "FF 05 " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' マーカーを生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function Marker(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' Same layout as Text, with type 06.
                RetStr += "FF 06 " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' キューポイントを生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function CuePoint(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' Same layout as Text, with type 07.
                RetStr += "FF 07 " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' トラックの終了を告げます。
            ''' </summary>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function EndOfTrack() As String
                Dim RetStr As String = Nothing

                ' Track.Header already appends these bytes after a 00 delta.
                RetStr += "FF 2F 00"

                Return RetStr
            End Function


            ''' <summary>
            ''' シーケンサ固有のメタイベントをテキストファイル・バイナリファイル化します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function PeculiarMetaEvent(ByVal Value As String) As String
                Dim RetStr As String = Nothing

                ' The sequencer-specific payload is taken from text and encoded byte for byte like
                ' Text, with type 7F.
                RetStr += "FF 7F " + middata.DeltaTime(Enc.GetByteCount(Value)) + " " + middata.ByteToBinary(Enc.GetBytes(Value))

                Return RetStr
            End Function
            ''' <summary>
            ''' エクスクルーシブメッセージを生成します。
            ''' </summary>
            ''' <param name="Value"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function ExclusiveMessage(ByVal Value As String) As String
                ' For Value "41 10 42" the length is 3 + 1 = 4, which gives F0 04 41 10 42 F7.
                Dim RetStr As String = Nothing

                ' Value is inserted as given, so it must already be space-separated two-digit hex
                ' bytes; the length counts them and the closing F7.
                RetStr += "F0 " + middata.DeltaTime(Value.Replace(" ", Nothing).Length / 2 + 1) + " " + Value + " F7"

                Return RetStr
            End Function
        End Class
    End Class
End Class
