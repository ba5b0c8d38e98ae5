Namespace My.Resources
    ''' <summary>
    ''' The resources of My Project/Resources.resx.
    ''' </summary>
    Friend Module Resources
        Private ReadOnly _resourceManager As New Global.System.Resources.ResourceManager("ControlsSl.Resources", GetType(Resources).Assembly)

        Friend ReadOnly Property ixmenex_straight() As Bitmap
            Get
                Return CType(_resourceManager.GetObject("ixmenex_straight"), Bitmap)
            End Get
        End Property
    End Module
End Namespace
