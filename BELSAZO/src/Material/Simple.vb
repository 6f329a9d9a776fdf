' Sets up a simple shaded material: each point's color is its base color times the summed diffuse
' light, plus the summed specular light. Initialize fills a 1001-entry specular lookup table and
' empties the inherited map collection; it runs from the constructor and again from Clear. When
' rendering, Get_SurfaceScanLine normalizes the session normal and calls Get_SurfaceLights. That
' method calls Get_SurfacePhong for each light with a positive channel, and Get_SurfacePhong reads
' the specular table. The transparent and ray-traced paths both return the scanline result. The
' schema methods describe the XML schemas for saving and loading this material.
Imports System.ComponentModel
Imports BELSAZO.Element

Namespace Material
	''' <summary>Material properties for a simple material.</summary>
	<Browsable(False)> _
	Public Class Simple : Inherits BaseMaterial

#Region " Public Members "

		''' <summary>
		''' Lookup table of specular strength, indexed by the clamped reflection-to-view cosine
		''' times cstSpecularRes. Initialize fills it and Get_SurfacePhong reads it, so it must be
		''' filled before any rendering.
		''' </summary>
		Public N3DSpecularDefault() As Single

#End Region

#Region " Declarations "

		''' <summary>
		''' Table resolution; the table needs cstSpecularRes + 1 entries so that a cosine of exactly
		''' 1 maps to a valid index. The ReDim in Initialize uses the literal 1000, so the two
		''' values must agree.
		''' </summary>
		Public Const cstSpecularRes As Integer = 1000

#End Region

#Region " New Simple Material "

		Public Sub New()
			Initialize()
		End Sub

		Private Sub Initialize()
			Try
				' ReDim with an upper bound of 1000 gives indices 0 to 1000, which is the 1001
				' slots that Precalc_SpecularTable writes.
				ReDim N3DSpecularDefault(1000)

				' Initialiert die Specularverteilung
				Precalc_SpecularTable(N3DSpecularDefault, 16.0F, 1.0F)

				' Elements are first copied into a separate list, so that the removal loop below
				' does not change m_colMap while it is being enumerated.
				Dim lstMap As New List(Of BaseElement)
				For Each el As BaseElement In m_colMap
					lstMap.Add(el)
				Next
				For Each el As BaseElement In lstMap
					' Remove is reached through a cast to BaseElements; if the cast fails, the
					' Catch wraps the InvalidCastException.
					CType(m_colMap, BaseElements).Remove(el)
				Next
			Catch ex As System.Exception
				' Any failure during setup is rethrown wrapped in the BELSAZO exception type.
				Throw New BELSAZO.Exception.Exception(ex)
			End Try
		End Sub

		''' <summary>
		''' The base collection is cleared first, then Initialize rebuilds the specular table and
		''' empties the map collection again, giving a freshly constructed state.
		''' </summary>
		Public Overrides Sub Clear()
			Try
				MyBase.Clear()
				Initialize()
			Catch ex As System.Exception
				Throw New BELSAZO.Exception.Exception(ex)
			End Try
		End Sub

#End Region

#Region " IDisposable "

		''' <summary>
		''' m_Disposed is set only after the base class has disposed.
		''' </summary>
		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			If Not m_Disposed Then

			End If

			' Basisklasse aufrufen
			MyBase.Dispose(disposing)

			m_Disposed = True
		End Sub

#End Region

#Region " ColorMap, OpacityMap "

		''' <summary>Zugriff auf ColorMaps in der Basisklasse unterdruecken, da Collection abgeleitet aber nicht GUI faehig.</summary>
		<EditorBrowsable(EditorBrowsableState.Never)> _
		<Browsable(False)> _
		Public Overrides ReadOnly Property ColorMap() As Map.Color
			Get
				Return MyBase.ColorMap
			End Get
		End Property

		''' <summary>Zugriff auf OpacityMaps in der Basisklasse unterdruecken, da Collection abgeleitet aber nicht GUI faehig.</summary>
		<EditorBrowsable(EditorBrowsableState.Never)> _
		<Browsable(False)> _
		Public Overrides ReadOnly Property OpacityMap() As Map.Opacity
			Get
				Return MyBase.OpacityMap
			End Get
		End Property

#End Region

