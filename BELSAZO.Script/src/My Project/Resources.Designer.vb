Namespace My.Resources

'''<summary>
'''  The toolbar images of frmScript, read from Resources.resx.
'''</summary>
Friend Module Resources

    Private resourceMan As Global.System.Resources.ResourceManager

    Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
        Get
            If Object.ReferenceEquals(resourceMan, Nothing) Then
                resourceMan = New Global.System.Resources.ResourceManager("BELSAZO.Script.Resources", GetType(Resources).Assembly)
            End If
            Return resourceMan
        End Get
    End Property

    Friend ReadOnly Property new_32() As Global.System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("new_32"), Global.System.Drawing.Bitmap)
        End Get
    End Property

    Friend ReadOnly Property open_32() As Global.System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("open_32"), Global.System.Drawing.Bitmap)
        End Get
    End Property

    Friend ReadOnly Property save_32() As Global.System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("save_32"), Global.System.Drawing.Bitmap)
        End Get
    End Property

    Friend ReadOnly Property play_32() As Global.System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("play_32"), Global.System.Drawing.Bitmap)
        End Get
    End Property

    Friend ReadOnly Property help_32() As Global.System.Drawing.Bitmap
        Get
            Return CType(ResourceManager.GetObject("help_32"), Global.System.Drawing.Bitmap)
        End Get
    End Property

End Module

End Namespace
