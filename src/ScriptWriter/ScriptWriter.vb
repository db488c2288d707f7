' Builds an AviSynth script as a tree of clip objects. Each Base subclass takes its inputs in the
' constructor, stores a script expression that embeds the inputs' scripts, and carries a frame
' count and rate that are either given or derived from the inputs. Nesting constructors therefore
' nests expressions, and Renderer writes the root's Script into its .avs file. Keeping length and
' rate beside the script lets Overlay and Join reject mismatched inputs, and lets Join and
' Dissolve compute lengths, without evaluating anything. Text combines Image, FadeIn, FadeOut,
' Blank, Join and Overlay into a shadowed caption over a source.
Imports System.IO
Imports Parody.DALNETRA

Namespace ScriptWriter

''' <summary>
''' Every clip reports its script expression, its length in frames and its frame rate. Duration
''' gives seconds: 300 frames at 25 fps is 12. A zero FPS yields Infinity or NaN rather than an
''' exception.
''' </summary>
Public MustInherit Class Base
    Public MustOverride ReadOnly Property Script As String
    Public MustOverride ReadOnly Property Frames As Long
    Public MustOverride ReadOnly Property FPS As Double
    Public ReadOnly Property Duration As Double
        Get
            Return Frames / FPS
        End Get
    End Property
End Class

''' <summary>
''' Snapshots the source's script, frame count and rate at construction and reports them unchanged;
''' AudioRate is not read either.
''' </summary>
Public Class Rectifier
    Inherits Base

    Private f As Double
    Private l As Long
    Private s As String

    Public Sub New(Source As Base, AudioRate As Double, AudioChannels As Double)
        ' note Audio Channels is unused
        s = Source.Script
        l = Source.Frames
        f = Source.FPS
    End Sub

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return s
        End Get
    End Property
End Class

''' <summary>
''' Produces an empty BlankClip of a given size, length and rate, turning the Double rate into a
''' fraction for BlankClip's integer fps arguments.
''' </summary>
Public Class Blank
    Inherits Base

    Private c As String
    Private f As Double
    Private l As Long

    ''' <summary>
    ''' Searches for a Numerator/Denominator pair equal to f. While the ratio is below f, the
    ''' numerator steps up; once it is above, the denominator steps up and the numerator resets to f
    ''' times it, rounded. For 2.5 the ratios run 1/1, 2/1, 3/1, then 5/2, which matches. The loop
    ''' exits only on exact Double equality.
    ''' </summary>
    Public Shared Sub Dec2Frac(f As Double, ByRef Numerator As Integer, ByRef Denominator As Integer)
        Dim RateDenominator As Long = 1
        Dim RateNumerator As Long = 1

        Dim r As Double = RateNumerator / RateDenominator
        Do Until r = f
            If r < f Then
                RateNumerator += 1
            Else
                RateDenominator += 1
                RateNumerator = CLng(f * RateDenominator)
            End If
            r = RateNumerator / RateDenominator
        Loop

        Numerator = CInt(RateNumerator)
        Denominator = CInt(RateDenominator)
    End Sub

    ''' <summary>
    ''' Dec2Frac's pair feeds fps and fps_denominator, so 2.5 gives fps=5 and fps_denominator=2.
    ''' This variant carries an audio track at AudioRate with AudioChannels channels.
    ''' </summary>
    Public Sub New(Width As Integer, Height As Integer, Length As Long, VideoRate As Double, AudioRate As Double, AudioChannels As Integer)

        Dim Num, Denom As Integer
        Dec2Frac(VideoRate, Num, Denom)

        c = String.Format("BlankClip(width={0}, height={1}, pixel_type=""RGB24"", audio_rate=" & AudioRate.ToString & ", length={2}, fps={3}, fps_denominator=" & Denom.ToString & ", channels=" & AudioChannels.ToString & ").ConvertToRGB32", Width, Height, Length, Num)
        f = VideoRate
        l = Length
    End Sub

    Public Sub New(Width As Integer, Height As Integer, Length As Long, VideoRate As Double)
        Dim Num, Denom As Integer
        Dec2Frac(VideoRate, Num, Denom)


        ' audio_rate=0 makes a clip of the same shape without audio.
        c = String.Format("BlankClip(audio_rate=0, width={0}, height={1}, pixel_type=""RGB32"", length={2}, fps={3}, fps_denominator=" & Denom.ToString & ").ConvertToRGB32", Width, Height, Length, Num)
        f = VideoRate
        l = Length
    End Sub

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return c
        End Get
    End Property
End Class

''' <summary>
''' Loads a media file through FFMS2's FFVideoSource and FFAudioSource, dubs the audio onto the
''' video, converts to RGB32 and forces VideoRate with AssumeFPS. Length does not enter the script;
''' it is only what Frames reports, so it must match the file for Join, Overlay and the progress
''' figures to be right.
''' </summary>
Public Class Video
    Inherits Base

    Private f As Double
    Private content As String
    Private l As Long

    Public Sub New(Filename As String, VideoRate As Double, Length As Long)
        ' A missing file fails here rather than when AviSynth evaluates the script.
        If Not File.Exists(Filename) Then
            Throw New Exception(String.Format("Could not find file ""{0}""", Filename))
        End If
        content = String.Format(CultureInfo.InvariantCulture, "AssumeFPS(AudioDub(FFVideoSource(""{0}"",seekmode=1, threads=1), FFAudioSource(""{0}"")).ConvertToRGB32, {1})", Filename, VideoRate, Length)
        l = Length
        f = VideoRate
    End Sub

    Public Overrides ReadOnly Property Script As String
        Get
            Return content
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property
End Class

''' <summary>
''' Wraps the source in FadeIn2 over time frames; Frames and FPS are copied from the source as they
''' are.
''' </summary>
Public Class FadeIn
    Inherits Base

    Private l As Long
    Private c As String
    Private f As Double

    Public Sub New(source As Base, time As Long)
        l = source.Frames
        c = String.Format("FadeIn2({0}, {1})", source.Script, time)
        f = source.FPS
    End Sub

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return c
        End Get
    End Property

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property
End Class

''' <summary>
''' Same shape as FadeIn, but uses FadeOut2 at the clip's end.
''' </summary>
Public Class FadeOut
    Inherits Base

    Private f As Double
    Private l As Long
    Private c As String

    Public Sub New(source As Base, time As Long)
        l = source.Frames
        c = String.Format("FadeOut2({0}, {1})", source.Script, time)
        f = source.FPS
    End Sub

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return c
        End Get
    End Property

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property
End Class

