Imports System.Drawing.Drawing2D

''' <summary>
''' Follows one caption through Text's steps. CreatePath at full font size overflows a 30-pixel
''' band, and the overload given the container shrinks the text to fit. Draw renders the path and
''' reports the offset that moves its bounds to the bitmap's origin. Blur then pads the bitmap and
''' shifts that offset by the same amount.
''' </summary>
Public Class TextTests

    <Fact>
    Sub CaptionIsShrunkToFitThenDrawnAndBlurred()
        Dim Font As New Font("Arial Bold", 40, FontStyle.Bold)
        Dim Format As New StringFormat With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Far}
        Dim Pen As New Pen(Color.Black, 3)
        Dim Container As New RectangleF(0, 168, 320, 30)
        Dim Input = "hello"
        ' At 40 points and width alone, the path is at least 27 pixels tall (30 less the 3-pixel
        ' pen), so the fitting step below has work to do.
        Assert.True(Text.CreatePath(Input, Font, Format, Container.Width).GetBounds(New Matrix(), Pen).Height >= Container.Height - Pen.Width)

        Dim Shape = Text.CreatePath(Input, Font, Format, Container, Pen)
        Dim Bounds = Shape.GetBounds(New Matrix(), Pen)
        Assert.True(Bounds.Height < Container.Height - Pen.Width)

        Dim Offset As PointF
        Dim Drawn = Text.Draw(Shape, 1, Pen, Brushes.White, Offset, Nothing)
        Assert.Equal(New PointF(-Bounds.Left, -Bounds.Top), Offset)
        Assert.True(Drawn.Width >= Bounds.Width AndAlso Drawn.Height >= Bounds.Height)

        Dim Blurred = Text.Blur(Drawn, Offset, 5)
        ' A blur of 5 adds 6 pixels on each side, 12 in all, and the offset moves by those same 6.
        Assert.Equal(New Size(Drawn.Width + 12, Drawn.Height + 12), Blurred.Size)
        Assert.Equal(New PointF(6 - Bounds.Left, 6 - Bounds.Top), Offset)
        ' The blur spreads the drawing into the left padding, and never to its outer column.
        Dim Column = Function(x As Integer) Enumerable.Range(0, Blurred.Height).Max(Function(y) Blurred.GetPixel(x, y).A)
        Assert.True(Column(5) > 0)
        Assert.Equal(0, Column(0))
    End Sub

End Class
