''' <summary>
''' Writes a small song image by the file's layout to a temporary file: four measures, part 0 a
''' piano melody, part 1 a rock drum rhythm part, parts 2 to 7 empty.
''' </summary>
Module SongImage
    Function WriteSong() As String
        Dim image(&H5FFF) As Byte
        Text.Encoding.ASCII.GetBytes("BBS SONG").CopyTo(image, &H0)
        BitConverter.GetBytes(&H12345678UI).CopyTo(image, &H10)
        BitConverter.GetBytes(&HEDCBA988UI).CopyTo(image, &H14)
        image(&H18) = 1
        image(&H19) = 4 + 2
        Put(image, &H1A, &HC0 - &H40)
        Text.Encoding.ASCII.GetBytes("SONG").CopyTo(image, &H40)
        Text.Encoding.ASCII.GetBytes("BY").CopyTo(image, &H50)
        Text.Encoding.ASCII.GetBytes("TEST").CopyTo(image, &H60)
        image(&H70) = 1
        image(&H71) = 42
        image(&H79) = 1
        image(&H80) = &H5A
        image(&H81) = &HCC
        image(&H88) = 64
        image(&H89) = 32
        For p As Integer = 0 To 7
            ' Each part's notes at &H260, key list at &HE0 and touch list at &H1E0, one after another.
            Put(image, &H90 + p * 2, &H260 + p * &H40 - &H40)
            Put(image, &HA0 + p * 2, &HE0 + p * &H20 - &H40)
            Put(image, &HB0 + p * 2, &H1E0 + p * &H10 - &H40)
            Put(image, &HE0 + p * &H20, 65535)
            Put(image, &H1E0 + p * &H10, 65535)
        Next
        ' Tempo: 120 from the start, 150 from point 96 (measure 2), then the end marker.
        Put(image, &HC0, 0) : Put(image, &HC2, 120)
        Put(image, &HC4, 96) : Put(image, &HC6, 150)
        Put(image, &HC8, 65535)
        ' Part 0's keys: major on base note 60, natural minor on 57 from point 96.
        Array.Copy(New Byte() {0, 0, 60, 0, 100, 0, 0, 0, 96, 0, 57, 1, 100, 0, 0, 0, &HFF, &HFF}, 0, image, &HE0, 18)
        Put(image, &H1E0, 16) : Put(image, &H1E2, 32)
        Put(image, &H1E4, 48) : Put(image, &H1E6, 64)
        Put(image, &H1E8, 65535)
        ' Part 0, measure 0: a note carried on, a rest, a note, a triplet group, then R and L notes.
        Array.Copy(New Byte() {60, 60 Or &H80, 0, 62, &HFF, 64, 65, 67, 61, 74}, 0, image, &H260, 10)
        ' Measure 2, under the minor key: the highest note, then 60.
        image(&H280) = 90
        image(&H281) = 60
        ' Part 1, measure 0: both nibbles, then a high-nibble and a low-nibble triplet group.
        Array.Copy(New Byte() {&H63, 0, 0, 0, &HF0, &H51, &H72, &H83, &HF, &H2, &H4, &H1}, 0, image, &H2A0, 12)
        Dim path As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(path, image)
        Return path
    End Function
    Private Sub Put(image As Byte(), address As Integer, value As Integer)
        BitConverter.GetBytes(CUShort(value)).CopyTo(image, address)
    End Sub
End Module
