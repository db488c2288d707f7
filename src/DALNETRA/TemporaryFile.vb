' Picks an unused name in the system temp folder, retrying with a fresh GUID while a file of that
' name exists, and adds every instance to a shared list under a lock; nothing is created on disk
' until a caller saves to the name or calls Open.
Imports System.IO

Namespace DALNETRA

Friend Class TemporaryFile

    Private GeneratedName As String = Nothing
    Private Shared fileSave As New List(Of TemporaryFile)

    Public Sub New()
        Do
            GeneratedName = Path.GetTempPath() & Guid.NewGuid().ToString("n")
        Loop While File.Exists(GeneratedName)
        SyncLock fileSave
            fileSave.Add(Me)
        End SyncLock
    End Sub

    Public Sub New(Extension As String)
        Do
            GeneratedName = Path.GetTempPath() & Guid.NewGuid().ToString("n") & "." & Extension
        Loop While File.Exists(GeneratedName)
        SyncLock fileSave
            fileSave.Add(Me)
        End SyncLock
    End Sub

    Public ReadOnly Property Filename As String
        Get
            Return GeneratedName
        End Get
    End Property

    Public Function Open(Mode As FileMode) As Object
        Return New FileStream(Filename, Mode)
    End Function

End Class

End Namespace
