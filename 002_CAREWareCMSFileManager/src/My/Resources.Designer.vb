Namespace My.Resources
    ''' <summary>The images in My/Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("CAREWare_CMS_File_Manager.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Connected() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Connected"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Disconnected() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Disconnected"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
