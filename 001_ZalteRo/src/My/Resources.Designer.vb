'My.Resources of ZalteRo (My/Resources.resx, embedded as ZalteRo.Resources.resources).
Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("ZalteRo.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ProgressDialogBackgroundImage() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ProgressDialogBackgroundImage", Culture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
