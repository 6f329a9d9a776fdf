' A material that shades a surface from both sides. The front is lit by reflection from lights and
' the environment, weighted by the colour map. The back side adds light from a transmittance map,
' evaluated with the view vector reversed. Construction and Clear both run Initialize, which sets
' the two maps to white at intensity 0.25 and the scale to 1. In scanline rendering,
' Get_SurfaceScanLine calls Get_SurfaceLights once per side and scales environment lookups by
' Scale. GetBxDF builds a DiffuseTransmission BxDF from the same two maps, clamped to [0,1]. Scale
' round-trips through the XML attributes.
Imports System.ComponentModel
Imports BELSAZO.Color
Imports BELSAZO.XML
Imports BELSAZO.Map
Imports BELSAZO.Instance

Namespace Material
''' <summary>
''' Visible in property grids, unlike the hidden members below.
''' </summary>
<Browsable(True)>
Public Class DiffuseTransmission
    Inherits NewMaterial

#Region "Methods"
    Public Sub New()
        MyBase.New()

        Initialize()
    End Sub

    ''' <summary>
    ''' Inizializza le variabili d'ambiente.
    ''' </summary>
    Private Sub Initialize()
        ' Any failure is rewrapped in the project's Exception.Exception type, here and in Clear.
        Try
            With Me.m_ColorMap
                .InConnection.SetValue([Color].ColorF.One)
                .Intensity = 0.25
            End With

            ' Removes and disposes the previous map when Clear runs Initialize again. Without
            ' this, m_colMap would gain a second "Transmittance" entry and the old map would never
            ' be disposed.
            If Me.m_TransmittanceMap IsNot Nothing Then
                Me.m_colMap.Remove("Transmittance")
                Me.m_TransmittanceMap.Dispose()
                Me.m_TransmittanceMap = Nothing
            End If

            ' Registered under the "dt" prefix, which is the same prefix SetSchemas gives this
            ' material's schema.
            Me.m_TransmittanceMap = DirectCast(Me.m_colMap.Add(New Map.Color, New XML.NameSpace("dt", "BELSAZO.Material.DiffuseTransmission"), "Transmittance"), Map.Color)
            Me.m_TransmittanceMap.Name = "Transmittance"
            Me.m_TransmittanceMap.InConnection.SetValue([Color].ColorF.One)
            Me.m_TransmittanceMap.Intensity = 0.25

            Me.m_scale = 1.0F
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Base clear first, then Initialize, so this class's defaults win over whatever the base
    ''' reset.
    ''' </summary>
    Public Overrides Sub Clear()
        Try
            MyBase.Clear()
            Initialize()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Disposes the transmittance map only on an explicit Dispose, but drops the reference on
        ' either path; the base dispose then runs in both cases.
        If m_Disposed = False Then
            If disposing Then
                If Me.m_TransmittanceMap IsNot Nothing Then Me.m_TransmittanceMap.Dispose()
            End If

            Me.m_TransmittanceMap = Nothing
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Registers two schema versions of this material, 1.1 first and then 1.0. They differ only in
    ''' their own file and in the BaseMaterial (2.1 vs 2.0) and NewMaterial (1.1 vs 1.0) versions
    ''' they include; the map and node schemas are the same.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        Dim l_SchemaType As XML.SchemaType = Nothing

        l_SchemaType = New XML.SchemaType("BELSAZO.Material.DiffuseTransmission", "Schemas/BELSAZO.Material.DiffuseTransmission.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "dt")
        l_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1, "mat"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "su"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(l_SchemaType)

        l_SchemaType = New XML.SchemaType("BELSAZO.Material.DiffuseTransmission", "Schemas/BELSAZO.Material.DiffuseTransmission.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "dt")
        l_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "mat"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "su"))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        l_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(l_SchemaType)
    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)

        ' Written with the engine's fixed culture, so the decimal separator does not depend on the
        ' machine's locale.
        Attributes.Add(New XML.Attribute("scale", Me.m_scale.ToString(File.FileManager.EngCultureInfo)))
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        If Not Attributes.Contains("scale") Then
            ' Parses with the same culture WriteAttributes uses. If Read returns Nothing, m_scale
            ' keeps its current value; text that is not a number makes Single.Parse throw.
            Dim l_scale As String = Attributes.Read("scale", False)
            If l_scale IsNot Nothing Then Me.m_scale = Single.Parse(l_scale, File.FileManager.EngCultureInfo)
        End If

        MyBase.ReadAttributes(Attributes)
    End Sub

    ''' <summary>
    ''' Sums, over the lights that pass CheckPositiveNoZero, the BRDF value times the light colour
    ''' into DColor. SColor stays zero, and both are zero when arLights is Nothing.
    ''' </summary>
    Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light, ByRef DColor As [Color].ColorF, ByRef SColor As [Color].ColorF)
        Dim LColor As [Color].ColorF = [Color].ColorF.Zero
        Dim PColor As [Color].ColorF = [Color].ColorF.Zero

        DColor = BELSAZO.Color.ColorF.Zero
        SColor = BELSAZO.Color.ColorF.Zero

        If arLights IsNot Nothing Then
            For i As Integer = 0 To arLights.Length - 1
                LColor = arLights(i).Get_SurfaceLight(r_RenderSession)
                If LColor.CheckPositiveNoZero Then
                    ' Evaluated once per contributing light, so each light's term uses a fresh
                    ' BRDF value.
                    Get_SurfaceBRDF(r_RenderSession, PColor)
                    PColor *= LColor
                    DColor += PColor
                End If
            Next
        End If
    End Sub

    Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light) As BELSAZO.Color.ColorF
        Dim DColor As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
        Dim SColor As BELSAZO.Color.ColorF = BELSAZO.Color.ColorF.Zero
        Dim PColor As BELSAZO.Color.ColorF

        ' Replaces any BxDF left on the session by a previous shading call.
        r_RenderSession.BxDF = New BRDF.BSDF()

        r_RenderSession.N.Normalize()
        ' Saves the normal before bumping, so NOld keeps the unperturbed surface normal.
        r_RenderSession.NOld = r_RenderSession.N

        Dim p As Single
        Dim e As Single

        If Me.m_BumpMap.Intensity > 0.0F AndAlso Me.m_BumpMap.InConnectionLinked IsNot Nothing Then
            Dim Bump As Point3D = m_BumpMap.Get_Value(r_RenderSession)
            r_RenderSession.N += Bump
            r_RenderSession.N.Normalize()
        End If

        ' Read after the bump step, so the colour map sees the perturbed normal.
        Dim RColor As ColorF = Me.m_ColorMap.Get_Value(r_RenderSession)

        ' arLights must not be Nothing here, because its Length is read directly; the shadow pass
        ' runs before the lights are queried.
        If arLights.Length > 0 Then
            Me.Get_ShadowScanLine(r_RenderSession, arLights)
            Me.Get_SurfaceLights(r_RenderSession, arLights, DColor, SColor)
        Else
            DColor = ColorF.Zero
            SColor = ColorF.Zero
        End If

        PColor = ColorF.Zero
        If r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing Then
            ' The reflected environment is looked up along the negated normal, while the
            ' transmitted side below uses the normal itself.
            Dim n As Point3D = -r_RenderSession.N
            n = r_RenderSession.Viewport.Camera.Get_OriginNormalCamera(n)
            PColor = Me.m_scale * r_RenderSession.Scene.EnvMap.Get_HDRValue_Prefilter(n)
        End If

        DColor += PColor

        Dim T As ColorF = ColorF.Null

        ' p comes from the base's four-argument UseEnergyPreserving. The ten-argument override in
        ' this class sets only D and kD to 1.
        Call Me.UseEnergyPreserving(r_RenderSession, p, e, T)
        DColor *= p


        ' ---------------------------------------
        ' -----   TRANSMITTANCE                           -----
        ' ---------------------------------------
        Dim Transmittance As ColorF
        Dim TColor As ColorF
        ' Transmission is skipped entirely when the map's intensity is zero or its value averages
        ' to zero.
        If Me.m_TransmittanceMap.Intensity > 0.0F Then
            Transmittance = m_TransmittanceMap.Get_Value(r_RenderSession)
            If Transmittance.Average > 0.0F Then
                ' Works on a clone, so reversing V does not alter the caller's session for the
                ' later DColor *= RColor step or for other callers.
                Dim r_RenderSession2 As RenderSession = DirectCast(r_RenderSession.Clone(), RenderSession)
                r_RenderSession2.V = -r_RenderSession2.V

                Call Me.Get_SurfaceLights(r_RenderSession2, arLights, TColor, ColorF.Zero)

                PColor = ColorF.Zero
                If r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing Then
                    Dim n As Point3D = r_RenderSession.N
                    n = r_RenderSession.Viewport.Camera.Get_OriginNormalCamera(n)
                    PColor = Me.m_scale * r_RenderSession.Scene.EnvMap.Get_HDRValue_Prefilter(n)
                End If

                TColor += PColor

                ' Example: if the map yields (1,1,1) at the default intensity 0.25 and TColor is
                ' (0.8,0.8,0.8), this adds (0.2,0.2,0.2).
                DColor += TColor * Transmittance * Me.m_TransmittanceMap.Intensity
            End If
        End If

        ' Applied last, so the reflectance colour tints the transmitted light as well as the
        ' reflected light.
        DColor *= RColor


        Return DColor
    End Function

    ''' <summary>
    ''' Forces the diffuse weight D and its factor kD to 1; the other outputs are left as the caller
    ''' passed them.
    ''' </summary>
    Public Overloads Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As BELSAZO.Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As BELSAZO.Color.ColorF)

        D = 1.0F
        kD = 1.0F
    End Sub

    Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
        ' Example: with Scale 1.5 and a colour map value of (0.8,0.4,0.2), the scaled value
        ' (1.2,0.6,0.3) clamps to (1,0.6,0.3) before FromSpecularFun.
        Dim r As ColorF = modCommons.Clamp(Me.m_scale * Me.m_ColorMap.Get_Value(r_RenderSession), ColorF.Zero, ColorF.One)
        r = ColorF.FromSpecularFun(r, r_RenderSession)

        ' Uses the same scale and clamp as the reflectance, but does not apply the map's
        ' Intensity, unlike the scanline path.
        Dim t As ColorF = modCommons.Clamp(Me.m_scale * Me.m_TransmittanceMap.Get_Value(r_RenderSession), ColorF.Zero, ColorF.One)
        t = ColorF.FromSpecularFun(t, r_RenderSession)

        Return New BRDF.DiffuseTransmission(r_RenderSession, r, t)
    End Function

