' Renders a mesh instance into a viewport by interpolating camera-space position, normal and UV
' across each triangle pixel by pixel, and also feeds polygon depth sorting and ray intersection.
' Phong and PhongTransparent copy viewport, camera and instance state into shared fields, then,
' for each polygon, transform it, project it and hand it to RenderPoly_Phong. RenderPoly_Phong
' walks the three edges with ScanLine_Phong to fill the per-row ScanPhong table, then steps along
' each row, depth-testing and asking the material for a color. Fields such as m_ClipArea,
' m_Buffer, m_ZBuffer and m_P3Transformed must be set by an entry method before any inner routine
' runs, and are shared by every polygon of the call.
Imports BELSAZO.Undo

Imports BELSAZO.Instance
Imports BELSAZO.Generics
Imports BELSAZO.Light
Imports BELSAZO.Map
Imports BELSAZO.Texture
Imports BELSAZO.Primitive
Imports BELSAZO.Vectors
Imports BELSAZO.Color
Imports BELSAZO.SerializationInfo

Namespace Shape

	Partial Public Class Mesh
		Inherits BaseShape
		Implements IParentPrimitive
		Implements IMeshAttributes

		Implements IUndo(Of UndoAction)

#Region "Phong"
		''' <summary>
		''' Opaque pass for one instance: caches viewport and camera state, then draws each polygon
		''' that passes the visibility, backface and screen-bounds checks with its own material.
		''' </summary>
		Public Overrides Sub Phong(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)
			' When the viewport asks for simplified shapes and one exists, the whole pass is
			' handed to it and none of the state below is touched.
			If objViewPort.UseSemplifyShape AndAlso m_SemplifyShape IsNot Nothing Then
				m_SemplifyShape.Phong(objInstance, objCamera, objViewPort, colLights)
				Exit Sub
			End If

			Dim arTransformation(2) As Single

			Try

				' An empty mesh returns before any field is written, so the previous render state
				' stays as it was.
				If m_N3DPoligons.Length <= 0 Then Exit Sub

				'Imposste le proprietà per il calcolo delle ombre
				m_CameraRender = objCamera

				'Stores instance parameters
				m_objInstance = objInstance
				m_objMaterial = objInstance.Material

				m_TransformMatrix = objInstance.TransformMatrix
				m_NormalTransformMatrix = objInstance.NormalTransformMatrix

				'Memorizza parametri Camera
				m_ClipArea = objViewPort.ClipArea
				' Right and Down become inclusive last-pixel indices; every later clip compare
				' uses <= and >= against them.
				m_ClipArea.Right = m_ClipArea.Right - 1
				m_ClipArea.Down = m_ClipArea.Down - 1
				' m_XBuffer is the byte stride of one color row, because color indices are built
				' as X * 3 + m_XBuffer * Y.
				m_XBuffer = objViewPort.XBuffer
				m_ScreenSize = objViewPort.ScreenSize

				m_Buffer = objViewPort.Buffer
				m_ZBuffer = objViewPort.ZBuffer

				m_bColorBuffer = objViewPort.GetBuffer
				m_sOffSet2D = objViewPort.OffSet2D

				m_ABufferAA = objViewPort.ABufferAA
				m_ABuffer = objViewPort.ABuffer
				m_sWeightABuffer = objViewPort.WeightABuffer

				m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
				m_Camera_TypeCamera = m_CameraRender.Type

				' Exposure is a power of two: Exposure 0 gives 1, and that skips the scaling step;
				' Exposure -1 gives 0.5.
				m_ExposurePrecalc = 2 ^ m_CameraRender.Exposure
				' Stores the reciprocal of the clamped gamma, e.g. gamma 2.2 gives about 0.4545; a
				' gamma of 0 is clamped to 0.1 and gives 10, so there is never a division by zero.
				m_GammaPrecalc = 1 / Clamp(m_CameraRender.Gamma, 0.1F, 100)

				' Factor that turns an accumulated ABuffer value back into the 0..1 range: with
				' weight 4, a stored 262140 reads back as 1.0.
				m_sTransparentWeightABuffer = (1.0F / 65535) / m_sWeightABuffer

				Dim iA As Int32
				Dim iPoly2D_Rect As New BoundingBox2D
				Dim iClip2D_Rect As New BoundingBox2D
				' Clip rectangle as a 2D box, used to drop polygons whose projected bounds miss
				' the viewport.
				With m_ClipArea
					iClip2D_Rect.XMin = .Left
					iClip2D_Rect.YMin = .Top
					iClip2D_Rect.XMax = .Right
					iClip2D_Rect.YMax = .Down
				End With
				m_Bound2D = BoundingBox.Default

				' -1 matches no polygon index, so the first PolyVisibleScanLine call always
				' transforms afresh rather than reusing a cached polygon.
				m_P3Transformed = -1

				'Memorizza parametri Istanza
				Dim lInstanceColor As New ColorF(objInstance.Color.ToColor(True))

				' One scanline record per screen row, indexed directly by Y from 0 to the
				' inclusive bottom row.
				ReDim ScanPhong(m_ClipArea.Down)

				m_P3Transformed = -1

				' With SimpleMaterial the instance material is dropped, so backface culling falls
				' back to True below.
				If objViewPort.SimpleMaterial Then
					m_objMaterial = Nothing
				End If

				Dim IntPnt As New IntersectionPoint(m_objInstance)

				' Culling is taken once from the instance material, not from the per-polygon
				' material chosen later in the loop.
				Dim bckCull As Boolean = True
				If m_objMaterial IsNot Nothing Then bckCull = m_objMaterial.BackfaceCulling

				' Set ScanLine Material parameters
				m_RenderSession.SetScanLineAttributes(objViewPort, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)

				' Stays all default when the mesh has no texture coordinates, so the interpolated
				' UVs are then zero.
				Dim UVstore(2) As PointF2D

				'Ciclo di rendering poligoni
				For iA = 0 To m_N3DPoligons.Length - 1
					'Check if poly is visible
					If PolyVisibleScanLine(iA, bckCull) = False Then Continue For

					'Projection
					Polygon3VectorsPerspective(iA)

					'Creates poly boundingbox
					iPoly2D_Rect = BoundingBox2D.Default
					' Projected bounds of the triangle; if they miss the clip box,
					' RenderPoly_Phong is not called at all.
					For i = 0 To 2
						iPoly2D_Rect.AddPoint(m_arP3VectorsPerspective(i).X, m_arP3VectorsPerspective(i).Y)
					Next
					'If not visible go to next poly
					If iClip2D_Rect.CheckBoxIntersection(iPoly2D_Rect) = False Then Continue For

					' Save SubIndex for ScanLine render
					m_RenderSession.SubIndex = iA

					' Retrieve UV Coord
					If m_TextureCoordsCount > 0 Then
						' Uses the separate UV index table when it covers this polygon; otherwise
						' the vertex indices double as UV indices, so UVs are then expected per
						' vertex.
						If m_PolyTextCoordCount >= iA Then
							UVstore(0) = m_N3DTextureCoords(m_PolyTextCoords(iA).IVA)
							UVstore(1) = m_N3DTextureCoords(m_PolyTextCoords(iA).IVB)
							UVstore(2) = m_N3DTextureCoords(m_PolyTextCoords(iA).IVC)
						Else
							UVstore(0) = m_N3DTextureCoords(m_N3DPoligons(iA).IVA)
							UVstore(1) = m_N3DTextureCoords(m_N3DPoligons(iA).IVB)
							UVstore(2) = m_N3DTextureCoords(m_N3DPoligons(iA).IVC)
						End If
					End If

					' The material can differ per polygon: it is queried through IntPnt with this
					' SubIndex, and g_DefaultMaterial stands in when none is returned.
					IntPnt.SubIndex = iA
					m_objMaterial = Me.Material(IntPnt)

					If m_objMaterial Is Nothing Then
						m_objMaterial = g_DefaultMaterial
					End If

					'Nuova funzione scanline
					m_RenderSession.Material = m_objMaterial

					' Arrays filled by PolyVisibleScanLine and Polygon3VectorsPerspective for
					' polygon iA: screen points, camera-space points and the three smooth normals.
					RenderPoly_Phong(False, m_arP3VectorsPerspective, m_arP3VectorsTransformation, m_arNormalSmoothTransformation, UVstore, colLights)

				Next

				' The camera reference is released on both the normal and the error path; errors
				' are rethrown wrapped in the project exception type.
				m_CameraRender = Nothing

			Catch ex As System.Exception

				m_CameraRender = Nothing
				Throw New Exception.Exception(ex)

			End Try
		End Sub

		''' <summary>
		''' Set brightness Of any pixel On x axis
		''' </summary>
		''' <param name="bTransparent"></param>
		''' <param name="P2D"></param>
		''' <remarks></remarks>
		Private Sub RenderPoly_Phong(ByVal bTransparent As Boolean, ByVal P2D() As Point2D, ByVal P3D() As Point3D, ByVal NS() As Point3D, ByVal UV() As PointF2D, ByRef arLights() As Instance.Light)
			' Fills one triangle: bounds-rejects it, builds per-row spans with ScanLine_Phong,
			' then steps each span pixel by pixel. bTransparent selects blending against the
			' transparent depth buffer instead of the opaque write.
			Dim ii As Int32

			Dim iX As Int32
			Dim i2DX1 As Int32
			Dim i2DX2 As Int32
			Dim iPixelCounter As Int32

			Dim sN1_X As Single
			Dim sN1_Y As Single
			Dim sN1_Z As Single

			Dim sN2_X As Single
			Dim sN2_Y As Single
			Dim sN2_Z As Single

			Dim sT1_X As Single
			Dim sT1_Y As Single

			Dim sT2_X As Single
			Dim sT2_Y As Single

			Dim sP1_X As Single
			Dim sP1_Y As Single
			Dim sP1_Z As Single

			Dim sP2_X As Single
			Dim sP2_Y As Single
			Dim sP2_Z As Single

			Dim Ui As ColorF

			Dim iColore As ColorF = ColorF.Zero

			Dim iWriteIndex As Int32
			Dim iReadIndex As Int32
			Dim iWY001 As Int32

			Dim iY2D_Y001 As Int32

			Dim sTmpX1 As Int32

			Dim sTmpN1_X As Single
			Dim sTmpN1_Y As Single
			Dim sTmpN1_Z As Single

			Dim sTmpP1_X As Single
			Dim sTmpP1_Y As Single
			Dim sTmpP1_Z As Single

			Dim sTmpT1_X As Single
			Dim sTmpT1_Y As Single

			Dim sTmp_dN_X As Single
			Dim sTmp_dN_Y As Single
			Dim sTmp_dN_Z As Single

			Dim sTmp_dP_X As Single
			Dim sTmp_dP_Y As Single
			Dim sTmp_dP_Z As Single

			Dim sTmp_dT_X As Single
			Dim sTmp_dT_Y As Single

			Dim sScreen2D(2) As Point2D

			' These locals share the caller's arrays; nothing here writes through them.
			sScreen2D = P2D

			' Integer Y extent of the three projected vertices; the X extent is computed only
			' after the Y test passes.
			Dim sTmp2D_MinY As Int32 = Int32.MaxValue
			Dim sTmp2D_MaxY As Int32 = -Int32.MaxValue
			For ii = 0 To 2
				If sTmp2D_MinY > sScreen2D(ii).Y Then sTmp2D_MinY = sScreen2D(ii).Y
				If sTmp2D_MaxY < sScreen2D(ii).Y Then sTmp2D_MaxY = sScreen2D(ii).Y
			Next

			' Triangles fully above or below the clip area are skipped before any row is touched.
			If Not (sTmp2D_MaxY < m_ClipArea.Top OrElse sTmp2D_MinY > m_ClipArea.Down) Then

				Dim sTmp2D_MinX As Int32 = Int32.MaxValue
				Dim sTmp2D_MaxX As Int32 = -Int32.MaxValue
				For ii = 0 To 2
					If sTmp2D_MinX > sScreen2D(ii).X Then sTmp2D_MinX = sScreen2D(ii).X
					If sTmp2D_MaxX < sScreen2D(ii).X Then sTmp2D_MaxX = sScreen2D(ii).X
				Next

				If Not (sTmp2D_MaxX < m_ClipArea.Left OrElse sTmp2D_MinX > m_ClipArea.Right) Then
					Dim sN3D(2) As Point3D
					sN3D = NS
					Dim sP3D(2) As Point3D
					sP3D = P3D

					' Only clipped rows are reset and filled, so ScanPhong is never indexed
					' outside 0..Down.
					If sTmp2D_MinY < m_ClipArea.Top Then sTmp2D_MinY = m_ClipArea.Top
					If sTmp2D_MaxY > m_ClipArea.Down Then sTmp2D_MaxY = m_ClipArea.Down

					' Sentinel values make the first edge that reaches a row set both its left and
					' right ends.
					For ii = sTmp2D_MinY To sTmp2D_MaxY
						ScanPhong(ii).X1 = Int32.MaxValue
						ScanPhong(ii).X2 = -Int32.MaxValue
					Next

					'P1-P2
					ScanLine_Phong(sScreen2D(0).X, _
					   sScreen2D(0).Y, _
					   sP3D(0).X, _
					   sP3D(0).Y, sP3D(0).Z, _
					   sN3D(0).X, _
					   sN3D(0).Y, _
					   sN3D(0).Z, _
					   UV(0).X, _
					   UV(0).Y, _
					   sScreen2D(1).X, _
					   sScreen2D(1).Y, _
					   sP3D(1).X, _
					   sP3D(1).Y, sP3D(1).Z, _
					   sN3D(1).X, _
					   sN3D(1).Y, _
					   sN3D(1).Z, _
					   UV(1).X, _
					   UV(1).Y, _
					   sTmp2D_MinY)

					'P2-P3
					ScanLine_Phong(sScreen2D(1).X, _
					   sScreen2D(1).Y, _
					   sP3D(1).X, _
					   sP3D(1).Y, sP3D(1).Z, _
					   sN3D(1).X, _
					   sN3D(1).Y, _
					   sN3D(1).Z, _
					   UV(1).X, _
					   UV(1).Y, _
					   sScreen2D(2).X, _
					   sScreen2D(2).Y, _
					   sP3D(2).X, _
					   sP3D(2).Y, sP3D(2).Z, _
					   sN3D(2).X, _
					   sN3D(2).Y, _
					   sN3D(2).Z, _
					   UV(2).X, _
					   UV(2).Y, _
					   sTmp2D_MinY)

					'P3-P1
					ScanLine_Phong(sScreen2D(2).X, _
					   sScreen2D(2).Y, _
					   sP3D(2).X, _
					   sP3D(2).Y, sP3D(2).Z, _
					   sN3D(2).X, _
					   sN3D(2).Y, _
					   sN3D(2).Z, _
					   UV(2).X, _
					   UV(2).Y, _
					   sScreen2D(0).X, _
					   sScreen2D(0).Y, _
					   sP3D(0).X, _
					   sP3D(0).Y, sP3D(0).Z, _
					   sN3D(0).X, _
					   sN3D(0).Y, _
					   sN3D(0).Z, _
					   UV(0).X, _
					   UV(0).Y, _
					   sTmp2D_MinY)

					' Each row now holds the leftmost and rightmost edge crossings, each with its
					' interpolated normal, point and UV.
					For iY2D_Y001 = sTmp2D_MinY To sTmp2D_MaxY

						With ScanPhong(iY2D_Y001)
							i2DX1 = .X1
							i2DX2 = .X2

							sN1_X = .N1X
							sN1_Y = .N1Y
							sN1_Z = .N1Z

							sN2_X = .N2X
							sN2_Y = .N2Y
							sN2_Z = .N2Z

							sP1_X = .P1X
							sP1_Y = .P1Y
							sP1_Z = .P1Z

							sP2_X = .P2X
							sP2_Y = .P2Y
							sP2_Z = .P2Z

							If m_TextureCoordsCount > 0 Then
								sT1_X = .T1X
								sT1_Y = .T1Y

								sT2_X = .T2X
								sT2_Y = .T2Y
							End If

						End With

						' Start of this row in the 3-byte-per-pixel color buffer.
						iWY001 = m_XBuffer * iY2D_Y001
						iPixelCounter = i2DX2 - i2DX1

						' Edges may leave the smaller X in slot 2; the swap exchanges all
						' attributes too, so every pixel walk goes left to right.
						If iPixelCounter < 0 Then
							Dim sTmpValue As Int32

							sTmpValue = i2DX1
							i2DX1 = i2DX2
							i2DX2 = sTmpValue

							Dim sTmp_N As Single

							sTmp_N = sN1_X
							sN1_X = sN2_X
							sN2_X = sTmp_N

							sTmp_N = sN1_Y
							sN1_Y = sN2_Y
							sN2_Y = sTmp_N

							sTmp_N = sN1_Z
							sN1_Z = sN2_Z
							sN2_Z = sTmp_N

							Dim sTmp_P As Single

							sTmp_P = sP1_X
							sP1_X = sP2_X
							sP2_X = sTmp_P

							sTmp_P = sP1_Y
							sP1_Y = sP2_Y
							sP2_Y = sTmp_P

							sTmp_P = sP1_Z
							sP1_Z = sP2_Z
							sP2_Z = sTmp_P

							If m_TextureCoordsCount > 0 Then
								Dim sTmp_T As Single

								sTmp_T = sT1_X
								sT1_X = sT2_X
								sT2_X = sTmp_T

								sTmp_T = sT1_Y
								sT1_Y = sT2_Y
								sT2_Y = sTmp_T
							End If

							iPixelCounter = i2DX2 - i2DX1

						End If

						If i2DX2 >= i2DX1 Then

							'Steps between p1 And i2DX2
							If iPixelCounter <> 0 Then

								'** Refers to X1 **
								sTmpX1 = i2DX1

								'** Refers to N1 **
								sTmpN1_X = sN1_X
								sTmpN1_Y = sN1_Y
								sTmpN1_Z = sN1_Z

								'** Refers to P1 **
								sTmpP1_X = sP1_X
								sTmpP1_Y = sP1_Y
								sTmpP1_Z = sP1_Z

								'** Refers to UV1 **
								sTmpT1_X = sT1_X
								sTmpT1_Y = sT1_Y

								' *** Crop
								Dim n As Single

								' Left crop moves the start along the span by the cut fraction.
								' Example: X1 = -10, X2 = 90, Left = 0 gives n = 90 / 100 = 0.9,
								' so the new start value lies 10% of the way from the old start to
								' the end.
								If i2DX1 < m_ClipArea.Left Then

									i2DX1 = m_ClipArea.Left
									n = (i2DX2 - i2DX1) / iPixelCounter

									sN1_X = sN2_X - (sN2_X - sN1_X) * n
									sN1_Y = sN2_Y - (sN2_Y - sN1_Y) * n
									sN1_Z = sN2_Z - (sN2_Z - sN1_Z) * n

									sP1_X = sP2_X - (sP2_X - sP1_X) * n
									sP1_Y = sP2_Y - (sP2_Y - sP1_Y) * n
									sP1_Z = sP2_Z - (sP2_Z - sP1_Z) * n

									If m_TextureCoordsCount > 0 Then
										sT1_X = sT2_X - (sT2_X - sT1_X) * n
										sT1_Y = sT2_Y - (sT2_Y - sT1_Y) * n
									End If

								End If

								' Right crop interpolates from the saved uncropped start, since
								' the left crop may already have changed sN1 and sP1. Example: X1
								' = 0, X2 = 100, Right = 79 gives n = 0.79.
								If i2DX2 > m_ClipArea.Right Then

									i2DX2 = m_ClipArea.Right
									n = (i2DX2 - sTmpX1) / iPixelCounter

									sN2_X = sTmpN1_X + (sN2_X - sTmpN1_X) * n
									sN2_Y = sTmpN1_Y + (sN2_Y - sTmpN1_Y) * n
									sN2_Z = sTmpN1_Z + (sN2_Z - sTmpN1_Z) * n

									sP2_X = sTmpP1_X + (sP2_X - sTmpP1_X) * n
									sP2_Y = sTmpP1_Y + (sP2_Y - sTmpP1_Y) * n
									sP2_Z = sTmpP1_Z + (sP2_Z - sTmpP1_Z) * n

									If m_TextureCoordsCount > 0 Then
										sT2_X = sTmpT1_X + (sT2_X - sTmpT1_X) * n
										sT2_Y = sTmpT1_Y + (sT2_Y - sTmpT1_Y) * n
									End If

								End If

								' A span cropped to one pixel would divide by zero, so the full
								' difference is used; only that one pixel is drawn anyway.
								If i2DX1 = i2DX2 Then
									sTmp_dN_X = sN2_X - sN1_X
									sTmp_dN_Y = sN2_Y - sN1_Y
									sTmp_dN_Z = sN2_Z - sN1_Z

									sTmp_dP_X = sP2_X - sP1_X
									sTmp_dP_Y = sP2_Y - sP1_Y
									sTmp_dP_Z = sP2_Z - sP1_Z

									If m_TextureCoordsCount > 0 Then
										sTmp_dT_X = sT2_X - sT1_X
										sTmp_dT_Y = sT2_Y - sT1_Y
									End If

								Else

									' Per-pixel increments over the cropped width, added after
									' each pixel at SkipPixel.
									Dim sInverseCounter As Single
									sInverseCounter = 1 / (i2DX2 - i2DX1)
									sTmp_dN_X = (sN2_X - sN1_X) * sInverseCounter
									sTmp_dN_Y = (sN2_Y - sN1_Y) * sInverseCounter
									sTmp_dN_Z = (sN2_Z - sN1_Z) * sInverseCounter

									sTmp_dP_X = (sP2_X - sP1_X) * sInverseCounter
									sTmp_dP_Y = (sP2_Y - sP1_Y) * sInverseCounter
									sTmp_dP_Z = (sP2_Z - sP1_Z) * sInverseCounter

									If m_TextureCoordsCount > 0 Then
										sTmp_dT_X = (sT2_X - sT1_X) * sInverseCounter
										sTmp_dT_Y = (sT2_Y - sT1_Y) * sInverseCounter
									End If

								End If

							ElseIf Not ((i2DX1 >= m_ClipArea.Left) And (i2DX2 <= m_ClipArea.Right)) Then
								' A one-pixel span is drawn only inside the clip area; the For
								' below then runs exactly once with the span's start values.
								Continue For

							End If

							' sP1, sN1 and sT1 hold the current pixel's values and are advanced by
							' the increments at the end of each step.
							For iX = i2DX1 To i2DX2

								' Depth buffers are addressed per pixel, not per byte, using the
								' screen width.
								iReadIndex = iY2D_Y001 * m_ScreenSize.X + iX

								' Transparent pixels must pass two tests: more than 40 above the
								' transparent depth, and in front of the opaque depth; the opaque
								' depth buffer is never written on this path.
								If bTransparent Then

									'OverWrite pixel only one time (When drawing transparent material) * bugfix
									If ZBufferTest(sP1_Z, m_ZBufferTransparent(iReadIndex)) And (sP1_Z > m_ZBuffer(iReadIndex)) Then
										' Set ScanLine parameters
										m_RenderSession.SetScanLinePoint(New Point3D(sP1_X, sP1_Y, sP1_Z), New Point3D(sN1_X, sN1_Y, sN1_Z), New PointF2D(sT1_X, sT1_Y))

										If m_ElabAlphaMap Then
											' A failed alpha check jumps to SkipPixel, so neither
											' depth nor color is written but interpolation still
											' advances.
											If CheckAlpha(m_RenderSession) = False Then GoTo SkipPixel
										End If

										' *** Update ZBuffer ***
										If m_TestZBuffer Then
											' Only the transparent depth is updated, and only when
											' m_TestZBuffer is set.
											m_ZBufferTransparent(iReadIndex) = sP1_Z
										End If

										'non aggiorna lo ZBuffer "Reale"
										If m_bColorBuffer Then

											' Channels are stored blue, green, red at offsets 0, 1
											' and 2.
											iWriteIndex = iX * 3 + iWY001

											' *** Reads Old Color from buffer
											If m_ABufferAA Then
												' The background under the pixel is read back from
												' whichever buffer this viewport accumulates into.
												iColore.R = m_ABuffer(iWriteIndex + 2) * m_sTransparentWeightABuffer
												iColore.G = m_ABuffer(iWriteIndex + 1) * m_sTransparentWeightABuffer
												iColore.B = m_ABuffer(iWriteIndex) * m_sTransparentWeightABuffer
											Else
												iColore.R = m_Buffer(iWriteIndex + 2) * (1.0F / 255)
												iColore.G = m_Buffer(iWriteIndex + 1) * (1.0F / 255)
												iColore.B = m_Buffer(iWriteIndex) * (1.0F / 255)
											End If

											' The stored color has gamma and exposure applied;
											' raising it to the gamma and dividing by the exposure
											' reverses them before blending. Example: precalc
											' 0.4545 means the stored value is raised to 2.2.
											If m_GammaPrecalc <> 1 Then
												iColore ^= (1 / m_GammaPrecalc)
											End If
											If m_ExposurePrecalc <> 1 Then
												iColore /= m_ExposurePrecalc
											End If

											' The material blends its surface over the background,
											' also receiving the opaque depth found at this pixel.
											Ui = m_RenderSession.Material.Get_SurfaceScanLineTransparent(m_RenderSession, m_ZBuffer(iReadIndex), iColore, arLights)

											' Exposure and gamma are applied again after blending,
											' in the same order as the opaque path.
											If m_ExposurePrecalc <> 1 Then
												Ui *= m_ExposurePrecalc
											End If
											If m_GammaPrecalc <> 1 Then
												Ui ^= m_GammaPrecalc
											End If

											If m_ABufferAA Then
												Ui.ToABuffer(m_ABuffer, m_sWeightABuffer, iWriteIndex)
											Else
												Ui.ToBMPBuffer(m_Buffer, iWriteIndex)
											End If

										End If
									End If

								Else

									' Opaque path: a larger Z wins the depth test.
									If sP1_Z > m_ZBuffer(iReadIndex) Then

										' Set ScanLine parameters
										m_RenderSession.SetScanLinePoint(New Point3D(sP1_X, sP1_Y, sP1_Z), New Point3D(sN1_X, sN1_Y, sN1_Z), New PointF2D(sT1_X, sT1_Y))

										If m_ElabAlphaMap Then
											If CheckAlpha(m_RenderSession) = False Then GoTo SkipPixel
										End If

										' *** Update ZBuffer ***
										If m_TestZBuffer Then
											' The depth write can be turned off through
											' m_TestZBuffer while the color is still written.
											m_ZBuffer(iReadIndex) = sP1_Z
										End If

										'non aggiorna lo ZBuffer "Reale"
										If m_bColorBuffer Then

											' Shading uses the point, normal and UV just set on
											' the render session for this pixel.
											Ui = m_RenderSession.Material.Get_SurfaceScanLine(m_RenderSession, arLights)
											'valore parziale
											'non scrive nell'AlphaBuffer ma il WriteIndex è lo stesso (si basa sulle XY)
											If m_ExposurePrecalc <> 1 Then
												Ui *= m_ExposurePrecalc
											End If
											If m_GammaPrecalc <> 1 Then
												Ui ^= m_GammaPrecalc
											End If

											If m_ABufferAA Then
												Ui.ToABuffer(m_ABuffer, m_sWeightABuffer, (iX * 3 + iWY001))
											Else
												Ui.ToBMPBuffer(m_Buffer, iX * 3 + iWY001)
											End If

										End If

									End If

								End If