#Region " Specularitable "

		''' <summary>
		''' Fills arSpecular(i) = (i/1000)^m_SpecExpon * m_SpecCoeff for i = 0 to 1000, so the array
		''' must have at least cstSpecularRes + 1 elements. With exponent 16 and coefficient 1: i =
		''' 1000 gives 1, i = 900 gives about 0.185, and i = 500 gives about 0.0000153, which makes
		''' a narrow highlight.
		''' </summary>
		Friend Sub Precalc_SpecularTable(ByRef arSpecular() As Single, ByVal m_SpecExpon As Single, ByVal m_SpecCoeff As Single)
			' Spekulartabelle vorkalkulieren
			Dim i As Short

			' 1001 Tabellenwerte
			For i = 0 To cstSpecularRes
				' The / operator divides in floating point, and ^ returns Double, so CSng narrows
				' the result to the Single table.
				arSpecular(i) = CSng((i / cstSpecularRes) ^ m_SpecExpon * m_SpecCoeff)
			Next
		End Sub

#End Region

#Region " Surface Render "

		''' <summary>Liefert die Farbe zu einem Punkt auf der Oberflaeche einer Szene.</summary>
		Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.ColorF
			' Example: base color (1,0,0) lit by one white light at N·L = 0.5 with no highlight
			' gives (0.5,0,0).
			Dim cFinal As Color.ColorF = Color.ColorF.Zero

			' Summe von Diffuslicht und Grundfarbe multiplizieren
			' und Specular addieren ergibt Endfarbe

			' Sicherheitshalber normieren
			r_RenderSession.N.Normalize()

			' Grundfarbe beider Maps in Sessionfarbe übertragen
			Dim cColor As New Color.ColorF(r_RenderSession.Instance.Color.ToColor(True))

			' Summe der Diffus und Specularanteile einer Map aufsummieren
			Dim cDiffus, cSpecular As Color.ColorF
			' With no lights, Get_SurfaceLights is skipped and both sums stay zero, so the point
			' gets no light at all.
			If arLights.Length > 0 Then
				Get_SurfaceLights(r_RenderSession, arLights, cDiffus, cSpecular)
			Else
				cDiffus = Color.ColorF.Zero
				cSpecular = Color.ColorF.Zero
			End If

			' Grundfarbe * Diffus zuzüglich Specularanteil
			Return cColor * cDiffus + cSpecular
		End Function

		''' <summary>
		''' Resets DColor and SColor, then adds each light's contribution. For each light, shadow
		''' data is prepared first, then the light's color is fetched, and only then does
		''' Get_SurfacePhong read r_RenderSession.L for that light.
		''' </summary>
		Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As Color.ColorF)
			Dim cLColor As Color.ColorF
			Dim fDiffus, fSpecular As Single
			Dim V As Point3D = r_RenderSession.V

			' Original Normale verwenden
			Dim N As Point3D = r_RenderSession.N

			DColor = Color.ColorF.Zero
			SColor = Color.ColorF.Zero

			Dim i As Integer
			For i = 0 To arLights.Length - 1
				' Schauen, ob wir Schatten brauchen
				If r_RenderSession.Viewport.Shadow Then
					' Bitte stelle Schattendaten fuer aktuelles Licht bereit
					arLights(i).Get_ShadowScanLine(r_RenderSession)
				End If

				' Hole Lichtinformationen
				cLColor = arLights(i).Get_SurfaceLight(r_RenderSession)

				' A light with no positive channel adds nothing, so its Phong terms are not
				' computed.
				If cLColor.R > 0 Or cLColor.G > 0 Or cLColor.B > 0 Then

					' Calc Phong a mesurement of reflectivity for glossy surfaces
					Get_SurfacePhong(V, N, r_RenderSession.L, fDiffus, fSpecular)

					' Example: two white lights with diffuse factors 0.3 and 0.6 give DColor
					' (0.9,0.9,0.9). The sums are not clamped here.
					DColor = DColor + cLColor * fDiffus
					SColor = SColor + cLColor * fSpecular
				End If
			Next
		End Sub

		''' <summary>
		''' D is N·L when it is positive, otherwise 0. S is taken from the table at the dot product
		''' of the reflected light vector R = 2(N·L)N − L with V. These are true cosines only when
		''' N, L and V are unit length. Example: N = L = V = (0,0,1) gives l_f = 1, R = (0,0,1), v_f
		''' = 1, table index 1000, so S = 1 and D = 1.
		''' </summary>
		Protected Sub Get_SurfacePhong(ByVal V As Point3D, ByVal N As Point3D, ByVal L As Point3D, ByRef D As Single, ByRef S As Single)

			D = 0
			S = 0

			' Scalarprodukt L*N (cos zwischen Licht und Objektnormale)
			Dim l_f As Single = N.X * L.X + N.Y * L.Y + N.Z * L.Z

			' nur Faces mit Normale zu Licht berechnen
			If l_f > 0 Then
				' Spekularanteil berechnen
				Dim fReflect As Single = l_f * 2

				' Lichtreflexionsvektor
				' S=2(N*L)N-L
				Dim v_f As Single = (N.X * fReflect - L.X) * V.X + (N.Y * fReflect - L.Y) * V.Y + (N.Z * fReflect - L.Z) * V.Z
				' A reflection pointing away from the viewer leaves S at 0.
				If v_f > 0 Then

					' Clamping keeps the index at 1000 or below when rounding in unnormalized
					' vectors pushes the dot product slightly above 1.
					If v_f > 1 Then v_f = 1.0F

					' CInt rounds to nearest: v_f = 0.9 gives index 900, which is about 0.185 with
					' the default table.
					S = N3DSpecularDefault(CInt(v_f * cstSpecularRes))
				End If

				' Diffusanteil berechnen
				D = l_f
			End If

		End Sub

