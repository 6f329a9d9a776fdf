Imports BELSAZO.Undo

Namespace Shape.Primitive
	''' <summary>
	'''    Cono.
	'''    Lavora solo sulle vertici. Non usa le normali e le coordinate texture.
	''' </summary>
	Public Class Cone
		Inherits Shape.BaseUVTessellation
		Implements IUndo(Of UndoAction)

		''' <summary>
		''' Radius of the widest ring, which lies at y = -Height. The tip is built at y = 0 before
		''' Center is called.
		''' </summary>
		Dim m_BaseRadius As Single
		Dim m_Height As Single
		''' <summary>
		''' m_NumFascia counts the base rings and m_NumParal the points per ring. BuildCone
		''' recomputes both every time.
		''' </summary>
		Dim m_NumFascia As Integer
		Dim m_NumParal As Integer
		Dim m_lAngResPrimitives As Integer

#Region " Constructors "
		''' <summary>
		''' Defaults: 32 steps around, 1 ring step, radius 2000, height 4000.
		''' </summary>
		Sub New()
			Me.New(New UVTessellation(32, 1), 2000.0, 4000.0)
		End Sub

		Sub New(ByVal v_Details As Integer)
			' The one value sets both U and V, so New(8) gives 8 points per ring and 8 ring steps.
			Me.New(New UVTessellation(v_Details, v_Details), 2000.0, 4000.0)
		End Sub

		Sub New(ByVal v_Details As UVTessellation)
			Me.New(v_Details, 2000.0, 4000.0)
		End Sub

		Sub New(ByVal v_Details As UVTessellation,
										ByVal v_BaseRadius As Single,
										ByVal v_Height As Single)
			MyBase.New(v_Details)

			m_BaseRadius = v_BaseRadius
			m_Height = v_Height
			Refresh(True)
		End Sub
#End Region

#Region " Properties "
		''' <summary>
		'''     Ottiene o imposta il raggio della base del cono.
		''' </summary>
		Public Property BaseRadius As Single
			Get
				Return m_BaseRadius
			End Get
			Set(ByVal Value As Single)
				' The start is taken before the field changes, so the recorded undo value is the
				' old radius.
				Dim lPos As Integer = PushActionStart(UndoAction.baseradius)
				m_BaseRadius = Value
				PushActionEnd(lPos)
				If m_bAutoRefresh Then
					Refresh(True)
				End If
			End Set
		End Property

		''' <summary>
		'''     Ottiene o imposta l'altezza del cono.
		''' </summary>
		Public Property Height As Single
			Get
				Return m_Height
			End Get
			Set(ByVal Value As Single)
				Dim lPos As Integer = PushActionStart(UndoAction.height)
				m_Height = Value
				PushActionEnd(lPos)
				If m_bAutoRefresh Then
					Refresh(True)
				End If
			End Set
		End Property
#End Region

		''' <summary>
		'''     Corpo e base restituiscono lo stesso poligono.
		'''     Si consigliano Details = 7.
		''' </summary>
		Public Overrides Function getSemplifyShape() As Mesh
			' Returns a default cone (32 by 1, radius 2000, height 4000), not one with this cone's
			' sizes or details.
			Return New Cone()
		End Function

		''' <summary>
		'''     Numero di poligoni della mesh semplificata
		''' </summary>
		''' <returns>Numero di poligoni della mesh semplificata</returns>
		''' <remarks>default valore 160</remarks>
		Public Overrides Function getSemplifyPolygonCount() As Integer
			Return 160 'Poligoni cono
		End Function

