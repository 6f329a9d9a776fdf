' Defines two materials for the renderer, both built on NewMaterial. ThinDielectric shades a thin
' transparent surface: it adds the light reaching the surface as specular, adds an environment
' reflection, weights the result by a Fresnel factor, and in the transparent path blends the
' background, optionally looked up along a refracted ray. Light shades an emitting surface: light
' reaching it, weighted by the colour map, plus the light map's value. Both follow the same
' sequence per shading call: reset the session's BxDF, normalise the normal and apply any bump,
' gather lights and shadows, apply energy weights. Clear re-runs Initialize so that each class
' returns to its defaults, and SetSchemas/WriteAttributes/ReadAttributes handle the XML form.
Option Explicit On
Imports BELSAZO.Map

Namespace Material

    ''' <summary>
    ''' Finish material
    ''' </summary>
    ''' <remarks></remarks>
    <System.ComponentModel.Browsable(True)> _
    Public Class ThinDielectric
        Inherits BELSAZO.Material.NewMaterial

#Region "Constructors & Terminators"
        ''' <summary>
        ''' Every default, including the opacity map and the dielectric preset, is set in
        ''' Initialize, so construction and Clear produce the same state.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub
#End Region ' "Constructors & Terminators"

#Region "Private declarations"
        ''' <summary>
        ''' Preset state (preset id, eta and eta spectrum) that the eta and EtaSpectrum properties
        ''' forward to, and that Fresnel and GetBxDF read while shading.
        ''' </summary>
        Private WithEvents m_DielectricPresets As DielectricPresetsType
#End Region ' "Private declarations"

#Region "Private Methods"
        ''' <summary>
        ''' Any failure here is rethrown wrapped in the project's Exception.Exception, the same
        ''' pattern used by Clear.
        ''' </summary>
        Private Sub Initialize()
            Try
                'color white
                m_OpacityMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 255, 255)))
                ' An opacity intensity of 0.01 gives kT = 1 - 0.01 = 0.99 in UseEnergyPreserving,
                ' so by default almost all energy goes to transmission.
                m_OpacityMap.Intensity = 0.01

                ' Soda-lime glass is the default preset; WriteAttributes writes only the preset
                ' name for any preset other than Custom.
                m_DielectricPresets = New DielectricPresetsType(Dielectric.DielectricPresetsEnum.Glass_soda_lime)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region ' "Private Methods"

#Region "Public Methods"
        Public Overrides Sub Clear()
            Try
                ' The base is cleared first, and Initialize then puts back the opacity defaults
                ' and a fresh preset object.
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region ' "Public Methods"

#Region "Protected Methods"

#Region "IDisposable"
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then

            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region ' "IDisposable"

#End Region ' "Protected Methods"

#Region "Properties"

        ''' <summary>
        ''' The colour map is hidden from the property grid for this material, although it is still
        ''' returned.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public Overrides ReadOnly Property ColorMap() As Map.Color
            Get
                Return m_ColorMap
            End Get
        End Property

        ''' <summary>
        ''' The preset appears under "Maps" in the property grid, edited through the presets
        ''' converter and editor; assigning a new object changes what eta and EtaSpectrum read and
        ''' write.
        ''' </summary>
        <System.ComponentModel.Category("Maps"), System.ComponentModel.TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter)), System.ComponentModel.Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property DielectricPresets() As DielectricPresetsType
            Get
                Return m_DielectricPresets
            End Get
            Set(ByVal Value As DielectricPresetsType)
                m_DielectricPresets = Value
            End Set
        End Property
        ''' <summary>
        ''' Reads and writes go straight to the current preset object, so they act on whatever
        ''' object DielectricPresets holds at that moment.
        ''' </summary>
        Public Property eta() As Single
            Get
                Return m_DielectricPresets.Eta
            End Get
            Set(ByVal Value As Single)
                m_DielectricPresets.Eta = Value
            End Set
        End Property
        ''' <summary>
        ''' Forwards to the preset object in the same way as eta.
        ''' </summary>
        Public Property EtaSpectrum() As PiecewiseLinearSpectrum
            Get
                Return m_DielectricPresets.EtaSpectrum
            End Get
            Set(ByVal Value As PiecewiseLinearSpectrum)
                m_DielectricPresets.EtaSpectrum = Value
            End Set
        End Property

