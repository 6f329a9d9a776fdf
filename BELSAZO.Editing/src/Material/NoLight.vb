Namespace Material
    ''' <summary>
    ''' Material of the editing handles: the surface takes the instance's plain colour, and no
    ''' light darkens or lights it. One shared Instance serves every live handle.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Class NoLight
        Inherits BELSAZO.Material.Simple

        Private Shared m_Instance As NoLight

        ''' <summary>
        ''' The last handle to drop the material disposes it, so a new one is made after that.
        ''' </summary>
        Public Shared ReadOnly Property Instance As NoLight
            Get
                If m_Instance Is Nothing OrElse m_Instance.m_Disposed Then m_Instance = New NoLight
                Return m_Instance
            End Get
        End Property

        Public Sub New()
            CanSave = False
        End Sub

        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light) As BELSAZO.Color.ColorF
            Return New BELSAZO.Color.ColorF(r_RenderSession.Instance.Color.ToColor(True))
        End Function
    End Class
End Namespace
