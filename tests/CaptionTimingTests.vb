Public Class CaptionTimingTests

    <Fact>
    Sub UnifyCaptionsSortsTimesAndTrimsOverlaps()
        Dim Captions As New List(Of Caption) From {
            New Caption With {.Content = "last", .StartTime = 20.0},
            New Caption With {.Content = "hello big world", .StartTime = 11.0},
            New Caption With {.Content = "hello big world", .StartTime = 10.0, .EndTime = 99.0}
        }

        Dim Result = ImportExport.Importer.UnifyCaptions(Captions)

        Assert.Same(Captions, Result)
        Assert.Equal({10.0, 11.0, 20.0}, Result.Select(Function(c) c.StartTime))
        ' 11.5 by its three words, cut back to the next start; the next keeps 11 + 1.5; the
        ' last, one word, gets the one second minimum.
        Assert.Equal({11.0, 12.5, 21.0}, Result.Select(Function(c) c.EndTime))
    End Sub

End Class
