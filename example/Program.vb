''' <summary>
''' Prints a song file's title, flag, measures, tempo list and, for each playable part, its
''' fields and the notes that start in measure 0.
''' </summary>
Module Program
    Sub Main(args As String())
        ' Without a path argument only the usage line is printed, and no file is opened.
        If args.Length = 0 Then
            Console.WriteLine("usage: dotnet run --project example -- song.bbs")
            Return
        End If
        Dim song As New BBS2MIDI.BbsFile(args(0))
        Console.WriteLine("Title: " & song.Title)
        Console.WriteLine("Read-only: " & song.isReadOnly)
        Console.WriteLine("Measures: " & song.Measures)
        ' Only the BPMChangeCount real entries are listed; the end marker that closes the tempo
        ' list is not read.
        For i As Integer = 0 To song.BPMChangeCount - 1
            Console.WriteLine("Tempo from point " & song.BPMChange(i).ChangePoint & ": " & song.BPMChange(i).ChangeBPM)
        Next
        For p As Integer = 0 To 7
            ' song(p) is false for a part that isn't playable, and nothing is printed for that
            ' part.
            If Not song(p) Then Continue For
            Dim names As New List(Of String)
            For beat As Integer = 0 To 15
                If song.Rhythm(p) Then
                    Dim rhythmNote = song.RhythmNote(p, 0, beat)
                    ' A rhythm slot holds two notes; a blank name, as the rhythm tables have at
                    ' entry 0, is dropped.
                    names.AddRange({rhythmNote.NoteName1, rhythmNote.NoteName2}.Where(Function(name) name.Trim() <> ""))
                ElseIf song.MelodyNote(p, 0, beat).StartNote Then
                    names.Add(song.MelodyNote(p, 0, beat).NoteName)
                End If
            Next
            Console.WriteLine("Part " & p & ": " & song.instName(p) & ", rhythm " & song.Rhythm(p) &
                              ", pan " & song.Pan(p) & ", Lv1 " & song.Lv1(p) & ", Lv2 " & song.Lv2(p) &
                              ", measure 0: " & String.Join(" ", names))
        Next
    End Sub
End Module
