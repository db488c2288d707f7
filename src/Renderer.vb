' Renders a clip tree to a file by writing an AviSynth script and running ffmpeg over it. Wait is
' the entry point: Render calls Dump, which writes the script to a temporary .avs file, builds
' ffmpeg arguments for the requested format, starts the process and spawns two background threads,
' and then Wait blocks until ffmpeg exits. One thread kills ffmpeg after Cancel clears the shared
' Running flag. The other parses ffmpeg's stderr and pushes the completed fraction to the
' ProgressWindow.
Imports System
Imports System.Drawing.Drawing2D
Imports System.Diagnostics
Imports System.Windows
Imports System.Threading
Imports System.IO
Imports System.IO.Pipes
Imports System.Text.RegularExpressions
Imports System.Reflection

Public Class Renderer

    ''' <summary>
    ''' Nothing until Dump runs, so OutputStream must not be read before Render has started ffmpeg.
    ''' </summary>
    Private ffmpeg As Process = Nothing
    Private OutputFormat As String
    Private Movie As ScriptWriter.Base
    Private OutputFilename As String
    Private progressWin As ProgressWindow
    Private hw As Boolean

    ''' <summary>
    ''' Each Renderer owns one .avs path, which Dump overwrites.
    ''' </summary>
    Private ScriptFile As New DALNETRA.TemporaryFile("avs")

    Public Sub New(Source As ScriptWriter.Base, Filename As String, Format As String, UseHardwareRender As Boolean)
        hw = UseHardwareRender
        OutputFormat = Format
        OutputFilename = Filename
        Movie = Source
    End Sub

    Private Sub Render(Pr As ProgressWindow)
        Dump(OutputFormat, Movie, OutputFilename, Pr)
    End Sub

    Private Sub Dump(Format As String, source As ScriptWriter.Base, filename As String, Progress As ProgressWindow)

        ' preparing the ffMPEG parameters
        ffmpeg = New Process
        ffmpeg.StartInfo = New ProcessStartInfo
        ffmpeg.StartInfo.FileName = "ffmpeg.exe"
        ffmpeg.StartInfo.RedirectStandardInput = False
        ' Stdout is redirected so OutputStream can read it, and stderr so the report thread can
        ' parse progress.
        ffmpeg.StartInfo.RedirectStandardOutput = True
        ffmpeg.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
        ffmpeg.StartInfo.CreateNoWindow = True
        ffmpeg.StartInfo.UseShellExecute = False
        ffmpeg.StartInfo.RedirectStandardError = True

        Dim assemblyDirectory As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)

        ' ffms2 is loaded from the executing assembly's directory, so the DLL must sit beside it;
        ' the FFVideoSource and FFAudioSource calls in Video clips depend on it.
        Dim scriptContents As String = "loadplugin(""" & assemblyDirectory & "\ffms2.dll"")" & vbNewLine

        ' Defines the AnimateOverlay helper for clip scripts to call, and caps AviSynth's cache
        ' through SetMemoryMax.
        scriptContents &= "Function AnimateOverlay(clip c1, clip c2, int start_frame, int end_frame, int x1, int y1, int x2, int y2, clip mask, clip blank, int postDelay)" & vbNewLine &
                          "{" & vbNewLine &
                          "mas = Animate(start_frame, end_frame-postDelay, ""Layer"", blank, c2, ""add"", 255, x1, y1, blank, c2, ""add"", 255, x2, y2)" & vbNewLine &
                          "return Layer(c1, mas.Mask(Layer(mas.ShowAlpha(""RGB32"").ResetMask(), mask.ShowAlpha(""RGB32"").ResetMask(), ""Subtract"", 257, 0, 0, 255, false)))" & vbNewLine &
                          "}" & vbNewLine &
                          "SetMemoryMax(64)"

        ' The whole clip tree becomes one expression, converted to YUV420 before ffmpeg reads it.
        IO.File.WriteAllText(ScriptFile.Filename, scriptContents & vbNewLine & "return ConvertToYUV420(" & source.Script & ")")

        Dim PipeName As String = Nothing

        ' Retries with new GUIDs until a NamedPipeServerStream with that name can be created; any
        ' exception counts as the name being taken.
        Do
            PipeName = Guid.NewGuid.ToString("n")
            Try
                Dim item As New NamedPipeServerStream(PipeName, PipeDirection.Out)
                item.Dispose()
            Catch ex As Exception
                Continue Do
            End Try
            Exit Do
        Loop

        Select Case Format.ToLower

            ' Format is lower-cased before matching, so "MP4" selects this case too.
            Case "mp4"
                If filename Is Nothing Then
                    Throw New Exception("mp4 format doesn't output to a stream, please provide a filename")
                End If

                Dim quality_args As String = "-rc vbr -cq 24 -qmin 24 -qmax 24"
                ' hw selects CUDA decoding with the NVENC H.264 encoder; otherwise libx264
                ' encodes. Both paths use AAC audio at 192k and 44100 Hz.
                If hw Then
                    ' {0} forces the output rate to source.FPS, {2} inserts quality_args, and -y
                    ' overwrites an existing output file.
                    ffmpeg.StartInfo.Arguments = String.Format("-hwaccel cuda -f avisynth  -i """ & ScriptFile.Filename & """ -acodec aac -ab 192k -ar 44100 -vcodec h264_nvenc -profile:v main {0} {2} -f mp4 -y ""{1}""", "-r " & source.FPS.ToString(CultureInfo.InvariantCulture), filename, quality_args)
                Else
                    ffmpeg.StartInfo.Arguments = String.Format("-f avisynth -i """ & ScriptFile.Filename & """ -acodec aac -ab 192k -ar 44100 -vcodec libx264 -profile:v main {0} {2} -f mp4 -y ""{1}""", "-r " & source.FPS.ToString(CultureInfo.InvariantCulture), filename, quality_args)
                End If
        End Select

        ffmpeg.Start()

        ' Polls every 100 ms and kills ffmpeg once Cancel sets Running to 0, and stops once ffmpeg
        ' has exited.
        Dim monitor As New Thread(
            Sub()
                Do While Interlocked.Read(Running) = 1 AndAlso Not ffmpeg.HasExited
                    Thread.Sleep(100)
                Loop
                If Not ffmpeg.HasExited Then ffmpeg.Kill
            End Sub)

        monitor.IsBackground = True
        monitor.Start
        Dim reportThread As New Thread(Sub()
                                           ' Draining stderr continuously keeps ffmpeg from
                                           ' blocking on a full pipe. A line such as "frame=  150
                                           ' fps=..." with source.Frames of 300 reports 0.5.
                                           Do While Not ffmpeg.StandardError.EndOfStream
                                               Dim line As String = ffmpeg.StandardError.ReadLine()
                                               If Regex.IsMatch(line, "^\s*frame\s*\=\s*(?<frame>\d+)") Then
                                                   Dim Frame As Long = Long.Parse(Regex.Match(line, "^\s*frame\s*\=\s*(?<frame>\d+)").Groups("frame").Value)
                                                   Progress.Update(Frame / source.Frames)
                                               End If
                                           Loop
                                           ffmpeg.StandardError.Close()
                                       End Sub)

        reportThread.IsBackground = True
        reportThread.Start()

    End Sub

    ''' <summary>
    ''' Starts at 1; Cancel's atomic write of 0 is what the monitor thread polls.
    ''' </summary>
    Private Running As Long = 1

    Public Sub Cancel()
        Interlocked.Exchange(Running, 0)
    End Sub

    ''' <summary>
    ''' Starts the render and blocks until ffmpeg exits, whether it finishes or is killed after
    ''' Cancel.
    ''' </summary>
    Public Sub Wait(P As ProgressWindow)
        Render(P)
        ffmpeg.WaitForExit()
    End Sub

    Public ReadOnly Property OutputStream As IO.Stream
        Get
            Return ffmpeg.StandardOutput.BaseStream
        End Get
    End Property

End Class
