' Defines surface scattering models for the renderer: a BSDF value type that wraps one BxDF, and
' three map-driven surface classes. The BSDF converts render-space directions into a frame built
' from the geometric normal before handing them to its BxDF, and converts sampled directions back
' out. TBlinn and Blinn evaluate a normalized Blinn–Phong lobe with a Cook–Torrance-style geometry
' term, sample mirrored directions from a cosine-power lobe, and divide the value by their own pdf
' in F or BRDFSF. OrenNayar evaluates a rough diffuse model and samples through a disk mapping.
' Each class registers its XML schemas in SetSchemas, and Clear re-runs Initialize after the base
' reset so that defaults come back.
Imports System.ComponentModel
Imports BELSAZO.Color
Imports BELSAZO.Color.ColorF
Imports RayType = BELSAZO.Ray.RayType
Imports BELSAZO.Engine.Render.MultiplexedMLT
Imports BELSAZO.XML

Namespace BRDF

    ''' <summary>
    ''' Represents a Bidirectional Surface Scattering Distribution Function
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure BSDF

#Region "Public members"

        ''' <summary>
        ''' Shared empty instance. New(True) leaves not_empty False, so IsEmpty reports True. A BSDF
        ''' declared without a constructor is also empty, because a Boolean field of a Structure
        ''' starts as False.
        ''' </summary>
        Public ReadOnly Shared Empty As New BSDF(True)

        ''' <summary>
        ''' Wraps one BxDF and marks the value as non-empty. The evaluation members below all
        ''' forward to this BxDF.
        ''' </summary>
        Sub New(_BxDF As BxDF_Type)
            BxDF = _BxDF
            not_empty = True
        End Sub

        ''' <summary>
        ''' The argument is never read. Any call to this overload yields an empty BSDF, with BxDF
        ''' left as the field's default.
        ''' </summary>
        Sub New(empty As Boolean)
            not_empty = False
        End Sub

        ''' <summary>
        ''' True whenever not_empty is False. That covers both the shared Empty and a
        ''' default-initialised structure.
        ''' </summary>
        Public Overloads ReadOnly Property IsEmpty As Boolean
            Get
                Return not_empty = False
            End Get
        End Property

        ''' <summary>
        ''' Each flag helper below tests a bit mask. It returns True when at least one of the named
        ''' bits is set in f, whatever other bits are also set.
        ''' </summary>
        Public Shared Function IsReflective(ByVal f As BxDFFlags) As Boolean
            Return (f And BxDFFlags.Reflection) <> BxDFFlags.Empty
        End Function

        Public Shared Function IsTransmissive(ByVal f As BxDFFlags) As Boolean
            Return (f And BxDFFlags.Transmission) <> BxDFFlags.Empty
        End Function

        Public Shared Function IsDiffuse(ByVal f As BxDFFlags) As Boolean
            Return (f And BxDFFlags.Diffuse) <> BxDFFlags.Empty
        End Function

        Public Shared Function IsGlossy(ByVal f As BxDFFlags) As Boolean
            Return (f And BxDFFlags.Glossy) <> BxDFFlags.Empty
        End Function

        Public Shared Function IsSpecular(ByVal f As BxDFFlags) As Boolean
            Return (f And BxDFFlags.Specular) <> BxDFFlags.Empty
        End Function

        ''' <summary>
        ''' True when f carries Diffuse, Glossy or both. For example, Reflection Or Glossy gives
        ''' True, while Reflection Or Specular gives False.
        ''' </summary>
        Public Shared Function IsNonSpecular(ByVal f As BxDFFlags) As Boolean
            Return (f And (BxDFFlags.Diffuse Or BxDFFlags.Glossy)) <> BxDFFlags.Empty
        End Function

#End Region

#Region "Internal members"

        ''' <summary>
        ''' Evaluates the wrapped BxDF after converting both render-space directions with the frame
        ''' built from ng, so the BxDF works in coordinates where ng is the Z axis. mode defaults to
        ''' Radiance.
        ''' </summary>
        Friend Function f(ng As Point3D, woRender As Point3D, wiRender As Point3D, type As RayType, Optional mode As TransportMode = TransportMode.Radiance) As ColorF
            Dim local_frame As Frame = Frame.FromZ(ng)
            Dim wi = local_frame.ToLocal(wiRender)
            Dim wo = local_frame.ToLocal(woRender)
            ' A wo with zero local Z lies in the tangent plane. The value is Zero there, and the
            ' BxDF is not consulted.
            If wo.Z = 0.0F Then Return Zero

            Return BxDF.f(wo, wi, mode)
        End Function

        ''' <summary>
        ''' Samples an incoming direction from the BxDF. wi, pdf, flags and pdfIsProportional are
        ''' written through ByRef by BxDF.Sample_f, and wi is converted back to render space only
        ''' when the sample is accepted. Callers should test the returned colour against Zero before
        ''' trusting these outputs, because the early returns leave wi unconverted or unwritten.
        ''' </summary>
        Friend Function Sample_f(ng As Point3D, woRender As Point3D, u As Single, u2 As PointF2D, mode As TransportMode, ByRef wi As Point3D, ByRef pdf As Single, ByRef flags As BxDFFlags, ByRef pdfIsProportional As Boolean, Optional sampleFlags As BxDFReflTransFlags = BxDFReflTransFlags.All) As ColorF
            Dim local_frame As Frame = Frame.FromZ(ng)
            Dim wo As Point3D = local_frame.ToLocal(woRender)
            ' Stops before sampling when wo is tangent, or when none of the BxDF's flags overlap
            ' sampleFlags (for example, a BxDF with no transmission flag asked only for
            ' transmission).
            If wo.Z = 0.0F Or (BxDF.flags And sampleFlags) = 0 Then Return Zero
            Dim f As ColorF = BxDF.Sample_f(wo, wi, u, u2, pdf, mode, flags, pdfIsProportional, sampleFlags)
            ' Rejects degenerate samples. A zero value, a zero density or a wi in the tangent
            ' plane all return Zero, so a zero pdf always comes paired with a Zero result.
            If f = Zero Or pdf = 0.0F Or wi.Z = 0.0F Then Return Zero
            ' Only accepted samples reach this line. wi now leaves in the same space as woRender.
            wi = local_frame.FromLocal(wi)
            Return f
        End Function

        ''' <summary>
        ''' Density of choosing wiWorld given woWorld. The BxDF measures it in the ng frame with all
        ''' reflection and transmission lobes enabled.
        ''' </summary>
        Friend Function Pdf(ng As Point3D, woWorld As Point3D, wiWorld As Point3D, Optional mode As TransportMode = TransportMode.Radiance) As Single
            Dim local_frame As Frame = Frame.FromZ(ng)
            Dim wo As Point3D = local_frame.ToLocal(woWorld)
            Dim wi As Point3D = local_frame.ToLocal(wiWorld)
            If wo.Z = 0.0F Then Return 0.0F

            Dim total_pdf As Single = 0.0F
            Dim number_of_components As Integer = 0
            ' The counter always ends at 1 here, so the division below returns BxDF.Pdf unchanged.
            number_of_components += 1
            total_pdf += BxDF.Pdf(wo, wi, mode, BxDFReflTransFlags.All)
            Return If(number_of_components > 0, total_pdf / number_of_components, 0.0F)
        End Function

        ''' <summary>
        ''' GetGlossy, GetOpacity, Regularize, type and BRDF forward straight to the wrapped BxDF
        ''' with no emptiness check. They use the BxDF field as it stands.
        ''' </summary>
        Friend Function GetGlossy() As Single
            Return BxDF.GetGlossy
        End Function

        Friend Function GetOpacity() As ColorF
            Return BxDF.GetOpacity
        End Function

        Friend Sub Regularize()
            BxDF.Regularize()
        End Sub

        Friend ReadOnly Property type() As RayType
            Get
                Return BxDF.get_type()
            End Get
        End Property

        Friend Function BRDF() As ColorF
            Return BxDF.BRDF
        End Function

