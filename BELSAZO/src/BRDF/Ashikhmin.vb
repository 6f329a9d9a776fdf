' Evaluates and importance-samples an anisotropic glossy reflection term. Its sharpness comes from
' the inherited glossy map, and its stretch and tangent orientation come from two extra
' single-value maps. Initialize creates those maps in the shared map collection and sets the
' defaults, and Clear reruns it after the base reset. BRDFS turns glossiness into an exponent,
' splits it into two per-axis exponents by anisotropy, and weights the half vector against a
' tangent frame from GetXDir. BRDFSSample draws a half vector from the same per-axis exponents and
' returns the reflected direction with its density, and SetSchemas lists the XML schema versions
' the class reads.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.ComponentModel
Imports BELSAZO.Color
Imports BELSAZO.XML
Imports BELSAZO.Node
Imports BELSAZO.Map

Namespace BRDF

''' <summary>
''' Ashikhmin BRDF
''' </summary>
''' <remarks></remarks>
Public Class Ashikhmin
    Inherits BaseBRDFS

#Region "Declarations"

    ''' <summary>
    ''' Scalar map giving the tangent rotation as a fraction of a full turn; GetXDir multiplies its
    ''' value by 360 degrees.
    ''' </summary>
    Private m_RotationMap As Map.Single
    ''' <summary>
    ''' Scalar map whose signed value shortens one of the two exponents: a positive value scales
    ''' nu/ex, while zero or a negative value scales nv/ey.
    ''' </summary>
    Private m_AnisotropyMap As Map.Single

#End Region

#Region "New/Dispose"

    Public Sub New()

        MyBase.New()

        Initialize()

    End Sub

    Public Sub New(ByVal v_ParentNameSpace As XML.NameSpace)

        MyBase.New(v_ParentNameSpace)

        Initialize()

    End Sub

    Private Sub Initialize()

        Try

            ' If a map already exists, as when Clear calls this again, it is first removed from
            ' m_colMap by name and disposed, so the collection keeps one entry per name.
            If Not m_AnisotropyMap Is Nothing Then
                m_colMap.Remove("Anisotropy")
                m_AnisotropyMap.Dispose()
                m_AnisotropyMap = Nothing
            End If

            m_AnisotropyMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("bt", "BELSAZO.BRDF.Ashikhmin"), "Anisotropy", Nothing), Map.Single)
            m_AnisotropyMap.Name = "Anisotropy"
            m_AnisotropyMap.Intensity = 0.9!

            If Not m_RotationMap Is Nothing Then
                m_colMap.Remove("Rotation")
                m_RotationMap.Dispose()
                m_RotationMap = Nothing
            End If

            ' Rotation is registered with the extra name "Orientation"; its default of 1 gives the
            ' same tangent as 0 in GetXDir, because 1*360+90 wraps to 90 degrees.
            m_RotationMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("bt", "BELSAZO.BRDF.Ashikhmin"), "Rotation", New String() {"Orientation"}), Map.Single)
            m_RotationMap.Name = "Rotation"
            m_RotationMap.Intensity = 1

            ' With this default, the exponent in BRDFS and BRDFSSample is 2^(20*0.25) = 32.
            m_GlossyMap.Intensity = 0.25!

        Catch ex As System.Exception

            ' Any failure during setup is rewrapped in the library's own exception type.
            Throw New BELSAZO.Exception.Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            ' Base state is reset first, so Initialize can then recreate the two maps and restore
            ' all three defaults.
            MyBase.Clear()

            Initialize()

        Catch ex As System.Exception

            Throw New BELSAZO.Exception.Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' Own maps are disposed only on an explicit dispose, but the fields are cleared and the
        ' base dispose runs on every call.
        If Not m_Disposed Then

            If disposing Then
                If Not m_AnisotropyMap Is Nothing Then m_AnisotropyMap.Dispose()
                If Not m_RotationMap Is Nothing Then m_RotationMap.Dispose()
            End If

            m_AnisotropyMap = Nothing
            m_RotationMap = Nothing

        End If

        'alle Basisklassen disposen
        MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property AnisotropyMap() As Map.Single
        Get
            Return m_AnisotropyMap
        End Get
    End Property

    Public ReadOnly Property RotationMap() As Map.Single
        Get
            Return m_RotationMap
        End Get
    End Property

