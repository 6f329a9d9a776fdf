' Finds where a ray hits a mesh instance. The world ray is moved into the instance's object space,
' and candidate triangles come from a KD-tree hand-off, an octree traversal or the whole polygon
' list. Each candidate is tested against its plane and its projected barycentric coordinates,
' keeping the nearest hit with a smoothed normal and texture coordinates. Meshes with a
' displacement map instead bound the displaced surface between two offset shells, find the
' subdivision cells where the ray enters and leaves, and walk cell to cell. Smooth normals are
' stored in three blocks of m_PoligonCount + 1 entries, one block each for corners A, B and C.
Imports System.Threading
Imports BELSAZO.Map
Imports BELSAZO.Shape
Imports BELSAZO.Scene
Imports BELSAZO.Instance
Imports BELSAZO.Material
Imports BELSAZO.Octree
Imports BELSAZO.KDTree

Namespace Shape
Partial Public Class Mesh
	Inherits BaseShape
	Implements IParentPrimitive, IMeshAttributes, Undo.IUndo(Of UndoAction)

#Region "Intersection Functions"


	''' <summary>
	''' Returns the nearest hit of v_RTRay on this mesh as seen through objInstance; with no hit,
	''' IntersectionCount stays 0 and Distance keeps its starting value. The strategies are chosen
	''' in order: the KD-tree hand-off, then the displacement path when a displacement map is set,
	''' then the plain triangle loop below.
	''' </summary>
	Public Overrides Function Get_IntersectRay(ByVal objInstance As BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As RT_Parameters) As IntersectionPoint

		' The KD-tree branch needs RTParameters.Kdtree and either this mesh's permission or the
		' displacement KD-tree option, so a displacement-mapped mesh can also go this way instead
		' of Get_IntersectRayDisplacement.
		If ((RTParameters.Kdtree) And (m_CanUseKDTree Or RTParameters.DisplacementKdtree)) Then

			Dim l As Point3D = objInstance.Get_OriginPoint(v_RTRay.O)
			Dim Intersect As New IntersectionPoint(Me)
			Intersect.IntersectionCount = 0
			' Seeds the search limits from the previous hit. Distance keeps the world-space value,
			' while t below holds the same limit measured in object space, because the instance
			' transform can change lengths.
			Intersect.Distance = If(v_RTRay.PrevIntersectDistance > 0, CSng(v_RTRay.PrevIntersectDistance), RT_MaxLenght)
			Intersect.Instance = objInstance
			Intersect.RTParameters = RTParameters

			If (v_RTRay.PrevIntersectDistance < RT_MaxLenght And v_RTRay.PrevIntersectDistance > 0) Then
				' The previous hit point is converted to object space, and its distance from the
				' local origin l becomes t. For example, if Get_OriginPoint undoes a uniform scale
				' of 2, a previous hit 10 world units away gives t = 5.
				Dim focal As Point3D = (objInstance.Get_OriginPoint(v_RTRay.PrevIntersection)) - l
				Intersect.t = focal.Length()
			Else
				Intersect.t = RT_MaxLenght
			End If
			' A fresh checked dictionary is created for each call, so nothing recorded in it
			' carries over between rays.
			Intersect.checked = New Dictionary(Of Integer, Integer)()

			Dim v = objInstance.Get_OriginNormal(v_RTRay.D)

			Dim localRay As New Ray(l, v, Ray.RayType.Diffuse)

			' The local ray keeps the world-space origin in P and the caller's ShadowCheckLength.
			' Both are set before the hand-off to cc.Intersect, and the Intersect it receives is
			' returned as is.
			localRay.P = v_RTRay.O

			localRay.ShadowCheckLength = v_RTRay.ShadowCheckLength
			cc.Intersect(localRay, Intersect)
			Return Intersect
		Else
			' Displacement-mapped meshes that did not take the KD-tree branch are traced by
			' Get_IntersectRayDisplacement and skip the test-recording logic below.
			If (Not (m_DisplacementMap Is Nothing)) Then
				Return Get_IntersectRayDisplacement(objInstance, v_RTRay, RTParameters)
			End If

			Dim Intersect As New IntersectionPoint(Me)
			Dim Msg As String = ""
			' SubHD stays 0 until a hit is accepted, so with no hit the value recorded for tests
			' at the end is -(m_PoligonCount + 1) rather than a polygon index.
			Dim SubHD As Int32

			Try

				'Set Default
				Intersect.IntersectionCount = 0
				Intersect.Distance = RT_MaxLenght

				Dim MinDistance As Single
				Dim IntersectDistanceTMP As Single

				' Test recording mode. With TestUseSavedIntersect on, each call replays the next
				' saved result in order instead of tracing. Otherwise the first call of a
				' recording run empties the list and rewinds the index to -1, and each traced
				' result is appended at the end.
				If (RTParameters.TestSaveIntersect) Then
					If (RTParameters.TestUseSavedIntersect) Then
						m_bTestIntPoint = False
						If (m_TestIntPoint.Count > 0) Then
							' The index is advanced before reading, which is why recording resets
							' it to -1.
							m_iTestIntPoint += 1
							Return m_TestIntPoint(m_iTestIntPoint).ToIntersectionPoint()
						Else
							Return Intersect
						End If
					Else
						If (m_bTestIntPoint = False) Then
							m_TestIntPoint.RemoveRange(0, m_TestIntPoint.Count)
							m_TestIntPoint.Clear()
							m_TestIntPoint = Nothing
							m_TestIntPoint = New List(Of SavedIntersectionPoint)
							m_bTestIntPoint = True
							m_iTestIntPoint = -1
						End If
					End If
				End If

				MinDistance = RT_MaxLenght
				IntersectDistanceTMP = RT_MaxLenght

				' A negative m_PoligonCount means no polygons, so the empty default result is
				' returned.
				If (m_PoligonCount < 0) Then
					Return Intersect
				End If

				Dim l As Point3D = objInstance.Get_OriginPoint(v_RTRay.O)
				Dim v As Point3D = objInstance.Get_OriginNormal(v_RTRay.D)
				Dim PXInvDirection, PYInvDirection, PZInvDirection As Single

				' Reciprocal direction components for the box slab test; a zero component leaves
				' its reciprocal at 0.
				If (v.X <> 0) Then
					PXInvDirection = 1.0F / v.X
				End If
				If (v.Y <> 0) Then
					PYInvDirection = 1.0F / v.Y
				End If
				If (v.Z <> 0) Then
					PZInvDirection = 1.0F / v.Z
				End If

				Dim localRay As New Ray(l, v, Ray.RayType.Diffuse)

				Dim coll As List(Of Int32)
				' The octree gives the polygon ids along the ray. Without it every polygon id is
				' tested, using a copied array so the loop works on its own list.
				If (RTParameters.Octree) Then
					g_Time_Traversal.Start()
					coll = m_OcTree.Traversal(localRay)
					g_Time_Traversal.[Stop]()
				Else
					Dim c(m_PolyListID.Count - 1) As Integer
					m_PolyListID.CopyTo(c)
					coll = c.ToList()
				End If

				If (coll.Count > 0) Then
					g_Time_CheckPolyIntersect.Start()

					' With no material, the ray is treated as opaque with backface culling on.
					Dim RenderTrasparent = False
					Dim RenderBackfaceCulling = True

					If (Not (objInstance.Material Is Nothing)) Then
						RenderTrasparent = objInstance.Material.Trasparent
						RenderBackfaceCulling = objInstance.Material.BackfaceCulling
					End If

					' Sorting makes repeated ids adjacent, so the Lastpolyfound check below skips
					' each repeat.
					If (RTParameters.Octree) Then
						coll.Sort()
					End If

					' Ray direction and origin are copied into scalars for the per-triangle plane
					' arithmetic.
					Dim onaCD_X As Single
					Dim onaCD_Y As Single
					Dim onaCD_Z As Single
					Dim onaCP_X As Single
					Dim onaCP_Y As Single
					Dim onaCP_Z As Single

					onaCD_X = v.X
					onaCD_Y = v.Y
					onaCD_Z = v.Z
					onaCP_X = l.X
					onaCP_Y = l.Y
					onaCP_Z = l.Z

					Dim Lastpolyfound As Integer = -1
					Dim PolyBox As BoundingBox = BoundingBox.Default
					Dim peq As New PlaneEquation

					Dim poly As Integer = -1
					For i As Integer = 0 To coll.Count - 1

						poly = coll(i)

						' Skips an id equal to the one just handled; only adjacent repeats are
						' caught, which is enough once the list is sorted.
						If (Lastpolyfound = poly) Then
							Continue For
						End If

						Lastpolyfound = poly

						PolyBox = m_BoundingPoligons(Lastpolyfound)
						' Cheap rejection: the ray must cross the triangle's axis-aligned bounding
						' box before any plane math is done.
						If (localRay.RT_CheckAlignBox(PolyBox.XMin, PolyBox.YMin, PolyBox.ZMin, PolyBox.XMax, PolyBox.YMax, PolyBox.ZMax)) Then

							' Backface is true when the face normal points against or
							' perpendicular to the ray direction (dot product <= 0).
							Dim Backface As Boolean = ((m_N3DNormalsNative(Lastpolyfound).X * onaCD_X) + (m_N3DNormalsNative(Lastpolyfound).Y * onaCD_Y) + (m_N3DNormalsNative(Lastpolyfound).Z * onaCD_Z)) <= 0

							' A back face is skipped only if the material is opaque, the ray is
							' not two-sided, and culling applies. The double negation reduces to
							' RenderBackfaceCulling And Not RenderBackSurfaces.
							If (Backface And (Not RenderTrasparent) And (Not v_RTRay.two_sides) And (Not (Not RenderBackfaceCulling Or RTParameters.RenderBackSurfaces))) Then
								Continue For
							End If

							' Without the octree, a second slab test against the polygon box uses
							' the precomputed reciprocals.
							If (Not (RTParameters.Octree)) Then
								If (Not m_BoundingPoligons(Lastpolyfound).RT_CheckAlignBox(l.X, l.Y, l.Z, PXInvDirection, PYInvDirection, PZInvDirection)) Then
									Continue For
								End If
							End If

							peq = m_PlaneEquations(Lastpolyfound)

							Dim inta,
								intb,
								intc,
								intd,
								intx,
								inty,
								intz As Single
							Dim IntersectDistanceTMP2 As Single

							Dim tmp As Single
							inta = peq.A
							intb = peq.B
							intc = peq.C

							intd = peq.D

							' Ray-plane distance is t = -(A*Ox + B*Oy + C*Oz + D) / (A*Dx + B*Dy +
							' C*Dz). The test below drops parallel rays (denominator 0) and a
							' numerator and denominator of opposite sign, which is a negative t.
							' Example: plane z = 5 is (0,0,1,-5); origin 0 with direction +Z gives
							' 5 / 1 = 5.
							tmp = ((inta * onaCD_X) + (intb * onaCD_Y) + (intc * onaCD_Z))
							IntersectDistanceTMP2 = -((inta * (onaCP_X)) + (intb * (onaCP_Y)) + (intc * (onaCP_Z)) + (intd))
							If (((IntersectDistanceTMP2 < 0) Xor (tmp < 0)) Or (tmp = 0)) Then
								Continue For
							End If

							IntersectDistanceTMP2 /= tmp
							' Opaque materials ignore planes at or beyond the nearest accepted
							' hit. Transparent ones go on, so IntersectionCount counts every
							' triangle the ray passes through.
							If (Not RenderTrasparent And IntersectDistanceTMP2 >= IntersectDistanceTMP) Then
								Continue For
							End If

							'Punto di Intersezione sul piano
							intx = (onaCP_X) + (IntersectDistanceTMP2 * (onaCD_X))
							If intx > PolyBox.XMax Then
								Continue For
							ElseIf intx < PolyBox.XMin Then
								Continue For
							End If
							inty = (onaCP_Y) + (IntersectDistanceTMP2 * (onaCD_Y))
							If inty > PolyBox.YMax Then
								Continue For
							ElseIf inty < PolyBox.YMin Then
								Continue For
							End If
							intz = (onaCP_Z) + (IntersectDistanceTMP2 * (onaCD_Z))
							If intz > PolyBox.ZMax Then
								Continue For
							ElseIf intz < PolyBox.ZMin Then
								Continue For
							End If

							Dim TriA As Single
							Dim TriB As Single
							Dim TriC As Single
							Dim TriD As Single
							Dim TriE As Single
							Dim TriF As Single
							Dim TriX As Single
							Dim TriY As Single
							Dim Alpha As Double
							Dim Beta As Double

							Dim idv As Int32

							' ParticularCase picks the coordinate plane (xy, zy or xz) that the
							' triangle and hit point are projected onto for the 2D barycentric
							' test.
							Select Case peq.ParticularCase

								Case 0
									'x,y
									idv = m_N3DPoligons(Lastpolyfound).IVA
									TriA = m_N3DVerticesNative(idv).X
									TriB = m_N3DVerticesNative(idv).Y
									idv = m_N3DPoligons(Lastpolyfound).IVB
									TriC = m_N3DVerticesNative(idv).X
									TriD = m_N3DVerticesNative(idv).Y
									idv = m_N3DPoligons(Lastpolyfound).IVC
									TriE = m_N3DVerticesNative(idv).X
									TriF = m_N3DVerticesNative(idv).Y
									TriX = intx
									TriY = inty
								Case 1
									'z,y
									idv = m_N3DPoligons(Lastpolyfound).IVA
									TriA = m_N3DVerticesNative(idv).Z
									TriB = m_N3DVerticesNative(idv).Y
									idv = m_N3DPoligons(Lastpolyfound).IVB
									TriC = m_N3DVerticesNative(idv).Z
									TriD = m_N3DVerticesNative(idv).Y
									idv = m_N3DPoligons(Lastpolyfound).IVC
									TriE = m_N3DVerticesNative(idv).Z
									TriF = m_N3DVerticesNative(idv).Y
									TriX = intz
									TriY = inty
								Case 2
									'x,z
									idv = m_N3DPoligons(Lastpolyfound).IVA
									TriA = m_N3DVerticesNative(idv).X
									TriB = m_N3DVerticesNative(idv).Z
									idv = m_N3DPoligons(Lastpolyfound).IVB
									TriC = m_N3DVerticesNative(idv).X
									TriD = m_N3DVerticesNative(idv).Z
									idv = m_N3DPoligons(Lastpolyfound).IVC
									TriE = m_N3DVerticesNative(idv).X
									TriF = m_N3DVerticesNative(idv).Z
									TriX = intx
									TriY = intz
							End Select

							' Get_Barycentric fills Alpha and Beta for the projected point. The
							' weights used are 1 - Alpha - Beta for corner A, Alpha for B and Beta
							' for C. Example: Alpha 0.2 and Beta 0.3 weight A, B and C by 0.5, 0.2
							' and 0.3.
							If Get_Barycentric(TriA, TriB, TriC, TriD, TriE, TriF, TriX, TriY, Alpha, Beta) Then

								' Counted before the nearer-hit check, so farther transparent hits
								' also add to the count.
								Intersect.IntersectionCount += 1

								'AL MOMENTO CALCOLO SOLO IL PRIMO PUNTO DI INTERSEZIONE
								If (IntersectDistanceTMP2 < IntersectDistanceTMP) Then

									IntersectDistanceTMP = IntersectDistanceTMP2

									'INTERSECTION POINT
									Dim PI As New Point3D(intx, inty, intz)
									' The hit is taken back to world space so that Distance is
									' measured from the original world origin.
									PI = objInstance.TransformMatrix.VertexMultiply(PI)
									Dim PDistance As Single
									PDistance = (PI - v_RTRay.O).Length()
									If (PDistance < Intersect.Distance) Then
										Intersect.Distance = PDistance
										Intersect.P = PI

										'AVEVO TROVATO UN PUNTO DI INTERSEZIONE
										'INTERSECTION NORMAL
										SubHD = m_PoligonCount + 1 + Lastpolyfound
										Dim SubHDD As Int32 = 2 * (m_PoligonCount + 1) + Lastpolyfound
										Dim iAlpha As Double = 1.0 - (Alpha + Beta)
										Intersect.N.X = iAlpha * m_N3DNormalsSmoothNative(Lastpolyfound).X + Alpha * m_N3DNormalsSmoothNative(SubHD).X + Beta * m_N3DNormalsSmoothNative(SubHDD).X
										Intersect.N.Y = iAlpha * m_N3DNormalsSmoothNative(Lastpolyfound).Y + Alpha * m_N3DNormalsSmoothNative(SubHD).Y + Beta * m_N3DNormalsSmoothNative(SubHDD).Y
										Intersect.N.Z = iAlpha * m_N3DNormalsSmoothNative(Lastpolyfound).Z + Alpha * m_N3DNormalsSmoothNative(SubHD).Z + Beta * m_N3DNormalsSmoothNative(SubHDD).Z

										' For opaque back-face hits, the interpolated normal is
										' flipped to face the ray; transparent materials keep it
										' unchanged.
										If Backface And (Not RenderTrasparent) Then
											Intersect.N.Invert()
										End If

										' Texture coordinates use per-polygon UV indices when
										' m_PolyTextCoordCount covers this polygon. Otherwise they
										' reuse the polygon's vertex indices into
										' m_N3DTextureCoords.
										If (m_TextureCoordsCount > 0) Then
											If (m_PolyTextCoordCount >= Lastpolyfound) Then
												Intersect.UV.X = iAlpha * m_N3DTextureCoords(m_PolyTextCoords(Lastpolyfound).IVA).X + Alpha * m_N3DTextureCoords(m_PolyTextCoords(Lastpolyfound).IVB).X + Beta * m_N3DTextureCoords(m_PolyTextCoords(Lastpolyfound).IVC).X
												Intersect.UV.Y = iAlpha * m_N3DTextureCoords(m_PolyTextCoords(Lastpolyfound).IVA).Y + Alpha * m_N3DTextureCoords(m_PolyTextCoords(Lastpolyfound).IVB).Y + Beta * m_N3DTextureCoords(m_PolyTextCoords(Lastpolyfound).IVC).Y
											Else
												Intersect.UV.X = iAlpha * m_N3DTextureCoords(m_N3DPoligons(Lastpolyfound).IVA).X + Alpha * m_N3DTextureCoords(m_N3DPoligons(Lastpolyfound).IVB).X + Beta * m_N3DTextureCoords(m_N3DPoligons(Lastpolyfound).IVC).X
												Intersect.UV.Y = iAlpha * m_N3DTextureCoords(m_N3DPoligons(Lastpolyfound).IVA).Y + Alpha * m_N3DTextureCoords(m_N3DPoligons(Lastpolyfound).IVB).Y + Beta * m_N3DTextureCoords(m_N3DPoligons(Lastpolyfound).IVC).Y
											End If
										End If

										' The normal is transformed only after UV interpolation,
										' and it uses the instance's normal matrix rather than its
										' vertex matrix.
										Intersect.N = objInstance.NormalTransformMatrix.VertexMultiply(Intersect.N)

										Intersect.SubIndex = Lastpolyfound

										' Stops at the first accepted opaque hit no farther than
										' ShadowCheckLength. The remaining candidates are not
										' examined, so such a hit need not be the nearest.
										If (PDistance <= v_RTRay.ShadowCheckLength And (Not RenderTrasparent)) Then
											Exit For
										End If
									End If
								End If

							End If

						End If
					Next
					g_Time_CheckPolyIntersect.[Stop]()

				End If

				' In recording mode, the result is saved with the polygon index recovered from
				' SubHD.
				If (RTParameters.TestSaveIntersect) Then
					m_TestIntPoint.Add(New SavedIntersectionPoint(Intersect, SubHD - (m_PoligonCount + 1)))
				End If

			Catch ex As ThreadAbortException
			Catch ex As System.Exception
				' Other exceptions are rethrown as a plain Exception whose message is Msg (empty),
				' then " -> ", then the original message. The empty ThreadAbortException handler
				' above keeps thread aborts out of this wrapping.
				Throw New System.Exception(Msg & " -> " & ex.Message)
			End Try

			Return Intersect

		End If

	End Function

	''' <summary>
	''' Displacement variant: each candidate triangle is traced by TriangleIntersect against its
	''' displaced surface, and the hit whose point lies nearest the world-space ray origin wins. No
	''' backface culling or early exit applies, so every distinct candidate is examined.
	''' </summary>
	Private Function Get_IntersectRayDisplacement(ByVal objInstance As BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As RT_Parameters) As IntersectionPoint

		Dim Intersect As New IntersectionPoint(Me)

		Dim SubHD As Int32
		Dim SubHDD As Int32

		Dim Msg As String = ""

		Try

			'Set Default
			Intersect.IntersectionCount = 0
			Intersect.Distance = RT_MaxLenght

			If (m_PoligonCount < 0) Then
				Return Intersect
			End If

			Dim l As Point3D = objInstance.Get_OriginPoint(v_RTRay.O)
			Dim v As Point3D = objInstance.Get_OriginNormal(v_RTRay.D)
			' Unlike the plain path, the local ray keeps the caller's ray type.
			Dim localRay As New Ray(l, v, v_RTRay.Type)

			Dim PXInvDirection, PYInvDirection, PZInvDirection As Single

			If (v.X <> 0) Then
				PXInvDirection = 1.0F / v.X
			End If
			If (v.Y <> 0) Then
				PYInvDirection = 1.0F / v.Y
			End If
			If (v.Z <> 0) Then
				PZInvDirection = 1.0F / v.Z
			End If

			'List coll
			Dim coll As List(Of Int32)
			If (RTParameters.Octree) Then
				g_Time_Traversal.Start()
				coll = m_OcTree.Traversal(localRay)
				g_Time_Traversal.[Stop]()
			Else
				' Without the octree, a ray that misses the octree root bound returns at once;
				' otherwise every id in m_PolyListID is a candidate.
				If (Not (m_OcTree.Root.Bound.RT_CheckAlignBox(l.X, l.Y, l.Z, PXInvDirection, PYInvDirection, PZInvDirection))) Then
					Return Intersect
				End If
				coll = m_PolyListID
			End If

			If (coll.Count > 0) Then
				' Sorting makes repeated ids adjacent for the skip below; on the non-octree path
				' this sorts m_PolyListID itself in place.
				coll.Sort()

				Dim Lastpolyfound As Integer = -1
				Dim PolyBox As BoundingBox = BoundingBox.Default

				Dim poly As Integer = -1
				For i As Integer = 0 To coll.Count - 1

					poly = coll(i)

					If (Lastpolyfound = poly) Then
						Continue For
					End If

					Lastpolyfound = poly

					' Block indices of corners B and C in the smooth-normal array, laid out as in
					' the plain path.
					SubHD = m_PoligonCount + 1 + Lastpolyfound
					SubHDD = 2 * (m_PoligonCount + 1) + Lastpolyfound


					'TEST BOUNDING BOX
					PolyBox = m_BoundingPoligons(Lastpolyfound)
					If (Not localRay.RT_CheckAlignBox(PolyBox.XMin, PolyBox.YMin, PolyBox.ZMin, PolyBox.XMax, PolyBox.YMax, PolyBox.ZMax)) Then
						Continue For
					End If

					Dim PP1 As Int32 = m_N3DPoligons(Lastpolyfound).IVA
					Dim PP2 As Int32 = m_N3DPoligons(Lastpolyfound).IVB
					Dim PP3 As Int32 = m_N3DPoligons(Lastpolyfound).IVC

					' The face normal, corner positions and corner smooth normals are widened to
					' double precision for the displacement search.
					Dim TriIntersect As IntersectionPoint = TriangleIntersect(Lastpolyfound, coll, objInstance, RTParameters.ViewPort, localRay, PolyBox, CType(m_N3DNormalsNative(Lastpolyfound), Point3DDouble), PP1, PP2, PP3, CType(m_N3DVerticesNative(PP1), Point3DDouble), CType(m_N3DVerticesNative(PP2), Point3DDouble), CType(m_N3DVerticesNative(PP3), Point3DDouble), CType(m_N3DNormalsSmoothNative(Lastpolyfound), Point3DDouble), CType(m_N3DNormalsSmoothNative(SubHD), Point3DDouble), CType(m_N3DNormalsSmoothNative(SubHDD), Point3DDouble))

					If (TriIntersect.IntersectionCount > 0) Then
						' Distance is recomputed from the returned point to the world-space origin
						' before comparing, replacing whatever TriangleIntersect set.
						TriIntersect.Distance = (TriIntersect.P - v_RTRay.O).Length
						If (TriIntersect.Distance < Intersect.Distance) Then
							Intersect = TriIntersect
							Intersect.SubIndex = Lastpolyfound
						End If
					End If

				Next
			End If

		Catch ex As ThreadAbortException
		Catch ex As System.Exception
			Throw New System.Exception(Msg & " -> " & ex.Message)
		End Try

		Return Intersect

	End Function

#Region "Displacement Intersect"

	''' <summary>
	''' Traces the ray against one triangle displaced along its interpolated normals. The triangle
	''' is split into t_Strength subdivisions per edge, giving cells indexed by integer barycentric
	''' triples (X, Y, Z). The method finds the cells where the ray enters and leaves the slab
	''' between the two shells, then walks from the entry cell across shared edges, testing each
	''' displaced cell triangle. It returns IntersectDefault (IntersectionCount 0) when no cell is
	''' hit or the walk leaves the triangle.
	''' </summary>
	Private Function TriangleIntersect(ByVal Po As Integer, ByVal colFounds As List(Of Int32), ByVal objInstance As BaseInstance, ByVal objViewport As Viewport, ByVal v_RTRay As Ray, ByVal PolyBBOX As BoundingBox, ByVal normalizedNormal As Point3DDouble, ByVal IVA As Integer, ByVal IVB As Integer, ByVal IVC As Integer, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal p3 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble, ByVal n3 As Point3DDouble) As IntersectionPoint

		normalizedNormal.Normalize()

		n1.Normalize()
		n2.Normalize()
		n3.Normalize()

		Dim IntersectDefault As New IntersectionPoint(Me)
		IntersectDefault.IntersectionCount = 0
		IntersectDefault.Distance = RT_MaxLenght

		' All normals are negated after normalizing, so positive displacement values push along
		' the reverse of the stored normals.
		normalizedNormal = -normalizedNormal

		n1 = -n1
		n2 = -n2
		n3 = -n3

		' ts is the barycentric width of one cell; t_Strength also bounds every cell index below.
		Dim t_Strength As Integer = m_DisplacementSubdivLevels
		Dim ts As Double = (1.0 / t_Strength)

		' Entry (Min) and exit (Max) cell indices stay -1 until found. MinT and MaxT hold the
		' nearest and farthest shell distances seen.
		Dim t_MinIndexX As Integer = -1
		Dim t_MinIndexY As Integer = -1
		Dim t_MinIndexZ As Integer = -1

		Dim t_MaxIndexX As Integer = -1
		Dim t_MaxIndexY As Integer = -1
		Dim t_MaxIndexZ As Integer = -1

		Dim t_LastChangeSide As Integer = -1

		Dim MinT As Double = 1.0E+30
		Dim MaxT As Double = -1.0E+30

		' Outer and inner shell offsets, with max capped at 1 and min at -1. Example: offset 0,
		' scale 2, max 0.5 and min -3 give Offset = 0.5 * 2 = 1 and Negative = -1 * 2 = -2.
		Dim Offset As Double = m_DisplacementOffset + (Math.Min(CDbl(m_DisplacementMax), 1.0) * m_DisplacementScale)
		Dim Negative As Double = m_DisplacementOffset + (Math.Max(CDbl(m_DisplacementMin), -1.0) * m_DisplacementScale)

		Dim the_Loops As Integer = 0

		' Outer cap: the triangle pushed by Offset along each corner normal.
		Dim t_v1 As Point3DDouble = p1 + Offset * n1
		Dim t_v2 As Point3DDouble = p2 + Offset * n2
		Dim t_v3 As Point3DDouble = p3 + Offset * n3

		Dim reuse_1 As Point3DDouble = t_v2 - t_v1
		Dim reuse_2 As Point3DDouble = t_v3 - t_v1

		Dim ttt As Double
		Dim uuu As Double
		Dim ttt_gamma As Double
		Dim dist_point_centerPat As Double

		' intersectTri returns the hit's barycentric coordinates and distance. Each coordinate
		' maps to a cell index by floor(b * t_Strength), clamped so b = 1 stays in the last cell.
		' With t_Strength 4, b = 0.6 gives 2 and b = 1.0 gives 3.
		If (intersectTri(v_RTRay, PolyBBOX, t_v1, t_v2, t_v3, reuse_1, reuse_2, uuu, ttt, ttt_gamma, dist_point_centerPat, 0, 0, False)) Then
			' the_Loops counts cap hits.
			the_Loops += 1
			If (dist_point_centerPat < MinT) Then

				MinT = dist_point_centerPat
				t_MinIndexX = Math.Min(CInt(Math.Floor((uuu * t_Strength))), t_Strength - 1)
				t_MinIndexY = Math.Min(CInt(Math.Floor((ttt * t_Strength))), t_Strength - 1)
				t_MinIndexZ = Math.Min(CInt(Math.Floor((ttt_gamma * t_Strength))), t_Strength - 1)

			End If

			If (dist_point_centerPat > MaxT) Then

				MaxT = dist_point_centerPat

				t_MaxIndexX = Math.Min(CInt(Math.Floor((uuu * t_Strength))), t_Strength - 1)
				t_MaxIndexY = Math.Min(CInt(Math.Floor((ttt * t_Strength))), t_Strength - 1)
				t_MaxIndexZ = Math.Min(CInt(Math.Floor((ttt_gamma * t_Strength))), t_Strength - 1)

			End If
		End If


		' Inner cap, pushed by Negative; a ray that hits both caps has its entry and exit cells
		' settled here.
		t_v1 = p1 + Negative * n1
		t_v2 = p2 + Negative * n2
		t_v3 = p3 + Negative * n3

		reuse_1 = t_v2 - t_v1
		reuse_2 = t_v3 - t_v1

		If (intersectTri(v_RTRay, PolyBBOX, t_v1, t_v2, t_v3, reuse_1, reuse_2, uuu, ttt, ttt_gamma, dist_point_centerPat, 0, 0, False)) Then
			the_Loops += 1
			If (dist_point_centerPat < MinT) Then

				MinT = dist_point_centerPat
				t_MinIndexX = Math.Min(CInt(Math.Floor((uuu * t_Strength))), t_Strength - 1)
				t_MinIndexY = Math.Min(CInt(Math.Floor((ttt * t_Strength))), t_Strength - 1)
				t_MinIndexZ = Math.Min(CInt(Math.Floor((ttt_gamma * t_Strength))), t_Strength - 1)

			End If

			If (dist_point_centerPat > MaxT) Then

				MaxT = dist_point_centerPat
				t_MaxIndexX = Math.Min(CInt(Math.Floor((uuu * t_Strength))), t_Strength - 1)
				t_MaxIndexY = Math.Min(CInt(Math.Floor((ttt * t_Strength))), t_Strength - 1)
				t_MaxIndexZ = Math.Min(CInt(Math.Floor((ttt_gamma * t_Strength))), t_Strength - 1)

			End If
		End If

		' With at most one cap hit, the ray enters or leaves through a side wall. Each edge is
		' extruded between the shells into a bilinear patch. A wall hit sets one index to 0 and
		' derives the other two from l_T so that they add up to t_Strength - 1: edge p1-p2 gives Z
		' 0, p2-p3 gives X 0, and p3-p1 gives Y 0.
		If (the_Loops <= 1) Then

			'LATO 1
			Dim sub_loops As Integer = 0
			Dim iA As Point3DDouble = p1 + Negative * n1
			Dim iB As Point3DDouble = p2 + Negative * n2
			Dim oA As Point3DDouble = p1 + Offset * n1
			Dim oB As Point3DDouble = p2 + Offset * n2

			Dim Patch As New BilinearPatch(iA, oA, iB, oB)
			Dim l_S_ As Double
			Dim l_T As Double
			Dim l_Dist_ As Double

			If (Patch.RayPatchIntersection(v_RTRay, l_T, l_S_, l_Dist_)) Then

				sub_loops += 1
				If (l_Dist_ < MinT) Then
					MinT = l_Dist_
					t_MinIndexY = Math.Min(CInt(Math.Floor((l_T * t_Strength))), t_Strength - 1)
					t_MinIndexZ = 0
					t_MinIndexX = (t_Strength - 1) - t_MinIndexY
					' t_LastChangeSide records the wall the entry cell was reached through, which
					' tells the walk which cell edge the ray crossed.
					t_LastChangeSide = 1
				End If
				If (l_Dist_ > MaxT) Then
					MaxT = l_Dist_
					t_MaxIndexY = Math.Min(CInt(Math.Floor((l_T * t_Strength))), t_Strength - 1)
					t_MaxIndexZ = 0
					t_MaxIndexX = (t_Strength - 1) - t_MaxIndexY
				End If

			End If

			'LATO2
			iA = p2 + Negative * n2
			iB = p3 + Negative * n3
			oA = p2 + Offset * n2
			oB = p3 + Offset * n3
			Patch = New BilinearPatch(iA, oA, iB, oB)

			If (Patch.RayPatchIntersection(v_RTRay, l_T, l_S_, l_Dist_)) Then

				sub_loops += 1
				If (l_Dist_ < MinT) Then
					MinT = l_Dist_
					t_MinIndexX = 0
					t_MinIndexZ = Math.Min(CInt(Math.Floor((l_T * t_Strength))), t_Strength - 1)
					t_MinIndexY = (t_Strength - 1) - t_MinIndexZ
					t_LastChangeSide = 2
				End If
				If (l_Dist_ > MaxT) Then
					MaxT = l_Dist_
					t_MaxIndexX = 0
					t_MaxIndexZ = Math.Min(CInt(Math.Floor((l_T * t_Strength))), t_Strength - 1)
					t_MaxIndexY = (t_Strength - 1) - t_MaxIndexZ
				End If

			End If

			' The third wall is tested only when the first two gave at most one hit; a hit on it
			' is not counted in sub_loops.
			If (sub_loops <= 1) Then

				'LATO3
				iA = p3 + Negative * n3
				iB = p1 + Negative * n1
				oA = p3 + Offset * n3
				oB = p1 + Offset * n1
				Patch = New BilinearPatch(iA, oA, iB, oB)

				If (Patch.RayPatchIntersection(v_RTRay, l_T, l_S_, l_Dist_)) Then

					If (l_Dist_ < MinT) Then
						MinT = l_Dist_
						t_MinIndexX = Math.Min(CInt(Math.Floor((l_T * t_Strength))), t_Strength - 1)
						t_MinIndexY = 0
						t_MinIndexZ = (t_Strength - 1) - t_MinIndexX
						t_LastChangeSide = 3
					End If

					If (l_Dist_ > MaxT) Then
						MaxT = l_Dist_
						t_MaxIndexX = Math.Min(CInt(Math.Floor((l_T * t_Strength))), t_Strength - 1)
						t_MaxIndexY = 0
						t_MaxIndexZ = (t_Strength - 1) - t_MaxIndexX
					End If

				End If
			End If
		End If

		' No entry cell means the ray missed the displacement volume.
		If ((Not (t_MinIndexX >= 0 And t_MinIndexY >= 0 And t_MinIndexZ >= 0))) Then
			Return IntersectDefault
		End If

		Dim minX, minY, minZ, maxX, maxY, maxZ, lastX, lastY, lastZ As Double
		Dim pMinX, pMinY, pMinZ As Point3DDouble

		' Cells come in two orientations. When X+Y+Z = t_Strength - 1, the corners (weights of p1,
		' p2, p3 times ts) are (X+1,Y,Z), (X,Y+1,Z) and (X,Y,Z+1); otherwise they are (X+1,Y,Z+1),
		' (X+1,Y+1,Z) and (X,Y+1,Z+1). With t_Strength 2, cell (0,0,1) spans (0.5,0,0.5),
		' (0,0.5,0.5), (0,0,1), and cell (0,0,0) is the middle triangle.
		If ((t_MinIndexX + t_MinIndexY + t_MinIndexZ) = (t_Strength - 1)) Then
			minX = (t_MinIndexX + 1) * ts
			minY = (t_MinIndexY) * ts
			minZ = (t_MinIndexZ) * ts
			maxX = (t_MinIndexX) * ts
			maxY = (t_MinIndexY + 1) * ts
			maxZ = (t_MinIndexZ) * ts
			lastX = (t_MinIndexX) * ts
			lastY = (t_MinIndexY) * ts
			lastZ = (t_MinIndexZ + 1) * ts
		Else
			minX = (t_MinIndexX + 1) * ts
			minY = (t_MinIndexY) * ts
			minZ = (t_MinIndexZ + 1) * ts
			maxX = (t_MinIndexX + 1) * ts
			maxY = (t_MinIndexY + 1) * ts
			maxZ = (t_MinIndexZ) * ts
			lastX = (t_MinIndexX) * ts
			lastY = (t_MinIndexY + 1) * ts
			lastZ = (t_MinIndexZ + 1) * ts
		End If

		' Each corner gets a normal blended from n1..n3 with the same weights and then normalized,
		' plus an undisplaced position from p1..p3. GetDisplacedP turns these into the corner the
		' ray is tested against.
		pMinX = n1 * minX + n2 * minY + n3 * minZ
		Dim nMinX As Point3DDouble = pMinX.NormalizeFun()
		pMinY = n1 * maxX + n2 * maxY + n3 * maxZ
		Dim nMinY As Point3DDouble = pMinY.NormalizeFun()
		pMinZ = n1 * lastX + n2 * lastY + n3 * lastZ
		Dim nMinZ As Point3DDouble = pMinZ.NormalizeFun()

		t_v1 = p1 * minX + p2 * minY + p3 * minZ
		t_v2 = p1 * maxX + p2 * maxY + p3 * maxZ
		t_v3 = p1 * lastX + p2 * lastY + p3 * lastZ

		Dim pointInsideCP1 As Point3DDouble = GetDisplacedP(objInstance, objViewport, t_v1, nMinX)
		Dim pointInsideCP2 As Point3DDouble = GetDisplacedP(objInstance, objViewport, t_v2, nMinY)
		Dim pointInsideCP3 As Point3DDouble = GetDisplacedP(objInstance, objViewport, t_v3, nMinZ)

		Dim intersectPlaneDistance As Double

		'##################################TEST INIZIALE################################################

		If (t_LastChangeSide < 0) Then

			' Entry through a cap: each cell edge gets a plane built by Point3DDouble.Multiply of
			' the edge vector and the face normal, and the nearest plane the ray hits picks side
			' 1, 2 or 3.
			Dim bestDistance As Double = 1.0E+30

			'CALCOLO L'INTERSEZIONE CON I TRE PIANI FORMATI DALL'ESTRUSIONE DEL POLIGONO 
			'DAL VALORE DI OFFSET AL VALORE DI MIN VALUE
			Dim pp1 As Point3DDouble = t_v2 - t_v1
			Dim pp2 As Point3DDouble = Point3DDouble.Multiply(pp1, normalizedNormal)

			If (intersectPlane(v_RTRay, t_v1, pp2, intersectPlaneDistance)) Then
				If (intersectPlaneDistance < bestDistance) Then bestDistance = intersectPlaneDistance : t_LastChangeSide = 1
			End If

			pp1 = t_v3 - t_v2
			pp2 = Point3DDouble.Multiply(pp1, normalizedNormal)
			If (intersectPlane(v_RTRay, t_v2, pp2, intersectPlaneDistance)) Then
				If (intersectPlaneDistance < bestDistance) Then bestDistance = intersectPlaneDistance : t_LastChangeSide = 2
			End If

			pp1 = t_v1 - t_v3
			pp2 = Point3DDouble.Multiply(pp1, normalizedNormal)
			If (intersectPlane(v_RTRay, t_v3, pp2, intersectPlaneDistance)) Then
				If (intersectPlaneDistance < bestDistance) Then bestDistance = intersectPlaneDistance : t_LastChangeSide = 3
			End If

		End If

		' Corners are rotated so the crossed edge always lies between corners 1 and 2, with corner
		' 3 opposite it. Side 2 moves old corners (2, 3, 1) into slots 1..3, and side 3 moves (3,
		' 1, 2). The starting label depends on the side and the cell orientation. If no side was
		' found, the label stays iminus and t_LastChangeSide becomes -2.
		Dim tempLastChangeSide As LastChange = LastChange.iminus
		If (t_LastChangeSide > 0) Then
			Select Case t_LastChangeSide
				Case 1
					'iminus
					If (t_MinIndexX + t_MinIndexY + t_MinIndexZ) = (t_Strength - 1) Then
						tempLastChangeSide = LastChange.kplus
					Else
						tempLastChangeSide = LastChange.iminus
					End If
				Case 2
					Swap(pointInsideCP1, pointInsideCP2)
					Swap(nMinX, nMinY)
					Swap(minX, maxX)
					Swap(minY, maxY)
					Swap(minZ, maxZ)
					Swap(pointInsideCP2, pointInsideCP3)
					Swap(nMinY, nMinZ)
					Swap(maxX, lastX)
					Swap(maxY, lastY)
					Swap(maxZ, lastZ)

					If (t_MinIndexX + t_MinIndexY + t_MinIndexZ) = (t_Strength - 1) Then
						tempLastChangeSide = LastChange.iplus
					Else
						tempLastChangeSide = LastChange.jminus
					End If
				Case 3
					Swap(pointInsideCP2, pointInsideCP3)
					Swap(nMinY, nMinZ)
					Swap(maxX, lastX)
					Swap(maxY, lastY)
					Swap(maxZ, lastZ)
					Swap(pointInsideCP1, pointInsideCP2)
					Swap(nMinX, nMinY)
					Swap(minX, maxX)
					Swap(minY, maxY)
					Swap(minZ, maxZ)
					If (t_MinIndexX + t_MinIndexY + t_MinIndexZ) = (t_Strength - 1) Then
						tempLastChangeSide = LastChange.jplus
					Else
						tempLastChangeSide = LastChange.kminus
					End If
				Case Else
					Return IntersectDefault
			End Select
		Else
			t_LastChangeSide = -2
		End If

		Dim bIntersectFound As Boolean = False

		Dim foundIndexX, foundIndexY, foundIndexZ As Integer
		Dim foundA, foundB, foundC, foundS1, foundS2 As Point3DDouble
		Dim foundV, foundTT, foundU As Double

		' The walk runs at most 2 * t_Strength + 1 steps; each step tests the current displaced
		' cell, then moves across one of the edges at corner 3.
		For y As Integer = 0 To (t_Strength * 2)

			Dim s1, s2 As Point3DDouble
			Dim tt, v, u, t As Double

			'AVVIO DEL CONTROLLO DELLO STAGE SUCCESSIVO

			tt = 0.0
			t = 0.0
			v = 0.0
			u = 0.0

			s1 = pointInsideCP2 - pointInsideCP1
			s2 = pointInsideCP3 - pointInsideCP1

			' A hit overwrites any earlier one, so the most recent cell hit is the one reported.
			If (intersectTri(v_RTRay, PolyBBOX, pointInsideCP1, pointInsideCP2, pointInsideCP3, s1, s2, v, tt, u, t, 0, 0, False)) Then

				bIntersectFound = True

				foundIndexX = t_MinIndexX
				foundIndexY = t_MinIndexY
				foundIndexZ = t_MinIndexZ
				foundA = pointInsideCP1
				foundB = pointInsideCP2
				foundC = pointInsideCP3
				foundV = v
				foundTT = tt
				foundU = u
				foundS1 = s1
				foundS2 = s2

			End If


			' The walk ends at the exit cell. It returns the recorded hit through
			' getDisplacementIntersectPoint if there is one, and no hit otherwise.
			Dim same_I As Boolean = (t_MinIndexX = t_MaxIndexX)
			Dim same_J As Boolean = (t_MinIndexY = t_MaxIndexY)
			Dim same_K As Boolean = (t_MinIndexZ = t_MaxIndexZ)

			If (same_I And same_J And same_K) Then

				If (bIntersectFound) Then

					Return getDisplacementIntersectPoint(Po, colFounds, objInstance, objViewport, v_RTRay, t_Strength, ts, IVA, IVB, IVC, p1, p2, p3, n1, n2, n3, foundIndexX, foundIndexY, foundIndexZ, foundA, foundB, foundC, foundV, foundTT, foundU, foundS1, foundS2)

				Else
					Return IntersectDefault
				End If

			End If

			'Facile individuazione di quale stage scegliere

			Dim random As Point3DDouble = CType(v_RTRay.O, Point3DDouble) - pointInsideCP3
			Dim random2 As Point3DDouble = Point3DDouble.Multiply(nMinZ, random)

			Dim dot As Double = random2.DOT(CType(v_RTRay.D, Point3DDouble))

			Dim should_KCut As Boolean = (dot > 0)

			If (should_KCut) Then
				pointInsideCP1 = pointInsideCP3
				minY = lastY
				minZ = lastZ
			Else
				pointInsideCP2 = pointInsideCP3
				maxY = lastY
				maxZ = lastZ
			End If

			' The label is advanced by 1 for a K cut and by 5 otherwise before Mod2 with 6; the
			' new label names the index that moves and its direction.
			tempLastChangeSide = CType(Mod2(CType(tempLastChangeSide, Integer) + If(should_KCut, 1, 5), 6), LastChange)

			' Each label shifts one cell index by one and sets the Y and Z weights of the new far
			' corner. An index leaving 0..t_Strength - 1 means the ray left the triangle, which
			' gives no hit.
			Select Case tempLastChangeSide
				Case LastChange.iminus
					t_MinIndexX -= 1
					If (t_MinIndexX < 0) Then
						Return IntersectDefault
					End If
					lastY = (t_MinIndexY + 1) * ts
					lastZ = (t_MinIndexZ + 1) * ts
				Case LastChange.iplus
					t_MinIndexX += 1
					If (t_MinIndexX >= t_Strength) Then
						Return IntersectDefault
					End If
					lastY = t_MinIndexY * ts
					lastZ = t_MinIndexZ * ts
				Case LastChange.jminus
					t_MinIndexY -= 1
					If (t_MinIndexY < 0) Then
						Return IntersectDefault
					End If
					lastY = t_MinIndexY * ts
					lastZ = (t_MinIndexZ + 1) * ts
				Case LastChange.jplus
					t_MinIndexY += 1
					If (t_MinIndexY >= t_Strength) Then
						Return IntersectDefault
					End If
					lastY = (t_MinIndexY + 1) * ts
					lastZ = t_MinIndexZ * ts
				Case LastChange.kminus
					t_MinIndexZ -= 1
					If (t_MinIndexZ < 0) Then
						Return IntersectDefault
					End If
					lastY = (t_MinIndexY + 1) * ts
					lastZ = t_MinIndexZ * ts
				Case LastChange.kplus
					t_MinIndexZ += 1
					If (t_MinIndexZ >= t_Strength) Then
						Return IntersectDefault
					End If
					lastY = t_MinIndexY * ts
					lastZ = (t_MinIndexZ + 1) * ts
				Case Else
					Return IntersectDefault
			End Select

			' The X weight follows from the other two because the weights sum to 1.
			lastX = 1.0 - lastY - lastZ

			t_v3 = p1 * lastX + p2 * lastY + p3 * lastZ
			Dim tt_nMinZ As Point3DDouble = (n1 * lastX + n2 * lastY + n3 * lastZ)
			nMinZ = tt_nMinZ.NormalizeFun()

			' Only corner 3 is rebuilt on each step; corners 1 and 2 are carried over as the
			' shared edge.
			pointInsideCP3 = GetDisplacedP(objInstance, objViewport, t_v3, nMinZ)

		Next

		' Running out of steps before reaching the exit cell gives no hit, even if a cell was hit
		' along the way.
		Return IntersectDefault

	End Function

#End Region


#End Region

End Class
End Namespace