#End Region

#Region "Attributes"
    ''' <summary>
    ''' Recreated by every Initialize, so a reference taken from TransmittanceMap before Clear
    ''' points to a disposed map.
    ''' </summary>
    Private m_TransmittanceMap As Map.Color

    <Browsable(False)>
    Public ReadOnly Property OpacityMap() As Map.Color
        Get
            ' Exposes the base opacity map read-only and hides it from property grids.
            Return MyBase.m_OpacityMap
        End Get
    End Property

    <Category("Maps"),
    DisplayName("ReflectanceMap")>
    Public ReadOnly Property ColorMap() As Map.Color
        Get
            ' Shown in property grids as "ReflectanceMap"; it is the same base colour map that
            ' Initialize resets.
            Return MyBase.m_ColorMap
        End Get
    End Property

    <Category("Maps")>
    Public ReadOnly Property TransmittanceMap() As Map.Color
        Get
            Return Me.m_TransmittanceMap
        End Get
    End Property

    Private m_scale As Single
    ''' <summary>
    ''' Not validated. It scales both environment lookups in Get_SurfaceScanLine and both map values
    ''' in GetBxDF, but not the direct light sums.
    ''' </summary>
    Public Property Scale() As Single
        Get
            Return Me.m_scale
        End Get
        Set(ByVal value As Single)
            Me.m_scale = value
        End Set
    End Property


#End Region

End Class
End Namespace