#Region " Private conversion functions "
		''' <summary>
		'''     Crea la primitiva Cono. Primi DetailsU poligoni mantello, secondi DetailsU poligono di base.
		''' </summary>
		Public Overrides Sub BuildShape()
			' Fewer than 3 points cannot close a ring, so U is raised to at least 3. V is passed
			' unchanged.
			Call BuildCone(modCommons.QuickMax(m_UVDetails.DetailsU, 3),
										 m_UVDetails.DetailsV,
										 m_BaseRadius,
										 m_Height)
		End Sub

		''' <summary>
		'''     Crea la primitiva Cono.
		''' </summary>
		Private Sub BuildCone(ByVal v_DetailsU As Integer,
													ByVal v_DetailsV As Integer,
													ByVal v_BaseRadius As Single,
													ByVal v_Height As Single)
			' Angles run from 0 up to 35999 in steps of 36000 / DetailsU, so each ring gets
			' DetailsU points and the angle 36000, which would repeat the first point, is never
			' produced. For example, U = 32 gives steps of 1125 and 32 points.
			Dim lMaxAng As Integer = 35999 'Gradi da utilizzare virgola mobile.
			Dim lDelta, lDeltaY As Single
			Dim lIniVerPar As Integer
			Dim lIniVerFas As Integer
			Dim lIniPolFas As Integer

			Dim lVertices() As Single '(i) Coordinate x,y,z di ogni singolo vertice.
			Dim lJump As Single
			Dim j, k As Single
			Dim lRX, lRY As Single
			Dim lIdxVer, lIdxPol, lVerFinBase As Integer

			m_NumFascia = 0
			m_NumParal = 0
			m_lAngResPrimitives = 1
			' lDelta is the radius step per ring and lDeltaY is half the height step; the body
			' loop doubles it back. For example, radius 2000, height 4000 and V = 4 give radii
			' 500, 1000 and so on, and body depths -1000, -2000, -3000.
			lDelta = v_BaseRadius / v_DetailsV 'Primo vettore del primo lato del cubo suddiviso. Incremento base delle fasce.
			lDeltaY = v_Height / 2 / v_DetailsV

			'Calcola lJump ovvero la quantità di gradi che costituiscono 
			'le due razze adiacenti del corpo del cilindro.
			lJump = 36000.0F / v_DetailsU
			'Determina numero punti paralleli
			For k = 0 To lMaxAng Step lJump
				m_NumParal = m_NumParal + 1
			Next
			'Crea i punti delle fasce.
			lIdxVer = 0
			' Vertex 0 is the centre of the base disc at y = -Height.
			ReDim Preserve lVertices(lIdxVer + 2)
			lVertices(lIdxVer) = 0
			lVertices(lIdxVer + 1) = -(v_Height)
			lVertices(lIdxVer + 2) = 0
			lIdxVer += 3

			'Parte dai punti delle fasce
			lIniVerFas = CInt(lIdxVer / 3) - 1 'Numerazione parte da 0
			'Str20 punti delle fasce.
			For j = 1 To v_DetailsV
				'Compone le piastre del fondo cilindrico.
				m_NumFascia = m_NumFascia + 1
				' Base rings all lie at y = -Height, with the radius reaching BaseRadius at j = V.
				' Ring V is also the bottom edge of the body.
				lRX = lDelta * j
				For k = 0 To lMaxAng Step lJump
					' Capacity doubles when full, and the final ReDim trims the array to the exact
					' count.
					If lIdxVer + 2 > UBound(lVertices) Then
						ReDim Preserve lVertices(((lIdxVer + 2) * 2))
					End If
					'Punto di avanzamento calcolato come prodotto del vettore 
					' finale del cubo e la percentuale della corrente fascia 
					' su quella massima.
					lVertices(lIdxVer) = -(lRX * N3DSin(k * m_lAngResPrimitives))
					lVertices(lIdxVer + 1) = -(v_Height)
					lVertices(lIdxVer + 2) = (lRX * N3DCos(k * m_lAngResPrimitives))
					lIdxVer += 3
				Next
			Next

			'Crea il punto centrale della base.
			ReDim Preserve lVertices(lIdxVer + 2)
			' This vertex at the origin is the tip. lIniVerPar is its index, U*V + 1.
			lVertices(lIdxVer) = 0
			lVertices(lIdxVer + 1) = 0
			lVertices(lIdxVer + 2) = 0
			lIdxVer += 3

			'Parte dai punti dei paralleli sviluppati nello spazio sopra calcolato.
			lIniVerPar = CInt(lIdxVer / 3) - 1 'Numerazione parte da 0
			'Str20 punti dei paralleli.
			For j = 1 To (v_DetailsV - 1)
				lRY = lDeltaY * j
				lRX = lDelta * j
				For k = 0 To lMaxAng Step lJump
					If lIdxVer + 2 > UBound(lVertices) Then
						ReDim Preserve lVertices(((lIdxVer + 2) * 2))
					End If
					'Punto di avanzamento calcolato come prodotto del vettore 
					' finale del cubo e la percentuale della corrente fascia 
					' su quella massima.
					lVertices(lIdxVer) = -(lRX * N3DSin(k * m_lAngResPrimitives))
					lVertices(lIdxVer + 1) = -(lRY * 2)
					lVertices(lIdxVer + 2) = (lRX * N3DCos(k * m_lAngResPrimitives))
					lIdxVer += 3
				Next
			Next
			' Trims to exactly 3 floats per vertex, since Add_Vertices takes the whole array as x,
			' y, z triples.
			ReDim Preserve lVertices(lIdxVer - 1)
			'Aggiunge i vertici appena creati alla lista di oggetto corrente.
			Call Add_Vertices(lVertices)
			lVerFinBase = VerticesCount

			'First we do poligons for caps.
			Dim lPolygons() As Integer = {} '(i) Sequenza delle facce.
			lIdxPol = 0
			'Crea tasselli delle fasce.
			For j = 1 To (m_NumParal - 1)
				'First add a triangular
				If lIdxPol + 3 > UBound(lPolygons) Then
					ReDim Preserve lPolygons((lIdxPol + 3) * 2)
				End If
				lPolygons(lIdxPol) = 3
				lPolygons(lIdxPol + 1) = j
				lPolygons(lIdxPol + 2) = j + 1
				lPolygons(lIdxPol + 3) = 0
				lIdxPol += 4
			Next
			If lIdxPol + 3 > UBound(lPolygons) Then ReDim Preserve lPolygons((lIdxPol + 3) * 2)
			' After a For loop the counter is one past the end, so j here is m_NumParal, the last
			' ring point, and this triangle closes the fan back to point 1. The closing polygons
			' below rely on the same rule with k.
			lPolygons(lIdxPol) = 3
			lPolygons(lIdxPol + 1) = j
			lPolygons(lIdxPol + 2) = 1 'Join with first element.
			lPolygons(lIdxPol + 3) = 0
			lIdxPol += 4 'Move index to last filled element.
			' Index of the last fan triangle, which is 31 with U = 32.
			lIniPolFas = CInt(lIdxPol / 4) - 1 'Numerazione parte da zero.

			Dim lStrFas As Integer = lIdxPol 'Salvo indice inizio primi 
			'Crea poligoni cilindro.
			For j = 1 To v_DetailsV - 1
				For k = 1 To v_DetailsU - 1
					If lIdxPol + 4 > UBound(lPolygons) Then
						ReDim Preserve lPolygons((lIdxPol + 4) * 2)
					End If
					lPolygons(lIdxPol) = 4
					lPolygons(lIdxPol + 1) = v_DetailsU * j + k
					lPolygons(lIdxPol + 2) = v_DetailsU * j + k + 1
					lPolygons(lIdxPol + 3) = v_DetailsU * (j - 1) + k + 1
					lPolygons(lIdxPol + 4) = v_DetailsU * (j - 1) + k
					lIdxPol += 5
				Next
				If lIdxPol + 4 > UBound(lPolygons) Then
					ReDim Preserve lPolygons((lIdxPol + 4) * 2)
				End If
				lPolygons(lIdxPol) = 4
				lPolygons(lIdxPol + 1) = v_DetailsU * j + k
				lPolygons(lIdxPol + 2) = v_DetailsU * j + 1
				lPolygons(lIdxPol + 3) = v_DetailsU * (j - 1) + 1
				lPolygons(lIdxPol + 4) = v_DetailsU * (j - 1) + k
				lIdxPol += 5
			Next
			lIniPolFas += CInt((lIdxPol - lStrFas) / 5) * 2

			' With V > 1 the tip connects to the first body ring, body rings connect to each
			' other, and the last body ring connects to the outer base ring. With V = 1 the tip
			' connects straight to the single base ring.
			If v_DetailsV > 1 Then
				For k = 1 To m_NumParal - 1
					'Chiusura base.
					If lIdxPol + 3 > UBound(lPolygons) Then
						ReDim Preserve lPolygons((lIdxPol + 3) * 2)
					End If
					lPolygons(lIdxPol) = 3
					' Tip fan. It lists ring points in the opposite order to the base fan.
					lPolygons(lIdxPol + 1) = lIniVerPar
					lPolygons(lIdxPol + 2) = lIniVerPar + CInt(k + 1)
					lPolygons(lIdxPol + 3) = lIniVerPar + CInt(k)
					lIdxPol += 4
				Next
				If lIdxPol + 3 > UBound(lPolygons) Then
					ReDim Preserve lPolygons((lIdxPol + 3) * 2)
				End If
				lPolygons(lIdxPol) = 3
				lPolygons(lIdxPol + 1) = lIniVerPar
				lPolygons(lIdxPol + 2) = lIniVerPar + 1
				lPolygons(lIdxPol + 3) = lIniVerPar + CInt(k)
				lIdxPol += 4
				'Chiude le fasce del cilindro.
				For j = 1 To v_DetailsV - 2
					For k = 1 To v_DetailsU - 1
						If lIdxPol + 4 > UBound(lPolygons) Then
							ReDim Preserve lPolygons((lIdxPol + 4) * 2)
						End If
						lPolygons(lIdxPol) = 4
						lPolygons(lIdxPol + 1) = lIniVerPar + CInt((v_DetailsU * j) + k)
						lPolygons(lIdxPol + 2) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + k)
						lPolygons(lIdxPol + 3) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + k + 1)
						lPolygons(lIdxPol + 4) = lIniVerPar + CInt((v_DetailsU * j) + k + 1)
						lIdxPol += 5
					Next
					If lIdxPol + 4 > UBound(lPolygons) Then
						ReDim Preserve lPolygons((lIdxPol + 4) * 2)
					End If
					lPolygons(lIdxPol) = 4
					lPolygons(lIdxPol + 1) = lIniVerPar + CInt((v_DetailsU * j) + k)
					lPolygons(lIdxPol + 2) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + k)
					lPolygons(lIdxPol + 3) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + 1)
					lPolygons(lIdxPol + 4) = lIniVerPar + CInt((v_DetailsU * j) + 1)
					lIdxPol += 5
				Next
				'Chiude cilindro.
				j = v_DetailsV - 1
				For k = 1 To v_DetailsU - 1
					If lIdxPol + 4 > UBound(lPolygons) Then
						ReDim Preserve lPolygons((lIdxPol + 4) * 2)
					End If
					lPolygons(lIdxPol) = 4
					lPolygons(lIdxPol + 1) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + k)
					lPolygons(lIdxPol + 2) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + k + 1)
					lPolygons(lIdxPol + 3) = v_DetailsU * j + k + 1
					lPolygons(lIdxPol + 4) = v_DetailsU * j + k
					lIdxPol += 5
				Next
				If lIdxPol + 4 > UBound(lPolygons) Then
					ReDim Preserve lPolygons((lIdxPol + 4) * 2)
				End If
				lPolygons(lIdxPol) = 4
				lPolygons(lIdxPol + 1) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + k)
				lPolygons(lIdxPol + 2) = lIniVerPar + CInt((v_DetailsU * (j - 1)) + 1)
				lPolygons(lIdxPol + 3) = v_DetailsU * j + 1
				lPolygons(lIdxPol + 4) = v_DetailsU * j + k
				lIdxPol += 5
			Else
				For k = 1 To m_NumParal - 1
					'Chiude i paralleli.
					If lIdxPol + 3 > UBound(lPolygons) Then ReDim Preserve lPolygons((lIdxPol + 3) * 2)
					lPolygons(lIdxPol) = 3
					lPolygons(lIdxPol + 1) = lIniVerPar
					' lIniVerFas is 0, so these are base ring points 1 to U, which with V = 1 are
					' also the rim.
					lPolygons(lIdxPol + 2) = lIniVerFas + CInt(k + 1)
					lPolygons(lIdxPol + 3) = lIniVerFas + CInt(k)
					lIdxPol += 4
				Next
				If lIdxPol + 3 > UBound(lPolygons) Then ReDim Preserve lPolygons((lIdxPol + 3) * 2)
				lPolygons(lIdxPol) = 3
				lPolygons(lIdxPol + 1) = lIniVerPar
				lPolygons(lIdxPol + 2) = lIniVerFas + 1
				lPolygons(lIdxPol + 3) = lIniVerFas + CInt(k)
				lIdxPol += 4
			End If

			' Trims to the used length before handing over, since Add_Poligons reads the whole
			' array.
			ReDim Preserve lPolygons(lIdxPol - 1)
			Call Add_Poligons(lPolygons, 0)
			Call Center()
			' The polygon list is split at lIniPolFas. With V = 1 and U = 32 the ranges are 0 to
			' 31 (base fan) and 32 onward (tip fan).
			Call Get_Surface(0, lIniPolFas)
			Call Get_Surface(lIniPolFas + 1, -1)
			Erase lVertices, lPolygons
		End Sub