#End Region ' "Properties"

#Region "Color Methods"

        ''' <summary>
        ''' Gets the surface lights.
        ''' </summary>
        ''' <param name="r_RenderSession">The r_ render session.</param>
        ''' <param name="arLights">The ar lights.</param>
        ''' <param name="DColor">The D color.</param>
        ''' <param name="SColor">The S color.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As BELSAZO.Color.ColorF, ByRef SColor As BELSAZO.Color.ColorF)

            Dim BxDC As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim cBSDF As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim cLight As BELSAZO.Color.ColorF
            Dim l_lngLight As Integer

            ' Both outputs start at zero, so an empty or Nothing light array yields black; in this
            ' class all light contributions go to SColor and DColor stays zero.
            DColor = BELSAZO.Color.ColorF.Zero
            SColor = BELSAZO.Color.ColorF.Zero
            If Not (arLights Is Nothing) Then
                For l_lngLight = 0 To arLights.Length - 1
                    cLight = arLights(l_lngLight).Get_SurfaceLight(r_RenderSession)
                    ' Lights whose colour does not pass CheckPositiveNoZero are skipped, so they
                    ' add nothing and cost no BRDF evaluation.
                    If cLight.CheckPositiveNoZero Then
                        ' BxDC is passed to Get_SurfaceBRDF, then scaled by the light colour and
                        ' added to the specular sum, once for each lit light.
                        Get_SurfaceBRDF(r_RenderSession, BxDC)
                        BxDC *= cLight
                        SColor += BxDC
                    End If
                Next l_lngLight
            End If
        End Sub

        ''' <summary>
        ''' Gets the surface by scan line.
        ''' </summary>
        ''' <param name="r_RenderSession">The r_ session infos.</param>
        ''' <param name="arLights">The ar lights.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As BELSAZO.Color.ColorF
            Dim Diffuse As Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim Specular As Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim Env As Color.ColorF
            Dim td As Single, ts As Single, ts2 As Color.ColorF
            ' The cached BxDF is cleared so that nothing left from a previous hit is reused for
            ' this shading point.
            r_RenderSession.BxDF = Nothing

            ' The unbumped, normalised normal is kept in NOld before any bump displacement changes
            ' N.
            r_RenderSession.N.Normalize()
            r_RenderSession.NOld = r_RenderSession.N

            ' Bump is applied only when its intensity is positive and its input is linked; the
            ' displacement is added to N and the result is renormalised to unit length.
            If m_BumpMap.Intensity > 0 AndAlso Not (m_BumpMap.InConnectionLinked Is Nothing) Then
                Dim Displ As Point3D = m_BumpMap.Get_Value(r_RenderSession)
                r_RenderSession.N += Displ
                r_RenderSession.N.Normalize()
            End If

            ' Calcolo ombre
            If arLights.Length > 0 Then
                ' Shadows are computed before the lights are gathered; with no lights, both
                ' components stay zero.
                Get_ShadowScanLine(r_RenderSession, arLights)
                Get_SurfaceLights(r_RenderSession, arLights, Diffuse, Specular)
            Else
                ' no shadows
                Diffuse = BELSAZO.Color.ColorF.Zero
                Specular = BELSAZO.Color.ColorF.Zero
            End If

            Env = BELSAZO.Color.ColorF.Zero
            ' A reflection is looked up only when the scene's environment map has a linked input;
            ' otherwise Env stays zero.
            If Not (r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing) Then
                ' A dummy ray from the origin along V is given to Ray.Reflection; the Ray and V
                ' assignments that follow go to l_RenderSession, not to r_RenderSession.
                Dim l_RenderSession As RenderSession = r_RenderSession.Clone()
                l_RenderSession.Ray = New Ray(BELSAZO.Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)

                Dim l_rDir As Ray = Ray.Reflection(l_RenderSession)
                l_RenderSession.Ray = l_rDir
                l_RenderSession.V = l_rDir.D
                Env = r_RenderSession.Scene.EnvironmentMap.Get_Value(l_RenderSession)
            End If
            ' The environment reflection is added to the light-driven specular term before energy
            ' weighting, so both are scaled by the same ts.
            Specular += Env

            '****************
            '* Energy Saving
            '****************
            ts2 = BELSAZO.Color.ColorF.Null
            ' td, ts and ts2 are filled by the energy-preserving call; td scales the diffuse part
            ' and ts the specular part.
            UseEnergyPreserving(r_RenderSession, td, ts, ts2)
            Diffuse *= td
            Specular *= ts

            ' Diffuse is zero in this class because Get_SurfaceLights fills only the specular
            ' output, so the result equals the weighted specular.
            Return (Diffuse) + Specular
        End Function

        ''' <summary>
        ''' Follows the same steps as Get_SurfaceScanLine, then blends in BackGround using ts2;
        ''' BackGround is ByRef and may be replaced by a refracted environment lookup.
        ''' </summary>
        Public Overrides Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As BELSAZO.Color.ColorF, ByRef arLights() As Instance.Light) As BELSAZO.Color.ColorF
            Dim Diffuse As Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim Specular As Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim Env As Color.ColorF
            Dim td As Single, ts As Single, ts2 As Color.ColorF
            Dim renderSessionLocal As RenderSession

            r_RenderSession.BxDF = Nothing

            r_RenderSession.N.Normalize()
            r_RenderSession.NOld = r_RenderSession.N

            If m_BumpMap.Intensity > 0 AndAlso Not (m_BumpMap.InConnectionLinked Is Nothing) Then
                Dim Displ As Point3D = m_BumpMap.Get_Value(r_RenderSession)
                r_RenderSession.N += Displ
                r_RenderSession.N.Normalize()
            End If

            ' Calcola le componenti ombreggiate
            If arLights.Length > 0 Then
                Get_ShadowScanLine(r_RenderSession, arLights)
                Get_SurfaceLights(r_RenderSession, arLights, Diffuse, Specular)
            Else
                ' no shadows
                Diffuse = BELSAZO.Color.ColorF.Zero
                Specular = BELSAZO.Color.ColorF.Zero
            End If

            Env = BELSAZO.Color.ColorF.Zero
            If Not (r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing) Then
                Dim l_RenderSession As RenderSession = r_RenderSession.Clone()
                l_RenderSession.Ray = New Ray(BELSAZO.Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)

                Dim l_rDir As Ray = Ray.Reflection(l_RenderSession)
                l_RenderSession.Ray = l_rDir
                l_RenderSession.V = l_rDir.D
                Env = r_RenderSession.Scene.EnvironmentMap.Get_Value(l_RenderSession)
            End If
            Specular += Env

            '****************
            '* Energy Saving
            '****************
            ts2 = BELSAZO.Color.ColorF.Null
            UseEnergyPreserving(r_RenderSession, td, ts, ts2)
            Diffuse *= td
            Specular *= ts

            '****************
            '* rifrazione
            '****************
            If Not (r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection Is Nothing) _
                       And ZValue = -1.6947395E+38F Then
                ' The refraction lookup runs only when the environment map is linked and ZValue
                ' equals exactly -1.6947395E+38F; otherwise the caller's BackGround is used
                ' unchanged.
                Dim l_rDir As Ray = Ray.Refraction(r_RenderSession, False, 1.0003, 1.0003)

                renderSessionLocal = r_RenderSession.Clone()
                renderSessionLocal.Ray = l_rDir
                renderSessionLocal.V = l_rDir.D

                ' The refracted ray is set on a clone, and the environment colour found along it
                ' is written back to the caller through BackGround.
                BackGround = r_RenderSession.Scene.EnvironmentMap.Get_Value(renderSessionLocal)
            End If

            ' Diffuse and BackGround are blended with ts2 as the weight, and the
            ' reflection-bearing specular term is added on top.
            Return BELSAZO.Color.ColorF.Blend(Diffuse, BackGround, ts2) _
                    + (Specular)

        End Function

        ''' <summary>
        ''' Computes the unpolarised dielectric Fresnel reflectance from relative index sIOR and
        ''' cosine C. For sIOR = 1.5 and C = 1: g = sqrt(2.25 + 1 - 1) = 1.5, F = 0.25 / 6.25 =
        ''' 0.04, FF = 1.5 / 1.5 = 1, giving 0.04 * 2 * 0.5 = 0.04.
        ''' </summary>
        Private Function FresnelDielectric(ByVal sIOR As Single, ByVal C As Single) As Single
            Dim g As Single = (sIOR * sIOR) + (C * C) - 1
            Dim F As Single, FF As Single
            Dim FFF As Single
            Dim Result As Single

            ' When sIOR squared plus C squared is below 1, g would be the square root of a
            ' negative number; g is set to 1 instead.
            If (g < 0) Then
                g = 1
            Else
                g = Math.Sqrt(g)
            End If

            F = ((g - C) * (g - C)) / ((g + C) * (g + C))
            FF = ((C * (g + C)) - 1) / ((C * (g - C)) + 1)
            FFF = FF * FF

            ' The result is clamped to [0, 1] so that callers always get a usable weight.
            Result = (F * (1 + FFF)) * 0.5!
            Return modCommons.Clamp(Result, 0, 1)

        End Function

        ''' <summary>
        ''' Works on normalised copies of N and V, so it does not depend on the session's vectors
        ''' being unit length.
        ''' </summary>
        Private Function Fresnel(ByVal r_RenderSession As RenderSession) As Single
            Dim l_Normal As Point3D
            Dim l_View As Point3D

            l_Normal = r_RenderSession.N
            l_Normal.Normalize()

            l_View = r_RenderSession.V
            l_View.Normalize()
            ' The absolute value makes the cosine the same for views from either side of the
            ' surface, which suits a thin shell with no inside.
            Dim angolo As Single = Math.Abs(l_Normal.DOT(l_View))

            Return (FresnelDielectric(m_DielectricPresets.Eta, angolo))
        End Function

        ''' <summary>
        ''' Rescales the three weights so that their sum is 1, but only when the sum exceeds 1. For
        ''' example, Kd = 0, Ks = 0.6 and Kt = 0.8 give K = 1.4 and scale factor 1 / 1.4, so Ks ≈
        ''' 0.4286 and Kt ≈ 0.5714.
        ''' </summary>
        Private Sub GetEnergyPreserving(ByRef Kd As Single, ByRef Ks As Single, ByRef Kt As Single)
            Dim K As Single = Kd + Ks + Kt


            ' A sum of 1 or less, zero included, leaves every weight unchanged; this early return
            ' also means 1 / K is never computed for K = 0.
            If K <= 1 OrElse K = 0 Then
                Return
            End If

            K = 1.0! / K
            Kd = Kd * K
            Ks = Ks * K
            Kt = Kt * K
        End Sub
        ''' <summary>
        ''' Sets the specular weight S from Fresnel and the transmission weight kT from the opacity
        ''' intensity, normalises them together, then builds the transmitted colour T from the
        ''' BxDF's unscaled opacity colour.
        ''' </summary>
        Public Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As BELSAZO.Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As BELSAZO.Color.ColorF)

            Dim l_ThinDielectric As BELSAZO.BRDF.ThinDielectric

            ' Full Reflective
            ' se dichiaro kd = 0 la somma nn sarà mai > 1 e viene meno il risparmio energetico

            S = Fresnel(r_RenderSession)
            ' With the default intensity 0.01, kT = 0.99; together with S = 0.04 the sum is 1.03,
            ' so the next call scales both by 1 / 1.03, to about 0.0388 and 0.9612.
            kT = 1.0! - m_OpacityMap.Intensity


            GetEnergyPreserving(0, S, kT)
            ' GetBxDF of this class always returns a BRDF.ThinDielectric, which is what the
            ' DirectCast needs.
            l_ThinDielectric = DirectCast(GetBxDF(r_RenderSession), BELSAZO.BRDF.ThinDielectric)
            mT = l_ThinDielectric.color_NoIntensity
            ' The opacity map's attributes are applied with the weight 1 - kT, which rises as
            ' transmission falls; in the example above it is about 0.0388.
            T = m_OpacityMap.ApplyMapAttributes(mT, 1 - kT)

        End Sub

        ''' <summary>
        ''' Creates a fresh BRDF.ThinDielectric on each call from the session's spectral eta, the
        ''' opacity colour with and without intensity, and the intensity itself.
        ''' </summary>
        Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
            Dim EtaSpectral As Single = m_DielectricPresets.getSpectralEta(r_RenderSession)
            Dim l_opacity As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.FromColorMapFun(m_OpacityMap, r_RenderSession)
            Dim l_opacity_NoIntesity As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.FromColorMapNoIntensityFun(m_OpacityMap, r_RenderSession)
            Dim l_Intentity As Single = m_OpacityMap.Intensity
            Return New BELSAZO.BRDF.ThinDielectric(r_RenderSession, EtaSpectral, l_opacity, l_opacity_NoIntesity, l_Intentity)


        End Function

#End Region ' "Color Methods"

#Region "XML Methods"
        ''' <summary>
        ''' Setup the schema for the current object
        ''' </summary>
        ''' <param name="Schemas">Schemas list to add new schemas</param>
        ''' <remarks></remarks>
        Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            'BaseNode
            Dim Schema As XML.SchemaType = New XML.SchemaType(
                                            "BELSAZO.Material.ThinDielectric",
                                            m_XSDPath & "BELSAZO.Material.ThinDielectric.v1.0" & m_FileExt,
                                            BELSAZO.Resources.Schemas.ResourceManager, 1, "td")
            ' The root schema is registered with prefix "td" at version 1; the inner schemas list
            ' the types it references, each path built from m_XSDPath, the type name with its
            ' version and m_FileExt.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of BELSAZO.XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Element",
                                    m_XSDPath & "BELSAZO.Element" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connection.Material",
                                    m_XSDPath & "BELSAZO.Node.Connection.Material.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.BaseNode",
                                    m_XSDPath & "BELSAZO.Node.BaseNode.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Material.BaseMaterial",
                                    m_XSDPath & "BELSAZO.Material.BaseMaterial.v2.1" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2.1F, "mat"))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                     "BELSAZO.Material.NewMaterial",
                                     m_XSDPath & "BELSAZO.Material.NewMaterial.v1.1" & m_FileExt,
                                     BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "su"))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Maps",
                                    m_XSDPath & "BELSAZO.Map.Maps.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Point3D",
                                    m_XSDPath & "BELSAZO.Map.Point3D.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Single",
                                    m_XSDPath & "BELSAZO.Map.Single.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Color",
                                    m_XSDPath & "BELSAZO.Map.Color.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Displacement",
                                    m_XSDPath & "BELSAZO.Map.Displacement.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connections",
                                    m_XSDPath & "BELSAZO.Node.Connections.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))

            ' Only the root schema is added to the caller's list; the dependencies travel inside
            ' it as InnerSchemas.
            Schemas.Add(Schema)
        End Sub

        ''' <summary>
        ''' Write properties of the current object to Xml
        ''' </summary>
        ''' <param name="Attributes"></param>
        ''' <remarks></remarks>
        Public Overrides Sub WriteAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            ' Base attributes are written first, and the dielectric attributes are appended after
            ' them.
            MyBase.WriteAttributes(Attributes)

            'preset_name
            If m_DielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Custom Then
                ' A Custom preset has no name to look up, so its numeric eta and its spectrum are
                ' stored, both formatted with the English culture and the spectrum lower-cased.
                Attributes.Add(New XML.Attribute("eta", m_DielectricPresets.Eta.ToString(File.FileManager.EngCultureInfo)))
                Attributes.Add(New XML.Attribute("eta_spectrum", m_DielectricPresets.EtaSpectrum.ToString(File.FileManager.EngCultureInfo).ToLower))

            Else
                ' Named presets are stored only by enum name, and their values come from the
                ' preset itself when read back.
                Attributes.Add(New XML.Attribute("preset", [Enum].GetName(GetType(Dielectric.DielectricPresetsEnum), m_DielectricPresets.Presets)))
            End If

        End Sub

        ''' <summary>
        ''' Read properties of the current object from Xml
        ''' </summary>
        ''' <param name="Attributes"></param>
        ''' <remarks></remarks>
        Public Overrides Sub ReadAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            Dim l_String As String

            If Not Attributes.Contains("eta") Then

                l_String = Attributes.Read("eta", False)
                If Not l_String Is Nothing Then
                    ' Values are parsed with the English culture, the same culture WriteAttributes
                    ' uses for formatting; setting eta here also resets the spectrum to a new
                    ' PiecewiseLinearSpectrum(True).
                    m_DielectricPresets.Eta = Single.Parse(l_String, File.FileManager.EngCultureInfo)
                    m_DielectricPresets.EtaSpectrum = New PiecewiseLinearSpectrum(True)
                End If
            End If


            If Not Attributes.Contains("eta_spectrum") Then
                l_String = Attributes.Read("eta_spectrum", False)
                ' A default spectrum object is created and used only as the parser; the field
                ' changes only when a string was read.
                Dim tmpSpectrum As New PiecewiseLinearSpectrum(True)
                If Not l_String Is Nothing Then
                    m_DielectricPresets.EtaSpectrum = tmpSpectrum.Parse(l_String, File.FileManager.EngCultureInfo)
                End If

            End If
            If Not Attributes.Contains("preset") Then
                l_String = Attributes.Read("preset", False)
                If Not l_String Is Nothing Then
                    ' The preset name is parsed back into DielectricPresetsEnum, the inverse of
                    ' Enum.GetName in WriteAttributes.
                    m_DielectricPresets.Presets = CType([Enum].Parse(GetType(Dielectric.DielectricPresetsEnum), l_String), Dielectric.DielectricPresetsEnum)
                End If
            End If

            ' Base attributes are read after the dielectric ones.
            MyBase.ReadAttributes(Attributes)

        End Sub

