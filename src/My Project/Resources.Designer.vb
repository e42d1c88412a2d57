Namespace My.Resources

    ''' <summary>
    ''' The control's own resources: the icons of the pan and selection cursors.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("WELTEZO.Mapa.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Pan() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Pan"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property HandCursor() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("HandCursor"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
