''' <summary>
''' Makes each test's own input: a 2 s, 320x240 clip, 25 fps with 44.1 kHz stereo sound unless
''' asked otherwise, written by the real ffmpeg into a new temp folder.
''' </summary>
Friend Module Clip

    Function Make(Optional Rate As String = "25", Optional Channels As Integer = 2) As String
        Dim Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("n"))
        Directory.CreateDirectory(Folder)
        Dim Filename = Path.Combine(Folder, "clip.mp4")
        Dim Arguments = $"-v error -f lavfi -i testsrc=size=320x240:rate={Rate}:duration=2 -f lavfi -i sine=duration=2 -ac {Channels} -shortest ""{Filename}"""
        Using Encoder = Process.Start(New ProcessStartInfo("ffmpeg", Arguments) With {.UseShellExecute = False})
            Encoder.WaitForExit()
        End Using
        Return Filename
    End Function

End Module
