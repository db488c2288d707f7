''' <summary>
''' Checks that Module1.RateSize fills its out-parameters with the frame rate, size, duration, audio
''' rate and channel count of a clip that Clip.Make writes with ffmpeg. It also checks that the
''' reading holds under a culture whose decimal separator is a comma, and that a text file is
''' rejected with a fixed message. Each test makes its own clip, so the tests share no files.
''' </summary>
Public Class ProbeTests

    <Fact>
    Sub RateSizeReadsTheClipsVideoAndAudio()
        Dim Counter As Integer
        Dim Rate, AudioRate As Double
        Dim Width, Height, Channels As Integer
        Dim Length As TimeSpan
        Module1.RateSize(Counter, Clip.Make(), Rate, Width, Height, Length, AudioRate, Channels)

        Assert.Equal(25.0, Rate)
        Assert.Equal(320, Width)
        Assert.Equal(240, Height)
        Assert.Equal(TimeSpan.FromSeconds(2), Length)
        Assert.Equal(44100.0, AudioRate)
        Assert.Equal(2, Channels)
    End Sub

    <Fact>
    Sub RateSizeReadsAFractionalRateAndSurroundSoundUnderADecimalComma()
        Dim Counter As Integer
        Dim Rate, AudioRate As Double
        Dim Width, Height, Channels As Integer
        Dim Length As TimeSpan
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is switched only around the call and restored in Finally, so a failing read
        ' cannot leave this thread, and later tests on it, running under de-DE.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' A rate of 30000/1001 is 29.97 to two places, which is the value the test expects
            ' exactly.
            Module1.RateSize(Counter, Clip.Make("30000/1001", 6), Rate, Width, Height, Length, AudioRate, Channels)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try

        ' ffmpeg prints "29.97 fps" and "5.1" whatever the locale.
        Assert.Equal(29.97, Rate)
        Assert.Equal(6, Channels)
    End Sub

    <Fact>
    Sub RateSizeRejectsAFileThatIsNoVideo()
        Dim NotVideo = Path.GetTempFileName()
        File.WriteAllText(NotVideo, "not a video")
        Dim Counter, Width, Height, Channels As Integer
        Dim Rate, AudioRate As Double
        Dim Length As TimeSpan

        ' Assert.Throws demands the exact type Exception, not a subclass, so both the type and the
        ' message text are held fixed here.
        Dim Failure = Assert.Throws(Of Exception)(Sub() Module1.RateSize(Counter, NotVideo, Rate, Width, Height, Length, AudioRate, Channels))
        Assert.Equal("Could not determine width, height, rate, and duration of video", Failure.Message)
    End Sub

End Class
