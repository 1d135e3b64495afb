''' <summary>
''' Checks BbsFile against the image SongImage writes: reading the header, titles, part fields,
''' melody and rhythm slots and the tempo, key and touch lists, then editing, checksums, saving and
''' copying. xUnit builds a new instance for each test, so every test gets its own temporary file
''' and freshly read song and may edit it freely. Dispose deletes that file and the copy written
''' beside it on saving. Expected values follow from the bytes SongImage puts at each layout
''' address.
''' </summary>
Public Class BbsFileTests
    Implements IDisposable

    Private ReadOnly path As String = SongImage.WriteSong()
    Private ReadOnly song As New BbsFile(path)

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(path)
        IO.File.Delete(path & ".saved")
    End Sub

    <Fact>
    Public Sub ReadsHeaderTitlesFlagAndCheckSumWords()
        Assert.Equal(path, song.FilePath)
        Assert.Equal("ＢＢＳ　ＳＯＮＧ", song.Header)
        Assert.Equal("ＳＯＮＧ ＢＹ ＴＥＳＴ", song.Title)
        Assert.True(song.isReadOnly)
        ' Byte &H19 holds 6; Measures takes off the 2 that the layout adds.
        Assert.Equal(4, song.Measures)
        ' The words are read as little-endian and unsigned: bytes 78 56 34 12 give &H12345678, and
        ' &HEDCBA988 gives 3989547400, beyond the Integer range.
        Assert.Equal(305419896D, song.CheckSumH)
        Assert.Equal(3989547400D, song.CheckSumL)
    End Sub

    <Fact>
    Public Sub OpeningAMissingFileThrows()
        Assert.Throws(Of IO.FileNotFoundException)(Function() New BbsFile(path & ".missing"))
    End Sub

    <Fact>
    Public Sub EditsATitleThroughTheCharacterTable()
        song.Title1 = "ＡあaＺ"
        ' The half-width a comes back as the full-width space, while あ is kept.
        Assert.Equal("Ａあ　Ｚ", song.Title1)
        Assert.Equal(65, song.bbsBody(&H40))
        ' A half-width space is stored as the full-width one, not as the terminator.
        song.Title1 = "Ａ Ｂ"
        Assert.Equal("Ａ　Ｂ", song.Title1)
        song.Title1 = "０１２３４５６７８９ＡＢＣＤＥＦＧＨ"
        Assert.Equal("０１２３４５６７８９ＡＢＣＤＥＦ", song.Title1)
        Assert.Equal("ＢＹ", song.Title2)
        song.Title1 = "Ｘ"
        ' A shorter title zeroes the rest of its 16 bytes, so nothing of the longer title remains.
        Assert.Equal(New Byte(14) {}, song.bbsBody.Skip(&H41).Take(15).ToArray())
    End Sub

    <Fact>
    Public Sub ReadsAndSetsThePartFields()
        Assert.True(song(0))
        Assert.False(song(2))
        Assert.Equal("ピアノ", song.instName(0))
        Assert.True(song.Rhythm(1))
        Assert.False(song.Rhythm(0))
        Assert.Equal(64, song.Pan(0))
        ' &H80 holds &H5A: Lv1 is the high nibble 5 and Lv2 the low nibble A, which is 10.
        Assert.Equal(5, song.Lv1(0))
        Assert.Equal(10, song.Lv2(0))
        song.Lv1(0) = 3
        Assert.Equal(&H3A, song.bbsBody(&H80))
        song.Lv2(0) = 7
        Assert.Equal(&H37, song.bbsBody(&H80))
        Assert.Equal(2, song.PartCount)
        song.instNo(2) = 2
        song.Pan(2) = 100
        Dim part = song.Part(2)
        ' Part 2 had instrument 0 and was not playable; with instrument 2 it is, and PartCount
        ' rises from 2 to 3.
        Assert.True(part.Playable)
        Assert.Equal("Ｅ・ピアノ", part.InstName)
        Assert.Equal(100, part.Pan)
        Assert.Equal(3, song.PartCount)
        part = song.Part(0)
        Assert.Equal({1, 64, 3, 7, 60}, {part.InstNo, part.Pan, part.Lv1, part.Lv2, part.Notes(0)})
        Assert.False(part.Rhythm)
        Assert.True(song.Part(1).Rhythm)
    End Sub

    <Fact>
    Public Sub ReadsMelodyNotes()
        Dim started = song.MelodyNote(0, 0, 0)
        Assert.Equal("4C", started.NoteName)
        Assert.True(started.StartNote)
        Assert.False(started.EndNote)
        ' 60 is 0 semitones above the major key's base note 60, so entry 001 of key row 0 gives no
        ' R flag, no L flag and button 1, Down.
        Assert.Equal(BbsFile.GameNote.Down, started.GameNote)
        Assert.False(started.GameNoteWithR Or started.GameNoteWithL)
        Assert.Equal(0, started.Three)
        Dim carried = song.MelodyNote(0, 0, 1)
        Assert.False(carried.StartNote)
        Assert.True(carried.EndNote)
        Dim rest = song.MelodyNote(0, 0, 2)
        Assert.Equal(0, rest.NoteNo)
        Assert.False(rest.StartNote)
        ' The slot after 62 is a triplet marker, so the end is read from the slot after that.
        Assert.True(song.MelodyNote(0, 0, 3).EndNote)
        Dim marker = song.MelodyNote(0, 0, 4)
        ' &HFF marks a triplet group: the marker itself reads Three 4 and has no note or button,
        ' and the second slot after it reads 2.
        Assert.Equal(4, marker.Three)
        Assert.False(marker.StartNote)
        Assert.Equal(BbsFile.GameNote.None, marker.GameNote)
        Assert.Equal(2, song.MelodyNote(0, 0, 6).Three)
        Dim withR = song.MelodyNote(0, 0, 8)
        Assert.Equal("4C#", withR.NoteName)
        Assert.Equal(BbsFile.GameNote.Down, withR.GameNote)
        Assert.True(withR.GameNoteWithR)
        Dim withL = song.MelodyNote(0, 0, 9)
        ' 74 is 14 semitones above 60, and entry 14 of the major row is 012: the L flag with
        ' button 2, Left.
        Assert.Equal(BbsFile.GameNote.Left, withL.GameNote)
        Assert.True(withL.GameNoteWithL)
        Assert.False(withL.GameNoteWithR)
    End Sub

    <Fact>
    Public Sub ReadsRhythmNotes()
        Dim both = song.RhythmNote(1, 0, 0)
        ' &H63 holds two rhythm notes, high nibble 6 and low nibble 3, named from instrument 42's
        ' row at entries 6 and 3.
        Assert.Equal(6, both.NoteNo1)
        Assert.Equal(3, both.NoteNo2)
        Assert.Equal("ミドルタム", both.NoteName1)
        Assert.Equal("クローズハイハット", both.NoteName2)
        Assert.Equal(BbsFile.GameNote.Down, both.GameNote1)
        Assert.Equal(BbsFile.GameNote.Y, both.GameNote2)
        Assert.Equal(0, both.Three1 + both.Three2)
        Dim highTriplet = song.RhythmNote(1, 0, 5)
        ' The &HF0 before this slot marks a triplet group in the high nibble only, so &H51 gets
        ' Three1 1 while Three2 stays 0.
        Assert.Equal(1, highTriplet.Three1)
        Assert.Equal(0, highTriplet.Three2)
        Assert.Equal(BbsFile.GameNote.Up, highTriplet.GameNote1)
        Assert.Equal(BbsFile.GameNote.B, highTriplet.GameNote2)
        Dim lowTriplet = song.RhythmNote(1, 0, 10)
        Assert.Equal(0, lowTriplet.Three1)
        Assert.Equal(2, lowTriplet.Three2)
        Assert.Equal(BbsFile.GameNote.X, lowTriplet.GameNote2)
        Assert.Equal(4, song.RhythmNote(1, 0, 8).Three2)
    End Sub

    <Fact>
    Public Sub EditsTheTempoList()
        Assert.Equal(2, song.BPMChangeCount)
        ' 7 fits the 32 bytes from the tempo list at &HC0 to part 0's key list at &HE0: eight
        ' 4-byte entries, one kept for the end marker.
        Assert.Equal(7, song.BPMChangeCountMAX)
        Assert.Equal(150, song.BPMChange(1).ChangeBPM)
        Assert.True(song.BPMChange(2).BPMChangeEND)
        song.InsertBPMChange(96, 140)
        song.InsertBPMChange(48, 130)
        ' The new 96 goes after the one already there, and the end marker 65535 moves down with
        ' each insert.
        Assert.Equal({0D, 48D, 96D, 96D, 65535D}, Enumerable.Range(0, 5).Select(Function(i) song.BPMChange(i).ChangePoint))
        Assert.Equal({120, 130, 150, 140}, Enumerable.Range(0, 4).Select(Function(i) song.BPMChange(i).ChangeBPM))
        song.DeleteBPMChange(1)
        Assert.Equal(3, song.BPMChangeCount)
        Assert.Equal(150, song.BPMChange(1).ChangeBPM)
        song.UpdateBPMChange(0, 0, 70000)
        ' The tempo is a 2-byte field, so 70000 is stored as 4464.
        Assert.Equal(70000 Mod 65536, song.BPMChange(0).ChangeBPM)
    End Sub

    <Fact>
    Public Sub EditsAKeyListAndFindsTheKeyAtAPosition()
        Assert.Equal(2, song.KeyChangeCount(0))
        Assert.Equal(3, song.KeyChangeCountMAX(0))
        ' A measure spans 48 points, so measure 1 beat 15 still falls before point 96 and keeps
        ' the major key.
        Assert.Equal(0, song.Key(0, 1, 15).ChangeKey)
        Dim minor = song.Key(0, 2, 0)
        Assert.Equal(1, minor.ChangeKey)
        Assert.Equal(57, minor.ChangeBaseNote)
        Assert.Equal(100, minor.ChangeVolume)
        Assert.Equal(1, song.Key(0, 3, 15).ChangeKey)
        ' 60 is 3 semitones above 57: a plain button in the minor key, not R as in the major.
        Assert.Equal(BbsFile.GameNote.Up, song.MelodyNote(0, 2, 1).GameNote)
        Assert.False(song.MelodyNote(0, 2, 1).GameNoteWithR)
        song.InsertKeyChange(0, 48, 1, 50, 90)
        Assert.Equal(3, song.KeyChangeCount(0))
        Assert.Equal(50, song.Key(0, 1, 0).ChangeBaseNote)
        Assert.Equal(1, song.Key(0, 1, 0).ChangeKey)
        Assert.Equal(96D, song.KeyChange(0, 2).ChangePoint)
        song.DeleteKeyChange(0, 0)
        Assert.Equal(48D, song.KeyChange(0, 0).ChangePoint)
        Assert.Equal(2, song.KeyChangeCount(0))
    End Sub

    <Fact>
    Public Sub EditsATouchList()
        Assert.Equal(2, song.TouchNoteCount(0))
        Assert.Equal(64D, song.TouchNote(0, 1).TouchPointEnd)
        song.InsertTouchNote(0, 20, 24)
        Assert.Equal(24D, song.TouchNote(0, 1).TouchPointEnd)
        song.DeleteTouchNote(0, 0)
        Assert.Equal(20D, song.TouchNote(0, 0).TouchPointStart)
        Assert.Equal(2, song.TouchNoteCount(0))
    End Sub

    <Fact>
    Public Sub RegeneratesTheCheckSum()
        song.Title3 = "ＮＥＷ"
        song.RegenerateCheckSum()
        Dim sum As Decimal = 0
        For i As Integer = 0 To &H5FFF Step 4
            If i <> &H10 And i <> &H14 Then sum += BitConverter.ToUInt32(song.bbsBody, i)
        Next
        ' CheckSumH is the 32-bit sum of the words from &H0 to &H5FFF except the two checksum
        ' words, and CheckSumL makes the pair add up to 0 mod 2^32.
        Assert.Equal(sum Mod 4294967296D, song.CheckSumH)
        Assert.Equal(0D, (song.CheckSumH + song.CheckSumL) Mod 4294967296D)
        Dim once As Byte() = song.bbsBody.Clone()
        song.RegenerateCheckSum()
        Assert.Equal(once, song.bbsBody)
    End Sub

    <Fact>
    Public Sub SavesAndReopensTheSameBytes()
        song.Title2 = "ＳＡＶＥＤ"
        song.SaveAsBbs(path & ".saved")
        Assert.Equal(path & ".saved", song.FilePath)
        ' The file is &H6000 bytes because bbsBody's spare element is not written; reopening adds
        ' it back, so the arrays match.
        Assert.Equal(&H6000, New IO.FileInfo(path & ".saved").Length)
        Assert.Equal(song.bbsBody, New BbsFile(path & ".saved").bbsBody)
    End Sub

    <Fact>
    Public Sub CopiesIntoAnIndependentImage()
        Dim copy = song.Copy()
        Assert.Equal(song.bbsBody, copy.bbsBody)
        Assert.Equal(path, copy.FilePath)
        copy.Title1 = "ＣＯＰＹ"
        Assert.Equal("ＳＯＮＧ", song.Title1)
    End Sub

    <Fact>
    Public Sub LooksUpNames()
        Assert.Equal("4C#", song.MelodyNoteNoToName(61))
        Assert.Equal("ワダイコセット", song.InstNoToName(48))
        Assert.Equal("カケゴエ", song.RhythmNoteNoToName(48, 10))
        ' An instrument number past 48 or a rhythm entry past 10 gives an empty name, not an
        ' error.
        Assert.Equal("", song.InstNoToName(49))
        Assert.Equal("", song.RhythmNoteNoToName(49, 1))
        Assert.Equal("", song.RhythmNoteNoToName(48, 11))
    End Sub

    <Fact>
    Public Sub FindsTheHighestNoteLeavingOutTripletMarkers()
        ' 90 is the note at &H280 in measure 2; the &HFF marker in measure 0 would be higher but
        ' is not counted.
        Assert.Equal(90, song.HighestNoteNo(0))
        Assert.Equal(0, song.HighestNoteNo(2))
    End Sub

    <Fact>
    Public Sub FindsTheTempoAtAPosition()
        Assert.Equal(120, song.BPM(0, 0))
        Assert.Equal(120, song.BPM(1, 15))
        ' Measure 2 starts at point 96, where the tempo list switches to 150.
        Assert.Equal(150, song.BPM(2, 0))
        Assert.Equal(150, song.BPM(3, 15))
    End Sub
End Class
