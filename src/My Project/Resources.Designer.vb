Namespace My.Resources

    ''' <summary>
    ''' Acesso às imagens de My Project/Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SeriesAT.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property _next() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("next"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Previous() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Previous"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Series() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Series"), System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
