Namespace My.Resources

    'The project's resources, read from My Project\Resources.resx.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Mir3_Map_Reader.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        'The viewer's off-screen buffer: a black 792 x 593 placeholder.
        Friend ReadOnly Property BackGround() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("BackGround"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