''' <summary>
''' Layers source2 onto source1 at offset x, y, using "add" at full strength 255.
''' </summary>
Public Class Overlay
    Inherits Base

    Private f As Double
    Private l As Long
    Private s As String

    Public Sub New(source1 As Base, source2 As Base, x As Integer, y As Integer)
        ' Rate and frame count must both match exactly, since the result reports source1's values
        ' for both.
        If source1.FPS <> source2.FPS OrElse
            source1.Frames <> source2.Frames Then
            Throw New Exception("sources do not match in length or frame rate")
        End If
        f = source1.FPS
        l = source1.Frames
        s = String.Format("Layer({0},{1},""add"", 255, {2}, {3})", source1.Script, source2.Script, x, y)
    End Sub

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return s
        End Get
    End Property
End Class

''' <summary>
''' Appends source2 after source1 with AviSynth's + splice; the length is the sum, so 50 + 150 gives
''' 200.
''' </summary>
Public Class Join
    Inherits Base

    Private l As Long
    Private c As String
    Private f As Double

    Public Sub New(source1 As Base, source2 As Base)
        l = source1.Frames + source2.Frames
        c = String.Format("{0} + {1}", source1.Script, source2.Script)
        f = source1.FPS
        ' The check runs after the fields are set, but the throw still stops the object from being
        ' returned.
        If source1.FPS <> source2.FPS Then Throw New Exception("Cannot layer videos that do not match frame rate")
    End Sub

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return c
        End Get
    End Property

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property
End Class

''' <summary>
''' Crossfades over crossover frames where the clips overlap, so clips of 100 and 50 frames with
''' crossover 10 give 140. The rate is taken from s1 alone.
''' </summary>
Public Class Dissolve
    Inherits Base

    Private l As Long
    Private f As Double
    Private s As String

    Public Sub New(s1 As Base, s2 As Base, crossover As Long)
        l = s1.Frames + s2.Frames - crossover
        f = s1.FPS
        s = String.Format("Dissolve({0},{1},{2})", s1.Script, s2.Script, crossover)
    End Sub

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return s
        End Get
    End Property
End Class

Public Class Image
    Inherits Base

    Private s As String
    Private l As Long
    Private f As Double
    ''' <summary>
    ''' Holds the temporary PNG whose path the script names; it stays Nothing for the file-based
    ''' constructor.
    ''' </summary>
    Private t As TemporaryFile = Nothing

    Public Sub New(Image As Drawing.Bitmap, Duration As Long, FPS As Double)
        ' The bitmap goes to a temporary PNG held by t; AssumeFPS sets the rate ImageSource's
        ' default would otherwise give. ImageSource's end is the last frame, so it is Duration - 1.
        t = New TemporaryFile("png")
        Image.Save(t.Filename)
        s = String.Format(CultureInfo.InvariantCulture, "AssumeFPS(ImageSource(""{0}"", pixel_type=""rgb32"", end={2}), {1})", t.Filename, FPS, Duration - 1)
        l = Duration
        f = FPS
    End Sub

    ''' <summary>
    ''' Uses an existing file. ImageSource's own fps argument sets the rate instead of AssumeFPS,
    ''' with the same end=Duration-1.
    ''' </summary>
    Public Sub New(Filename As String, Duration As Long, FPS As Double)
        If Not File.Exists(Filename) Then
            Throw New Exception("Could not find file """ & Filename & """")
        End If
        s = String.Format(CultureInfo.InvariantCulture, "ImageSource(""{0}"", pixel_type=""rgb32"", fps={1}, end={2})", Filename, FPS, Duration - 1)
        l = Duration
        f = FPS
    End Sub

    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return s
        End Get
    End Property
End Class

''' <summary>
''' Burns a caption into Source. The text and a blurred drop shadow are each drawn to a bitmap and
''' turned into still clips lasting endtime - starttime. Each clip is faded, padded with blank clips
''' to Source's full length, and layered on top, shadow first.
''' </summary>
Public Class Text
    Inherits Base

    Private s As String
    Private l As Long
    Private f As Double

    Public Sub New(Source As Base, Content As String, Font As Drawing.Font, Format As Drawing.StringFormat, Color As Drawing.Pen, Fill As Drawing.Brush, ShadowOpacity As Single, starttime As Long, endtime As Long, Container As Drawing.RectangleF, ShadowOffset As Drawing.PointF, FadeInTime As Long, FadeOutTime As Long)

        ' Length and rate equal Source's; the caption only changes Script.
        l = Source.Frames
        f = Source.FPS

        Dim path = Parody.Text.CreatePath(Content, Font, Format, Container, Color)
        Dim outset As Drawing.PointF
        Dim realArea As Drawing.RectangleF

        Dim Textp As Drawing.Bitmap = Parody.Text.Draw(path, 1, Color, Fill, outset, realArea)

        Dim shadow_pen As Drawing.Pen = CType(Color.Clone(), Drawing.Pen)
        ' Shadow alpha is 255 × ShadowOpacity, so 0.5 gives 128 after CByte rounding; the colour
        ' channels are black.
        shadow_pen.Color = Drawing.Color.FromArgb(CByte(255 * ShadowOpacity), 0, 0, 0)

        Dim shadow_outset As Drawing.PointF
        Dim not_used As New Drawing.RectangleF

        ' The shadow uses the same path, drawn and filled in the shadow colour, and gets its own
        ' outset.
        Dim shadow_text As Drawing.Bitmap = Parody.Text.Draw(path, 1, shadow_pen, New Drawing.SolidBrush(shadow_pen.Color), shadow_outset, not_used)

        shadow_text = Parody.Text.Blur(shadow_text, shadow_outset, 5)

        ' Both clips last endtime - starttime frames; the padding below brings them to Source's
        ' length.
        Dim duration As Long = endtime - starttime

        Dim text_img As Base = New Image(Textp, duration, f)

        If (FadeInTime > 0) Then
            text_img = New FadeIn(text_img, FadeInTime)
        End If

        If (FadeOutTime > 0) Then
            text_img = New FadeOut(text_img, FadeOutTime)
        End If

        ' A blank lead-in of starttime frames at Source's rate keeps Join's rate check passing; it
        ' is skipped when the caption starts at frame 0.
        If starttime > 0 Then
            text_img = New Join(New Blank(Textp.Width, Textp.Height, starttime, Source.FPS), text_img)
        End If

        ' A trailing blank fills the rest: for a Source of 300 frames with starttime 50 and
        ' endtime 200, the clip is 50 + 150 + 100 = 300. An endtime beyond Source.Frames leaves
        ' the clip longer, and Overlay then throws.
        If endtime < l Then
            text_img = New Join(text_img, New Blank(Textp.Width, Textp.Height, l - endtime, Source.FPS))
        End If

        Dim shadow As Base = New Image(shadow_text, duration, f)

        If (FadeInTime > 0) Then
            shadow = New FadeIn(shadow, FadeInTime)
        End If

        If (FadeOutTime > 0) Then
            shadow = New FadeOut(shadow, FadeOutTime)
        End If

        If starttime > 0 Then
            shadow = New Join(New Blank(shadow_text.Width, shadow_text.Height, starttime, Source.FPS), shadow)
        End If

        If endtime < l Then
            shadow = New Join(shadow, New Blank(shadow_text.Width, shadow_text.Height, l - endtime, Source.FPS))
        End If

        ' The shadow goes on first so the text lands above it. Its position subtracts the outset
        ' reported by Draw and adds ShadowOffset.
        Dim res As Overlay = New Overlay(Source, shadow, CInt(-shadow_outset.X + ShadowOffset.X), CInt(-shadow_outset.Y + ShadowOffset.Y))

        ' The text is placed at the negated outset returned by its Draw call.
        res = New Overlay(res, text_img, CInt(-outset.X), CInt(-outset.Y))

        ' Only the composed script is kept; the intermediate clips are not stored.
        s = res.Script
    End Sub


    Public Overrides ReadOnly Property FPS As Double
        Get
            Return f
        End Get
    End Property

    Public Overrides ReadOnly Property Frames As Long
        Get
            Return l
        End Get
    End Property

    Public Overrides ReadOnly Property Script As String
        Get
            Return s
        End Get
    End Property
End Class

End Namespace
