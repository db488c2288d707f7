''' <summary>
''' Holds one caption's text with start and end times in seconds; captions sort by start time only
''' and print as a start TimeSpan followed by the text.
''' </summary>
Public Class Caption
    Implements IComparable(Of Caption)
    Public StartTime As Double
    Public EndTime As Double
    Public Content As String
    Public Overrides Function ToString() As String
        Return $"{TimeSpan.FromSeconds(StartTime)}: {Content}"
    End Function

    Public Function CompareTo(other As Caption) As Integer Implements IComparable(Of Caption).CompareTo
        Return StartTime.CompareTo(other.StartTime)
    End Function
End Class