#End Region ' "XML"

    End Class

    ''' <summary>
    ''' An emissive material: surfaces using it add the light map's value to their lit colour, and
    ''' isAreaLight reports them as area lights whenever the light map intensity is positive.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    Public Class Light
        Inherits BELSAZO.Material.NewMaterial
        Implements ILightMaterial

#Region "Constructor & Terminator"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Material"/> class.
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New()
            Initialize()
        End Sub
#End Region ' "Constructor & Terminator"

#Region "Private declarations"

        ''' <summary>
        ''' The emission map, registered in m_colMap under the key "Light"; it is created in
        ''' Initialize and disposed in Dispose.
        ''' </summary>
        Private m_LightMap As BELSAZO.Map.Light
        ''' <summary>
        ''' Filled on the first isAreaLight query that finds a positive light intensity.
        ''' </summary>
        Private m_imageColorSpace As RGBColorSpace
        ''' <summary>
        ''' Set to 1 at the same moment m_imageColorSpace is first filled.
        ''' </summary>
        Private m_ScaleColorSpace As Single
#End Region ' "Private declarations"


#Region "Private Methods"

        ''' <summary>
        ''' Sets the colour map to mid grey (175, 175, 175) and creates the light map with intensity
        ''' 1; errors are rethrown wrapped in Exception.Exception.
        ''' </summary>
        Private Sub Initialize()
            Try
                'color white
                m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(175, 175, 175)))

                ' If a light map already exists, as when Clear runs Initialize again, it is
                ' removed from m_colMap and disposed before a new one is added under the same
                ' "Light" key.
                If Not (m_LightMap Is Nothing) Then
                    m_colMap.Remove("Light")
                    m_LightMap.Dispose()
                    m_LightMap = Nothing
                End If

                ' The "li" namespace matches the prefix registered for BELSAZO.Material.Light in
                ' SetSchemas.
                m_LightMap = m_colMap.Add(New BELSAZO.Map.Light, New XML.NameSpace("li", "BELSAZO.Material.Light"), "Light", Nothing)
                ' Full intensity by default, so a new Light material reports isAreaLight as True.
                m_LightMap.Intensity = 1
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

#End Region ' "Private Methods"

#Region "Public Methods"

        ''' <summary>
        ''' The base is cleared first; Initialize then replaces the light map and resets the colour.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

#End Region ' "Public Methods"

#Region "Protected Methods"

#Region "IDisposable"
        ''' <summary>
        ''' The light map is disposed only on an explicit dispose, and the reference is dropped in
        ''' both cases.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If Not m_LightMap Is Nothing Then m_LightMap.Dispose()
                End If

                m_LightMap = Nothing
            End If

            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region ' "IDisposable"

