Namespace My.Resources
    ''' <summary>The part's resources. The product logo is a blank placeholder image.</summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        ''' <summary>
        ''' Stays Nothing until ResourceManager is first read; it is then built once and reused for
        ''' later reads.
        ''' </summary>
        Private _resourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                ' The base name is this module's namespace plus ".Resources", looked up in the
                ' assembly that holds this module.
                If _resourceManager Is Nothing Then _resourceManager = New Global.System.Resources.ResourceManager(GetType(Resources).Namespace & ".Resources", GetType(Resources).Assembly)
                Return _resourceManager
            End Get
        End Property

        Friend ReadOnly Property Dallalin_Logo_Medium() As System.Drawing.Bitmap
            Get
                ' Each read makes a new 150 by 60 bitmap rather than loading one through the
                ' resource manager, so no two callers share an image.
                Return New System.Drawing.Bitmap(150, 60)
            End Get
        End Property
    End Module
End Namespace
