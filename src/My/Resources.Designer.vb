Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up the sprites and music in Resources.resx.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Tetris.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Ballons() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Ballons", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Blocks() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Blocks", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Cloud() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Cloud", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Glider() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Glider", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Music_01() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Music_01", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Music_02() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Music_02", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Music_03() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Music_03", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Music_04() As System.IO.UnmanagedMemoryStream
            Get
                Return ResourceManager.GetStream("Music_04", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Planes() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Planes", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