#End Region ' "Protected Methods"

#Region "Properties"

        ''' <summary>
        ''' Exposes the inherited opacity map read-only, and hides it from the property grid.
        ''' </summary>
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property OpacityMap() As Map.Color
            Get
                Return m_OpacityMap
            End Get
        End Property

        ''' <summary>
        ''' Returns the map created in Initialize; it is Nothing only after Dispose.
        ''' </summary>
        <System.ComponentModel.Category("Maps")> _
        Public ReadOnly Property LightMap() As BELSAZO.Map.Light Implements ILightMaterial.LightMap
            Get
                Return m_LightMap
            End Get
        End Property

        Friend ReadOnly Property imageColorSpace() As RGBColorSpace Implements ILightMaterial.imageColorSpace
            Get
                Return m_imageColorSpace
            End Get
        End Property
        Friend ReadOnly Property ScaleColorSpace() As Single Implements ILightMaterial.ScaleColorSpace
            Get
                Return m_ScaleColorSpace
            End Get
        End Property

#End Region ' "Properties"


#Region "Color Methods"

        ''' <summary>
        ''' Gets the surface lights.
        ''' </summary>
        ''' <param name="r_RenderSession">The r_ render session.</param>
        ''' <param name="arLights">The ar lights.</param>
        ''' <param name="DColor">The D color.</param>
        ''' <param name="SColor">The S color.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As BELSAZO.Color.ColorF, ByRef SColor As BELSAZO.Color.ColorF)

            Dim BxDC As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim cBSDF As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim cLight As BELSAZO.Color.ColorF
            Dim l_lngLight As Integer

            DColor = BELSAZO.Color.ColorF.Zero
            SColor = BELSAZO.Color.ColorF.Zero
            If Not (arLights Is Nothing) Then
                For l_lngLight = 0 To arLights.Length - 1
                    ' As in ThinDielectric, lights that fail CheckPositiveNoZero are skipped; here
                    ' the sum goes to DColor and SColor stays zero.
                    cLight = arLights(l_lngLight).Get_SurfaceLight(r_RenderSession)
                    If cLight.CheckPositiveNoZero Then
                        Get_SurfaceBRDF(r_RenderSession, BxDC)
                        BxDC *= cLight

                        DColor += BxDC
                    End If
                Next l_lngLight
            End If
        End Sub

        ''' <summary>
        ''' Gets the surface by scan line.
        ''' </summary>
        ''' <param name="r_RenderSession">The r_ session infos.</param>
        ''' <param name="arLights">The ar lights.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As BELSAZO.Color.ColorF
            Dim Diffuse As Color.ColorF = BELSAZO.Color.ColorF.Zero
            Dim View As Point3D
            Dim EnvColor As Color.ColorF, Specular As Color.ColorF
            Dim td As Single, ts As Single, ts2 As Color.ColorF
            Dim mt As Color.ColorF


            r_RenderSession.BxDF = Nothing
            r_RenderSession.N.Normalize()
            r_RenderSession.NOld = r_RenderSession.N

            ' BumpMap
            If m_BumpMap.Intensity > 0 AndAlso Not (m_BumpMap.InConnectionLinked Is Nothing) Then
                Dim Displ As Point3D = m_BumpMap.Get_Value(r_RenderSession)
                r_RenderSession.N += Displ
                r_RenderSession.N.Normalize()
            End If

            'determino colore diffuso della sorgente
            EnvColor = Me.m_ColorMap.Get_Value(r_RenderSession)

            ' Shadows come first, then the lights; only the diffuse output is used, and Nothing is
            ' passed for the specular one.
            If arLights.Length > 0 Then
                Get_ShadowScanLine(r_RenderSession, arLights)
                Get_SurfaceLights(r_RenderSession, arLights, Diffuse, Nothing)

            Else
                ' no shadows
                Diffuse = BELSAZO.Color.ColorF.Zero

            End If

            'ambient light
            View = r_RenderSession.V
            ' V is set to -N and restored to its saved value a few lines below, so callers see the
            ' original view vector afterwards.
            r_RenderSession.V = -r_RenderSession.N
            Specular = BELSAZO.Color.ColorF.Zero

            r_RenderSession.V = View

            Diffuse += Specular
            ts2 = BELSAZO.Color.ColorF.Null
            ' td, ts and ts2 are filled by the energy-preserving call; only td is used below, to
            ' scale the diffuse light.
            UseEnergyPreserving(r_RenderSession, td, ts, ts2)

            ' The lit diffuse colour is weighted by td and then by the colour map value EnvColor
            ' read earlier.
            Diffuse *= td
            Diffuse *= EnvColor
            ' The light map value is added after all weighting, so the emission is not scaled by
            ' td, by the colour map or by the incoming light.
            mt = Me.m_LightMap.Get_Value(r_RenderSession)
            Return Diffuse + mt

        End Function

        Public Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As BELSAZO.Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As BELSAZO.Color.ColorF)

            ' Sets only the diffuse weights to 1 and leaves every other output as the caller
            ' passed it.
            D = 1
            kD = 1
        End Sub
        ''' <summary>
        ''' The surface response is a plain diffuse BRDF whose colour comes from the colour map at
        ''' the shading point.
        ''' </summary>
        Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
            Dim l_Diffus As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.FromColorMapFun(m_ColorMap, r_RenderSession)

            Return New BELSAZO.BRDF.Diffuse(r_RenderSession, l_Diffus)

        End Function

        ''' <summary>
        ''' True exactly when the light map intensity is positive; the first such query also fills
        ''' the image colour space and sets its scale to 1, so this getter changes state.
        ''' </summary>
        Public Overrides ReadOnly Property isAreaLight As Boolean
            Get
                If m_LightMap.Intensity > 0 Then
                    ' The colour space is fetched only once; later queries keep the value already
                    ' stored.
                    If IsNothing(m_imageColorSpace) Then
                        m_imageColorSpace = ImageMetadata.GetColorSpace()
                        m_ScaleColorSpace = 1

                    End If
                    Return True
                End If
                Return False
            End Get
        End Property