#End Region

#Region "Private members"

        ''' <summary>
        ''' These are public fields. Assigning BxDF directly does not set not_empty, so IsEmpty
        ''' stays True until not_empty is also set to True.
        ''' </summary>
        Public BxDF As BxDF_Type
        Public not_empty As Boolean

#End Region

    End Structure

    ''' <summary>
    ''' Represent a Blinn BRDF Surface
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TBlinn
        Inherits BaseBTDF

#Region "Shared members"

        ''' <summary>
        ''' Adds one schema entry for TBlinn version 1 to Schemas, with the schemas it builds on as
        ''' InnerSchemas. Every entry here is loaded through Resources.Schemas.ResourceManager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of SchemaType))

            ' Current schema
            Dim CurrentSchema As New SchemaType("BELSAZO.BRDF.TBlinn",
                                                "Schemas/BELSAZO.BRDF.TBlinn.v1.0.xsd",
                                                Resources.Schemas.ResourceManager,
                                                1, "")
            ' Maps schemas types
            Dim currSchema As SchemaType

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "")
            ' Inner entries go in the order Element, BaseBRDF v2.0, BaseBTDF v1.0, the BRDF
            ' connection, Maps v2.0 and BaseNode. The last string argument is blank for Element,
            ' the connection and Maps.
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v2.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2, "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBTDF",
                                        "Schemas/BELSAZO.BRDF.BaseBTDF.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "bbt")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.Node.Connection.BRDF",
                                        "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v2.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 2 objects
            ' v1.0
            currSchema = New SchemaType("BELSAZO.Node.BaseNode",
                                        "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "bn")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

        End Sub

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Hidden from property grids by the Browsable attribute. Always True: this surface
        ''' supports direction sampling through BRDFSSample.
        ''' </summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property CanSample As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Public function"

        ''' <summary>
        ''' Both constructors run Initialize after base construction, so the glossy default is in
        ''' place before first use.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As [NameSpace])
            MyBase.New(v_ParentNameSpace)
            Initialize()
        End Sub

        ''' <summary>
        ''' Sets the glossy map's default intensity to 0.45. If the map returns that value, BRDFS
        ''' turns it into a cosine exponent of 2^(20×0.45) = 2^9 = 512. Any failure is rethrown
        ''' wrapped in the project's Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' Loads other defaults objects and properties values
                m_GlossyMap.Intensity = 0.45F
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Resets the base state first and then reapplies this class's default. The order matters:
        ''' after Clear, the glossy intensity is 0.45 again rather than whatever the base reset
        ''' leaves.
        ''' </summary>
        Public Overrides Sub Clear()

            Try

                ' Clear all
                MyBase.Clear()

                ' Initialize
                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Holds no resources of its own. It defers to the base Dispose and then records
        ''' m_Disposed.
        ''' </summary>
        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
            End If
            ' Call MyBase.Dispose(disposing) to dispose of the base class.
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Evaluates the Blinn lobe for the session's normal N, view V and light L. The half vector
        ''' H feeds a normalized distribution D = (n+2)/(2π)·|N·H|^n and a geometry factor G. The
        ''' result is D·G/(4·(N·L)·(N·V)), returned as a ColorF built from that scalar.
        ''' </summary>
        Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As ColorF
            Dim _f As Single = 0.0F

            Dim H As Point3D
            ' Stays at 1, so it does not scale the result.
            Dim _cosine_exponent_sampling_term As Single = 1.0F
            With r_RenderSession
                Dim _N As Point3D = .N
                Dim _V As Point3D = .V
                Dim _L As Point3D = .L

                H = _L + _V
                ' H must be unit length so that N·H and L·H below act as cosines.
                H.Normalize()

                Dim NdotL As Single = _N.DOT(_L)
                Dim HdotN As Single = _N.DOT(H)
                Dim VdotN As Single = _N.DOT(_V)
                Dim LdotH As Single = _L.DOT(H)

                Dim NdotH As Single = HdotN

                ' A half vector on or below the surface gives no reflection.
                If NdotH <= 0.0F Then Return Zero
                Dim _cosine_exponent As Single = m_GlossyMap.Get_Value(r_RenderSession)
                ' Maps the glossy value onto a power-of-two exponent: 0 gives 1, 0.45 gives 512
                ' and 1 gives 1,048,576. The map value is used here without clamping.
                _cosine_exponent = CSng(2 ^ (20 * _cosine_exponent))
                ' Normalization (n+2)/(2π). With n = 512 and N·H = 1 this is 514/6.283 ≈ 81.8, and
                ' it drops rapidly as N·H falls below 1.
                Dim _distribution_function As Double = (_cosine_exponent + 2.0F) / (2 * Math.PI) * (Math.Pow(Math.Abs(NdotH), _cosine_exponent))

                Dim _geometry As Single
                ' Shadowing-masking term min(1, 2(N·H)(N·V)/(L·H), 2(N·H)(N·L)/(L·H)). Example:
                ' N·H = 0.9, N·V = 0.5, N·L = 0.8 and L·H = 0.9 give min(1, 1.0, 1.6) = 1. When
                ' L·H is exactly zero the ratios cannot be formed, so 1 is used.
                If LdotH <> 0.0F Then
                    _geometry = QuickMin(1.0F, QuickMin(2 * HdotN * VdotN / LdotH, 2 * HdotN * NdotL / LdotH))
                Else
                    _geometry = 1.0F
                End If

                ' A zero N·V would divide by zero, so in that case the value is set to 0.
                If VdotN <> 0.0F Then
                    _f = _distribution_function * _cosine_exponent_sampling_term * _geometry / (4 * NdotL * VdotN)
                Else
                    _f = 0.0F
                End If
            End With


            Return New ColorF(_f)

        End Function

        ''' <summary>
        ''' Draws a mirrored direction for the session's outgoing direction wo from two uniform
        ''' numbers in UV. UV.Y sets the azimuth to 2π·UV.Y. UV.X^(1/(n+1)) gives the value used as
        ''' the lobe cosine, which pulls samples toward the axis as n grows: with n = 32 and UV.X =
        ''' 0.5 it is 0.5^(1/33) ≈ 0.979.
        ''' </summary>
        Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, UV As PointF2D) As SampleType
            Dim _theta, _phi As Single
            Dim _wi As Point3D
            Dim _result As New SampleType
            With r_RenderSession
                Dim _exponent As Single = m_GlossyMap.Get_Value(r_RenderSession)
                Dim _cosine_exponent As Single = CSng(2 ^ (20 * _exponent))
                _phi = CSng(2 * Math.PI) * UV.Y
                _theta = CSng(UV.X ^ (1 / (_cosine_exponent + 1)))
                ' The first argument is sqrt(1 − t²), the sine that matches cosine t. QuickMax
                ' with 0 keeps rounding from handing the square root a slightly negative argument.
                _wi = Point3D.BuildBySphericalDirection(CSng(Math.Sqrt(QuickMax(0.0F, 1 - _theta * _theta))), _theta, _phi)
                Dim _wo As Point3D = .wo
                Dim _wodotwi As Single = _wo.DOT(_wi)
                ' A lobe direction facing away from wo is not used. The result goes back with PDF
                ' 0 and Sample at its default, so callers must check PDF.
                If _wodotwi < 0.0F Then
                    _result.PDF = 0.0F
                    Return _result
                End If
                ' Mirrors wo about the lobe direction with 2(wo·w)w − wo. Invert is then applied
                ' before the side test.
                _result.Sample = 2 * _wodotwi * _wi - _wo
                _result.Sample.Invert()
                ' After Invert, a sample whose Z has the same sign as wo.Z is rejected with PDF 0.
                ' A product of exactly zero is accepted.
                If _result.Sample.Z * _wo.Z > 0.0F Then
                    _result.PDF = 0.0F
                    Return _result
                End If
                Dim _distribution_function As Single
                ' The lobe density (n+1)·cos^n/(2π) is divided by 4(wo·w) to move from the lobe
                ' direction to the mirrored one. With n = 32, cos = 1 and wo·w = 0.5 this is
                ' (33/6.283)/2 ≈ 2.63. When wo·w is exactly zero, a PDF of 1 is returned instead.
                If _wodotwi <> 0.0F Then
                    _theta = CSng(Math.Abs(_wi.Z))
                    _distribution_function = CSng((_cosine_exponent + 1) * Math.Pow(_theta, _cosine_exponent) / (2 * Math.PI))
                    _result.PDF = _distribution_function / (4 * _wodotwi)
                Else
                    _result.PDF = 1.0F
                End If
                Return _result
            End With
        End Function

        ''' <summary>
        ''' Returns BRDFS divided by PDF for the same N, V and L, weighting the value by the inverse
        ''' sampling density. The quotient is kept only when PDF is positive and its red channel is
        ''' finite; otherwise the undivided value is returned. Example: BRDFS 2 and PDF 0.5 give 4.
        ''' </summary>
        Public Overrides Function F(ByRef r_RenderSession As RenderSession) As ColorF
            Dim result As ColorF = Me.BRDFS(r_RenderSession)
            If result = Zero Then Return result

            Dim _pdf As Single = Me.PDF(r_RenderSession)
            If _pdf > 0.0F Then
                Dim _result2 As ColorF = result / _pdf
                If Not Single.IsInfinity(_result2.R) Then
                    result = _result2
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Density of the current L for the given V, using the same lobe as BRDFSSample. The glossy
        ''' value is clamped to [0,1] before the 2^(20·g) mapping, and |N·H| is clamped to [0,1]
        ''' before the power. The density is divided by 4(L·H). A non-positive result leaves F
        ''' returning the plain BRDFS value.
        ''' </summary>
        Public Overrides Function PDF(ByRef r_RenderSession As RenderSession) As Single
            Dim _distribution_function As Single
            Dim _cosine_exponent As Single = m_GlossyMap.Get_Value(r_RenderSession)
            _cosine_exponent = Clamp(_cosine_exponent, 0.0F, 1.0F)
            Dim _cosine_exponent_sampling_term As Single = CSng(2 ^ (20 * _cosine_exponent))
            Dim H As Point3D
            Dim NdotH As Single
            Dim LdotH As Single
            With r_RenderSession
                Dim _N As Point3D = .N
                Dim _V As Point3D = .V
                Dim _L As Point3D = .L
                H = _L + _V
                H.Normalize()
                Dim NdotL As Single = _N.DOT(_L)
                NdotH = _N.DOT(H)
                Dim VdotN As Single = _N.DOT(_V)
                LdotH = _L.DOT(H)
            End With

            Dim _cosine_factor As Single = Clamp(Math.Abs(NdotH), 0.0F, 1.0F)
            _distribution_function = CSng((_cosine_exponent_sampling_term + 1) * _cosine_factor ^ _cosine_exponent_sampling_term / (2 * Math.PI))
            Return _distribution_function / (4 * LdotH)
        End Function

        ''' <summary>
        ''' Builds a tangent by combining the fixed Z axis with N through the Point3D * operator,
        ''' then normalizes it.
        ''' </summary>
        Public Overrides Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D
            Dim _temp As New Point3D()
            _temp.X = 0.0F
            _temp.Y = 0.0F
            _temp.Z = 1.0F
            Dim _tangent As Point3D = _temp * r_RenderSession.N
            _tangent.Normalize()
            Return _tangent
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Represent a Blinn Specular BRDF Surface
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Blinn
        Inherits BaseBRDFS

#Region "Shared members"

        ''' <summary>
        ''' Adds three schema entries for Blinn. Version 2.0 comes first and is loaded through the
        ''' resource manager. Versions 1.1 and 1.0 follow, built with Nothing in place of a resource
        ''' manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of SchemaType))

            ' Current schema
            Dim CurrentSchema As New SchemaType("BELSAZO.BRDF.Blinn",
                                                "Schemas/BELSAZO.BRDF.Blinn.v2.0.xsd",
                                                Resources.Schemas.ResourceManager,
                                                2, "")

            ' Maps schemas types
            Dim currSchema As SchemaType

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v2.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2,
                                        "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v2.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDFS",
                                        "Schemas/BELSAZO.BRDF.BaseBRDFS.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2, "bbs")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.Node.Connection.BRDF",
                                        "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v2.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 2 objects
            ' v1.0
            currSchema = New SchemaType("BELSAZO.Node.BaseNode",
                                        "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "bn")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

            ' v1.1 (deprecate)
            CurrentSchema = New SchemaType("BELSAZO.BRDF.Blinn",
                                           "Schemas/BELSAZO.BRDF.Blinn.v1.1.xsd",
                                           Nothing,
                                           1.1, "")

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Nothing,
                                        1, "")
            ' The 1.1 entry lists Element, BaseBRDF v1.1, BaseBRDFS v1.1 and Maps v2.0, with no
            ' connection or BaseNode entries.
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v1.1
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd",
                                        Nothing,
                                        1.1, "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.1
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDFS",
                                        "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd",
                                        Nothing,
                                        1.1, "bbs")
            CurrentSchema.InnerSchemas.Add(currSchema)


            ' v2.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                        Nothing,
                                        2, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

            ' v1.0 (deprecate)
            CurrentSchema = New SchemaType("BELSAZO.BRDF.Blinn",
                                           "Schemas/BELSAZO.BRDF.Blinn.v1.0.xsd",
                                           Nothing,
                                           1, "")

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Nothing,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v1.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd",
                                        Nothing,
                                        1, "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDFS",
                                        "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd",
                                        Nothing,
                                        1, "bbs")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v1.0.xsd",
                                        Nothing,
                                        1, "")
            ' Only the 1.0 entry pairs with Maps v1.0.
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

        End Sub

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Hidden from property grids. Always True, since BRDFSSample supplies directions.
        ''' </summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property CanSample As Boolean
            Get
                Return True
            End Get
        End Property