#End Region

#Region "Undo/Redo"
		''' <summary>
		'''     Insieme delle azioni comprese nel undo/redo di questo shape
		''' </summary>
		Public Enum UndoAction
			[name]
			[details]
			[uvdetails]
			''' <summary>
			''' Values 0 to 2 are left to the base class via Case Else. The cone's own actions start
			''' at 10.
			''' </summary>
			[baseradius] = 10
			[height]
		End Enum

		''' <summary>
		'''     Apre un punto di undo/redo su cui tutte le azioni modificano lo stesso valore.
		'''     Con l'utilizzo del metodo PushActionEnd, tutte le azioni successive e previe 
		'''     verranno ignorate in caso di undo/redo.
		''' </summary>
		Public Overloads Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
			Return MyBase.PushActionStart(v_UndoAction)
		End Function

		''' <summary>
		'''     Applica il risultato di un annulla/ripristina
		''' </summary>
		''' <param name="r_UndoValue">Azione da ripristinare/annullare</param>
		Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
			Select Case CType(r_UndoValue.ActionEnum, UndoAction)
				Case UndoAction.baseradius
					' Setting through the property records a redo point and refreshes when auto
					' refresh is on. Single.Parse throws on a malformed value.
					BaseRadius = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
				Case UndoAction.height
					Height = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
				Case Else
					MyBase.PopUndo(r_UndoValue)
			End Select
		End Sub

		''' <summary>
		'''     Genera un'informazione di annulla/ripristina per l'azione specificata, 
		'''     senza memorizzarla
		''' </summary>
		Protected Overrides Function PushUndo(v_UndoAction As System.Enum) As UndoValue
			Dim lUndoValue = New UndoValue(GetType(UndoAction), v_UndoAction)

			Select Case CType(v_UndoAction, UndoAction)
				Case UndoAction.baseradius
					lUndoValue.Value = m_BaseRadius.ToString(File.FileManager.EngCultureInfo)
					lUndoValue.Description = "Base Radius '" & m_Name & "'"
				Case UndoAction.height
					lUndoValue.Value = m_Height.ToString(File.FileManager.EngCultureInfo)
					lUndoValue.Description = "Height '" & m_Name & "'"
				Case Else
					Return MyBase.PushUndo(v_UndoAction)
			End Select

			Return lUndoValue
		End Function
