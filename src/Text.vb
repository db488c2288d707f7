' Renders text into bitmaps: CreatePath lays a string out as a GraphicsPath, Draw strokes and
' fills it at Scale times size and shrinks the result back, and Blur pads and softens a bitmap.
' Draw and the padding Blur return through a ByRef offset how far the image origin moved from the
' path's coordinates, so callers can place the bitmap where the text belongs.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Module Text
    ''' <summary>
    ''' Shrinks by the integer factor portion using bicubic resampling; each size is divided and
    ''' then rounded, e.g. width 101 at portion 4 gives 25.
    ''' </summary>
    Function Scale(Source As Bitmap, portion As Integer)
        Dim Result As New Bitmap(Source.Width / portion, Source.Height / portion, Source.PixelFormat)

        Using g = Graphics.FromImage(Result)

            g.CompositingQuality = CompositingQuality.HighQuality
            g.InterpolationMode = InterpolationMode.Bicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality

            g.DrawImage(Source, New Rectangle(0, 0, Result.Width, Result.Height), 0, 0, Source.Width, Source.Height, GraphicsUnit.Pixel)

        End Using

        Return Result
    End Function

    Function Draw(P As GraphicsPath, Scale As Integer, O As Pen, Fill As Brush, ByRef NegativeOffset As PointF, ByVal Bounds As RectangleF) As Bitmap
        Dim Out As Pen = O.Clone
        Dim Source As GraphicsPath = P.Clone

        ' Measures with the pen so the stroke's extent counts toward the image size.
        Bounds = Source.GetBounds(New Matrix(1, 0, 0, 1, 0, 0), Out)

        ' Moves the stroked shape's top-left to the origin; the caller gets this shift back so it
        ' can undo it.
        NegativeOffset = New PointF(-Bounds.Left, -Bounds.Top)
        Source.Transform(New Matrix(1, 0, 0, 1, NegativeOffset.X, NegativeOffset.Y))

        ' Draws at Scale times size, with a matching pen width, so the final downsample smooths
        ' the edges.
        Source.Transform(New Matrix(Scale, 0, 0, Scale, 0, 0))

        Out.Width *= Scale


        Bounds = Source.GetBounds(New Matrix(1, 0, 0, 1, 0, 0), Out)
        Dim TLX As Single = Math.Floor(Bounds.Left)
        Dim TLY As Single = Math.Floor(Bounds.Top)
        Dim BRX As Single = Math.Ceiling(Bounds.Right)
        Dim BRY As Single = Math.Ceiling(Bounds.Bottom)

        Dim Target As New Rectangle(TLX, TLY, CInt(BRX) - CInt(TLX), CInt(BRY) - CInt(TLY))

        ' Rounds up to a multiple of Scale plus one more Scale, so the downsample divides evenly
        ' and leaves a margin: width 37 at Scale 4 gives (1+10)*4 = 44.
        Target.Width = (1 + Math.Ceiling(CSng(Target.Width) / CSng(Scale))) * CSng(Scale)
        Target.Height = (1 + Math.Ceiling(CSng(Target.Height) / CSng(Scale))) * CSng(Scale)
        Dim result As New Bitmap(Target.Width, Target.Height, PixelFormat.Format32bppArgb)

        Using g = Graphics.FromImage(result)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.CompositingMode = CompositingMode.SourceCopy
            g.CompositingQuality = CompositingQuality.HighQuality

            g.DrawPath(Out, Source)
            ' The fill is drawn after the stroke and replaces it under SourceCopy, leaving only
            ' the part of the outline outside the glyphs visible.
            g.FillPath(Fill, Source)
        End Using
        Out.Dispose()
        Source.Dispose()

        Using result
            Return Text.Scale(result, Scale)
        End Using
    End Function

    Function CreatePath(ByVal input As String, ByVal Font As Font, ByVal Format As StringFormat, ByVal Width As Single) As GraphicsPath
        Dim P As New GraphicsPath
        Dim rf As New RectangleF(0, 0, Width, 0)
        P.AddString(input, Font.FontFamily, Font.Style, Font.Size, rf, Format)

        Return P
    End Function


    ''' <summary>
    ''' Lowers em from Font.Size in 0.5 steps until the text, wrapped to Container.Width with
    ''' unlimited height, is shorter than Container.Height minus the pen width, then lays it out in
    ''' Container at that size.
    ''' </summary>
    Function CreatePath(ByVal input As String, ByVal Font As Font, ByVal Format As StringFormat, ByVal Container As RectangleF, ByVal Pen As Pen) As GraphicsPath
        Dim em = Font.Size
        Dim EmPadding = Font.Size / 2
        Dim P As New GraphicsPath
        Dim Bounds As RectangleF
        Dim rf As New RectangleF(Container.Left, Container.Top, Container.Width, System.Single.MaxValue)
        Do
            P.Reset()
            P.AddString(input, Font.FontFamily, Font.Style, em, rf, Format)
            Bounds = P.GetBounds(New Matrix(), Pen)
            If Bounds.Height < Container.Height - Pen.Width Then
                P.Reset()
                P.AddString(input, Font.FontFamily, Font.Style, em, Container, Format)
                Bounds = P.GetBounds(New Matrix(), Pen)
                Exit Do
            End If
            em -= 0.5
        Loop
        Return P
    End Function


    Function CreatePath(ByVal input As String, ByVal Font As Font, ByVal Format As StringFormat) As GraphicsPath
        Dim P As New GraphicsPath

        P.AddString(input, Font.FontFamily, Font.Style, Font.Size, New Point(0, 0), Format)

        Return P
    End Function

    ''' <summary>
    ''' Pads 6 transparent pixels on every side so the blur can spread, shifts Offset to match, then
    ''' runs Iterations in-place passes; zero iterations only pads.
    ''' </summary>
    Function Blur(Input As Bitmap, ByRef Offset As PointF, Iterations As Integer) As Bitmap
        Dim Result As New Bitmap(Input.Width + 12, Input.Height + 12, Input.PixelFormat)


        Using Canvas As Graphics = Graphics.FromImage(Result)
            Canvas.Clear(Color.FromArgb(0, 0, 0, 0))
            Canvas.DrawImageUnscaled(Input, New Point(6, 6))
        End Using

        Offset.X += 6
        Offset.Y += 6

        For i = 1 To Iterations
            Blur(Result)
        Next

        Return Result
    End Function

    ''' <summary>
    ''' Applies one in-place 3x3 box blur to 32-bit ARGB rows: each row is averaged horizontally,
    ''' then row l-1 becomes the average of three such rows held in rolling buffers, so it is
    ''' written only after row l has been read.
    ''' </summary>
    Sub Blur(Input As Bitmap)
        Dim Bounds = New Rectangle(0, 0, Input.Width, Input.Height)
        Dim Source = Input.LockBits(Bounds, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)

        Dim last(Source.Stride - 1) As Byte
        Dim before(Source.Stride - 1) As Byte
        Dim current(Source.Stride - 1) As Byte
        Dim output(Source.Stride - 1) As Byte

        For l = 0 To Input.Height
            If l < Input.Height Then
                Marshal.Copy(Source.Scan0 + (Source.Stride * l), current, 0, Source.Stride)

                For j = 0 To 3
                    ' Edge pixels have one neighbour, so each of their bytes averages two values.
                    output(j) = Math.Min(255, Math.Max(0, (CInt(current(j)) + current(4 + j)) / 2))
                    output((Input.Width - 1) * 4 + j) = Math.Min(255, Math.Max(0, (CInt(current((Input.Width - 1) * 4 + j)) + current((Input.Width - 2) * 4 + j)) / 2))
                Next


                For i = 1 To Input.Width - 2
                    For j = 0 To 3
                        output(i * 4 + j) = Math.Max(0, Math.Min(255, (CInt(current(i * 4 + j)) + current(4 * (i + 1) + j) + current(4 * (i - 1) + j)) / 3))
                    Next
                Next

                output.CopyTo(current, 0)
            Else
                ' Past the last row, a zero row takes the place of the missing row below.
                Array.Clear(current, 0, current.Length)
            End If

            If l > 0 Then
                ' The divisor is 2 for the top row, which has nothing above it, and 3 afterwards.
                Dim tot As Integer = Math.Min(3, l - 1 + 2)
                For i = 0 To Input.Width - 1
                    For j = 0 To 3
                        last(i * 4 + j) = Math.Max(0, Math.Min(255, (CInt(before(i * 4 + j)) + last(i * 4 + j) + current(i * 4 + j)) / tot))
                    Next
                Next
                Marshal.Copy(last, 0, Source.Scan0 + (Source.Stride * (l - 1)), output.Length)
            End If

            ' Rolls the buffers: before gets row l-1 and last gets row l.
            last.CopyTo(before, 0)
            current.CopyTo(last, 0)
        Next

        Input.UnlockBits(Source)
    End Sub
End Module
  
