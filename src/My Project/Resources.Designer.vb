Option Strict On
Option Explicit On

Namespace My.Resources

    'The project's resources, read from WindRose.Resources (My Project\Resources.resx).
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("WindRose.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property folder_open_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder_open_32"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
