Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The program's embedded resources, read from the Parody.Resources manifest resource.
    ''' </summary>
    Friend Module Resources

        Private ResourceMan As Global.System.Resources.ResourceManager

        ''' <summary>
        ''' An empty Access database, copied as the start of every saved project.
        ''' </summary>
        Friend ReadOnly Property Template() As Byte()
            Get
                If ResourceMan Is Nothing Then
                    ResourceMan = New Global.System.Resources.ResourceManager("Parody.Resources", GetType(Resources).Assembly)
                End If
                Return CType(ResourceMan.GetObject("Template"), Byte())
            End Get
        End Property

    End Module

End Namespace