#End Region

#Region " Surface Render Transparent "

		''' <summary>
		''' The transparent path returns the same opaque scanline color, whatever ZValue and
		''' BackGround are.
		''' </summary>
		Public Overrides Function Get_SurfaceScanLineTransparent(ByRef r_RenderSession As RenderSession, ByVal ZValue As Single, ByRef BackGround As Color.ColorF, ByRef arLights() As Instance.Light) As Color.ColorF
			Return Get_SurfaceScanLine(r_RenderSession, arLights)
		End Function

#End Region

#Region " Surface Render "

        ''' <summary>
        ''' The ray-traced color is the scanline color at the session's current point, stored as the
        ''' diffuse channel.
        ''' </summary>
        Public Overrides Function Get_SurfaceRender(ByVal PreviousRay As Ray, ByVal v_RTParameters As Scene.RT_Parameters, ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.RTColor
            ' Surface Color is defined by ambient, diffuse and specular of scanline render
            Dim coldiffus As Color.RTColor = Get_SurfaceScanLine(r_RenderSession, arLights).ToRTColor(Color.RTColor.ChannelType.Diffuse)
            ' Alpha is forced to 1, so this material is fully opaque when ray traced.
            coldiffus.Alpha = 1.0F
            Return coldiffus
        End Function

#End Region

#Region " Schemas "

        ''' <summary>
        ''' Returns the Schema of the BELSAZO File that holds this object
        ''' </summary>
        Public Overloads Overrides Function SetFileTypeSchema() As XML.FileType
            ' Outer schema for a saved simple-material file, with one inner general XML schema.
            ' The full type name identifies the file type.
            Dim fileSchema As New XML.SchemaType("BELSAZO.XML.SimpleMaterial",
                                                  "Schemas/BELSAZO.XML.SimpleMaterial.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")


            fileSchema.InnerSchemas = New List(Of XML.SchemaType)
            fileSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML",
                                                           "Schemas/BELSAZO.XML.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Return New XML.FileType(fileSchema, GetType(BELSAZO.Material.Simple).ToString)
        End Function

        ''' <summary>
        ''' Fills the list with the schemas of the namespace
        ''' </summary>
        Public Overloads Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))

            ' Two schema entries are registered under the same name, v1.1 first and then v1.0.
            ' Each lists the inner schemas that its files depend on.
            Dim Schema As New XML.SchemaType("BELSAZO.Material.Simple",
                                                 "Schemas/BELSAZO.Material.Simple.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "")

            ' Innerschemas nur angeben, wenn noetig
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                       "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                       "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                       "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "bn"))
            ' Version 1.1 refers to BaseMaterial v2.1.
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial",
                                                       "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1F, "mat"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                       "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color",
                                                       "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                       "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(Schema)

            ' The v1.1 object is already in Schemas, so reusing the variable for a new instance
            ' leaves that entry unchanged.
            Schema = New XML.SchemaType("BELSAZO.Material.Simple",
                                        "Schemas/BELSAZO.Material.Simple.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")

            ' Innerschemas nur angeben, wenn noetig
            Schema.InnerSchemas = New List(Of XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element",
                                                       "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material",
                                                       "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode",
                                                       "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "bn"))
            ' Version 1.0 refers to BaseMaterial v2.0; this is the only inner-schema difference
            ' from the v1.1 entry.
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial",
                                                       "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "mat"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps",
                                                       "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color",
                                                       "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections",
                                                       "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add(Schema)
        End Sub

#End Region

	End Class

End Namespace
