' Captures a sphere primitive's radius per instance together with its inverse and square, which
' the primitive's ray intersection reads instead of recomputing.
Namespace Shape.Precalc
    Public Class SpherePerfect
        Inherits BasePrecalc

        Private m_Radius As Single
        Private m_InvRadius As Single
        Private m_RadiusSQR As Single

#Region " Parameters "

        Public ReadOnly Property Radius() As Single
            Get
                Return m_Radius
            End Get
        End Property

        Public ReadOnly Property InvRadius() As Single
            Get
                Return m_InvRadius
            End Get
        End Property

        Public ReadOnly Property RadiusSQR() As Single
            Get
                Return m_RadiusSQR
            End Get
        End Property

#End Region

        Private ReadOnly Property refShape() As Shape.Primitive.SpherePerfect
            Get
                Return CType(m_Shape, Shape.Primitive.SpherePerfect)
            End Get
        End Property

        Public Sub New(ByVal v_instance As Instance.BaseInstance, ByVal v_shape As Shape.Primitive.SpherePerfect)
            MyBase.New(v_instance, v_shape)
            Compute()

            ' The radius is copied once, after the base constructor and Compute(); for a radius of
            ' 2000, InvRadius is 0.0005 and RadiusSQR is 4000000.
            m_Radius = v_shape.Radius
            m_InvRadius = 1.0F / m_Radius
            m_RadiusSQR = m_Radius * m_Radius
        End Sub
    End Class
End Namespace