' Reached after every pixel, including skipped ones, so the interpolation stays in step with iX.
SkipPixel:

								sP1_X = sP1_X + sTmp_dP_X
								sP1_Y = sP1_Y + sTmp_dP_Y
								sP1_Z = sP1_Z + sTmp_dP_Z

								sN1_X = sN1_X + sTmp_dN_X
								sN1_Y = sN1_Y + sTmp_dN_Y
								sN1_Z = sN1_Z + sTmp_dN_Z

								If m_TextureCoordsCount > 0 Then
									sT1_X = sT1_X + sTmp_dT_X
									sT1_Y = sT1_Y + sTmp_dT_Y
								End If

							Next
						End If

					Next
				End If
			End If
		End Sub

		''' <summary>
		''' Passes only when ZValue is more than 40 above the stored value; equal or closer values
		''' fail.
		''' </summary>
		Private Function ZBufferTest(ByVal ZValue As Single, ByVal ZBuffer As Single) As Boolean
			Dim n As Boolean = (ZValue > (ZBuffer + 40))
			Return n
		End Function

		''' <summary>
		''' Interpolazione normali e punti per ScanLine_Render
		''' </summary>
		''' <param name="X1"></param>
		''' <param name="Y1"></param>
		''' <param name="Pnt1X"></param>
		''' <param name="Pnt1Y"></param>
		''' <param name="Pnt1Z"></param>
		''' <param name="Nor1X"></param>
		''' <param name="Nor1Y"></param>
		''' <param name="Nor1Z"></param>
		''' <param name="X2"></param>
		''' <param name="Y2"></param>
		''' <param name="Pnt2X"></param>
		''' <param name="Pnt2Y"></param>
		''' <param name="Pnt2Z"></param>
		''' <param name="Nor2X"></param>
		''' <param name="Nor2Y"></param>
		''' <param name="Nor2Z"></param>
		''' <param name="PolyYStart"></param>
		''' <remarks></remarks>
		Private Sub ScanLine_Phong(ByVal X1 As Int32, _
								   ByVal Y1 As Int32, _
								   ByVal Pnt1X As Single, _
								   ByVal Pnt1Y As Single, _
								   ByVal Pnt1Z As Single, _
								   ByVal Nor1X As Single, _
								   ByVal Nor1Y As Single, _
								   ByVal Nor1Z As Single, _
								   ByVal T1X As Single, _
								   ByVal T1Y As Single, _
								   ByVal X2 As Int32, _
								   ByVal Y2 As Int32, _
								   ByVal Pnt2X As Single, _
								   ByVal Pnt2Y As Single, _
								   ByVal Pnt2Z As Single, _
								   ByVal Nor2X As Single, _
								   ByVal Nor2Y As Single, _
								   ByVal Nor2Z As Single, _
								   ByVal T2X As Single, _
								   ByVal T2Y As Single, _
								   ByRef PolyYStart As Int32)

			' Walks one edge top to bottom, one step per row, and widens each row's span in
			' ScanPhong with the edge's X and attributes. PolyYStart is the triangle's first
			' clipped row.
			Dim iX As Single
			Dim sNdX As Single
			Dim sNdY As Single
			Dim sNdZ As Single
			Dim sPdX As Single
			Dim sPdY As Single
			Dim sPdZ As Single
			Dim sTdX As Single
			Dim sTdY As Single
			Dim iY As Int32
			Dim sCounter As Single
			Dim iYFrom As Int32
			Dim iYTo As Int32
			Dim sTemp As Single

			Dim sTmp_dX As Single
			Dim sTmp_dN_X As Single
			Dim sTmp_dN_Y As Single
			Dim sTmp_dN_Z As Single
			Dim sTmp_dP_X As Single
			Dim sTmp_dP_Y As Single
			Dim sTmp_dP_Z As Single
			Dim sTmp_dT_X As Single
			Dim sTmp_dT_Y As Single

			' Orders the endpoints by Y, swapping every attribute with them; iX serves as the
			' temporary for the X swap.
			If Y2 < Y1 Then
				iY = Y1
				Y1 = Y2
				Y2 = iY
				iX = X1
				X1 = X2
				X2 = iX

				sTemp = Nor1X
				Nor1X = Nor2X
				Nor2X = sTemp

				sTemp = Nor1Y
				Nor1Y = Nor2Y
				Nor2Y = sTemp

				sTemp = Nor1Z
				Nor1Z = Nor2Z
				Nor2Z = sTemp

				sTemp = Pnt1X
				Pnt1X = Pnt2X
				Pnt2X = sTemp

				sTemp = Pnt1Y
				Pnt1Y = Pnt2Y
				Pnt2Y = sTemp

				sTemp = Pnt1Z
				Pnt1Z = Pnt2Z
				Pnt2Z = sTemp

				sTemp = T1X
				T1X = T2X
				T2X = sTemp

				sTemp = T1Y
				T1Y = T2Y
				T2Y = sTemp
			End If

			iX = X1
			sNdX = Nor1X
			sNdY = Nor1Y
			sNdZ = Nor1Z
			sPdX = Pnt1X
			sPdY = Pnt1Y
			sPdZ = Pnt1Z
			sTdX = T1X
			sTdY = T1Y

			' A horizontal edge uses whole differences instead of per-row steps; its loop then
			' covers at most one row.
			sCounter = Y2 - Y1
			If sCounter = 0 Then
				sTmp_dN_X = (Nor2X - Nor1X)
				sTmp_dN_Y = (Nor2Y - Nor1Y)
				sTmp_dN_Z = (Nor2Z - Nor1Z)

				sTmp_dP_X = Pnt2X - Pnt1X
				sTmp_dP_Y = Pnt2Y - Pnt1Y
				sTmp_dP_Z = Pnt2Z - Pnt1Z

				sTmp_dT_X = T2X - T1X
				sTmp_dT_Y = T2Y - T1Y
				sTmp_dX = (X2 - X1)

			Else
				sCounter = 1 / sCounter
				sTmp_dN_X = (Nor2X - Nor1X) * sCounter
				sTmp_dN_Y = (Nor2Y - Nor1Y) * sCounter
				sTmp_dN_Z = (Nor2Z - Nor1Z) * sCounter

				sTmp_dP_X = (Pnt2X - Pnt1X) * sCounter
				sTmp_dP_Y = (Pnt2Y - Pnt1Y) * sCounter
				sTmp_dP_Z = (Pnt2Z - Pnt1Z) * sCounter

				sTmp_dT_X = (T2X - T1X) * sCounter
				sTmp_dT_Y = (T2Y - T1Y) * sCounter
				sTmp_dX = (X2 - X1) * sCounter

			End If

			' An edge that starts below the triangle's first row skips its starting row, which is
			' already reached by the other edge through that vertex; X and attributes advance one
			' step to match.
			If Y1 > PolyYStart Then
				Y1 = Y1 + 1

				iX = X1 + sTmp_dX
				sNdX = sNdX + sTmp_dN_X
				sNdY = sNdY + sTmp_dN_Y
				sNdZ = sNdZ + sTmp_dN_Z

				sPdX = sPdX + sTmp_dP_X
				sPdY = sPdY + sTmp_dP_Y
				sPdZ = sPdZ + sTmp_dP_Z

				sTdX = sTdX + sTmp_dT_X
				sTdY = sTdY + sTmp_dT_Y

			End If

			' Rows above the clip area are skipped by advancing every value by the number of rows
			' cut. Example: Y1 = -5, Top = 0 gives 5 steps.
			If Y1 < m_ClipArea.Top Then

				iYFrom = m_ClipArea.Top

				Dim sTmpY1 As Single = Math.Abs((Y1 - iYFrom))

				iX = iX + sTmp_dX * sTmpY1
				sNdX = sNdX + sTmp_dN_X * sTmpY1
				sNdY = sNdY + sTmp_dN_Y * sTmpY1
				sNdZ = sNdZ + sTmp_dN_Z * sTmpY1

				sPdX = sPdX + sTmp_dP_X * sTmpY1
				sPdY = sPdY + sTmp_dP_Y * sTmpY1
				sPdZ = sPdZ + sTmp_dP_Z * sTmpY1

				sTdX = sTdX + sTmp_dT_X * sTmpY1
				sTdY = sTdY + sTmp_dT_Y * sTmpY1

			Else
				iYFrom = Y1

			End If

			' The walk ends at the lower endpoint or the clip bottom, whichever comes first.
			If Y2 > m_ClipArea.Down Then
				iYTo = m_ClipArea.Down
			Else
				iYTo = Y2
			End If

			' A crossing left of the row's current start replaces the left end; one right of the
			' current end replaces the right end. X is truncated to an integer here.
			For iY = iYFrom To iYTo
				If iX < ScanPhong(iY).X1 Then
					ScanPhong(iY).set_Values1(CInt(iX), sNdX, sNdY, sNdZ, sPdX, sPdY, sPdZ, sTdX, sTdY)
				End If

				If iX > ScanPhong(iY).X2 Then
					ScanPhong(iY).set_Values2(CInt(iX), sNdX, sNdY, sNdZ, sPdX, sPdY, sPdZ, sTdX, sTdY)
				End If

				iX = iX + sTmp_dX
				sNdX = sNdX + sTmp_dN_X
				sNdY = sNdY + sTmp_dN_Y
				sNdZ = sNdZ + sTmp_dN_Z
				sPdX = sPdX + sTmp_dP_X
				sPdY = sPdY + sTmp_dP_Y
				sPdZ = sPdZ + sTmp_dP_Z
				sTdX = sTdX + sTmp_dT_X
				sTdY = sTdY + sTmp_dT_Y
			Next
		End Sub
#End Region

#Region "Per sort poly"

		''' <summary>
		''' Appends every visible polygon of the instance to the caller's sort arrays. iCount, dMin
		''' and dMax carry over between calls, so the caller seeds them and keeps passing the same
		''' arrays.
		''' </summary>
		Public Overridable Sub get_PolygonsToRender(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef iCount As Int32, ByRef dMin As Single, ByRef dMax As Single, ByRef arDistance() As Single, ByRef arSortID() As tpSortPolygons)
			Try

				If m_N3DPoligons.Length <= 0 Then Exit Sub

				m_CameraRender = objCamera

				'Stores instance parameters
				m_objInstance = objInstance
				m_objMaterial = objInstance.Material

				m_TransformMatrix = objInstance.TransformMatrix
				m_NormalTransformMatrix = objInstance.NormalTransformMatrix

				m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
				m_Camera_TypeCamera = m_CameraRender.Type

				Dim iA As Int32
				Dim sTmpDist As Single

				Dim bBackfaceCulling As Boolean = True
				If m_objMaterial IsNot Nothing Then bBackfaceCulling = m_objMaterial.BackfaceCulling

				For iA = 0 To m_N3DPoligons.Length - 1
					If PolyVisibleScanLine(iA, bBackfaceCulling) = False Then Continue For

					Polygon3VectorsPerspective(iA)

					' iCount is raised before writing, so entries start at the caller's iCount +
					' 1.
					iCount = iCount + 1
					' Sort key is the mean camera-space Z of the three vertices.
					sTmpDist = (m_arP3VectorsTransformation(0).Z + _
								m_arP3VectorsTransformation(1).Z + _
								m_arP3VectorsTransformation(2).Z) * 0.3333333F

					' Grows the array to twice the needed index when full. Example: iCount 1 with
					' length 1 grows to length 3.
					If iCount > arDistance.Length - 1 Then
						ReDim Preserve arDistance(iCount * 2)
					End If

					If iCount > arSortID.Length - 1 Then
						ReDim Preserve arSortID(iCount * 2)
					End If

					arDistance(iCount) = sTmpDist
					arSortID(iCount).iPolygon = iA
					arSortID(iCount).iInstance = objInstance

					' Tracks the Z range of all keys added, across calls.
					If sTmpDist < dMin Then dMin = sTmpDist
					If sTmpDist > dMax Then dMax = sTmpDist

				Next

			Catch ex As System.Exception
				Throw New Exception.Exception(ex)

			End Try
		End Sub

