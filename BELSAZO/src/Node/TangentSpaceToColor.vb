' Node that turns surface tangents into a colour: it reads the Normal input, converts it with the
' instance's Get_OriginNormal, passes it to the shape's GetUV at the session's sub-index and
' point, then adds the two tangents, normalises the sum and maps each component into 0..1. It has
' no Initialize, so Clear is left to the base node. Without a render session or instance the
' result is ColorF.Null.
Imports BELSAZO.Color
Imports BELSAZO.XML
Imports BELSAZO.Render
Imports BELSAZO.Shape
Imports BELSAZO.Instance

Namespace Node

Public NotInheritable Class TangentSpaceToColor

    Inherits BaseNode(Of Color.ColorF)

#Region "Inputs"

    Public ReadOnly In_N As Connection.Point3D

#End Region

#Region "Outputs"

    Public ReadOnly Out_Color As Connection.Color

#End Region

#Region "Initialize/Dispose"

    Public Sub New()

        MyBase.New()

        ' input connections
        In_N = New Connection.Point3D(Me)
        m_colInConnection.Add(In_N, "Normal", False)

        ' output connections
        Out_Color = New Connection.Color(Me)
        m_colOutConnection.Add(Out_Color, "Color", False)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If m_Disposed = False Then

            If disposing Then

                In_N.Dispose()
                Out_Color.Dispose()

            End If

        End If

        MyBase.Dispose(disposing)

        m_Disposed = True

    End Sub

#End Region

#Region "Elaborations"

    Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Color.ColorF

        Dim renderSession As RenderSession = DirectCast(parameter, RenderSession)

        ' With no render session or no instance there is no surface point to take tangents from,
        ' so ColorF.Null is returned.
        If renderSession Is Nothing Then

            Return ColorF.Null

        Else

            If renderSession.Instance Is Nothing Then

                Return ColorF.Null

            Else
                Dim normal As Point3D = In_N.GetValue(parameter)
                Dim normalO As Point3D = renderSession.Instance.Get_OriginNormal(normal)
                Dim uTan As Point3D
                Dim vTan As Point3D

                renderSession.Instance.Shape.GetUV(renderSession.SubIndex, renderSession.P, normalO, uTan, vTan)

                ' The colour encodes the normalised sum of both tangents, not either tangent
                ' alone.
                uTan += vTan

                uTan.Normalize()

                ' Each component is mapped from -1..1 to 0..1: a direction (1, 0, 0) becomes
                ' colour (1, 0.5, 0.5) and (0, 0, -1) becomes (0.5, 0.5, 0).
                Return New ColorF(CSng((uTan.X + 1.0F) * 0.5), CSng((uTan.Y + 1.0F) * 0.5), CSng((uTan.Z + 1.0F) * 0.5))

            End If

        End If

    End Function

#End Region

End Class

End Namespace