#End Region

#Region "Functions"

    <Browsable(False)> _
    Public Overrides ReadOnly Property CanSample() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As Color.ColorF

        '*****************************************************
        'Übergabe von Render Session-spezifischen Daten
        '*****************************************************
        Dim Spec As Single = 0

        Dim NDothv As Single
        Dim vH As Point3D

        Dim NDotL As Single
        Dim NDotV As Single

        Dim vXDir As Point3D
        Dim vYDir As Point3D

        Dim LdotH As Single
        Dim roundNDotH As Single
        Dim NDotH As Single
        Dim SinN As Single

        ' Glossiness is mapped exponentially: 0 gives exponent 1, 0.5 gives 1024, and 1 gives
        ' 2^20, about a million.
        Dim Glossy As Single = m_GlossyMap.Get_Value(r_RenderSession)
        Dim exponent As Single = CSng(2 ^ (20 * Glossy))

        'If the exponent is 0, return black
        If exponent = 0 Then
            ' The exponent reaches 0 only when 2^(20*Glossy) underflows Single, which happens for
            ' Glossy below about -7.5; the result is then black.
            Return ColorF.Zero
        End If

        With r_RenderSession
            Dim vN As Point3D = .N
            Dim vV As Point3D = .V
            Dim vL As Point3D = .L

            'Calculate Half Vector
            vH = vL + vV
            ' The half vector is normalized before the dot products, so NDothv and LdotH are
            ' cosines.
            vH.Normalize()

            'Dot product of normal and various other vectors
            NDotL = vN.DOT(vL)
            NDotV = vN.DOT(vV)
            NDothv = vN.DOT(vH)
            LdotH = vL.DOT(vH)
            vV.DOT(vH)

            NDotH = NDothv
            ' SinN holds 1 - (N·H)², the squared sine of the half-vector angle, which later
            ' divides the exponent.
            SinN = 1 - NDothv * NDothv

            ' This is the denominator of the specular term: 25.132742 is 8π, multiplied by L·H and
            ' by the larger of N·V and N·L.
            roundNDotH = 25.132742! * LdotH * QuickMax(NDotV, NDotL)

            ' Both conditions are evaluated, since And does not short-circuit; the guard drops
            ' half vectors below the surface and keeps the later division off a near-zero
            ' denominator, leaving Spec at 0.
            If NDotH > 0 And Math.Abs(roundNDotH) > 0.000001 Then

                vXDir = GetXDir(r_RenderSession)
                ' The second tangent axis is built from N and the X direction with Point3D's *
                ' operator.
                vYDir = vN * vXDir

                Dim nu As Single = exponent
                Dim nv As Single = exponent

                ' Example with exponent 32: anisotropy 0.9 gives nu = 3.2 and nv = 32, anisotropy
                ' -0.9 gives nu = 32 and nv = 3.2, and zero leaves both at 32.
                If m_AnisotropyMap.Get_Value(r_RenderSession) > 0 Then
                    nu = (1 - m_AnisotropyMap.Get_Value(r_RenderSession)) * exponent
                Else
                    nv = (1 - Math.Abs(m_AnisotropyMap.Get_Value(r_RenderSession))) * exponent
                End If

                ' H is projected on both tangent axes; in the exponent sum, the Y projection is
                ' weighted by nv and the X projection by nu.
                Dim nudotH As Single = vH.DOT(vYDir)
                Dim nvdotH As Single = vH.DOT(vXDir)

                'Calculate Exponent for reflection model
                Dim cosCosine As Single = nv * (nudotH * nudotH) + nu * (nvdotH * nvdotH)

                'Redo calcs for reflection model
                If Math.Abs(SinN) > 0.000001 Then
                    ' N·H is raised to (nv·(H·Y)² + nu·(H·X)²) / (1 - (N·H)²); when H lies along N
                    ' the ratio is undefined, so the factor is taken as 1 instead.
                    NDotH = CSng(NDotH ^ (cosCosine / SinN))
                Else
                    NDotH = 1.0!
                End If

                'Calculate Specular Term
                If NDotH > 0.000001 Then Spec = CSng(Math.Sqrt((nu + 1) * (nv + 1))) / roundNDotH * NDotH

            End If

        End With

        ' Example at L = V = N with nu = nv = 32: NDotH stays 1 and the denominator is 8π·1·1, so
        ' Spec = 33 / 25.13 ≈ 1.31, returned as a grey color.
        Return New ColorF(Spec)

    End Function

    Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType

        Dim sa As New SampleType ' return Type

        ' Get specularity from material
        Dim specularity As Single = m_GlossyMap.Get_Value(r_RenderSession)
        Dim exponent As Single = CSng(2 ^ (20 * specularity))

        Dim ex As Single = exponent
        Dim ey As Single = exponent
        ' The per-axis split is the same as in BRDFS, so sampling and evaluation use matching
        ' exponents.
        If m_AnisotropyMap.Get_Value(r_RenderSession) > 0 Then
            ex = (1 - m_AnisotropyMap.Get_Value(r_RenderSession)) * exponent
        Else
            ey = (1 - Math.Abs(m_AnisotropyMap.Get_Value(r_RenderSession))) * exponent
        End If

        ' Choose sample for first quadrant
        Dim Phi As Single
        Dim CosTheta As Single
        ' UV.Y picks one of four quadrants and is stretched back to [0,1) for the first-quadrant
        ' sampler, whose angle is then mirrored or shifted; for example, UV.Y = 0.3 gives u1 = 0.8
        ' and Phi = π - Phi, while UV.Y = 0.9 gives u1 = 0.4 and Phi = 2π - Phi.
        Select Case UV.Y
            Case Is < 0.25!
                Me.sampleFirstQuadrant(ex, ey, 4 * UV.Y, UV.X, Phi, CosTheta)
            Case Is < 0.5!
                Me.sampleFirstQuadrant(ex, ey, CSng(4 * (0.5 - UV.Y)), UV.X, Phi, CosTheta)
                Phi = CSng(modCommons.Pi - Phi)
            Case Is < 0.75!
                Me.sampleFirstQuadrant(ex, ey, CSng(4 * (UV.Y - 0.5)), UV.X, Phi, CosTheta)
                Phi = CSng(Phi + modCommons.Pi)
            Case Else
                Me.sampleFirstQuadrant(ex, ey, 4 * (1 - UV.Y), UV.X, Phi, CosTheta)
                Phi = CSng(6.28318530717958 - Phi)
        End Select

        ' Compute sampled half-angle vector and reflected direction
        Dim h As Point3D = Point3D.BuildBySphericalDirection(CSng(Math.Sqrt(QuickMax(0, 1 - CosTheta * CosTheta))), CosTheta, Phi)
        ' The sine passed above is clamped at 0 before the square root; a half vector facing away
        ' from the session's wo gives no valid reflection and is reported with PDF 0.
        Dim wi As Point3D = r_RenderSession.wo
        Dim woDotH As Single = wi.DOT(h)
        If woDotH < 0 Then
            sa.PDF = 0
            Return sa
        End If
        sa.Sample = 2 * woDotH * h - wi
        ' The mirrored direction 2(wo·h)h - wo is rejected with PDF 0 if it lies on the other side
        ' of, or in, the Z = 0 plane relative to wo; Invert is applied only after this test
        ' passes.
        If sa.Sample.Z * wi.Z <= 0 Then
            sa.PDF = 0
            Return sa
        End If
        sa.Sample.Invert()

        ' Compute PDF for wi from Ashikhmin distribution
        CosTheta = Math.Abs(h.Z)
        Dim d As Single = 0
        ' The exponent is d = (ex·hx² + ey·hy²)/sin²θ; when h is exactly the Z axis the sine is 0,
        ' so d is set to 1, which leaves cos^d = 1.
        If CosTheta <> 1 Then
            d = (ex * h.X * h.X + ey * h.Y * h.Y) / (1 - CosTheta * CosTheta)
        Else
            d = 1
        End If
        ' Half-vector density is sqrt((ex+1)(ey+1))/(2π)·cosθ^d; for example, h = Z with ex = ey =
        ' 32 gives 33 / 6.283 ≈ 5.25.
        Dim pdf As Single = CSng(Math.Sqrt((ex + 1) * (ey + 1)) / 6.28318530717958 * (CosTheta ^ d))
        ' Dividing by 4(wo·h) turns the half-vector density into a density over the reflected
        ' direction; with wo = h = Z that is 5.25 / 4 ≈ 1.31, and a zero dot product yields PDF 1
        ' instead.
        If woDotH <> 0 Then
            sa.PDF = pdf / (4 * woDotH)
        Else
            sa.PDF = 1
        End If

        Return sa

    End Function

    Public Overrides Function BRDFSF(ByRef r_RenderSession As RenderSession) As Color.ColorF

        Return Me.BRDFS(r_RenderSession)

    End Function

    Public Overrides Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single

        ' A constant 1 is returned, independent of the directions in the session.
        Return 1

    End Function

    ''' <summary>
    ''' Picks an azimuth in [0, π/2] and a polar cosine for the given exponents; equal exponents
    ''' give a linear azimuth (u1 = 0.5 gives π/4), otherwise the tangent is stretched by
    ''' sqrt((ex+1)/(ey+1)), so ex &gt; ey moves Phi toward π/2.
    ''' </summary>
    Private Sub sampleFirstQuadrant(ByVal ex As Single, ByVal ey As Single, ByVal u1 As Single, ByVal u2 As Single, ByRef Phi As Single, ByRef cosTheta As Single)

        If ex = ey Then
            Phi = CSng(modCommons.Pi * u1 * 0.5)
        Else
            Phi = CSng(Math.Atan(Math.Sqrt((ex + 1) / (ey + 1)) * Math.Tan(modCommons.Pi * u1 * 0.5)))
        End If
        Dim cosPhi As Single = CSng(Math.Cos(Phi))
        Dim sinPhi As Single = CSng(Math.Sin(Phi))
        ' cosθ = (1-u2)^(1/(ex·cos²φ + ey·sin²φ + 1)); for example, ex = ey = 32 with u2 = 0.5
        ' gives 0.5^(1/33) ≈ 0.979, and u2 = 0 gives 1.
        cosTheta = CSng((1 - u2) ^ (1 / (ex * cosPhi * cosPhi + ey * sinPhi * sinPhi + 1)))

    End Sub

    Public Overrides Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D

        Dim vX As Point3D = r_RenderSession.N
        ' With an instance, the normal is passed through Get_OriginNormal before the rotation, and
        ' the result is brought back through NormalTransformMatrix.
        If Not r_RenderSession.Instance Is Nothing _
        Then vX = r_RenderSession.Instance.Get_OriginNormal(vX)

        ' The rotation map is read as a fraction of a turn plus a 90-degree offset and wrapped by
        ' Mod: 0.5 gives 270 and 1 gives 90, while Mod keeps the sign, so -0.5 gives -90.
        Dim RotU As Single = m_RotationMap.Get_Value(r_RenderSession) * 360
        RotU += 90
        RotU = RotU Mod 360
        vX = Point3D.Get_UVector(vX, RotU)
        If Not r_RenderSession.Instance Is Nothing Then
            vX = r_RenderSession.Instance.NormalTransformMatrix.VertexMultiply(vX)
        End If

        vX.Normalize()

        Return vX

    End Function

    ''' <summary>
    ''' Four versions are added newest first, and only the current 2.1 entry passes the resource
    ''' manager; versions 1.1 and 1.0 list no Node.Connection.BRDF or Node.BaseNode inner schema.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

        'aktuelle Version
        Dim st As New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, "bn"))
        Schemas.Add(st)

        '2.0
        st = New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v2.0.xsd", Nothing, 2.0!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", Nothing, 2.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v2.0.xsd", Nothing, 2.0!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0!, "bn"))
        Schemas.Add(st)

        '1.1
        st = New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v1.1.xsd", Nothing, 1.1!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0!, ""))
        Schemas.Add(st)

        '1.0
        st = New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v1.0.xsd", Nothing, 1.0!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0!, ""))
        Schemas.Add(st)

    End Sub

#End Region

End Class

End Namespace