#End Region

#Region "Public function"

        ''' <summary>
        ''' Both constructors end in Initialize, so the glossy default is set once construction
        ''' finishes.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As [NameSpace])
            MyBase.New(v_ParentNameSpace)
            Initialize()
        End Sub

        ''' <summary>
        ''' Default glossy intensity 0.25. If the map returns it, the clamp and mapping in BRDFS
        ''' give an exponent of 2^5 = 32, a much broader lobe than TBlinn's default of 512.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' Loads other defaults objects and properties values
                m_GlossyMap.Intensity = 0.25F
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Base reset first, then this class's default, so Clear restores intensity 0.25.
        ''' </summary>
        Public Overrides Sub Clear()

            Try

                ' Clear all
                MyBase.Clear()

                ' Initialize
                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Nothing of its own to release. It calls the base Dispose and then sets m_Disposed.
        ''' </summary>
        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
            End If
            ' Call MyBase.Dispose(disposing) to dispose of the base class.
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Same Blinn evaluation as TBlinn.BRDFS, with three differences: the glossy value is
        ''' clamped to [0,1], |N·H| is clamped to [0,1] before the power, and the final division
        ''' needs both N·L and N·V to be non-zero.
        ''' </summary>
        Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As ColorF
            Dim _f As Single = 0.0F

            Dim H As Point3D
            Dim _cosine_exponent_sampling_term As Single = 1.0F
            With r_RenderSession
                Dim _N As Point3D = .N
                Dim _V As Point3D = .V
                Dim _L As Point3D = .L

                H = _L + _V
                H.Normalize()

                Dim NdotL As Single = _N.DOT(_L)
                Dim HdotN As Single = _N.DOT(H)
                Dim VdotN As Single = _N.DOT(_V)
                Dim LdotH As Single = _L.DOT(H)

                Dim NdotH As Single = HdotN

                If NdotH <= 0.0F Then Return Zero
                Dim _cosine_exponent As Single = Clamp(m_GlossyMap.Get_Value(r_RenderSession), 0.0F, 1.0F)

                NdotH = Clamp(Math.Abs(NdotH), 0.0F, 1.0F)
                ' g = 0.25 gives n = 32. Because of the clamp, n can never exceed 2^20.
                _cosine_exponent = CSng(2 ^ (20 * _cosine_exponent))
                ' With n = 32 and N·H = 0.95: (34/6.283)·0.95^32 ≈ 5.41·0.194 ≈ 1.05.
                Dim _distribution_function As Double = (_cosine_exponent + 2.0F) / (2 * Math.PI) * (Math.Pow(Math.Abs(NdotH), _cosine_exponent))

                Dim _geometry As Single
                If LdotH <> 0.0F Then
                    _geometry = QuickMin(1.0F, QuickMin(2 * HdotN * VdotN / LdotH, 2 * HdotN * NdotL / LdotH))
                Else
                    _geometry = 1.0F
                End If

                ' Either cosine being zero would divide by zero, so both are checked and the value
                ' is 0 in that case.
                If (VdotN <> 0.0F) And (NdotL <> 0.0F) Then
                    _f = _distribution_function * _cosine_exponent_sampling_term * _geometry / (4 * NdotL * VdotN)
                Else
                    _f = 0.0F
                End If
            End With


            Return New ColorF(_f)

        End Function

        ''' <summary>
        ''' Same sampling as TBlinn.BRDFSSample, except that the glossy value is clamped to [0,1]
        ''' first. The exponent therefore stays within 1 to 2^20, which keeps UV.X^(1/(n+1)) well
        ''' defined.
        ''' </summary>
        Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, UV As PointF2D) As SampleType
            Dim _theta, _phi As Single
            Dim _wi As Point3D
            Dim _result As New SampleType
            With r_RenderSession
                Dim _exponent As Single = Clamp(m_GlossyMap.Get_Value(r_RenderSession), 0.0F, 1.0F)
                _phi = CSng(2 * Math.PI) * UV.Y
                Dim _cosine_exponent As Single = CSng(2 ^ (20 * _exponent))
                _theta = CSng(UV.X ^ (1 / (_cosine_exponent + 1)))
                _wi = Point3D.BuildBySphericalDirection(CSng(Math.Sqrt(QuickMax(0.0F, 1 - _theta * _theta))), _theta, _phi)
                Dim _wo As Point3D = .wo
                Dim _wodotwi As Single = _wo.DOT(_wi)
                ' Lobe direction facing away from wo: the result carries PDF 0 and a default
                ' Sample.
                If _wodotwi < 0.0F Then
                    _result.PDF = 0.0F
                    Return _result
                End If
                ' Mirror of wo about the lobe direction, followed by Invert. The sign of Z decides
                ' acceptance below.
                _result.Sample = 2 * _wodotwi * _wi - _wo
                _result.Sample.Invert()
                If _result.Sample.Z * _wo.Z > 0.0F Then
                    _result.PDF = 0.0F
                    Return _result
                End If
                Dim _distribution_function As Single
                ' PDF is (n+1)·cos^n/(2π) over 4(wo·w), or 1 when wo·w is exactly zero.
                If _wodotwi <> 0.0F Then
                    _theta = CSng(Math.Abs(_wi.Z))
                    _distribution_function = CSng((_cosine_exponent + 1) * Math.Pow(_theta, _cosine_exponent) / (2 * Math.PI))
                    _result.PDF = _distribution_function / (4 * _wodotwi)
                Else
                    _result.PDF = 1.0F
                End If
                Return _result
            End With
        End Function

        ''' <summary>
        ''' Ratio of BRDFS to BRDFSPdf, kept only for a positive pdf and a finite red channel. It
        ''' follows the same rule as TBlinn.F.
        ''' </summary>
        Public Overrides Function BRDFSF(ByRef r_RenderSession As RenderSession) As ColorF
            Dim result As ColorF = Me.BRDFS(r_RenderSession)
            If result = Zero Then Return result

            Dim _pdf As Single = Me.BRDFSPdf(r_RenderSession)
            If _pdf > 0.0F Then
                Dim _result2 As ColorF = result / _pdf
                If Not Single.IsInfinity(_result2.R) Then
                    result = _result2
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Same computation as TBlinn.PDF: the clamped cosine-power density of the half vector,
        ''' divided by 4(L·H).
        ''' </summary>
        Public Overrides Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single
            Dim _distribution_function As Single
            Dim _cosine_exponent As Single = m_GlossyMap.Get_Value(r_RenderSession)
            _cosine_exponent = Clamp(_cosine_exponent, 0.0F, 1.0F)
            Dim _cosine_exponent_sampling_term As Single = CSng(2 ^ (20 * _cosine_exponent))
            Dim H As Point3D
            Dim NdotH As Single
            Dim LdotH As Single
            With r_RenderSession
                Dim _N As Point3D = .N
                Dim _V As Point3D = .V
                Dim _L As Point3D = .L

                H = _L + _V
                H.Normalize()
                Dim NdotL As Single = _N.DOT(_L)
                NdotH = _N.DOT(H)
                Dim VdotN As Single = _N.DOT(_V)
                LdotH = _L.DOT(H)
            End With
            Dim _cosine_factor As Single = Clamp(Math.Abs(NdotH), 0.0F, 1.0F)
            _distribution_function = CSng((_cosine_exponent_sampling_term + 1) * _cosine_factor ^ _cosine_exponent_sampling_term / (2 * Math.PI))
            Return _distribution_function / (4 * LdotH)
        End Function

        ''' <summary>
        ''' The tangent (−N.Y, N.X, 0) is perpendicular to N, because their dot product is −N.Y·N.X
        ''' + N.X·N.Y + 0 = 0. Example: N = (0.6, 0.8, 0) gives (−0.8, 0.6, 0), already unit length.
        ''' When N lies along Z, both components are zero before Normalize.
        ''' </summary>
        Public Overrides Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D
            Dim _tangent As New Point3D(-r_RenderSession.N.Y, r_RenderSession.N.X, 0.0F)
            _tangent.Normalize()
            Return _tangent
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Represent a Oren Nayar BRDF Surface
    ''' </summary>
    ''' <remarks></remarks>
    Public Class OrenNayar
        Inherits BaseBRDFD

#Region "Shared members"

        ''' <summary>
        ''' Adds three OrenNayar schema entries: version 2.0 through the resource manager, then
        ''' versions 1.1 and 1.0 with Nothing in place of it. Each entry lists its base schemas as
        ''' InnerSchemas in dependency order.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of SchemaType))

            ' Current schema
            Dim CurrentSchema As New SchemaType("BELSAZO.BRDF.OrenNayar",
                                                "Schemas/BELSAZO.BRDF.OrenNayar.v2.0.xsd",
                                                Resources.Schemas.ResourceManager,
                                                2, "")

            ' Maps schemas types
            Dim currSchema As SchemaType

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v2.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2,
                                        "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v2.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDFD",
                                        "Schemas/BELSAZO.BRDF.BaseBRDFD.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2, "bbd")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.Node.Connection.BRDF",
                                        "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v2.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        2, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 2 objects
            ' v1.0
            currSchema = New SchemaType("BELSAZO.Node.BaseNode",
                                        "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                        Resources.Schemas.ResourceManager,
                                        1, "bn")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

            ' v1.1 (deprecate)
            CurrentSchema = New SchemaType("BELSAZO.BRDF.OrenNayar",
                                           "Schemas/BELSAZO.BRDF.OrenNayar.v1.1.xsd",
                                           Nothing,
                                           1.1, "")

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Nothing,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v1.1
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd",
                                        Nothing,
                                        1.1, "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.1
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDFD",
                                        "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd",
                                        Nothing,
                                        1.1, "bbd")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v2.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                        Nothing,
                                        2, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

            ' v1.0 (deprecate)
            CurrentSchema = New SchemaType("BELSAZO.BRDF.OrenNayar",
                                           "Schemas/BELSAZO.BRDF.OrenNayar.v1.0.xsd",
                                           Nothing,
                                           1, "")

            ' Creates groups of schemas
            CurrentSchema.InnerSchemas = New List(Of SchemaType)

            ' Level 0 object

            ' Current version element
            currSchema = New SchemaType("BELSAZO.Element",
                                        "Schemas/BELSAZO.Element.xsd",
                                        Nothing,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Level 1 objects
            ' v1.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDF",
                                        "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd",
                                        Nothing,
                                        1, "bb")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.BRDF.BaseBRDFD",
                                        "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd",
                                        Nothing,
                                        1, "bbd")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' v1.0
            currSchema = New SchemaType("BELSAZO.Map.Maps",
                                        "Schemas/BELSAZO.Map.Maps.v1.0.xsd",
                                        Nothing,
                                        1, "")
            CurrentSchema.InnerSchemas.Add(currSchema)

            ' Adds this schema
            Schemas.Add(CurrentSchema)

        End Sub

#End Region

#Region "Public properties"

        ''' <summary>
        ''' Hidden from property grids. Always True, since BRDFSSample supplies directions.
        ''' </summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property CanSample As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Exposes the roughness map that Initialize creates. Every Clear replaces and disposes it,
        ''' so a reference taken earlier points at a disposed map afterwards.
        ''' </summary>
        Public ReadOnly Property RoughMap As Map.Single
            Get
                Return Me.m_RoughMap
            End Get
        End Property

