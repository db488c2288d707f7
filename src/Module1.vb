' Turns a parody XML description into a rendered mp4. Render resolves the source video path and
' calls RateSize, which reads the frame rate, frame size, duration and audio format from ffmpeg's
' probe output. It then wraps the source in ScriptWriter layers: an optional title card is joined
' in front, caption overlays are stacked on top with their times shifted past that card, and
' credit cards are joined after the video. The finished layer tree goes to a Renderer, which a
' background thread waits on while a modal ProgressWindow blocks the caller and the main window
' stays disabled. RateSize has to run first because the frame counts, font sizes and regions below
' all come from the values it fills in.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports System.Xml.Linq
Imports System.Text.RegularExpressions

Module Module1

    ''' <summary>
    ''' Expects a parody root with source and output attributes, a meta/title element, caption
    ''' elements with start and end in seconds, and credit elements with an optional title
    ''' attribute. RenderedVideo is handed to RateSize, which resets it to 0 once probing succeeds.
    ''' </summary>
    Sub Render(ByRef RenderedVideo As Integer, Content As XDocument, MainWindow As Window, UseHardwareRender As Boolean)
        ' FileInfo.FullName resolves a relative source path against the current directory, so
        ' ffmpeg receives an absolute path.
        Dim Video As String = New FileInfo(Content.Element("parody").Attribute("source").Value).FullName
        Dim Output As String = Content.Element("parody").Attribute("output").Value

        Dim Rate As Double
        Dim Width As Integer
        Dim Height As Integer
        Dim Duration As TimeSpan
        Dim AudioRate As Double
        Dim AudioChannels As Integer

        ' Fills Rate, Width, Height, Duration, AudioRate and AudioChannels by reference, or throws
        ' if ffmpeg's output did not give enough matches.
        RateSize(RenderedVideo, Video, Rate, Width, Height, Duration, AudioRate, AudioChannels)

        ' The third argument is rate times seconds, for example 25 fps × 120 s = 3000.
        Dim VideoMovie As ScriptWriter.Base = New ScriptWriter.Video(Video, Rate, Rate * Duration.TotalSeconds)
        Dim MetaTitle = Content.Element("parody").Element("meta").Element("title").Value
        ' An empty title gives 0, so no card is added and captions are not shifted. Otherwise the
        ' card lasts three seconds of frames: at 25 fps that is 75, and at 29.97 fps 89.91 rounds
        ' to 90 on conversion to Long.
        Dim CreditTime As Long = If(MetaTitle = "", 0, 3 * Rate)

        If Not MetaTitle = "" Then
            ' The title card is joined before the video, so the video now starts CreditTime frames
            ' later. The font scales from a 576-line reference, e.g. 48 × 720 / 576 = 60 at 720
            ' lines. The text box covers the middle 60% × 40% of the frame, and the last two
            ' arguments get one fifth of the card length (15 frames for a 75-frame card).
            VideoMovie = New ScriptWriter.Join(New ScriptWriter.Text(New ScriptWriter.Blank(Width, Height, CreditTime, Rate, AudioRate, AudioChannels),
                                                                            MetaTitle, New System.Drawing.Font("Arial Bold", CInt(48 * Height / 576), System.Drawing.FontStyle.Bold), New StringFormat With {
                                                                                                                                           .LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center,
                                                                                                                                           .Trimming = System.Drawing.StringTrimming.Word, .FormatFlags = System.Drawing.StringFormatFlags.NoClip
                                                                                                                                       }, Pens.Black, Brushes.White, 0, 0, CreditTime,
                                                                                                                                New RectangleF(0.2 * Width, 0.3 * Height, 0.6 * Width, 0.4 * Height), New PointF(0, 0),
                                                                                                                                CreditTime * 2 / 10, CreditTime * 2 / 10), VideoMovie)
        End If

        Dim CaptionsSize As Integer = 28 * Height / 576
        Dim CaptionsFont As Font = New Font("Arial Bold", CaptionsSize, System.Drawing.FontStyle.Bold)
        Dim CaptionsFormat As StringFormat = New StringFormat With {
                                                 .Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Far,
                                                 .Trimming = System.Drawing.StringTrimming.Word, .FormatFlags = System.Drawing.StringFormatFlags.NoClip
                                             }
        ' The caption band runs from 70% to 88.5% of the height, so at 720 lines it spans 504 to
        ' 637.2 (133.2 tall). Alignment Far pushes the text to the bottom of that band.
        Dim CaptionsBase As Double = Height * 0.885
        Dim CaptionsTop As Double = Height * 0.7
        Dim CaptionsRegion As RectangleF = New RectangleF(0, CaptionsTop, Width, CaptionsBase - CaptionsTop)
        Dim CaptionsPen As Pen = New Pen(Color.Black, 3 * CaptionsSize / 28)
        For Each Caption As XElement In Content.Element("parody").Elements("caption")
            ' Seconds are parsed with the invariant culture, so "1.5" always means one and a half.
            ' They are converted to frames, then shifted past the title card: at 25 fps with a
            ' 75-frame card, 1.5 s gives CLng(37.5) = 38 (banker's rounding), plus 75 = 113.
            Dim StartTime As Long = CLng(Double.Parse(Caption.Attribute("start").Value, CultureInfo.InvariantCulture) * Rate) + CreditTime
            Dim EndTime As Long = CLng(Double.Parse(Caption.Attribute("end").Value, CultureInfo.InvariantCulture) * Rate) + CreditTime
            ' Each caption wraps the whole tree built so far, so later captions sit on top of
            ' earlier ones, and captions never reach the credits, which are joined afterwards.
            VideoMovie = New ScriptWriter.Text(VideoMovie, Caption.Value, CaptionsFont, CaptionsFormat,
                                               CaptionsPen, Brushes.White,
                                               0.75,
                                               StartTime, EndTime, CaptionsRegion,
                                               New PointF(0, 3), 0, 0)
        Next

        For Each Credit In Content.Element("parody").Elements("credit")
            ' Each credit card lasts five seconds of frames on its own blank of the source size
            ' and audio format: 125 frames at 25 fps, with one fifth (25) passed as each of the
            ' last two arguments.
            Dim CreditDuration As Long = 5 * Rate
            Dim Text As String = Credit.Value
            Dim Blank As ScriptWriter.Blank = New ScriptWriter.Blank(Width, Height, CreditDuration, Rate, AudioRate, AudioChannels)
            Dim CreditTitle As String = If(Credit.Attribute("title") Is Nothing, Nothing, Credit.Attribute("title").Value)
            If CreditTitle Is Nothing Then
                ' A credit without a title puts its text centred in the middle 80% × 80% of the
                ' frame.
                VideoMovie = New ScriptWriter.Join(VideoMovie, New ScriptWriter.Text(Blank, Text, New System.Drawing.Font("Trebuchet MS", CInt(28 * Height / 576), System.Drawing.FontStyle.Bold), New StringFormat With {
                                                                                                                                           .LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center,
                                                                                                                                           .Trimming = System.Drawing.StringTrimming.Word, .FormatFlags = System.Drawing.StringFormatFlags.NoClip
                                                                                                                                       }, Pens.Black, Brushes.White, 0, 0, CreditDuration,
                                                   New RectangleF(0.1 * Width, 0.1 * Height, 0.8 * Width, 0.8 * Height), New PointF(0, 0),
                                                   CreditDuration * 2 / 10, CreditDuration * 2 / 10))
            Else
                ' A titled credit stacks two Text layers on one blank: the body in the band from
                ' 20% to 90% of the height, and the title in a larger 52-point-based font across
                ' the top 20%.
                VideoMovie = New ScriptWriter.Join(VideoMovie, New ScriptWriter.Text(New ScriptWriter.Text(Blank, Text, New Font("Trebuchet MS", CInt(28 * Height / 576), System.Drawing.FontStyle.Bold), New StringFormat With {
                                                                                                                                           .LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center,
                                                                                                                                           .Trimming = System.Drawing.StringTrimming.Word, .FormatFlags = System.Drawing.StringFormatFlags.NoClip
                                                                                                                                       }, Pens.Black, Brushes.White, 0, 0, CreditDuration,
                                                   New RectangleF(0.1 * Width, 0.2 * Height, 0.8 * Width, 0.7 * Height), New PointF(0, 0),
                                                   CreditDuration * 2 / 10, CreditDuration * 2 / 10), CreditTitle, New System.Drawing.Font("Trebuchet MS", CInt(52 * Height / 576), System.Drawing.FontStyle.Bold), New StringFormat With {
                                                                                                                                           .LineAlignment = StringAlignment.Center, .Alignment = StringAlignment.Center,
                                                                                                                                           .Trimming = System.Drawing.StringTrimming.Word, .FormatFlags = System.Drawing.StringFormatFlags.NoClip
                                                                                                                                       }, Pens.Black, Brushes.White, 0, 0, CreditDuration,
                                                   New RectangleF(0, 0, Width, 0.2 * Height), New PointF(0, 0),
                                                   CreditDuration * 2 / 10, CreditDuration * 2 / 10))
            End If
        Next

        ' The Renderer receives only the root of the layer tree, so all layers must be built
        ' before this line.
        Dim VideoRenderer As Renderer = New Renderer(VideoMovie, Output, "mp4", UseHardwareRender)
        ' The callback handed to ProgressWindow marshals onto the main window's dispatcher,
        ' re-enables the window there and cancels the renderer.
        Dim Progress As ProgressWindow = New ProgressWindow(Sub()
                                                                MainWindow.Dispatcher.Invoke(Sub()
                                                                                                 MainWindow.IsEnabled = True
                                                                                                 VideoRenderer.Cancel()
                                                                                             End Sub)
                                                            End Sub, MainWindow)

        ' The worker blocks in Wait while the progress window is shown, then calls Completed.
        ' IsBackground means the thread does not keep the process alive on exit.
        Dim t As Thread = New Thread(Sub()
                                         VideoRenderer.Wait(Progress)
                                         Progress.Completed()
                                     End Sub) With {.IsBackground = True}
        ' The apartment state must be set before Start, or the call throws.
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        ' The window is disabled only after the worker has started. ShowDialog then blocks this
        ' thread until the progress window closes, after which the window is re-enabled.
        MainWindow.Dispatcher.Invoke(Sub() MainWindow.IsEnabled = False)
        Progress.ShowDialog()
        MainWindow.Dispatcher.Invoke(Sub() MainWindow.IsEnabled = True)
    End Sub

    ''' <summary>
    ''' Runs ffmpeg with only an input file, so ffmpeg prints the stream details to standard error,
    ''' and scrapes each line with regular expressions. Output parameters keep their last matched
    ''' value.
    ''' </summary>
    Sub RateSize(ByRef RenderedVideo As Integer, Source As String, ByRef Rate As Double, ByRef Width As Integer, ByRef Height As Integer, ByRef Length As TimeSpan, ByRef AudioRate As Double, ByRef AudioChannels As Integer)
        Dim Process As Process = New Process With {.StartInfo = New ProcessStartInfo With {.FileName = "ffmpeg.exe", .Arguments = String.Format("-i ""{0}""", Source),
                                                                                               .UseShellExecute = False, .WindowStyle = ProcessWindowStyle.Hidden, .CreateNoWindow = True,
                                                                                               .RedirectStandardError = True}}
        Process.Start()
        ' Counts pattern matches across all lines, not distinct fields, and several patterns can
        ' match one line. Five matches are enough to pass the check after the loop.
        Dim patterns As Integer = 0
        Do
            ' Reading until ReadLine returns Nothing drains standard error completely, so the
            ' process is not left blocked on a full pipe.
            Dim line As String = Process.StandardError.ReadLine()
            If line Is Nothing Then Exit Do
            ' "Duration: 00:01:23.45" captures "00:01:23.45", which TimeSpan.Parse reads as 83.45
            ' seconds. "Duration: N/A" does not match.
            If Regex.IsMatch(line, "Duration\:\s*(?<duration>[\:\d\.]+)") Then
                Length = TimeSpan.Parse(Regex.Match(line, "Duration\:\s*(?<duration>[\:\d\.]+)").Groups.Item("duration").ToString)
                patterns += 1
            End If
            ' The tbr value is taken first. The fps test below runs afterwards on the same line,
            ' so it overrides tbr when it matches.
            If Regex.IsMatch(line, "Video:.*\,\s*(?<rate>[\d\.]+)\s+tbr") Then
                Rate = Double.Parse(Regex.Match(line, "Video\:.*\,\s*(?<rate>[\d\.]+)\s+tbr").Groups.Item("rate").ToString, CultureInfo.InvariantCulture)
                patterns += 1
            End If
            ' The IsMatch test needs whole digits right after the comma, so "25 fps" replaces the
            ' tbr value but "29.97 fps" does not match, leaving tbr in place.
            If Regex.IsMatch(line, "Video:.*\,\s*(?<rate>\d+)\s+fps") Then
                Rate = Double.Parse(Regex.Match(line, "Video\:.*\,\s*(?<rate>[\d\.]+)\s+fps").Groups.Item("rate").ToString, CultureInfo.InvariantCulture)
                patterns += 1
            End If
            ' Matches case-insensitively, e.g. "44100 Hz" gives 44100.
            If Regex.IsMatch(line, "Audio:.*\,\s*(?<rate>\d+)\s*hz", RegexOptions.IgnoreCase) Then
                AudioRate = Double.Parse(Regex.Match(line, "Audio:.*\,\s*(?<rate>\d+)\s*hz", RegexOptions.IgnoreCase).Groups.Item("rate").Value)
                patterns += 1
            End If
            ' An explicit "N channels" count takes priority. Otherwise the layout name decides,
            ' with 5.1 mapped to 6 and 7.1 mapped to 8.
            If Regex.IsMatch(line, "Audio\:.*(?<channels>\d+)\s+channel", RegexOptions.IgnoreCase) Then
                AudioChannels = Integer.Parse(Regex.Match(line, "Audio\:.*(?<channels>\d+)\s+channel", RegexOptions.IgnoreCase).Groups.Item("channels").Value)
                patterns += 1
            Else
                If Regex.IsMatch(line, "Audio\:.*mono") Then
                    AudioChannels = 1
                    patterns += 1
                ElseIf Regex.IsMatch(line, "Audio\:.*stereo") Then
                    AudioChannels = 2
                    patterns += 1
                ElseIf Regex.IsMatch(line, "Audio\:.*5.1") Then
                    AudioChannels = 6
                    patterns += 1
                ElseIf Regex.IsMatch(line, "Audio\:.*7.1") Then
                    AudioChannels = 8
                    patterns += 1
                End If
            End If
            ' In "yuv420p, 1280x720 [SAR 1:1]" the first size after a comma gives Width 1280 and
            ' Height 720.
            If Regex.IsMatch(line, "Video:.*\,\s*(?<width>\d+)x(?<height>\d+)") Then
                Dim match As Match = Regex.Match(line, "Video:.*\,\s*(?<width>\d+)x(?<height>\d+)")
                Width = Integer.Parse(match.Groups.Item("width").ToString)
                Height = Integer.Parse(match.Groups.Item("height").ToString)
                patterns += 1
            End If
        Loop
        ' The exception is thrown before WaitForExit, once standard error has reached its end.
        If patterns < 5 Then
            Throw New Exception("Could not determine width, height, rate, and duration of video")
        End If
        Process.WaitForExit()

        ' Reached only after a successful probe, so RenderedVideo is reset to 0 atomically, and
        ' only when Width, Height, Rate and Duration are usable.
        System.Threading.Interlocked.Exchange(RenderedVideo, 0)
    End Sub

End Module
