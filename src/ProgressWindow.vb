' WPF window whose progress bar is updated by background threads through the dispatcher. Any
' close, by the Cancel button or otherwise, runs the cancel callback unless Completed has first
' set the flag, and Interlocked keeps that decision consistent across threads.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class ProgressWindow
    Inherits Window

    Private CancelAction As Action
    Private DoNotCancel As Int64 = 0

    Public Sub New(OnCancel As Action, Own As Window)

        ' This call is required by the designer.
        InitializeComponent()
        CancelAction = OnCancel
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub Update(Prog As Double)
        ' Prog is a 0 to 1 fraction; 0.5 shows as 50.
        Progress.Dispatcher.Invoke(Sub() Progress.Value = CInt(Prog * 100))
    End Sub

    Public Sub Completed()
        Interlocked.Exchange(DoNotCancel, 1)
        Me.Dispatcher.Invoke(Sub() Me.Close())
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        Close()
    End Sub

    Private Sub ProgressWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        If Interlocked.Read(DoNotCancel) = 0 Then
            CancelAction.Invoke
        End If
    End Sub
End Class