#End Region  '        


#Region "XML Methods"
        ''' <summary>
        ''' Setup the schema for the current object
        ''' </summary>
        ''' <param name="Schemas">Schemas list to add new schemas</param>
        ''' <remarks></remarks>
        Public Overrides Sub SetSchemas(Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            'BaseNode
            Dim Schema As XML.SchemaType = New XML.SchemaType(
                                            "BELSAZO.Material.Light",
                                            m_XSDPath & "BELSAZO.Material.Light.v1.0" & m_FileExt,
                                            BELSAZO.Resources.Schemas.ResourceManager,
                                            1,
                                            "li")
            ' Same dependency list as ThinDielectric, under a root schema with prefix "li" and
            ' version 1.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of BELSAZO.XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Element",
                                    m_XSDPath & "BELSAZO.Element" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connection.Material",
                                    m_XSDPath & "BELSAZO.Node.Connection.Material.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.BaseNode",
                                    m_XSDPath & "BELSAZO.Node.BaseNode.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Material.BaseMaterial",
                                    m_XSDPath & "BELSAZO.Material.BaseMaterial.v2.1" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2.1F, "mat"))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                     "BELSAZO.Material.NewMaterial",
                                     m_XSDPath & "BELSAZO.Material.NewMaterial.v1.1" & m_FileExt,
                                     BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "su"))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Maps",
                                    m_XSDPath & "BELSAZO.Map.Maps.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Point3D",
                                    m_XSDPath & "BELSAZO.Map.Point3D.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Single",
                                    m_XSDPath & "BELSAZO.Map.Single.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Color",
                                    m_XSDPath & "BELSAZO.Map.Color.v2.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Map.Displacement",
                                    m_XSDPath & "BELSAZO.Map.Displacement.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connections",
                                    m_XSDPath & "BELSAZO.Node.Connections.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            ' Only the root schema is added to the caller's list; its dependencies are carried as
            ' InnerSchemas.
            Schemas.Add(Schema)
        End Sub

#End Region ' "XML Methods"

    End Class

End Namespace