#End Region

#Region "Transparent Render"

		''' <summary>
		''' Render transparent poly
		''' </summary>
		''' <param name="PolyIndexes"></param>
		''' <param name="objInstance"></param>
		''' <param name="objCamera"></param>
		''' <param name="objViewPort"></param>
		''' <remarks></remarks>
		Public Overloads Sub PhongTransparent(ByVal PolyIndexes() As Int32, ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport)

			' Transparent pass over the given polygon indices, which are drawn in array order
			' after the same state setup as Phong plus the transparent depth buffer and the scene
			' lights.
			If objViewPort.UseSemplifyShape AndAlso m_SemplifyShape IsNot Nothing Then
				m_SemplifyShape.PhongTransparent(PolyIndexes, objInstance, objCamera, objViewPort)
				Exit Sub
			End If
			Dim arLights() As Instance.Light = Nothing

			Try
				If m_N3DPoligons.Length <= 0 Then Exit Sub

				'Imposste le proprietà per il calcolo delle ombre
				m_CameraRender = objCamera

				'Stores instance parameters
				m_objInstance = objInstance
				m_objMaterial = objInstance.Material

				m_TransformMatrix = objInstance.TransformMatrix
				m_NormalTransformMatrix = objInstance.NormalTransformMatrix


				'Memorizza parametri Camera
				m_ClipArea = objViewPort.ClipArea
				m_ClipArea.Right = m_ClipArea.Right - 1
				m_ClipArea.Down = m_ClipArea.Down - 1
				m_XBuffer = objViewPort.XBuffer
				m_ScreenSize = objViewPort.ScreenSize

				m_Buffer = objViewPort.Buffer
				m_ZBuffer = objViewPort.ZBuffer
				' Depth buffer read and written by transparent pixels only.
				m_ZBufferTransparent = objViewPort.ZBufferTransparent

				m_bColorBuffer = objViewPort.GetBuffer
				m_sOffSet2D = objViewPort.OffSet2D

				m_ABufferAA = objViewPort.ABufferAA
				m_ABuffer = objViewPort.ABuffer
				m_sWeightABuffer = objViewPort.WeightABuffer


				m_Camera_HideBehindShapes = m_CameraRender.HideBehindShapes
				m_Camera_TypeCamera = m_CameraRender.Type

				m_ExposurePrecalc = 2 ^ m_CameraRender.Exposure
				m_GammaPrecalc = 1 / Clamp(m_CameraRender.Gamma, 0.1F, 100)

				If objViewPort.SimpleMaterial Then
					m_objMaterial = Nothing
				End If

				' Unlike Phong, the material is chosen once for the instance, with
				' g_DefaultMaterial as the fallback.
				If m_objMaterial Is Nothing Then
					m_objMaterial = g_DefaultMaterial
				End If

				' Set ScanLine Material parameters
				m_RenderSession.SetScanLineAttributes(objViewPort, m_objInstance.Parent.Parent, m_objInstance, m_objMaterial)

				'AntiAlias parameter
				m_sTransparentWeightABuffer = (1.0F / 65535) / m_sWeightABuffer

				m_Bound2D = BoundingBox.Default

				'Memorizza parametri Istanza
				Dim lInstanceColor As New ColorF(objInstance.Color.ToColor(True))

				ReDim ScanPhong(m_ClipArea.Down)

				m_P3Transformed = -1

				' Lights are taken from the instance's grandparent, the same object passed to
				' SetScanLineAttributes.
				arLights = Instance.Light.ToArray(objInstance.Parent.Parent.Lights)

				For p = 0 To PolyIndexes.Length - 1
					' The first out-of-range index ends the call, and no later index in the array
					' is drawn.
					If (PolyIndexes(p) < 0) Or (PolyIndexes(p) > m_N3DPoligons.Length) Then Exit Sub
					PhongTransparent(PolyIndexes(p), arLights)
				Next

				arLights = Nothing

				m_CameraRender = Nothing

			Catch ex As System.Exception

				m_CameraRender = Nothing

				If arLights IsNot Nothing Then
					arLights = Nothing
				End If

				Throw New Exception.Exception(ex)
			End Try

		End Sub

		''' <summary>
		''' Render transparent poly
		''' </summary>
		''' <param name="PolyIndex"></param>
		''' <param name="objInstance"></param>
		''' <param name="objCamera"></param>
		''' <param name="objViewPort"></param>
		''' <remarks></remarks>
		Public Overloads Sub PhongTransparent(ByVal PolyIndex As Int32, ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport)

			If objViewPort.UseSemplifyShape AndAlso m_SemplifyShape IsNot Nothing Then
				m_SemplifyShape.PhongTransparent(PolyIndex, objInstance, objCamera, objViewPort)
				Exit Sub
			End If

			Try

				' Wraps the single index in a one-element array so the array overload does all the
				' setup.
				Dim fArr(0) As Int32
				fArr(0) = PolyIndex

				PhongTransparent(fArr, objInstance, objCamera, objViewPort)

			Catch ex As System.Exception
				Throw New Exception.Exception(ex)
			End Try

		End Sub

		''' <summary>
		''' Render transaprent poly internal sub.
		''' </summary>
		''' <param name="PolyIndex"></param>
		''' <remarks></remarks>
		Private Overloads Sub PhongTransparent(ByVal PolyIndex As Int32, ByRef arLights() As Instance.Light)

			Try
				' Transforms directly, without PolyVisibleScanLine, so there is no behind, hidden
				' or backface test and no normal inversion for transparent polygons.
				PolygonTransformationScanLine(PolyIndex)
				Polygon3VectorsPerspective(PolyIndex)

				' Save SubIndex for ScanLine render
				m_RenderSession.SubIndex = PolyIndex

				Dim UVCoords(2) As PointF2D

				If m_TextureCoordsCount > 0 Then
					' Same UV choice as Phong: the UV index table when it covers this polygon,
					' otherwise the vertex indices.
					If m_PolyTextCoordCount > PolyIndex Then
						UVCoords(0) = m_N3DTextureCoords(m_PolyTextCoords(PolyIndex).IVA)
						UVCoords(1) = m_N3DTextureCoords(m_PolyTextCoords(PolyIndex).IVB)
						UVCoords(2) = m_N3DTextureCoords(m_PolyTextCoords(PolyIndex).IVC)
					Else
						UVCoords(0) = m_N3DTextureCoords(m_N3DPoligons(PolyIndex).IVA)
						UVCoords(1) = m_N3DTextureCoords(m_N3DPoligons(PolyIndex).IVB)
						UVCoords(2) = m_N3DTextureCoords(m_N3DPoligons(PolyIndex).IVC)
					End If
				End If

				RenderPoly_Phong(True, m_arP3VectorsPerspective, m_arP3VectorsTransformation, m_arNormalSmoothTransformation, UVCoords, arLights)

			Catch ex As System.Exception

				Throw New Exception.Exception(ex)
			End Try

		End Sub

#End Region

#Region "Trasformazioni"

		''' <summary>
		''' Returns whether polygon P3 is neither behind the camera nor hidden, transforming it
		''' first only when it is not the cached one.
		''' </summary>
		Private Overloads Function PolyVisibleScanLine(ByVal P3 As Int32, ByVal BackfaceCulling As Boolean) As Boolean


			' *****************************************************
			' *** Calcola se visibile il poligono P3 e memorizza
			' *** le trasformazioni condivise di vertici e normali
			' *** Rispetto alla PolyVisible aggiunge un controllo
			' *** sullo stato del P3 trasformato !!!
			' *****************************************************

			'P3 = indice poligono
			'BackfaceCulling = valore proprietà materiale

			Dim PolyBehindHidden As Boolean = False
			Dim PolygonVisible As Boolean = False
			Dim PolyTransformed As Boolean = False


			' The cache is keyed on m_P3Transformed; entry methods set it to -1 to force a fresh
			' transform.
			If m_P3Transformed <> P3 Then
				' Effettua le trasformazioni condivise dei vertici e delle normali
				PolygonTransformationScanLine(P3)
				PolyTransformed = True
			End If

			If Check_Behind() = False Then
				If Check_Hidden(PolyBehindHidden, BackfaceCulling) = False Then
					PolygonVisible = True
				End If
			End If

			' Normals are flipped only right after a fresh transform, so a repeated call for the
			' same cached polygon cannot flip them back.
			If PolyTransformed Then
				If PolyBehindHidden Then
					Dim iA As Int32
					For iA = 0 To 2
						m_arNormalSmoothTransformation(iA).Invert()
					Next
				End If
			End If

			Return PolygonVisible

		End Function

		'Per clonazioni

		Private Overloads Function PolygonTransformationScanLine(ByVal P3 As Int32) As Array

			' *** Calcolo delle trasformazioni OpenGL (Centralizzato!)
			' m_arNormalSmoothTransformation

			' *** Calcolo
			m_NormalTransformMatrix.VertexMultiply_3Vertices(m_N3DNormalsSmoothNative(P3), m_N3DNormalsSmoothNative(m_PoligonCount + 1 + P3), m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + P3), m_arNormalSmoothTransformation)
			' *** Calcolo
			m_arP3NormalTransformation = m_NormalTransformMatrix.VertexMultiply(m_N3DNormalsNative(P3))

			' *** Calcola le Trasformazioni dei Vertici
			m_TransformMatrix.VertexMultiply_3Vertices(m_N3DVerticesNative(m_N3DPoligons(P3).IVA), m_N3DVerticesNative(m_N3DPoligons(P3).IVB), m_N3DVerticesNative(m_N3DPoligons(P3).IVC), m_arP3VectorsTransformation)

			' *** Memorizzo lo stato della Trasformazione
			m_P3Transformed = P3

			' Smooth normals are stored in three blocks of m_PoligonCount + 1 entries, one per
			' corner: with m_PoligonCount 9, polygon 3 reads entries 3, 13 and 23. Records P3 as
			' cached and returns the transformed vertex array.
			Return m_arP3VectorsTransformation

		End Function

#End Region

		''' <summary>
		''' Writes a flat color when ZMed beats the stored depth, storing blue, green and red at
		''' offsets 0, 1 and 2; the depth itself is written only when m_TestZBuffer is set.
		''' </summary>
		Private Sub SetPixelToBuffer(ByVal ZMed As Single, ByVal ZIndex As Int32, ByVal X As Int32, ByVal YOffset As Int32, ByVal R As Byte, ByVal G As Byte, ByVal B As Byte)
			If ZMed > m_ZBuffer(ZIndex) Then

				If m_TestZBuffer Then
					m_ZBuffer(ZIndex) = ZMed
				End If

				Dim iIndex As Int32 = X * 3 + YOffset
				m_Buffer(iIndex + 2) = (R)
				m_Buffer(iIndex + 1) = (G)
				m_Buffer(iIndex) = (B)
			End If
		End Sub

#Region "Raytracing"

		''' <summary>
		''' Ray test over the given triangle indices; when a displacement map is set the displaced
		''' triangles are tested instead.
		''' </summary>
		Public Overloads Function Intersects(ByRef Indices() As Int32, ByVal ray As Ray, ByRef isect As IntersectionPoint) As Boolean Implements IParentPrimitive.Intersects
			If m_DisplacementMap IsNot Nothing Then
				Return CheckTrianglesIntersectionDisplacement(isect.Instance, Indices, ray, isect.RTParameters, isect)
			Else
				Return CheckTrianglesIntersection(isect.Instance, Indices, ray, isect.RTParameters, isect)
			End If
		End Function

#End Region

		''' <summary>
		''' When not Nothing, Intersects routes every ray test through the displacement variant.
		''' </summary>
		Private WithEvents m_DisplacementMap As Map.Displacement

		'Parametri camera

	End Class

End Namespace
