Partial Public Class BbsFile
    ''' <summary>
    ''' An empty song image of &amp;H6000 bytes, with one spare element at the end that SaveAsBbs
    ''' leaves off. Sets the field layout and the tables.
    ''' </summary>
    Public Sub New()
        ReDim bbsBody(&H6000)

        ' The song file's layout. p is the part number 0 to 7. An offset field stores an address
        ' less &H40; the checksum covers &H0 to &H5FFF.
        '   &H00      header, text            16
        '   &H10      checksum H, then L      4 + 4
        '   &H18      read-only flag          1
        '   &H19      measures + 2            1
        '   &H1A      tempo list, offset      2
        '   &H40      titles 1 to 3, text     16 each
        '   &H70 + p  instrument number       1
        '   &H78 + p  rhythm flag             1
        '   &H80 + p  Lv1 and Lv2 nibbles     1
        '   &H88 + p  pan                     1
        '   &H90 + 2p notes, offset           2
        '   &HA0 + 2p key list, offset        2
        '   &HB0 + 2p touch list, offset      2
        '   &HC0 on   the tempo list, key lists, touch lists and notes, where the offsets put them
        cHeader = New BinField(&H0, 16)
        cCheckSum = New BinField(&H10, 8)
        cCheckSumH = New BinField(&H10, 4)
        cCheckSumL = New BinField(&H14, 4)
        cReadOnly = New BinField(&H18, 1)
        cMaxMeasureNo = New BinField(&H19, 1)
        cBPMFieldAddress = New BinField(&H1A, 2)
        cTitle1 = New BinField(&H40, 16)
        cTitle2 = New BinField(&H50, 16)
        cTitle3 = New BinField(&H60, 16)
        cInstNo = New BinField(7) {}
        cRhythm = New BinField(7) {}
        cLv = New BinField(7) {}
        cPan = New BinField(7) {}
        cNotesFieldAddress = New BinField(7) {}
        cKeyFieldAddress = New BinField(7) {}
        cTouchFieldAddress = New BinField(7) {}
        For p As Integer = 0 To 7
            cInstNo(p) = New BinField(&H70 + p, 1)
            cRhythm(p) = New BinField(&H78 + p, 1)
            cLv(p) = New BinField(&H80 + p, 1)
            cPan(p) = New BinField(&H88 + p, 1)
            cNotesFieldAddress(p) = New BinField(&H90 + p * 2, 2)
            cKeyFieldAddress(p) = New BinField(&HA0 + p * 2, 2)
            cTouchFieldAddress(p) = New BinField(&HB0 + p * 2, 2)
        Next

        cNoteName = New String() {"C", "C#", "D", "D#", "E", "F", "F#", "G", "G#", "A", "A#", "B"}
        ' A row is the key in hex, ":", then for the semitones 0 to 25 above the base note the R
        ' flag, the L flag and the GameNote button. Key 0 is the major scale, key 1 the minor.
        cKeys = New String() {
            "0:001,101,002,102,003,004,104,005,105,006,106,007,008,108,012,112,013,014,114,015,115,016,116,017,018,118",
            "1:001,101,002,003,103,004,104,005,006,106,007,107,008,108,012,013,113,014,114,015,016,116,017,117,018,118"}
        ' One row for each rhythm instrument, 42 to 48. Entry 0 is blank, 1 to 4 are the B, A, Y
        ' and X buttons, 5 to 10 are Up, Down, Left, Right, L and R.
        cBBRhythmTbl = New String() {
            " |バスドラム|スネアドラム|クローズハイハット|オープンハイハット|ハイタム|ミドルタム|ロータム|フロアタム|クラッシュシンバル|ライドシンバル",
            " |Ｅ・バスドラム|Ｅ・スネア|Ｅ・ハイハット|Ｅ・オープンハイハット|Ｅ・ハイタム|Ｅ・ミドルタム|Ｅ・ロータム|Ｅ・フロアタム|Ｅ・クラッシュ|Ｅ・ライド",
            " |シンセキック|シンセスネア|シンセハイハット|シンセオープンハイハット|シンセハイタム|シンセミドルタム|シンセロータム|シンセフロアタム|シンセクラップ|シンセシンバル",
            " |バスドラム|スネアドラム|シンバル|トライアングル|タンバリン|カウベル|ウッドブロック|クラベス|ホイッスル|チャイム",
            " |ハイボンゴ|ローボンゴ|ミュートボンゴ|オープンボンゴ|マラカス|ギロ|カバサ|クラベス|ハイティンバレス|ローティンバレス",
            " |ハイコンガ|ローコンガ|ミュートコンガ|オープンコンガ|マラカス|ギロ|カバサ|クラベス|アゴゴ|カウベル",
            " |オオダイコ|シメダイコ|コダイコ|ツヅミ|ヒョウシギ|カネ|スズ|モクギョ|ドラ|カケゴエ"}
    End Sub
    ''' <summary>
    ''' Reads a song file into bbsBody, with the same spare element at the end as New().
    ''' </summary>
    Public Sub New(FilePath As String)
        Me.New()
        Dim fileBytes As Byte() = System.IO.File.ReadAllBytes(FilePath)
        ReDim bbsBody(fileBytes.Length)
        fileBytes.CopyTo(bbsBody, 0)
        _FilePath = FilePath
    End Sub
    Public ReadOnly Property Part(PartNo As Integer) As PartInfo
        Get
            Dim rtn As New PartInfo
            rtn.Playable = Playable(PartNo)
            rtn.InstNo = instNo(PartNo)
            rtn.InstName = instName(PartNo)
            rtn.Rhythm = Rhythm(PartNo)
            rtn.Pan = Pan(PartNo)
            rtn.Lv1 = Lv1(PartNo)
            rtn.Lv2 = Lv2(PartNo)
            rtn.Notes = Notes(PartNo)
            Return rtn
        End Get
    End Property
End Class
