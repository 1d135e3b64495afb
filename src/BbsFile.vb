' Reads and edits a song file held entirely in the byte buffer bbsBody. Each header and per-part
' setting sits at a span described by a BinField. All access goes through getBinary, getString,
' getDecimal and their setters, which treat multi-byte numbers as little-endian. Note data is 16
' bytes per measure for each part. BPM changes, per-part key changes and per-part touch notes are
' lists that end at an entry whose point is 65535; counts come from scanning for that entry, and
' insert and delete shift the entries in place. After edits, RegenerateCheckSum rewrites the
' checksum, and SaveAsBbs writes the buffer.
Partial Public Class BbsFile
    ''' <summary>
    ''' A span of bbsBody given as start offset and byte count; every reader and writer in the class
    ''' takes one, and getDecimal and setDecimal use Length as the number of little-endian bytes.
    ''' </summary>
    Structure BinField
        Public Addres As Integer
        Public Length As Integer
        Public Sub New(setAddress As Integer, setLength As Integer)
            Addres = setAddress
            Length = setLength
        End Sub
    End Structure
    ''' <summary>
    ''' One part's settings gathered into one value; Notes holds that part's raw note bytes in the
    ''' same 16-bytes-per-measure layout that the Notes property returns.
    ''' </summary>
    Structure PartInfo
        Public Playable As Boolean
        Public InstNo As Integer
        Public InstName As String
        Public Rhythm As Boolean
        Public Pan As Integer
        Public Lv1 As Integer
        Public Lv2 As Integer

        Public Notes As Byte()
    End Structure
    ''' <summary>
    ''' Result of MelodyNote for one slot: NoteNo is the slot byte's low 7 bits, Three holds a Three
    ''' enum value, and the three GameNote fields come from the matching cKeys entry.
    ''' </summary>
    Structure MelodyNoteInfo
        Public NoteNo As Integer
        Public NoteName As String
        Public EndNote As Boolean
        Public StartNote As Boolean
        Public Three As Integer
        Public GameNote As Integer
        Public GameNoteWithR As Boolean
        Public GameNoteWithL As Boolean
    End Structure
    ''' <summary>
    ''' Values 1 to 8 are single buttons, while L and R use 16 and 32 instead of continuing the
    ''' sequence.
    ''' </summary>
    Enum GameNote
        None = 0
        Down = 1
        Left = 2
        Up = 3
        Right = 4

        Y = 5
        B = 6
        A = 7
        X = 8
        L = 16
        R = 32
    End Enum
    ''' <summary>
    ''' Result of RhythmNote: one slot byte is split into two nibbles that RhythmNote reads
    ''' separately, and NoteNo keeps the whole byte.
    ''' </summary>
    Structure RhythmNoteInfo
        Public NoteNo As Integer
        Public NoteNo1 As Integer
        Public NoteNo2 As Integer
        Public NoteName1 As String
        Public NoteName2 As String
        Public Three1 As Integer
        Public Three2 As Integer
        Public GameNote1 As Integer
        Public GameNote2 As Integer
    End Structure
    ''' <summary>
    ''' Position of a slot within a group of four that is marked as a triplet: Three is the marker
    ''' slot at the start of the group, and the next three slots get OneOfThree to ThreeOfThree.
    ''' </summary>
    Private Enum Three As Integer
        NotThree = 0
        OneOfThree = 1
        TwoOfThree = 2
        ThreeOfThree = 3
        Three = 4
    End Enum
    ''' <summary>
    ''' The whole file image; every property reads and writes it directly, so no values are cached
    ''' and an edit shows up at once in every later read.
    ''' </summary>
    Public bbsBody As Byte()
    ''' <summary>
    ''' Set by SaveAsBbs and carried over by Copy.
    ''' </summary>
    Public _FilePath As String
    Public ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property
    ''' <summary>
    ''' getString maps byte b to the character at position b + 1 of this table, and setString stores
    ''' the reverse; byte 0 ends a string.
    ''' </summary>
    Private Const cBBCodeTbl As String = _
            "" _
            + "                                " _
            + "　！" + Chr(&H22) + "＃＄％＆’（）＊＋，－．／" _
            + "０１２３４５６７８９：；＜＝＞？＠" _
            + "ＡＢＣＤＥＦＧＨＩＪＫＬＭＮＯＰＱＲＳＴＵＶＷＸＹＺ［￥］＾＿｀" _
            + "ａｂｃｄｅｆｇｈｉｊｋｌｍｎｏｐｑｒｓｔｕｖｗｘｙｚ｛｜｝～■      " _
            + "をぁぃぅぇぉゃゅょっ～あいうえおかきくけこ" _
            + "さしすせそ　。「」、・ヲァィゥェォャュョッーアイウエオカキクケコサシスセソ" _
            + "タチツテトナニヌネノハヒフヘホマミムメモヤユヨラリルレロワン゛゜" _
            + "たちつてとなにぬねのはひふへほまみむめもやゆよらりるれろわん★＠"
    ''' <summary>
    ''' Split on "|", the piece at index n names instrument n; index 0 is a blank piece, and
    ''' instrument number 0 also makes Playable false.
    ''' </summary>
    Private Const cBBInstTbl As String = _
            "" _
            + " |ピアノ|Ｅ・ピアノ|ロックオルガン" _
            + "|シンセリード|シンセベル|パイプオルガン" _
            + "|フォークギター|Ｅ・ギター|Ｄ・ギター|ロックギター|ピックベース|シンセベース|Ａ・ベース" _
            + "|ストリングス|バイオリン|コントラバス" _
            + "|ハープ|ピチカート" _
            + "|ピッコロ|フルート|クラリネット|オーボエ|ソプラノサックス|アルトサックス" _
            + "|ブラス|トランペット|トロンボーン|ホルン|チューバ" _
            + "|ハーモニカ|パンフルート|オカリナ" _
            + "|ビブラフォン|マリンバ|ティンパニー|スチールドラム|コーラス" _
            + "|シャミセン|コト|シャクハチ|ファミコン" _
            + "|ロックドラム|Ｅ・ドラム|シンセドラム" _
            + "|ガクダンセット|ボンゴセット|コンガセット|ワダイコセット" _
            + ""
    ''' <summary>
    ''' Indexed by instrument number minus 42 in RhythmNoteNoToName; each entry, split on "|", gives
    ''' the names for nibble values 0, 1, 2 and so on.
    ''' </summary>
    Private ReadOnly cBBRhythmTbl As String()
    Private ReadOnly cNoteName As String()
    ''' <summary>
    ''' Each entry is read as "hex:list": the part before the colon is matched against a key number,
    ''' and the list holds comma-separated codes for note positions 1 to 26.
    ''' </summary>
    Private ReadOnly cKeys As String()
    Private ReadOnly cHeader As BinField
    Private ReadOnly cCheckSum As BinField
    Private ReadOnly cCheckSumH As BinField
    Private ReadOnly cCheckSumL As BinField
    Private ReadOnly cReadOnly As BinField
    Private ReadOnly cTitle1 As BinField
    Private ReadOnly cTitle2 As BinField
    Private ReadOnly cTitle3 As BinField
    ''' <summary>
    ''' These arrays are indexed by part number 0 to 7, the range that PartCount loops over.
    ''' </summary>
    Private ReadOnly cInstNo As BinField()
    Private ReadOnly cRhythm As BinField()
    Private ReadOnly cLv As BinField()
    Private ReadOnly cPan As BinField()
    ''' <summary>
    ''' These spans hold stored offsets rather than the data; the *FieldAddress properties read each
    ''' one and add &amp;H40 to find the data.
    ''' </summary>
    Private ReadOnly cNotesFieldAddress As BinField()
    Private ReadOnly cKeyFieldAddress As BinField()
    Private ReadOnly cTouchFieldAddress As BinField()
    Private ReadOnly cBPMFieldAddress As BinField
    ''' <summary>
    ''' Only its first byte is read, and Measures subtracts 2 from it.
    ''' </summary>
    Private ReadOnly cMaxMeasureNo As BinField
    Public ReadOnly Property Header As String
        Get
            Return getString(cHeader)
        End Get
    End Property
    Public ReadOnly Property CheckSumH As Decimal
        Get
            Return getDecimal(cCheckSumH)
        End Get
    End Property
    Public ReadOnly Property CheckSumL As Decimal
        Get
            Return getDecimal(cCheckSumL)
        End Get
    End Property
    ''' <summary>
    ''' Only the first byte of the field is tested, and any nonzero value counts as read-only.
    ''' </summary>
    Public ReadOnly Property isReadOnly As Boolean
        Get
            Return (getBinary(cReadOnly)(0) <> 0)
        End Get
    End Property
    ''' <summary>
    ''' Joined with single spaces even when a line is empty, so empty lines still leave their
    ''' separating spaces.
    ''' </summary>
    Public ReadOnly Property Title As String
        Get
            Return Title1 + " " + Title2 + " " + Title3
        End Get
    End Property
    Public Property Title1 As String
        Get
            Return getString(cTitle1)
        End Get
        Set(value As String)
            setString(cTitle1, value)
        End Set
    End Property
    Public Property Title2 As String
        Get
            Return getString(cTitle2)
        End Get
        Set(value As String)
            setString(cTitle2, value)
        End Set
    End Property
    Public Property Title3 As String
        Get
            Return getString(cTitle3)
        End Get
        Set(value As String)
            setString(cTitle3, value)
        End Set
    End Property
    ''' <summary>
    ''' Default property, so bf(3) means bf.Playable(3); a part is playable exactly when its
    ''' instrument number is not 0.
    ''' </summary>
    Default Public ReadOnly Property Playable(partNo As Integer) As Boolean
        Get
            Return instNo(partNo) <> 0
        End Get
    End Property
    Public Property instNo(partNo As Integer) As Integer
        Get
            Return CInt(getDecimal(cInstNo(partNo)))
        End Get
        Set(value As Integer)
            setDecimal(cInstNo(partNo), value)
        End Set
    End Property
    Public ReadOnly Property instName(partNo As Integer) As String
        Get
            Return InstNoToName(instNo(partNo))
        End Get
    End Property
    Public ReadOnly Property Rhythm(PartNo As Integer) As Boolean
        Get
            Return (getDecimal(cRhythm(PartNo)) <> 0)
        End Get
    End Property
    Public Property Pan(partNo As Integer) As Integer
        Get
            Return CInt(getDecimal(cPan(partNo)))
        End Get
        Set(value As Integer)
            setDecimal(cPan(partNo), value)
        End Set
    End Property
    ''' <summary>
    ''' One byte holds two 4-bit levels, the high nibble for Lv1 and the low nibble for Lv2; for
    ''' example byte &amp;H5A gives Lv1 5 and Lv2 10.
    ''' </summary>
    Public Property Lv1(PartNo As Integer) As Integer
        Get
            Return (CInt(getDecimal(cLv(PartNo))) And &HF0) / &H10
        End Get
        Set(value As Integer)
            ' Reads the other nibble first so writing one level keeps the other; values are
            ' expected to be 0 to 15, so that each fits in its nibble.
            setDecimal(cLv(PartNo), value * &H10 + Lv2(PartNo))
        End Set
    End Property
    Public Property Lv2(PartNo As Integer) As Integer
        Get
            Return CInt(getDecimal(cLv(PartNo))) And &HF
        End Get
        Set(value As Integer)
            setDecimal(cLv(PartNo), Lv1(PartNo) * &H10 + value)
        End Set
    End Property
    ''' <summary>
    ''' Measures * 16 bytes starting at the part's note data, one byte per slot and 16 slots per
    ''' measure.
    ''' </summary>
    Public ReadOnly Property Notes(PartNo As Integer) As Byte()
        Get
            Return getBinary(NotesFieldAddress(PartNo))
        End Get
    End Property
    ''' <summary>
    ''' Returns 24 bytes from the start of the measure: its own 16 slots plus the first 8 of the
    ''' next measure.
    ''' </summary>
    Public ReadOnly Property Notes(Partno As Integer, MeasureNo As Integer) As Byte()
        Get
            Dim PartAddress = NotesFieldAddress(Partno)
            Return getBinary(New BinField(PartAddress.Addres + MeasureNo * 16, 24))
        End Get
    End Property
    ''' <summary>
    ''' Decodes one melody slot: bit 7 of a slot byte marks a note held on from the slot before,
    ''' &amp;HFF in the first slot of a group of four marks that group as a triplet, and the game
    ''' button comes from the key change in force at that slot.
    ''' </summary>
    Public ReadOnly Property MelodyNote(PartNo As Integer, MeasureNo As Integer, BeatNo As Integer) As MelodyNoteInfo
        Get
            Dim rtn As MelodyNoteInfo = New MelodyNoteInfo

            ' Reads the slot together with the two slots after it, because whether the note ends
            ' here depends on the next slot, or on the one after that when the next slot is a
            ' triplet marker.
            Dim slots = getBinary(New BinField(NotesFieldAddress(PartNo).Addres + MeasureNo * 16 + BeatNo, 3))
            rtn.NoteNo = slots(0) And &H7F
            ' EndNote is true when the following note byte has bit 7 clear, so it does not
            ' continue this note; a following &HFF marker is skipped. For example, slots 3C BC
            ' give NoteNo 60 and EndNote False.
            If slots(1) = &HFF Then
                If (slots(2) And &H80) = &H80 Then
                    rtn.EndNote = False
                Else
                    rtn.EndNote = True
                End If
            Else
                If (slots(1) And &H80) = &H80 Then
                    rtn.EndNote = False
                Else
                    rtn.EndNote = True
                End If
            End If
            ' A slot byte of 0 is a rest, and bit 7 set is a continuation; neither starts a note.
            If (slots(0) And &H80) = &H80 Or slots(0) = 0 Then
                rtn.StartNote = False
            Else
                rtn.StartNote = True
            End If
            rtn.NoteName = MelodyNoteNoToName(rtn.NoteNo)

            ' BeatNo And &HFC finds the first slot of the slot's group of four; for BeatNo 6 it
            ' checks slot 4, and 6 Mod 4 = 2 gives TwoOfThree.
            If getBinary(New BinField(NotesFieldAddress(PartNo).Addres + MeasureNo * 16 + (BeatNo And &HFC), 1))(0) = &HFF Then
                Select Case BeatNo Mod 4
                    Case 0
                        rtn.Three = Three.Three
                    Case 1
                        rtn.Three = Three.OneOfThree
                    Case 2
                        rtn.Three = Three.TwoOfThree
                    Case 3
                        rtn.Three = Three.ThreeOfThree
                End Select
            Else
                rtn.Three = Three.NotThree
            End If

            ' Rests and the marker slot of a triplet group get no game note and keep GameNote 0.
            If rtn.NoteNo <> 0 And Not rtn.Three = Three.Three Then
                ' Position of the note counted from the key's base note, starting at 1; NoteNo 62
                ' with base note 60 gives 3, which selects the third code in the list.
                Dim NoteInt As Integer = rtn.NoteNo - Key(PartNo, MeasureNo, BeatNo).ChangeBaseNote + 1
                For index As Integer = 0 To cKeys.Length - 1
                    ' The hex before the colon is parsed with Val and compared with the key
                    ' number; if more than one entry matches, the last one that matches wins.
                    If Key(PartNo, MeasureNo, BeatNo).ChangeKey = Val("&H" + cKeys(index).Split(":")(0)) Then
                        Dim keyText As String
                        ' Positions outside 1 to 26 have no code in the list, so the entry is
                        ' skipped and the fields keep their defaults.
                        If NoteInt < 1 Or 26 < NoteInt Then _
                            Continue For
                        ' In each code, the first character sets the R flag, the second sets the L
                        ' flag and the last gives the GameNote value; all three rely on VB's
                        ' implicit string conversions.
                        keyText = cKeys(index).Split(":")(1).Split(",")(NoteInt - 1)
                        rtn.GameNote = Right(keyText, 1)
                        rtn.GameNoteWithR = Left(keyText, 1)
                        rtn.GameNoteWithL = Mid(keyText, 2, 1)
                    End If
                Next index
            End If

            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Decodes one rhythm slot, where the high and low nibbles are two independent notes, each with
    ''' its own button and its own triplet mark.
    ''' </summary>
    Public ReadOnly Property RhythmNote(PartNo As Integer, MeasureNo As Integer, BeatNo As Integer) As RhythmNoteInfo
        Get
            Dim rtn As RhythmNoteInfo = New RhythmNoteInfo

            Dim slot As Byte = getBinary(New BinField(NotesFieldAddress(PartNo).Addres + MeasureNo * 16 + BeatNo, 1))(0)
            rtn.NoteNo = slot
            ' For example, slot &H62 gives NoteNo1 6, which maps to Down below, and NoteNo2 2,
            ' which maps to A.
            rtn.NoteNo1 = (slot And &HF0) / &H10
            rtn.NoteNo2 = slot And &HF
            ' Names depend on the part's instrument through Part, which goes through the rhythm
            ' table offset by 42.
            rtn.NoteName1 = RhythmNoteNoToName(Part(PartNo).InstNo, rtn.NoteNo1)
            rtn.NoteName2 = RhythmNoteNoToName(Part(PartNo).InstNo, rtn.NoteNo2)
            ' Low-nibble values 1 to 4 map to face buttons; any other value gives None.
            Select Case rtn.NoteNo2
                Case 1
                    rtn.GameNote2 = GameNote.B
                Case 2
                    rtn.GameNote2 = GameNote.A
                Case 3
                    rtn.GameNote2 = GameNote.Y
                Case 4
                    rtn.GameNote2 = GameNote.X
                Case Else
                    rtn.GameNote2 = GameNote.None
            End Select
            ' High-nibble values 5 to 10 map to the directions, L and R; values below 5 fall to
            ' None here.
            Select Case rtn.NoteNo1
                Case 5
                    rtn.GameNote1 = GameNote.Up
                Case 6
                    rtn.GameNote1 = GameNote.Down
                Case 7
                    rtn.GameNote1 = GameNote.Left
                Case 8
                    rtn.GameNote1 = GameNote.Right
                Case 9
                    rtn.GameNote1 = GameNote.L
                Case 10
                    rtn.GameNote1 = GameNote.R
                Case Else
                    rtn.GameNote1 = GameNote.None
            End Select

            ' Triplets are marked per nibble: a high nibble of F in the group's first slot marks
            ' voice 1, so marker byte &HF0 sets only Three1.
            If (getBinary(New BinField(NotesFieldAddress(PartNo).Addres + MeasureNo * 16 + (BeatNo And &HFC), 1))(0) And &HF0) = &HF0 Then
                Select Case BeatNo Mod 4
                    Case 0
                        rtn.Three1 = Three.Three
                    Case 1
                        rtn.Three1 = Three.OneOfThree
                    Case 2
                        rtn.Three1 = Three.TwoOfThree
                    Case 3
                        rtn.Three1 = Three.ThreeOfThree
                End Select
            Else
                rtn.Three1 = Three.NotThree
            End If
            ' A low nibble of F in the group's first slot marks voice 2 as a triplet, in the same
            ' way as voice 1.
            If (getBinary(New BinField(NotesFieldAddress(PartNo).Addres + MeasureNo * 16 + (BeatNo And &HFC), 1))(0) And &HF) = &HF Then
                Select Case BeatNo Mod 4
                    Case 0
                        rtn.Three2 = Three.Three
                    Case 1
                        rtn.Three2 = Three.OneOfThree
                    Case 2
                        rtn.Three2 = Three.TwoOfThree
                    Case 3
                        rtn.Three2 = Three.ThreeOfThree
                End Select
            Else
                rtn.Three2 = Three.NotThree
            End If
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Skips &amp;HFF triplet markers and ignores the continuation bit; returns 0 when every slot
    ''' is a rest.
    ''' </summary>
    Public ReadOnly Property HighestNoteNo(PartNo As Integer) As Integer
        Get
            Dim rtn As Integer = 0
            For Each note As Byte In Notes(PartNo)
                If note <> &HFF And (note And &H7F) > rtn Then
                    rtn = note And &H7F
                End If
            Next
            Return rtn
        End Get
    End Property
    Public Structure BPMInfo
        Public ChangePoint As Decimal
        Public ChangeBPM As Integer
        Public BPMChangeEND As Boolean
    End Structure
    ''' <summary>
    ''' Entries are 4 bytes: a 2-byte little-endian point, then a 2-byte BPM. Because
    ''' BPMFieldAddress has length 2, each offset read returns two bytes. A point of 65535 (FF FF)
    ''' marks the end of the list.
    ''' </summary>
    Public ReadOnly Property BPMChange(Index As Integer) As BPMInfo
        Get
            Dim rtn As New BPMInfo
            rtn.ChangePoint = getDecimal(BPMFieldAddress, Index * 4)
            rtn.ChangeBPM = CInt(getDecimal(BPMFieldAddress, Index * 4 + 2))
            If rtn.ChangePoint = 65535 Then
                rtn.BPMChangeEND = True
            Else
                rtn.BPMChangeEND = False
            End If
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Points are in thirds of a slot, so each is divided by 3 before it is compared with the slot
    ''' index MeasureNo * 16 + BeatNo. With entries (0,120),(96,140),end, measure 2 beat 0 is slot
    ''' 32; 96 / 3 = 32 is not greater than 32, so the walk reaches entry 1 and returns 140.
    ''' </summary>
    Public ReadOnly Property BPM(MeasureNo As Integer, BeatNo As Integer) As Integer
        Get
            Dim index As Integer = 0
            Do Until BPMChange(index).BPMChangeEND _
                    Or BPMChange(index + 1).ChangePoint / 3 > MeasureNo * 16 + BeatNo
                index += 1
            Loop
            Return BPMChange(index).ChangeBPM
        End Get
    End Property
    Public Structure KeyInfo
        Public ChangePoint As Decimal
        Public ChangeKey As Integer
        Public ChangeBaseNote As Integer
        Public ChangeVolume As Integer
        Public KeyChangeEND As Boolean
    End Structure
    ''' <summary>
    ''' Entries are 8 bytes: a 2-byte point, then base note at +2, key at +3 and volume at +4; bytes
    ''' 5 to 7 are neither read nor written by this class.
    ''' </summary>
    Public ReadOnly Property KeyChange(PartNo As Integer, Index As Integer) As KeyInfo
        Get
            Dim rtn As New KeyInfo
            rtn.ChangePoint = getDecimal(KeyFieldAddress(PartNo), Index * 8)
            rtn.ChangeBaseNote = CInt(getDecimal(New BinField(KeyFieldAddress(PartNo).Addres + Index * 8 + 2, 1)))
            rtn.ChangeKey = CInt(getDecimal(New BinField(KeyFieldAddress(PartNo).Addres + Index * 8 + 3, 1)))
            rtn.ChangeVolume = CInt(getDecimal(New BinField(KeyFieldAddress(PartNo).Addres + Index * 8 + 4, 1)))
            If rtn.ChangePoint = 65535 Then
                rtn.KeyChangeEND = True
            Else
                rtn.KeyChangeEND = False
            End If
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Walks forward while the next entry starts at or before the slot, in thirds as in BPM; entry
    ''' 0 is returned even when it starts later than the slot.
    ''' </summary>
    Public ReadOnly Property Key(PartNo As Integer, MeasureNo As Integer, BeatNo As Integer) As KeyInfo
        Get
            Dim index As Integer = 0
            Dim rtn As New KeyInfo
            Do
                rtn = KeyChange(PartNo, index)
                index += 1
                If KeyChange(PartNo, index).ChangePoint / 3 > MeasureNo * 16 + BeatNo _
                        Or rtn.KeyChangeEND Then
                    Exit Do
                End If
            Loop
            Return rtn
        End Get
    End Property
    Public Structure TouchInfo
        Public TouchPointStart As Decimal
        Public TouchPointEnd As Decimal
        Public TouchEnd As Boolean
    End Structure
    ''' <summary>
    ''' Entries are 4 bytes, a 2-byte start point and a 2-byte end point; a start of 65535 ends the
    ''' list.
    ''' </summary>
    Public ReadOnly Property TouchNote(PartNo As Integer, index As Integer) As TouchInfo
        Get
            Dim rtn As New TouchInfo
            rtn.TouchPointStart = getDecimal(TouchFieldAddress(PartNo), index * 4)
            rtn.TouchPointEnd = getDecimal(New BinField(TouchFieldAddress(PartNo).Addres + index * 4 + 2, 2))

            If rtn.TouchPointStart = 65535 Then
                rtn.TouchEnd = True
            Else
                rtn.TouchEnd = False
            End If
            Return rtn
        End Get
    End Property
    Public ReadOnly Property Measures As Integer
        Get
            Return (getBinary(cMaxMeasureNo)(0) - 2)
        End Get
    End Property
    ''' <summary>
    ''' Counts playable parts among 0 to 7, so they need not be contiguous; for example, parts 0 and
    ''' 5 give 2.
    ''' </summary>
    Public ReadOnly Property PartCount As Integer
        Get
            Dim rtn As Integer = 0
            For i As Integer = 0 To 7
                If Part(i).Playable Then
                    rtn += 1
                End If
            Next
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Stored offsets are relative to position &amp;H40 of bbsBody; the length covers all measures
    ''' at 16 bytes each.
    ''' </summary>
    Public ReadOnly Property NotesFieldAddress(PartNo As Integer) As BinField
        Get
            Return New BinField(CInt(getDecimal(cNotesFieldAddress(PartNo))) + &H40, Measures * 16)
        End Get
    End Property
    ''' <summary>
    ''' Length 2 is the size of each number read from the list, not the size of the list.
    ''' </summary>
    Public ReadOnly Property BPMFieldAddress As BinField
        Get
            Return New BinField(CInt(getDecimal(cBPMFieldAddress)) + &H40, 2)
        End Get
    End Property
    ''' <summary>
    ''' Index of the end entry plus the number of all-zero entries right after it. With the end
    ''' entry at 3, entries 4 and 5 zero and entry 6 nonzero, it returns 5. The scan needs a nonzero
    ''' entry somewhere after the end entry to stop.
    ''' </summary>
    Public ReadOnly Property BPMChangeCountMAX As Integer
        Get
            Dim rtn As Integer
            rtn = 0
            Do While BPMChange(rtn).BPMChangeEND = False
                rtn += 1
            Loop
            rtn += 1

            Do Until (BPMChange(rtn).ChangeBPM <> 0 Or BPMChange(rtn).ChangePoint <> 0)
                rtn += 1
            Loop
            rtn -= 1
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' The index of the end entry, which is also the number of real entries before it.
    ''' </summary>
    Public ReadOnly Property BPMChangeCount As Integer
        Get
            Dim rtn As Integer = 0
            Do While BPMChange(rtn).BPMChangeEND = False
                rtn += 1
            Loop
            Return rtn
        End Get
    End Property
    Public ReadOnly Property KeyFieldAddress(PartNo As Integer) As BinField
        Get
            Return New BinField(CInt(getDecimal(cKeyFieldAddress(PartNo))) + &H40, 2)
        End Get
    End Property
    ''' <summary>
    ''' Works like BPMChangeCountMAX, but an entry counts as zero only when its point, key, base
    ''' note and volume are all 0.
    ''' </summary>
    Public ReadOnly Property KeyChangeCountMAX(PartNo As Integer) As Integer
        Get
            Dim rtn As Integer
            rtn = 0
            Do While KeyChange(PartNo, rtn).KeyChangeEND = False
                rtn += 1
            Loop
            rtn += 1

            Do Until ((KeyChange(PartNo, rtn).ChangeKey <> 0) Or _
                     (KeyChange(PartNo, rtn).ChangePoint <> 0) Or _
                     (KeyChange(PartNo, rtn).ChangeBaseNote <> 0) Or _
                     (KeyChange(PartNo, rtn).ChangeVolume <> 0))
                rtn += 1
            Loop
            rtn -= 1
            Return rtn
        End Get
    End Property
    Public ReadOnly Property KeyChangeCount(PartNo As Integer) As Integer
        Get
            Dim rtn As Integer = 0
            Do While KeyChange(PartNo, rtn).KeyChangeEND = False
                rtn += 1
            Loop
            Return rtn
        End Get
    End Property
    Public ReadOnly Property TouchFieldAddress(PartNo As Integer) As BinField
        Get
            Return New BinField(CInt(getDecimal(cTouchFieldAddress(PartNo))) + &H40, 2)
        End Get
    End Property
    Public ReadOnly Property TouchNoteCount(PartNo As Integer) As Integer
        Get
            Dim rtn As Integer = 0
            Do While TouchNote(PartNo, rtn).TouchEnd = False
                rtn += 1
            Loop
            Return rtn
        End Get
    End Property
    ''' <summary>
    ''' Returns a new array of Length bytes; a span past the end of bbsBody throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Private Function getBinary(bfTarget As BinField) As Byte()
        Dim rtn() As Byte
        ReDim rtn(bfTarget.Length - 1)
        For i As Integer = bfTarget.Addres To bfTarget.Addres + bfTarget.Length - 1
            rtn(i - bfTarget.Addres) = bbsBody(i)
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' Stops at the first 0 byte or at the field's end, whichever comes first, so a full-length
    ''' field needs no terminator.
    ''' </summary>
    Private Function getString(bfTarget As BinField) As String
        Dim rtn As String = ""
        For i As Integer = bfTarget.Addres To bfTarget.Addres + bfTarget.Length - 1
            If bbsBody(i) = 0 Then
                Exit For
            End If
            rtn = rtn & Mid(cBBCodeTbl, bbsBody(i) + 1, 1)
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' Little-endian: byte i is weighted by 256^i, so bytes 34 12 give &amp;H1234, which is 4660.
    ''' </summary>
    Private Function getDecimal(bfTarget As BinField) As Decimal
        Dim rtn As Decimal = 0
        For i As Integer = 0 To bfTarget.Length - 1
            rtn = rtn + bbsBody(bfTarget.Addres + i) * 256 ^ i
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' OffSet moves the start, but the byte count still comes from the field's Length.
    ''' </summary>
    Private Function getDecimal(bfTarget As BinField, OffSet As Integer) As Decimal
        Dim rtn As Decimal = 0
        For i As Integer = 0 To bfTarget.Length - 1
            rtn = rtn + bbsBody(bfTarget.Addres + i + OffSet) * 256 ^ i
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' Copies exactly Length bytes; setValue must hold at least that many.
    ''' </summary>
    Private Sub setBinary(bfTarget As BinField, setValue As Byte())
        Dim index As Integer = &H0
        For i As Integer = bfTarget.Addres To bfTarget.Addres + bfTarget.Length - 1
            bbsBody(i) = setValue(index)
            index += 1
        Next
    End Sub
    ''' <summary>
    ''' Each character is stored as its position in cBBCodeTbl minus one, and the first match wins
    ''' when a character appears twice. Characters not in the table, including half-width letters
    ''' and digits, become &amp;H20, and so does a half-width space, whose first match is the
    ''' terminator 0. Text longer than the field is cut, and the rest of the field is zero-filled
    ''' so getString stops there.
    ''' </summary>
    Private Sub setString(bfTarget As BinField, setValue As String)
        For i As Integer = bfTarget.Addres To bfTarget.Addres + bfTarget.Length - 1
            If i - bfTarget.Addres < setValue.Length Then
                If InStr(cBBCodeTbl, setValue.Substring(i - bfTarget.Addres, 1)) > 1 Then
                    bbsBody(i) = InStr(cBBCodeTbl, setValue.Substring(i - bfTarget.Addres, 1)) - 1
                Else
                    bbsBody(i) = &H20
                End If
            Else
                bbsBody(i) = 0
            End If

        Next
    End Sub
    ''' <summary>
    ''' Byte i gets the value integer-divided by 256 i times, Mod 256, so 4660 in two bytes becomes
    ''' 34 12, and anything above the field's range is dropped.
    ''' </summary>
    Private Sub setDecimal(bfTarget As BinField, setValue As Decimal)
        For i As Integer = 0 To bfTarget.Length - 1
            Dim temp As Decimal = setValue
            If i > 0 Then
                For j As Integer = 0 To i - 1
                    temp = temp \ 256
                Next
            End If
            bbsBody(bfTarget.Addres + i) = Int(temp) Mod 256
        Next
    End Sub
    ''' <summary>
    ''' Same as the two-argument form, shifted by OffSet bytes.
    ''' </summary>
    Private Sub setDecimal(bfTarget As BinField, setValue As Decimal, OffSet As Integer)
        For i As Integer = 0 To bfTarget.Length - 1
            Dim temp As Decimal = setValue
            If i > 0 Then
                For j As Integer = 0 To i - 1
                    temp = temp \ 256
                Next
            End If
            bbsBody(bfTarget.Addres + i + OffSet) = temp Mod 256
        Next
    End Sub
    ''' <summary>
    ''' Octave is Int(NoteNo / 12 - 1), and the name is cNoteName at NoteNo Mod 12, so 60 gives "4"
    ''' followed by cNoteName(0); returns "" when cNoteName is too short.
    ''' </summary>
    Public Function MelodyNoteNoToName(NoteNo As Integer) As String
        If cNoteName.Length > NoteNo Mod 12 Then
            Return Int(NoteNo / 12 - 1).ToString() & cNoteName(NoteNo Mod 12)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Entry 0 of the rhythm table belongs to instrument 42, and a nibble value past the end of its
    ''' "|" list gives "".
    ''' </summary>
    Public Function RhythmNoteNoToName(InstNo As Integer, NoteNo As Integer) As String
        If cBBRhythmTbl.Length > InstNo - 42 Then
            If cBBRhythmTbl(InstNo - 42).Split("|").Length > NoteNo Then
                Return cBBRhythmTbl(InstNo - 42).Split("|")(NoteNo)
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Instrument numbers past the end of the list give "".
    ''' </summary>
    Public Function InstNoToName(InstNo As Integer) As String
        If cBBInstTbl.Split("|").Length > InstNo Then
            Return cBBInstTbl.Split("|")(InstNo)
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' Puts the new entry before the first entry whose point is greater, so it lands after any
    ''' entries with an equal point; the end entry at 65535 catches every smaller point. The For
    ''' bounds are evaluated once, so shifting does not change them. With points 0, 96, end,
    ''' inserting 48 gives NewIndex 1; slot 3 then gets end, slot 2 gets 96 and slot 1 gets 48.
    ''' </summary>
    Public Sub InsertBPMChange(ChangePoint As Decimal, ChangeBPM As Integer)
        Dim NewIndex As Integer
        For index As Integer = 0 To BPMChangeCount
            If ChangePoint < BPMChange(index).ChangePoint Then
                NewIndex = index
                Exit For
            End If
        Next

        ' Copies from the end downward, the end entry included, so no entry is overwritten before
        ' it has been moved.
        For index As Integer = BPMChangeCount + 1 To NewIndex Step -1
            UpdateBPMChange(index, BPMChange(index - 1).ChangePoint, BPMChange(index - 1).ChangeBPM)
        Next

        UpdateBPMChange(NewIndex, ChangePoint, ChangeBPM)
    End Sub
    ''' <summary>
    ''' Moves each later entry down one place, the end entry included. With A, B, end, deleting 0
    ''' leaves B, end, end, because the old end slot is not cleared.
    ''' </summary>
    Public Sub DeleteBPMChange(Index As Integer)
        Dim index2 As Integer

        index2 = Index
        Do While BPMChange(index2).BPMChangeEND = False
            UpdateBPMChange(index2, BPMChange(index2 + 1).ChangePoint, BPMChange(index2 + 1).ChangeBPM)
            index2 += 1
        Loop
        Return
    End Sub
    ''' <summary>
    ''' Writes the entry in place with no check that the points stay sorted.
    ''' </summary>
    Public Sub UpdateBPMChange(Index As Integer, ChangePoint As Decimal, ChangeBPM As Integer)
        setDecimal(New BinField(BPMFieldAddress.Addres + Index * 4, 2), ChangePoint)
        setDecimal(New BinField(BPMFieldAddress.Addres + 2 + Index * 4, 2), ChangeBPM)
    End Sub
    ''' <summary>
    ''' Same insert as InsertBPMChange, applied to this part's 8-byte key entries.
    ''' </summary>
    Public Sub InsertKeyChange(PartNo As Integer, ChangePoint As Decimal, ChangeKey As Integer, ChangeBaseNote As Integer, ChangeVolume As Integer)
        Dim NewIndex As Integer
        For index As Integer = 0 To KeyChangeCount(PartNo)
            If ChangePoint < KeyChange(PartNo, index).ChangePoint Then
                NewIndex = index
                Exit For
            End If
        Next

        For index As Integer = KeyChangeCount(PartNo) + 1 To NewIndex Step -1
            UpdateKeyChange(PartNo, index, KeyChange(PartNo, index - 1).ChangePoint, _
                            KeyChange(PartNo, index - 1).ChangeKey, _
                            KeyChange(PartNo, index - 1).ChangeBaseNote, _
                            KeyChange(PartNo, index - 1).ChangeVolume)
        Next

        UpdateKeyChange(PartNo, NewIndex, ChangePoint, ChangeKey, ChangeBaseNote, ChangeVolume)
    End Sub
    ''' <summary>
    ''' Same shifting delete as DeleteBPMChange; bytes 5 to 7 of each entry stay where they were.
    ''' </summary>
    Public Sub DeleteKeyChange(PartNo As Integer, Index As Integer)
        Dim index2 As Integer

        index2 = Index
        Do While KeyChange(PartNo, index2).KeyChangeEND = False
            UpdateKeyChange(PartNo, index2, KeyChange(PartNo, index2 + 1).ChangePoint, _
                            KeyChange(PartNo, index2 + 1).ChangeKey, _
                            KeyChange(PartNo, index2 + 1).ChangeBaseNote, _
                            KeyChange(PartNo, index2 + 1).ChangeVolume)
            index2 += 1
        Loop
        Return
    End Sub
    ''' <summary>
    ''' Writes only bytes 0 to 4 of the 8-byte entry.
    ''' </summary>
    Public Sub UpdateKeyChange(PartNo As Integer, Index As Integer, _
                               ChangePoint As Decimal, ChangeKey As Integer, _
                               ChangeBaseNote As Integer, ChangeVolume As Integer)
        setDecimal(New BinField(KeyFieldAddress(PartNo).Addres + Index * 8, 2), ChangePoint)
        setDecimal(New BinField(KeyFieldAddress(PartNo).Addres + 2 + Index * 8, 1), ChangeBaseNote)
        setDecimal(New BinField(KeyFieldAddress(PartNo).Addres + 3 + Index * 8, 1), ChangeKey)
        setDecimal(New BinField(KeyFieldAddress(PartNo).Addres + 4 + Index * 8, 1), ChangeVolume)
    End Sub
    ''' <summary>
    ''' Same insert as InsertBPMChange, ordered by start point.
    ''' </summary>
    Public Sub InsertTouchNote(PartNo As Integer, TouchPointStart As Decimal, TouchPointEnd As Decimal)
        Dim NewIndex As Integer
        For index As Integer = 0 To TouchNoteCount(PartNo)
            If TouchPointStart < TouchNote(PartNo, index).TouchPointStart Then
                NewIndex = index
                Exit For
            End If
        Next

        For index As Integer = TouchNoteCount(PartNo) + 1 To NewIndex Step -1
            UpdateTouchNote(PartNo, index, TouchNote(PartNo, index - 1).TouchPointStart, _
                            TouchNote(PartNo, index - 1).TouchPointEnd)
        Next

        UpdateTouchNote(PartNo, NewIndex, TouchPointStart, TouchPointEnd)
    End Sub
    ''' <summary>
    ''' Same shifting delete as DeleteBPMChange, for touch entries.
    ''' </summary>
    Public Sub DeleteTouchNote(PartNo As Integer, Index As Integer)
        Dim index2 As Integer

        index2 = Index
        Do While TouchNote(PartNo, index2).TouchEnd = False
            UpdateTouchNote(PartNo, index2, TouchNote(PartNo, index2 + 1).TouchPointStart, _
                            TouchNote(PartNo, index2 + 1).TouchPointEnd)
            index2 += 1
        Loop
        Return
    End Sub
    Public Sub UpdateTouchNote(PartNo As Integer, Index As Integer, _
                               TouchPointStart As Decimal, TouchPointEnd As Decimal)
        setDecimal(New BinField(TouchFieldAddress(PartNo).Addres + Index * 4, 2), TouchPointStart)
        setDecimal(New BinField(TouchFieldAddress(PartNo).Addres + 2 + Index * 4, 2), TouchPointEnd)
    End Sub
    ''' <summary>
    ''' Adds up the first &amp;H6000 bytes as little-endian 32-bit words. The loop's own step plus
    ''' index += 3 advances 4 bytes at a time, so the last word read starts at &amp;H5FFC.
    ''' </summary>
    Public Sub RegenerateCheckSum()
        Dim CheckSum As UInt64 = 0
        Dim index As Integer
        For index = 0 To &H5FFF
            CheckSum += bbsBody(index)
            CheckSum += bbsBody(index + 1) * &H100UL
            CheckSum += bbsBody(index + 2) * &H10000UL
            CheckSum += bbsBody(index + 3) * &H1000000UL
            index += 3
        Next

        ' Writes the low 32 bits of the sum, then its two's complement, so the two words add up to
        ' 0 mod 2^32; a sum of &H12345678 gives 78 56 34 12 followed by 88 A9 CB ED.
        With cCheckSumH
            index = .Addres
            bbsBody(index) = CheckSum And &HFFUL
            bbsBody(index + 1) = (CheckSum \ &H100UL) And &HFFUL
            bbsBody(index + 2) = (CheckSum \ &H10000UL) And &HFFUL
            bbsBody(index + 3) = (CheckSum \ &H1000000UL) And &HFFUL
            bbsBody(index + 4) = (CULng((Not CheckSum) + 1) And &HFFUL)
            bbsBody(index + 5) = (CULng((Not CheckSum) + 1) \ &H100UL) And &HFFUL
            bbsBody(index + 6) = (CULng((Not CheckSum) + 1) \ &H10000UL) And &HFFUL
            bbsBody(index + 7) = (CULng((Not CheckSum) + 1) \ &H1000000UL) And &HFFUL
        End With
    End Sub
    ''' <summary>
    ''' FileMode.Create overwrites an existing file. _FilePath is updated only after the write, so
    ''' if the write throws, the old path is kept.
    ''' </summary>
    Public Sub SaveAsBbs(FilePath As String)
        Using fs As New System.IO.FileStream(FilePath, IO.FileMode.Create, System.IO.FileAccess.Write)
            fs.Write(bbsBody, 0, bbsBody.Length - 1)
        End Using
        Me._FilePath = FilePath
        Return
    End Sub
    ''' <summary>
    ''' Relies on the new instance's bbsBody already holding at least &amp;H6000 bytes; only that
    ''' many bytes are copied, together with the path.
    ''' </summary>
    Public Function Copy() As BbsFile
        Dim rtn As New BbsFile
        For i As Integer = 0 To &H5FFF
            rtn.bbsBody(i) = Me.bbsBody(i)
        Next
        rtn._FilePath = Me._FilePath
        Return rtn
    End Function
End Class
