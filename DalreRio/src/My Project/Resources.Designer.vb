'------------------------------------------------------------------------------
' Strongly typed access to the resources in Resources.resx: the step markers
' Gray, Blue and Green and the DalreRio background.
'------------------------------------------------------------------------------

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("DalreRio.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Blue() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Blue"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property DalreRio() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("DalreRio"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Gray() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Gray"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Green() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Green"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