#End Region

#Region " Schema "

		Public Overrides Sub SetSchemas(Schemas As List(Of XML.SchemaType))
			' The newest v1.1 schema comes first, then v1.0 for older files. The v1.0 entry has no
			' Map.Maps and uses the 1.0 base, tessellation and UV tessellation schemas.
			Dim lSchema As New XML.SchemaType(GetType(Cone).ToString, "Schemas/BELSAZO.Shape.Primitive.Cone.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1)
			lSchema.InnerSchemas = New List(Of XML.SchemaType)
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Node.BaseNode).ToString, "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Shape.BaseShape).ToString, "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "sh"))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Map.Maps).ToString, "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0))
			Schemas.Add(lSchema)

			' Passo alla versione precedente.
			lSchema = New XML.SchemaType(GetType(Cone).ToString, "Schemas/BELSAZO.Shape.Primitive.Cone.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0)
			lSchema.InnerSchemas = New List(Of XML.SchemaType)
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Node.BaseNode).ToString, "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType(GetType(Shape.BaseShape).ToString, "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			lSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0))
			Schemas.Add(lSchema)
		End Sub

		Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
			MyBase.WriteAttributes(Attributes)

			' The fixed culture keeps the decimal separator the same on every locale, matching
			' ReadAttributes and the undo strings.
			Attributes.Add(New XML.Attribute("baseradius", m_BaseRadius.ToString(File.FileManager.EngCultureInfo)))
			Attributes.Add(New XML.Attribute("height", m_Height.ToString(File.FileManager.EngCultureInfo)))
		End Sub

		Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
			MyBase.ReadAttributes(Attributes)

			Dim lValue As String

			lValue = Attributes.Read("baseradius")
			' Missing attributes keep the current values, and a malformed one makes Single.Parse
			' throw. Nothing is rebuilt here.
			If lValue IsNot Nothing Then
				m_BaseRadius = Single.Parse(lValue, File.FileManager.EngCultureInfo)
			End If
			lValue = Attributes.Read("height")
			If lValue IsNot Nothing Then
				m_Height = Single.Parse(lValue, File.FileManager.EngCultureInfo)
			End If
		End Sub
#End Region
	End Class
End Namespace
