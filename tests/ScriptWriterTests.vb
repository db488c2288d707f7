Imports System.Text.RegularExpressions

''' <summary>
''' Checks the script text that ScriptWriter's Video, Text, Blank and Join sources build, along with
''' the frame count and rate each one carries. Captions go through RenderCaption, which follows
''' Module1.Render's caption settings, over a clip from Clip.Make, and a title card is joined in
''' front of a video. The resulting scripts are matched with regular expressions, and the pictures
''' they name are opened to prove they hold something drawn. Dec2Frac and the errors for mismatched
''' or missing sources are checked too.
''' </summary>
Public Class ScriptWriterTests

    ''' <summary>
    ''' A caption over Source, with the font, format, pen, band and shadow that Module1.Render gives
    ''' captions at this height.
    ''' </summary>
    Private Shared Function RenderCaption(Source As ScriptWriter.Base, Width As Integer, Height As Integer, StartTime As Long, EndTime As Long) As ScriptWriter.Text
        ' At height 240, 28 * 240 / 576 is 11.67, which is stored as 12 in the Integer, so the pen
        ' below is 3 * 12 / 28, about 1.29 pixels wide.
        Dim CaptionsSize As Integer = 28 * Height / 576
        Dim CaptionsFormat As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Far,
                                                     .Trimming = StringTrimming.Word, .FormatFlags = StringFormatFlags.NoClip}
        ' The band runs from 70% to 88.5% of the height: at 240 that is from y 168, 44.4 pixels
        ' high.
        Dim CaptionsRegion As New RectangleF(0, Height * 0.7, Width, Height * 0.885 - Height * 0.7)
        Return New ScriptWriter.Text(Source, "hello big world", New Font("Arial Bold", CaptionsSize, FontStyle.Bold), CaptionsFormat,
                                     New Pen(Color.Black, 3 * CaptionsSize / 28), Brushes.White, 0.75,
                                     StartTime, EndTime, CaptionsRegion, New PointF(0, 3), 0, 0)
    End Function

    <Fact>
    Sub CaptionLayersShadowThenTextOverTheVideo()
        ' 50 frames at 25 fps covers the whole 2 s clip.
        Dim Video As New ScriptWriter.Video(Clip.Make(), 25, 50)

        Dim Captioned = RenderCaption(Video, 320, 240, 10, 40)

        ' A caption from frame 10 to frame 40 leaves the source's 50 frames and 25 fps unchanged.
        Assert.Equal(50L, Captioned.Frames)
        Assert.Equal(25.0, Captioned.FPS)
        ' Each caption layer is a padding clip, the still picture, and a second padding clip: 10 +
        ' 30 + 10 = 50 frames, matching the video.
        Dim Pad = "BlankClip\(audio_rate=0, [^)]*, length=10, fps=25, fps_denominator=1\)\.ConvertToRGB32"
        ' end=29 gives frames 0 to 29, the 30 frames from 10 to 40.
        Dim Still = "AssumeFPS\(ImageSource\(""(?<png>[^""]+)"", pixel_type=""rgb32"", end=29\), 25\)"
        Dim Layer = $"{Pad} \+ {Still} \+ {Pad},""add"", 255, -?\d+, -?\d+\)"
        ' Anchored at both ends, the pattern allows only the video with two such layers added over
        ' it, the inner one first, and nothing else.
        Dim Match = Regex.Match(Captioned.Script, "^Layer\(Layer\(" & Regex.Escape(Video.Script) & "," & Layer & "," & Layer & "$")
        Assert.True(Match.Success, Captioned.Script)
        ' Every picture named in the script must exist on disk and hold at least one pixel with
        ' non-zero alpha, so neither layer is empty.
        For Each Png As Capture In Match.Groups("png").Captures
            Using Picture As New Bitmap(Png.Value)
                Assert.Contains(Enumerable.Range(0, Picture.Width * Picture.Height), Function(i) Picture.GetPixel(i Mod Picture.Width, i \ Picture.Width).A > 0)
            End Using
        Next
        ' The pattern must have captured exactly two pictures, one for each layer.
        Assert.Equal(2, Match.Groups("png").Captures.Count)
    End Sub

    <Fact>
    Sub ScriptWritesAFractionalRateWithADecimalPoint()
        Dim Culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' A 2 s clip at 30000/1001 fps runs about 59.94 frames, passed here as 59.
            Dim Captioned = RenderCaption(New ScriptWriter.Video(Clip.Make("30000/1001"), 29.97, 59), 320, 240, 10, 40)

            ' Under de-DE the rate would format as 29,97; the script must still carry 29.97 with a
            ' point.
            Assert.Matches("^Layer\(Layer\(AssumeFPS\(AudioDub\(.*\)\.ConvertToRGB32, 29\.97\),", Captioned.Script)
            Assert.Equal(2, Regex.Matches(Captioned.Script, "AssumeFPS\(ImageSource\([^)]*\), 29\.97\)").Count)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = Culture
        End Try
    End Sub

    <Fact>
    Sub CaptionEndingPastTheVideoThrows()
        Dim Video As New ScriptWriter.Video(Clip.Make(), 25, 50)

        ' An end at frame 60 runs past the video's 50 frames and must fail with the same message
        ' used for sources that do not match.
        Dim Failure = Assert.Throws(Of Exception)(Sub() RenderCaption(Video, 320, 240, 10, 60))
        Assert.Equal("sources do not match in length or frame rate", Failure.Message)
    End Sub

    <Fact>
    Sub TitleCardJoinsInFrontOfTheVideo()
        Dim Video As New ScriptWriter.Video(Clip.Make(), 25, 50)
        Dim CreditTime As Long = 3 * 25
        Dim Format As New StringFormat With {.LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center,
                                             .Trimming = StringTrimming.Word, .FormatFlags = StringFormatFlags.NoClip}
        ' The blank shares the video's size, rate, audio rate and channels, so the join below is
        ' accepted; each fade is 75 * 2 / 10 = 15 frames.
        Dim Card As New ScriptWriter.Text(New ScriptWriter.Blank(320, 240, CreditTime, 25, 44100, 2), "My Parody",
                                          New Font("Arial Bold", CInt(48 * 240 / 576), FontStyle.Bold), Format, Pens.Black, Brushes.White, 0, 0, CreditTime,
                                          New RectangleF(0.2 * 320, 0.3 * 240, 0.6 * 320, 0.4 * 240), New PointF(0, 0), CreditTime * 2 / 10, CreditTime * 2 / 10)

        Dim Movie As New ScriptWriter.Join(Card, Video)

        ' 75 card frames plus 50 video frames make 125.
        Assert.Equal(125L, Movie.Frames)
        Assert.Equal(Card.Script & " + " & Video.Script, Movie.Script)
        Assert.StartsWith("Layer(Layer(BlankClip(width=320, height=240, pixel_type=""RGB24"", audio_rate=44100, length=75, fps=25, fps_denominator=1, channels=2)", Card.Script)
        Assert.Contains("FadeOut2(FadeIn2(AssumeFPS(ImageSource(", Card.Script)
        ' A 30 fps blank cannot join a 25 fps movie.
        Assert.Throws(Of Exception)(Function() New ScriptWriter.Join(Movie, New ScriptWriter.Blank(320, 240, 10, 30)))
    End Sub

    <Fact>
    Sub Dec2FracFindsTheExactFraction()
        Dim Numerator, Denominator As Integer
        ScriptWriter.Blank.Dec2Frac(25, Numerator, Denominator)
        Assert.Equal((25, 1), (Numerator, Denominator))
        ' 2997 and 100 share no factor, so 2997/100 is the exact fraction for 29.97.
        ScriptWriter.Blank.Dec2Frac(29.97, Numerator, Denominator)
        Assert.Equal((2997, 100), (Numerator, Denominator))
    End Sub

    <Fact>
    Sub VideoOfAMissingFileThrows()
        Dim Missing = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("n") & ".mp4")

        Dim Failure = Assert.Throws(Of Exception)(Function() New ScriptWriter.Video(Missing, 25, 50))
        Assert.StartsWith("Could not find file", Failure.Message)
    End Sub

End Class
