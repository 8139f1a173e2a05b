Namespace My.Resources

    'The program's resources, from My Project/Resources.resx
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("WELBERIA.Gfx.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property TexTest3_256B() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("TexTest3_256B"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
