' Dialog for editing one caption that changes no caption itself: it shows the text and start time,
' reports the result through the save and delete callbacks its creator passes in, and then closes.
Imports System.Windows

Public Class EditWindow

    Dim Saver As Action(Of String, Double)
    Dim Deleter As Action

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Me.Close()
    End Sub

    Sub New(Caption As String, Time As Double, OnSave As Action(Of String, Double), OnDelete As Action)
        Me.Saver = OnSave
        Me.Deleter = OnDelete
        InitializeComponent()
        CaptionBox.Text = Caption
        StartTime.Text = TimeSpan.FromSeconds(Time).ToString()
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        Dim DecodeResult As TimeSpan
        ' TryParse accepts the form the constructor writes, e.g. 00:01:05.5000000 for 65.5
        ' seconds; on failure the window stays open and no callback runs.
        If Not TimeSpan.TryParse(StartTime.Text, DecodeResult) Then
            MsgBox("This time format is not correctly formatted. Try again.", MsgBoxStyle.OkOnly, "Bad time format")
            Exit Sub
        End If
        Saver.Invoke(CaptionBox.Text, DecodeResult.TotalSeconds)
        Me.Close()
    End Sub

    Private Sub Delete_Click(sender As Object, e As RoutedEventArgs) Handles Delete.Click
        Deleter.Invoke()
        Me.Close()
    End Sub
End Class
