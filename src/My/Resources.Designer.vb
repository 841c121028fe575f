Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The images of Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("LoadVUE.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        ''' <summary>
        ''' Background of the splash.
        ''' </summary>
        Friend ReadOnly Property metal_tiling_64x64() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("metal_tiling_64x64"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