#End Region

#Region "Private properties"

        ''' <summary>
        ''' Held here and also registered in m_colMap under the key "Rough". Initialize and Dispose
        ''' both release it.
        ''' </summary>
        Private m_RoughMap As Map.Single

#End Region

#Region "Public function"

        Public Sub New()
            Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As [NameSpace])
            MyBase.New(v_ParentNameSpace)
            Initialize()
        End Sub

        ''' <summary>
        ''' Rebuilds the roughness map. An existing map is first removed from m_colMap and disposed,
        ''' so calling Initialize again through Clear does not register a second "Rough" map.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' Disposes of old objects
                If (Me.m_RoughMap IsNot Nothing) Then
                    Me.m_colMap.Remove("Rough")
                    Me.m_RoughMap.Dispose()
                    Me.m_RoughMap = Nothing
                End If
                ' Loads other defaults objects and properties values
                Me.m_RoughMap = Me.m_colMap.Add(New Map.Single, New [NameSpace]("bt", "BELSAZO.BRDF.OrenNayar"), "Rough", Nothing)
                Me.m_RoughMap.Name = "Rough"
                Me.m_RoughMap.Intensity = 0.5F
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The base reset runs before Initialize, so the roughness map is rebuilt on top of the
        ''' cleared base state.
        ''' </summary>
        Public Overrides Sub Clear()

            Try

                ' Clear all
                MyBase.Clear()

                ' Initialize
                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Disposes the roughness map only for an explicit Dispose (disposing True), but drops the
        ''' reference in both cases. It then lets the base class clean up and marks the object
        ''' disposed.
        ''' </summary>
        Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                If disposing Then
                    If (Me.m_RoughMap IsNot Nothing) Then
                        Me.m_RoughMap.Dispose()
                    End If
                End If
                ' Release your own data and unmanaged resources here.
                Me.m_RoughMap = Nothing
            End If
            ' Call the base class implementation.
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Rough diffuse value for the session's N, V and L. Get_ThetaPhi fills the polar and
        ''' azimuthal angles of both directions through ByRef, and roughness comes from the Rough
        ''' map. The result is C1 plus a second term C2, clamped below at 0 and returned as a ColorF
        ''' built from the scalar.
        ''' </summary>
        Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As ColorF
            Dim _f As Single = 0.0F

            With r_RenderSession
                Dim _N As Point3D = .N
                Dim _V As Point3D = .V
                Dim _L As Point3D = .L
                Dim theta_i, phi_i, theta_r, phi_r As Single
                Get_ThetaPhi(_N, _V, _L, theta_i, phi_i, theta_r, phi_r)
                Dim _roughness As Single = Me.m_RoughMap.Get_Value(r_RenderSession)
                Dim NdotL As Single = _N.DOT(_L)
                ' Light at or below the surface contributes nothing. This test comes after the
                ' angle and roughness lookups, so those run for every call.
                If NdotL <= 0.0F Then Return Zero
                ' The model works with the larger and smaller of the two polar angles. For
                ' example, θi = 0.3 and θr = 0.6 give 0.6 and 0.3.
                Dim _larger_angle As Single = QuickMax(theta_i, theta_r)
                Dim _smaller_angle As Single = QuickMin(theta_i, theta_r)
                ' cos(φr − φi) compares the two azimuths. Its sign picks the term2 branch below,
                ' and its magnitude weights term2 against term3.
                Dim _cos_of_precessing_angle As Double = Math.Cos(phi_r - phi_i)
                ' term1 and the factors in term2, term3 and C2 are all ratios built from the
                ' roughness through SQ, each with its own constant: 0.33, 0.09, 0.09 and 0.13.
                Dim _term1 As Double = CSng(1.0 - 0.5F * SQ(_roughness) / (SQ(_roughness) + 0.33))
                Dim _term2 As Double
                ' For a positive azimuth cosine, term2 uses the sine of the larger angle.
                ' Otherwise it uses that sine minus Cubed(2·smaller/π).
                If _cos_of_precessing_angle > 0.0 Then
                    _term2 = CSng(0.45 * SQ(_roughness) / (SQ(_roughness) + 0.09) * Math.Sin(_larger_angle))
                Else
                    _term2 = CSng(0.45 * SQ(_roughness) / (SQ(_roughness) + 0.09) * (Math.Sin(_larger_angle) - Cubed(2 * _smaller_angle / Math.PI)))
                End If
                Dim _term3 As Double = CSng(0.125 * SQ(_roughness) / (SQ(_roughness) + 0.09) * SQ(4 * _larger_angle * _smaller_angle / SQ(Math.PI)))
                ' C1 = NdotL·(term1 + cosΔφ·term2·tan(smaller) + (1 − |cosΔφ|)·term3·tan((larger +
                ' smaller)/2)). term3 has full weight when cosΔφ = 0 and vanishes when cosΔφ = ±1.
                Dim _C1 As Double = CSng(NdotL * (_term1 + _cos_of_precessing_angle * _term2 * Math.Tan(_smaller_angle) + (1.0 - Math.Abs(_cos_of_precessing_angle)) * _term3 * Math.Tan((_larger_angle + _smaller_angle) * 0.5F)))
                Dim _C2 As Double = CSng(0.17 * SQ(NdotL) * SQ(_roughness) / (SQ(_roughness) + 0.13) * (1.0 - _cos_of_precessing_angle * SQ(2 * _smaller_angle / Math.PI)))
                _f = CSng(_C1 + _C2)
                ' The subtracted parts can push the sum below zero. It is clamped to 0 so no
                ' negative reflectance is returned.
                If _f < 0.0F Then _f = 0.0F
            End With
            Return New ColorF(_f)
        End Function

        ''' <summary>
        ''' Draws a direction from UV without reading the session. Both UV components are mapped
        ''' from [0,1] to [1,−1] (UV.X = 0.25 gives 0.5), passed to GetSampleDisk and normalized.
        ''' The PDF is |cosθ|/π from the sample's Z, so a sample along Z has PDF 1/π ≈ 0.318.
        ''' </summary>
        Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, UV As PointF2D) As SampleType

            Dim result As New SampleType
            Dim xx As Single = 1.0F - (2 * UV.X)
            Dim yy As Single = 1.0F - (2 * UV.Y)

            result.Sample = Point3D.GetSampleDisk(xx, yy, True, 1000.0F)
            result.Sample.Normalize()
            Dim _cos_theta_i As Single = Math.Abs(result.Sample.Z)
            result.PDF = Math.Abs(CSng(_cos_theta_i / Math.PI))
            Return result
        End Function

        ''' <summary>
        ''' Since PDF is the constant 1, dividing by it would change nothing, so F returns BRDFS
        ''' directly.
        ''' </summary>
        Public Overrides Function F(ByRef r_RenderSession As RenderSession) As ColorF
            Return Me.BRDFS(r_RenderSession)
        End Function

        ''' <summary>
        ''' Constant 1 for every direction, which is why F can skip the division.
        ''' </summary>
        Public Overrides Function PDF(ByRef r_RenderSession As RenderSession) As Single
            Return 1.0F
        End Function

        ''' <summary>
        ''' Same construction as TBlinn.GetXDir: the fixed Z axis is combined with N through the
        ''' Point3D * operator, then normalized.
        ''' </summary>
        Public Overrides Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D
            Dim _temp As New Point3D()
            _temp.X = 0.0F
            _temp.Y = 0.0F
            _temp.Z = 1.0F
            Dim _tangent As Point3D = _temp * r_RenderSession.N
            _tangent.Normalize()
            Return _tangent
        End Function

#End Region

    End Class

End Namespace
