''' <summary>
''' Loads the game's music and sound effects from one packed data file into Globals.Sounds and
''' returns whether that file existed. The whole file is read into memory and cut into byte ranges
''' at fixed offsets. Each range is decoded by Helpers.DecodeSegment and registered under a short
''' name, which callers later pass to Globals.Sounds.Play. The bgm entry is the only one registered
''' as Ogg; all the others are Raw.
''' </summary>
Public Class SoundLoader
    Public Function LoadSounds() As Boolean
        Dim FilePath As String
        Dim Bin() As Byte
        LoadSounds = False

        FilePath = Application.StartupPath & "\Data\letk2sound.yrt"
        ' A missing file returns False and registers nothing; the return value reports no other
        ' failure.
        LoadSounds = Globals.Files.FileExists(FilePath)
        If LoadSounds Then
            Bin = Globals.Files.ReadAllBytes(FilePath)

            'BGM SE2
            Globals.Sounds.LoadSound("bgm", Helpers.DecodeSegment(Bin, &H0, &H1CEBC0), SoundTrack.SoundKind.Ogg, &H1CEBC1)
            ' Each range starts one byte past the previous range's end, so the segments are
            ' contiguous. Resizing any segment therefore shifts the offsets of every segment after
            ' it.
            Globals.Sounds.LoadSound("click", Helpers.DecodeSegment(Bin, &H1CEBC1, &H1D1B6C), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("coin", Helpers.DecodeSegment(Bin, &H1D1B6D, &H1E3A18), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("damage", Helpers.DecodeSegment(Bin, &H1E3A19, &H1E5740), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("mousemove", Helpers.DecodeSegment(Bin, &H1E5741, &H1E7BAC), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("scroll", Helpers.DecodeSegment(Bin, &H1E7BAD, &H1E8D60), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("sort", Helpers.DecodeSegment(Bin, &H1E8D61, &H1E961F), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("build", Helpers.DecodeSegment(Bin, &H1E9620, &H1F05D9), SoundTrack.SoundKind.Raw, &H0)
            Globals.Sounds.LoadSound("craft", Helpers.DecodeSegment(Bin, &H1F05DA, &H1F2CF3), SoundTrack.SoundKind.Raw, &H0)
        End If
    End Function
End Class
