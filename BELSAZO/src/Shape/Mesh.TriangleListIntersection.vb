' Tests a ray against the mesh's triangles and records the nearest hit in the IntersectionPoint
' passed by reference, which is shared across calls and compared by world-space distance.
' CheckTrianglesIntersection handles flat triangles: it intersects each candidate polygon's plane,
' rejects the point by the polygon's bounding box, checks it with 2D barycentric coordinates, and
' interpolates smooth normals and texture coordinates. CheckTrianglesIntersectionDisplacement
' instead box-tests each candidate and passes it to TriangleIntersect2. TriangleIntersect2 walks
' the subdivision cells of the prism between the lowest and highest displaced shells. Both callers
' skip polygon indices already stored in IntPoint.Checked, bump global counters, and append to
' m_TestIntPoint when RTParameters.TestSaveIntersect() is true.
Imports System.ComponentModel.Design
Imports System.Drawing.Design

Namespace Shape
Partial Public Class Mesh
  Inherits BELSAZO.Shape.BaseShape

#Region "member"

#End Region


#Region "RT INTERSECTION"



  ''' <summary>Esegue la verifica dell'intersezione del raggio con un triangolo</summary>
  Private Function CheckTrianglesIntersection(ByVal objInstance As BELSAZO.Instance.BaseInstance, ByRef colFounds As Integer(), ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters, ByRef IntPoint As IntersectionPoint) As Boolean

    ' True as soon as any candidate triangle is hit, even when that hit is not nearer than the one
    ' already stored in IntPoint.
    Dim RetValue As Boolean = False
    Dim strError As String = ""

    Try
      Dim RetInterDistance As Single = Scene.RT_MaxLenght 'distanza intersezione

      'coordinate 2D del triangolo proiettato
      Dim a As Single
      Dim b As Single
      Dim c As Single
      Dim d As Single
      Dim e As Single
      Dim f As Single

      ' The barycentric weights are applied as uq to vertex B, vq to vertex C and 1-(uq+vq) to
      ' vertex A.
      Dim uq As Double 'coordinata baricentrica
      Dim vq As Double 'coordinata baricentrica

      Dim doub_lphara As Single
      Dim doub_EpsTest As Single

      Dim VI As Integer
      Dim VI1 As Integer 'indice del vertice
      Dim VI2 As Integer 'indice della normale smooth

      Dim inter_Q_1 As Single  'intersezione con il piano
      Dim inter_Q_2 As Single  'intersezione con il piano

      ' Index into the second block of m_N3DNormalsSmoothNative; it stays set after the loop and
      ' is reused when the intersection is saved for testing.
      Dim PolyDistFromObjPosition As Integer

      Dim t As Single
      Dim vx, vy, vz As Single
      Dim ox, oy, oz As Single

      ' Seeding from IntPoint.t lets hits found in earlier calls bound this search, so only nearer
      ' object-space parameters can replace them.
      RetInterDistance = IntPoint.t

      Dim rayO As Point3D = v_RTRay.O
      Dim rayD As Point3D = v_RTRay.D

      Dim isTrasparent As Boolean = False
      Dim Backfaceculling As Boolean


      ' With no material the triangle is treated as opaque with back-face culling enabled.
      If objInstance.Material IsNot Nothing Then
        isTrasparent = objInstance.Material.Trasparent
        Backfaceculling = objInstance.Material.BackfaceCulling
      Else
        Backfaceculling = True
      End If

      vx = rayD.X
      vy = rayD.Y
      vz = rayD.Z

      ox = rayO.X
      oy = rayO.Y
      oz = rayO.Z

      'inizializzazione a -1: nessun poligono ancora verificato
      VI = -1

      Dim PolyBox As BoundingBox = BoundingBox.Default
      Dim plEq As PlaneEquation = Nothing

      Dim CheckedIndex As Integer = -1

      ' Only consecutive repeats of an index are skipped by the VI comparison; repeats further
      ' apart rely on IntPoint.Checked below.
      For N = 0 To colFounds.Count - 1
        CheckedIndex = colFounds(N)
        If VI = CheckedIndex Then
          VI = CheckedIndex
          Continue For
        End If
        VI = CheckedIndex

        ' The Checked dictionary lives on IntPoint, so a polygon tested in an earlier call for the
        ' same ray is also skipped here; it is only consulted for transparent materials or when
        ' jump_just_checked is set.
        If (isTrasparent Or RTParameters.jump_just_checked) Then
          g_kdtree_check_poly += 1
          'salta i poligoni gia verificati
          If IntPoint.Checked.Count > 0 And IntPoint.Checked.ContainsKey(VI) Then
            g_kdtree_just_checked_poly += 1
            Continue For
          Else
            IntPoint.Checked.Add(VI, VI)
          End If
        End If

        PolyBox = m_BoundingPoligons(VI)
        ' True when the face normal points against the ray direction or is perpendicular to it
        ' (dot product <= 0).
        Dim BelongingPlane As Boolean = (m_N3DNormalsNative(VI).X * vx + m_N3DNormalsNative(VI).Y * vy + m_N3DNormalsNative(VI).Z * vz) <= 0
        'scarta le facce posteriori
        If (BelongingPlane And Not isTrasparent And Not v_RTRay.two_sides And Not ((Not Backfaceculling) Or RTParameters.RenderBackSurfaces)) Then
          ' Reached only when the ray is not two-sided, the material is opaque, culling is on, and
          ' RenderBackSurfaces is off.
          Continue For
        End If

        'verifica se interseca sul piano del triangolo
        plEq = m_PlaneEquations(VI)
        ' Plane A*x+B*y+C*z+D=0, so the hit parameter is t = -(N·O + D) / (N·D).
        Dim PlEqA As Single = plEq.A
        Dim PlEqB As Single = plEq.B
        Dim PlEqC As Single = plEq.C
        doub_EpsTest = PlEqA * vx + PlEqB * vy + PlEqC * vz
        doub_lphara = -(PlEqA * ox + PlEqB * oy + PlEqC * oz + plEq.D)

        ' Different signs give a negative t, so the plane lies behind the ray origin. Example:
        ' plane z=5 (C=1, D=-5), origin z=0, direction +z gives eps=1, lphara=5, so t=5.
        If (doub_lphara < 0) <> (doub_EpsTest < 0) Then
          Continue For
        End If

        'è parallelo o non interseca il piano del triangolo
        If doub_EpsTest = 0 Then
          ' N·D = 0 means the ray runs parallel to the plane, and the division below would fail.
          Continue For
        Else
          'trova la distanza (solo per materiali opachi esce prima)
          doub_lphara = doub_lphara / doub_EpsTest
          ' Opaque triangles only matter when nearer; transparent ones go on so every crossing is
          ' counted in IntersectionCount.
          If Not isTrasparent AndAlso (doub_lphara >= RetInterDistance) Then
            Continue For
          End If
        End If

        ' The plane point must lie inside the polygon's precomputed bounding box. This cheap test
        ' rejects most misses before the barycentric test.
        Dim px = ox + doub_lphara * vx
        If (px > PolyBox.XMax OrElse px < PolyBox.XMin) Then
          Continue For
        End If
        Dim py = oy + doub_lphara * vy
        If (py > PolyBox.YMax OrElse py < PolyBox.YMin) Then
          Continue For
        End If
        Dim pz = oz + doub_lphara * vz
        If (pz > PolyBox.ZMax OrElse pz < PolyBox.ZMin) Then
          Continue For
        End If

        ' The triangle and point are projected onto the axis plane chosen in the plane equation: 0
        ' drops Z, 1 drops X (using Z,Y), and 2 drops Y (using X,Z).
        Select Case plEq.ParticularCase
          Case 0  'XY
            VI1 = m_N3DPoligons(VI).IVA
            a = m_N3DVerticesNative(VI1).X
            b = m_N3DVerticesNative(VI1).Y

            VI1 = m_N3DPoligons(VI).IVB
            c = m_N3DVerticesNative(VI1).X
            d = m_N3DVerticesNative(VI1).Y

            VI1 = m_N3DPoligons(VI).IVC
            e = m_N3DVerticesNative(VI1).X
            f = m_N3DVerticesNative(VI1).Y

            inter_Q_1 = px
            inter_Q_2 = py
          Case 1  'ZY
            VI1 = m_N3DPoligons(VI).IVA
            a = m_N3DVerticesNative(VI1).Z
            b = m_N3DVerticesNative(VI1).Y

            VI1 = m_N3DPoligons(VI).IVB
            c = m_N3DVerticesNative(VI1).Z
            d = m_N3DVerticesNative(VI1).Y

            VI1 = m_N3DPoligons(VI).IVC
            e = m_N3DVerticesNative(VI1).Z
            f = m_N3DVerticesNative(VI1).Y

            inter_Q_1 = pz
            inter_Q_2 = py

          Case 2  'XZ
            VI1 = m_N3DPoligons(VI).IVA
            a = m_N3DVerticesNative(VI1).X
            b = m_N3DVerticesNative(VI1).Z

            VI1 = m_N3DPoligons(VI).IVB
            c = m_N3DVerticesNative(VI1).X
            d = m_N3DVerticesNative(VI1).Z

            VI1 = m_N3DPoligons(VI).IVC
            e = m_N3DVerticesNative(VI1).X
            f = m_N3DVerticesNative(VI1).Z

            inter_Q_1 = px
            inter_Q_2 = pz

        End Select

        ' Get_Barycentric decides whether the projected point lies in the triangle and returns the
        ' weights used for normal and UV interpolation.
        If Get_Barycentric(a, b, c, d, e, f, inter_Q_1, inter_Q_2, uq, vq) Then
          IntPoint.IntersectionCount += 1
          RetValue = True

          ' The comparison is in object space; only a nearer parameter moves RetInterDistance and
          ' leads to the world-space check.
          If doub_lphara < RetInterDistance Then

            RetInterDistance = doub_lphara
            Dim P As New Point3D(px, py, pz)
            ' The hit is moved to world space so its distance from the ray's P can be compared
            ' with hits on other instances.
            P = objInstance.TransformMatrix.VertexMultiply(P)
            t = (P - v_RTRay.P).Length
            ' IntPoint.Distance is world-space and shared, so another object's nearer hit blocks
            ' this update even when doub_lphara is smaller.
            If t < IntPoint.Distance Then
              IntPoint.t = doub_lphara
              IntPoint.Distance = t
              IntPoint.P = P
              ' Smooth normals are stored in three blocks of m_PoligonCount+1 entries, one block
              ' per corner. Example: m_PoligonCount=9, VI=3 gives indices 3, 13 and 23 for corners
              ' A, B and C.
              PolyDistFromObjPosition = m_PoligonCount + 1 + VI
              VI2 = 2 * (m_PoligonCount + 1) + VI
              ' w is the weight of corner A; the three weights sum to 1.
              Dim w = 1 - (uq + vq)
              IntPoint.N.X = w * m_N3DNormalsSmoothNative(VI).X + uq * m_N3DNormalsSmoothNative(PolyDistFromObjPosition).X + vq * m_N3DNormalsSmoothNative(VI2).X
              IntPoint.N.Y = w * m_N3DNormalsSmoothNative(VI).Y + uq * m_N3DNormalsSmoothNative(PolyDistFromObjPosition).Y + vq * m_N3DNormalsSmoothNative(VI2).Y
              IntPoint.N.Z = w * m_N3DNormalsSmoothNative(VI).Z + uq * m_N3DNormalsSmoothNative(PolyDistFromObjPosition).Z + vq * m_N3DNormalsSmoothNative(VI2).Z
              'faccia posteriore di un materiale opaco: inverte la normale
              If BelongingPlane AndAlso Not isTrasparent Then
                IntPoint.N.Invert()
              End If
              ' UVs are interpolated with the same weights only when the mesh has texture
              ' coordinates.
              If m_TextureCoordsCount > 0 Then
                ' Uses per-polygon texture indices when m_PolyTextCoords covers VI, otherwise the
                ' polygon's vertex indices.
                If m_PolyTextCoordCount >= VI Then
                  'coordinate texture indicizzate per poligono
                  IntPoint.UV.X = w * m_N3DTextureCoords(m_PolyTextCoords(VI).IVA).X + uq * m_N3DTextureCoords(m_PolyTextCoords(VI).IVB).X + vq * m_N3DTextureCoords(m_PolyTextCoords(VI).IVC).X
                  IntPoint.UV.Y = w * m_N3DTextureCoords(m_PolyTextCoords(VI).IVA).Y + uq * m_N3DTextureCoords(m_PolyTextCoords(VI).IVB).Y + vq * m_N3DTextureCoords(m_PolyTextCoords(VI).IVC).Y
                Else
                  IntPoint.UV.X = w * m_N3DTextureCoords(m_N3DPoligons(VI).IVA).X + uq * m_N3DTextureCoords(m_N3DPoligons(VI).IVB).X + vq * m_N3DTextureCoords(m_N3DPoligons(VI).IVC).X
                  IntPoint.UV.Y = w * m_N3DTextureCoords(m_N3DPoligons(VI).IVA).Y + uq * m_N3DTextureCoords(m_N3DPoligons(VI).IVB).Y + vq * m_N3DTextureCoords(m_N3DPoligons(VI).IVC).Y
                End If
              End If

              ' The normal is interpolated in object space first, then taken to world space with
              ' the instance's normal matrix.
              IntPoint.N = objInstance.NormalTransformMatrix.VertexMultiply(IntPoint.N)

              IntPoint.SubIndex = VI
              ' An opaque hit within ShadowCheckLength ends the loop, so the remaining candidates
              ' are not tested.
              If (t <= v_RTRay.ShadowCheckLength AndAlso Not isTrasparent) Then
                Exit For
              End If
            End If

          End If


        End If

      Next

      ' Subtracting m_PoligonCount+1 turns the stored normal-block index back into the polygon
      ' index of the last nearer hit.
      If RTParameters.TestSaveIntersect() Then
        m_TestIntPoint.Add(New SavedIntersectionPoint(IntPoint, PolyDistFromObjPosition - (m_PoligonCount + 1)))
      End If

    Catch ex0 As System.Threading.ThreadAbortException
    Catch ex As System.Exception
      ' ThreadAbortException is swallowed and the function returns RetValue. Any other exception
      ' is rethrown as a new Exception carrying strError, " -> " and the original message.
      Throw New System.Exception(strError & " -> " & ex.Message)
    End Try

    Return RetValue
  End Function



  ''' <summary>
  ''' Displacement-mapped counterpart of CheckTrianglesIntersection. It returns True when
  ''' TriangleIntersect2 reports a hit for any candidate, with the nearest hit kept in IntPoint.
  ''' </summary>
  Private Function CheckTrianglesIntersectionDisplacement(ByVal objInstance As BELSAZO.Instance.BaseInstance, ByVal colFounds As Integer(), ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters, ByRef IntPoint As IntersectionPoint) As Boolean
    Dim RetValueIntersect As Boolean = False
    Dim strError As String = ""

    Try
      Dim VI As Integer
      Dim VI1 As Integer 'indice del vertice
      Dim VI2 As Integer 'indice del vertice
      Dim PolyDistFromObjPosition As Integer

      Dim rayO As Point3D = v_RTRay.O
      Dim rayD As Point3D = v_RTRay.D

      ' A separate Diffuse ray with the same origin and direction is used for the box test and the
      ' prism walk; the original ray is still passed on for world distances.
      Dim v_RTRayDisplacement As New Ray(rayO, rayD, Ray.RayType.Diffuse)

      ' Accumulates time spent in this routine; Stop is reached only on the normal path.
      g_Time_CheckPolyIntersect.[Start]()

      Dim isTrasparent As Boolean = False
      If objInstance.Material IsNot Nothing Then
        isTrasparent = objInstance.Material.Trasparent
      End If

      'inizializzazione a -1: nessun poligono ancora verificato
      VI = -1

      Dim PolyBox As BoundingBox = BoundingBox.Default

      Dim CheckedIndex As Integer = -1

      For N = 0 To colFounds.Count - 1
        CheckedIndex = colFounds(N)
        If VI = CheckedIndex Then
          VI = CheckedIndex
          Continue For
        End If
        VI = CheckedIndex

        ' Unlike the flat path, the Checked dictionary is always used here, whatever the material.
        g_kdtree_check_poly += 1
        'salta i poligoni gia verificati
        If IntPoint.Checked.Count > 0 And IntPoint.Checked.ContainsKey(VI) Then
          g_kdtree_just_checked_poly += 1
          Continue For
        Else
          IntPoint.Checked.Add(VI, VI)
        End If

        PolyBox = m_BoundingPoligons(VI)

        ' The polygon's bounding box filters candidates before the costly prism walk.
        If v_RTRayDisplacement.RT_CheckAlignBox(PolyBox.XMin, PolyBox.YMin, PolyBox.ZMin, PolyBox.XMax, PolyBox.YMax, PolyBox.ZMax) Then

          VI1 = m_N3DPoligons(VI).IVA
          VI2 = m_N3DPoligons(VI).IVB
          Dim VI3 = m_N3DPoligons(VI).IVC
          ' VI4 and VI5 index the B and C corner blocks of the smooth normals, as in the flat
          ' path.
          Dim VI4 = m_PoligonCount + 1 + VI
          Dim VI5 = 2 * (m_PoligonCount + 1) + VI


          ' PolyDistFromObjPosition records VI4 of the last polygon reported hit, for the
          ' test-save entry below.
          If TriangleIntersect2(VI, colFounds.ToList(), objInstance, RTParameters.ViewPort, v_RTRayDisplacement, PolyBox, m_N3DNormalsNative(VI), VI1, VI2, VI3, m_N3DVerticesNative(VI1), m_N3DVerticesNative(VI2), m_N3DVerticesNative(VI3), m_N3DNormalsSmoothNative(VI), m_N3DNormalsSmoothNative(VI4), m_N3DNormalsSmoothNative(VI5), IntPoint, v_RTRay, isTrasparent) = True Then
            RetValueIntersect = True
            PolyDistFromObjPosition = VI4
          End If


        End If

      Next

      g_Time_CheckPolyIntersect.[Stop]()

      If RTParameters.TestSaveIntersect() Then
        m_TestIntPoint.Add(New SavedIntersectionPoint(IntPoint, PolyDistFromObjPosition - (m_PoligonCount + 1)))
      End If

    Catch ex0 As System.Threading.ThreadAbortException
    Catch ex As System.Exception
      Throw New System.Exception(strError & " -> " & ex.Message)
    End Try

    Return RetValueIntersect
  End Function

#Region "RT INTERSECTION DISPLACEMENT"
  ''' <summary>
  ''' Intersects the ray with one triangle displaced along its smooth normals. It first finds where
  ''' the ray enters and leaves the prism bounded by the lowest and highest displacement shells,
  ''' then walks the grid of nSubdiv² subcells. It tests each subcell's displaced triangle until it
  ''' reaches the exit cell. A hit is refined by getDisplacementIntersectPoint and written to
  ''' IntPoint only if nearer in world distance.
  ''' </summary>
  Private Function TriangleIntersect2(Po As Integer, colFounds As List(Of Integer), ByVal objInstance As BELSAZO.Instance.BaseInstance, ByVal objViewport As Viewport, ByVal v_RTRay As Ray, ByVal PolyBBOX As BoundingBox, ByVal normalizedNormal As Point3DDouble, ByVal IVA As Integer, ByVal IVB As Integer, ByVal IVC As Integer,
                                      ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal p3 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble, ByVal n3 As Point3DDouble, ByRef IntPoint As IntersectionPoint, ByVal v_RTRayOld As Ray, ByVal bTransparent As Boolean) As Boolean

    ' u, v, w = coordinate parametriche, dist = distanza lungo il raggio
    Dim u, v, w, dist As Double

    ' cella dell'ultima intersezione trovata
    Dim savedI, savedJ, savedK As Integer
    ' Cell, vertices, weights and edges of the latest subcell hit, handed to the refinement step.
    Dim savedV0, savedV1, savedV2 As Point3DDouble
    Dim savedU, savedV, savedW As Double
    Dim savedEdge1, savedEdge2 As Point3DDouble

    Dim patchU, patchV, planeDist As Double

    ' Object-space parameter of the nearest hit so far, used for the tMin early-out.
    Dim returnDistance As Single = IntPoint.t

    ' The face and corner normals are normalized and negated; all displacement offsets below are
    ' taken along these negated normals.
    normalizedNormal.Normalize()
    n1.Normalize()
    n2.Normalize()
    n3.Normalize()
    normalizedNormal = -normalizedNormal
    n1 = -n1
    n2 = -n2
    n3 = -n3

    ' n = numero di livelli di suddivisione
    Dim nSubdiv As Integer = m_DisplacementSubdivLevels
    ' Grid spacing in barycentric units; nSubdiv is expected to be at least 1.
    Dim nSubdivInv As Double = 1.0 / nSubdiv

    ' cella di ingresso
    Dim pUMin As Integer = -1
    Dim pVMin As Integer = -1
    Dim pWMin As Integer = -1

    ' cella di uscita
    Dim tUMin As Integer = -1
    Dim tVMin As Integer = -1
    Dim tWMin As Integer = -1

    ' lato del prisma da cui entra il raggio
    Dim entryEdge As Integer = -1

    ' Sentinels: tMin tracks the entry distance and tMax the exit distance into the prism.
    Dim tMin As Double = 1.0E+30
    Dim tMax As Double = -1.0E+30

    ' distanza lungo la normale del displacement massimo e minimo
    Dim dispTempMaxMax As Double = Me.m_DisplacementOffset + System.Math.Min(Me.m_DisplacementMax, 1.0) * Me.m_DisplacementScale
    ' Offsets of the two shells, with the displacement map range clamped to [-1,1]. Example:
    ' offset 0, scale 2, max 0.5, min -3 gives 1.0 and -2.0.
    Dim dispTempMaxMin As Double = Me.m_DisplacementOffset + System.Math.Max(Me.m_DisplacementMin, -1.0) * Me.m_DisplacementScale

    Dim IntersectionCount As Integer = 0

    ' triangolo del displacement massimo
    Dim tempV0 As Point3DDouble = p1 + dispTempMaxMax * n1
    Dim tempV1 As Point3DDouble = p2 + dispTempMaxMax * n2
    Dim tempV2 As Point3DDouble = p3 + dispTempMaxMax * n3
    Dim edge1 As Point3DDouble = tempV1 - tempV0
    Dim edge2 As Point3DDouble = tempV2 - tempV0

    ' A hit on a shell triangle gives barycentric u,v,w; each maps to a cell index with
    ' floor(x*nSubdiv), capped at nSubdiv-1. Example: nSubdiv=4, u=0.6 gives 2, and u=1.0 gives 4,
    ' capped to 3.
    If intersectTri(v_RTRay, PolyBBOX, tempV0, tempV1, tempV2, edge1, edge2, u, v, w, dist, 0.0, 0.0, False) Then
      IntersectionCount += 1
      If dist < tMin Then
        tMin = dist
        pUMin = System.Math.Min(CInt(System.Math.Floor(u * nSubdiv)), nSubdiv - 1)
        pVMin = System.Math.Min(CInt(System.Math.Floor(v * nSubdiv)), nSubdiv - 1)
        pWMin = System.Math.Min(CInt(System.Math.Floor(w * nSubdiv)), nSubdiv - 1)
      End If

      If dist > tMax Then
        tMax = dist
        tUMin = System.Math.Min(CInt(System.Math.Floor(u * nSubdiv)), nSubdiv - 1)
        tVMin = System.Math.Min(CInt(System.Math.Floor(v * nSubdiv)), nSubdiv - 1)
        tWMin = System.Math.Min(CInt(System.Math.Floor(w * nSubdiv)), nSubdiv - 1)
      End If
    End If

    ' triangolo del displacement minimo
    tempV0 = p1 + dispTempMaxMin * n1
    ' Same test for the lowest shell; the nearer of the two hits is the entry cell and the farther
    ' is the exit cell.
    tempV1 = p2 + dispTempMaxMin * n2
    tempV2 = p3 + dispTempMaxMin * n3
    edge1 = tempV1 - tempV0
    edge2 = tempV2 - tempV0

    If intersectTri(v_RTRay, PolyBBOX, tempV0, tempV1, tempV2, edge1, edge2, u, v, w, dist, 0.0, 0.0, False) Then
      IntersectionCount += 1
      If dist < tMin Then
        tMin = dist
        pUMin = System.Math.Min(CInt(System.Math.Floor(u * nSubdiv)), nSubdiv - 1)
        pVMin = System.Math.Min(CInt(System.Math.Floor(v * nSubdiv)), nSubdiv - 1)
        pWMin = System.Math.Min(CInt(System.Math.Floor(w * nSubdiv)), nSubdiv - 1)
      End If

      If dist > tMax Then
        tMax = dist
        tUMin = System.Math.Min(CInt(System.Math.Floor(u * nSubdiv)), nSubdiv - 1)
        tVMin = System.Math.Min(CInt(System.Math.Floor(v * nSubdiv)), nSubdiv - 1)
        tWMin = System.Math.Min(CInt(System.Math.Floor(w * nSubdiv)), nSubdiv - 1)
      End If
    End If


    ' verifica le superfici laterali del prisma
    If IntersectionCount <= 1 Then
      ' With fewer than two cap hits, entry or exit must be through a side wall, a bilinear patch
      ' joining the two shells along one edge.
      Dim IntersectionCount2 As Integer = 0

      Dim v0 As Point3DDouble
      Dim v1 As Point3DDouble
      Dim v2 As Point3DDouble
      Dim v3 As Point3DDouble

      'lato a
      v0 = p1 + dispTempMaxMin * n1
      v1 = p2 + dispTempMaxMin * n2
      v2 = p1 + dispTempMaxMax * n1
      v3 = p2 + dispTempMaxMax * n2

      ' Side a spans edge p1-p2. patchU runs along the edge, so it sets j, with k=0 and i=n-1-j
      ' placing the cell on that border.
      Dim test As New BilinearPatch(v0, v2, v1, v3)
      If test.RayPatchIntersection(v_RTRay, patchU, patchV, dist) Then
        IntersectionCount2 += 1
        If dist < tMin Then
          tMin = dist
          pVMin = System.Math.Min(CInt(System.Math.Floor(patchU * nSubdiv)), nSubdiv - 1)
          pWMin = 0
          pUMin = nSubdiv - 1 - pVMin
          entryEdge = 1
        End If
        If dist > tMax Then
          tMax = dist
          tVMin = System.Math.Min(CInt(System.Math.Floor(patchU * nSubdiv)), nSubdiv - 1)
          tWMin = 0
          tUMin = nSubdiv - 1 - tVMin
        End If
      End If

      'lato b
      v0 = p2 + dispTempMaxMin * n2
      v1 = p3 + dispTempMaxMin * n3
      v2 = p2 + dispTempMaxMax * n2
      v3 = p3 + dispTempMaxMax * n3

      test = New BilinearPatch(v0, v2, v1, v3)
      If test.RayPatchIntersection(v_RTRay, patchU, patchV, dist) Then
        IntersectionCount2 += 1
        If dist < tMin Then
          tMin = dist
          ' Side b spans edge p2-p3: i=0, k comes from patchU, and j=n-1-k.
          pUMin = 0
          pWMin = System.Math.Min(CInt(System.Math.Floor(patchU * nSubdiv)), nSubdiv - 1)
          pVMin = nSubdiv - 1 - pWMin
          entryEdge = 2
        End If
        If dist > tMax Then
          tMax = dist
          tUMin = 0
          tWMin = System.Math.Min(CInt(System.Math.Floor(patchU * nSubdiv)), nSubdiv - 1)
          tVMin = nSubdiv - 1 - tWMin
        End If
      End If

      'lato c
      If IntersectionCount2 <= 1 Then
        ' Side c is tested only if sides a and b did not already give both entry and exit.
        v0 = p3 + dispTempMaxMin * n3
        v1 = p1 + dispTempMaxMin * n1
        v2 = p3 + dispTempMaxMax * n3
        v3 = p1 + dispTempMaxMax * n1

        test = New BilinearPatch(v0, v2, v1, v3)
        If test.RayPatchIntersection(v_RTRay, patchU, patchV, dist) Then
          If dist < tMin Then
            tMin = dist
            ' Side c spans edge p3-p1: j=0, i comes from patchU, and k=n-1-i.
            pUMin = System.Math.Min(CInt(System.Math.Floor(patchU * nSubdiv)), nSubdiv - 1)
            pVMin = 0
            pWMin = nSubdiv - 1 - pUMin
            entryEdge = 3
          End If
          If dist > tMax Then
            tMax = dist
            tUMin = System.Math.Min(CInt(System.Math.Floor(patchU * nSubdiv)), nSubdiv - 1)
            tVMin = 0
            tWMin = nSubdiv - 1 - tUMin
          End If
        End If
      End If

    End If

    ' No entry cell was found, so the ray misses the prism.
    If pUMin < 0 Or pVMin < 0 Or pWMin < 0 Then
      Return False
    ElseIf g_displacement_check_tmin AndAlso Not bTransparent AndAlso tMin >= returnDistance Then
      ' The ray enters the prism beyond the stored hit, so for opaque material nothing nearer can
      ' be found.
      g_kdtree_displacement_check_tmin += 1
      Return False
    End If

    ' pesi baricentrici dei vertici della cella di ingresso
    Dim wA1, wA2, wA3, wB1, wB2, wB3, wC1, wC2, wC3 As Double
    ' Cells with i+j+k = n-1 point one way and have corners (i+1,j,k), (i,j+1,k), (i,j,k+1) over
    ' n. Example: n=4, cell (1,1,1) gives A=(.5,.25,.25), B=(.25,.5,.25), C=(.25,.25,.5).
    If pUMin + pVMin + pWMin = nSubdiv - 1 Then
      wA1 = (pUMin + 1) * nSubdivInv
      wA2 = pVMin * nSubdivInv
      wA3 = pWMin * nSubdivInv
      wB1 = pUMin * nSubdivInv
      wB2 = (pVMin + 1) * nSubdivInv
      wB3 = pWMin * nSubdivInv
      wC1 = pUMin * nSubdivInv
      wC2 = pVMin * nSubdivInv
      wC3 = (pWMin + 1) * nSubdivInv
    Else
      ' Other cells are taken as inverted, with i+j+k = n-2, so each corner's weights again sum to
      ' 1.
      wA1 = (pUMin + 1) * nSubdivInv
      wA2 = pVMin * nSubdivInv
      wA3 = (pWMin + 1) * nSubdivInv
      wB1 = (pUMin + 1) * nSubdivInv
      wB2 = (pVMin + 1) * nSubdivInv
      wB3 = pWMin * nSubdivInv
      wC1 = pUMin * nSubdivInv
      wC2 = (pVMin + 1) * nSubdivInv
      wC3 = (pWMin + 1) * nSubdivInv
    End If

    ' Corner normals and positions are interpolated from the triangle with the cell's weights;
    ' GetDisplacedP then gives the displaced corners.
    Dim nA As Point3DDouble = (n1 * wA1 + n2 * wA2 + n3 * wA3).NormalizeFun()
    Dim nB As Point3DDouble = (n1 * wB1 + n2 * wB2 + n3 * wB3).NormalizeFun()
    Dim nC As Point3DDouble = (n1 * wC1 + n2 * wC2 + n3 * wC3).NormalizeFun()
    tempV0 = p1 * wA1 + p2 * wA2 + p3 * wA3
    tempV1 = p1 * wB1 + p2 * wB2 + p3 * wB3
    tempV2 = p1 * wC1 + p2 * wC2 + p3 * wC3
    Dim dA As Point3DDouble = GetDisplacedP(objInstance, objViewport, tempV0, nA)
    Dim dB As Point3DDouble = GetDisplacedP(objInstance, objViewport, tempV1, nB)
    Dim dC As Point3DDouble = GetDisplacedP(objInstance, objViewport, tempV2, nC)

    ' il raggio parte dentro il prisma: trova il lato di uscita piu vicino
    If entryEdge < 0 Then
      ' The ray started inside the prism, so the nearest plane through a cell edge sets entryEdge.
      Dim minPlaneDist As Double = 1.0E+30
      Dim planeNormal1 As Point3DDouble = Point3DDouble.Multiply(tempV1 - tempV0, normalizedNormal)
      If intersectPlane(v_RTRay, tempV0, planeNormal1, planeDist) AndAlso planeDist < minPlaneDist Then
        minPlaneDist = planeDist
        entryEdge = 1
      End If
      Dim planeNormal2 As Point3DDouble = Point3DDouble.Multiply(tempV2 - tempV1, normalizedNormal)
      If intersectPlane(v_RTRay, tempV1, planeNormal2, planeDist) AndAlso planeDist < minPlaneDist Then
        minPlaneDist = planeDist
        entryEdge = 2
      End If
      Dim planeNormal3 As Point3DDouble = Point3DDouble.Multiply(tempV0 - tempV2, normalizedNormal)
      If intersectPlane(v_RTRay, tempV2, planeNormal3, planeDist) AndAlso planeDist < minPlaneDist Then
        minPlaneDist = planeDist
        entryEdge = 3
      End If
    End If

    ' When entryEdge is found it picks the starting step direction from the entry edge and the
    ' cell orientation.
    Dim lastChg As LastChange = LastChange.iminus
    If entryEdge > 0 Then
      Select Case entryEdge
        Case 1
          If pUMin + pVMin + pWMin = nSubdiv - 1 Then
            lastChg = LastChange.kplus
          Else
            lastChg = LastChange.iminus
          End If
        Case 2
          ' Rotates the corners to (B,C,A) so the entry edge becomes A-B and C is the opposite
          ' corner, as the walk below assumes.
          Swap(dA, dB)
          Swap(nA, nB)
          Swap(wA1, wB1)
          Swap(wA2, wB2)
          Swap(wA3, wB3)
          Swap(dB, dC)
          Swap(nB, nC)
          Swap(wB1, wC1)
          Swap(wB2, wC2)
          Swap(wB3, wC3)
          If pUMin + pVMin + pWMin = nSubdiv - 1 Then
            lastChg = LastChange.iplus
          Else
            lastChg = LastChange.jminus
          End If
        Case 3
          ' Rotates the corners to (C,A,B), again putting the entry edge on A-B.
          Swap(dB, dC)
          Swap(nB, nC)
          Swap(wB1, wC1)
          Swap(wB2, wC2)
          Swap(wB3, wC3)
          Swap(dA, dB)
          Swap(nA, nB)
          Swap(wA1, wB1)
          Swap(wA2, wB2)
          Swap(wA3, wB3)
          If pUMin + pVMin + pWMin = nSubdiv - 1 Then
            lastChg = LastChange.jplus
          Else
            lastChg = LastChange.kminus
          End If
        Case Else
          Return False
      End Select
    Else
      ' No edge plane was crossed; the walk starts with the default lastChg.
      entryEdge = -2
    End If

    ' attraversa le celle della suddivisione fino alla cella di uscita
    Dim hitFound As Boolean = False
    ' A straight path crosses at most about 2n cells of the grid, which bounds the walk.
    Dim LoopCount As Integer = 2 * nSubdiv
    For iP As Integer = 0 To LoopCount
      edge1 = dB - dA
      edge2 = dC - dA
      dist = 0
      u = 0
      v = 0
      w = 0

      ' Every cell is tested and a later hit overwrites the saved one, so the saved cell is the
      ' last one hit before the exit cell.
      If intersectTri(v_RTRay, PolyBBOX, dA, dB, dC, edge1, edge2, u, v, w, dist, 0.0, 0.0, False) Then
        hitFound = True
        savedI = pUMin
        savedJ = pVMin
        savedK = pWMin
        savedV0 = dA
        savedV1 = dB
        savedV2 = dC
        savedU = u
        savedV = v
        savedW = w
        savedEdge1 = edge1
        savedEdge2 = edge2
      End If

      ' Reaching the exit cell ends the walk, whether or not a cell was hit.
      If pUMin = tUMin And pVMin = tVMin And pWMin = tWMin Then
        If hitFound Then
          ' Refines the saved hit inside that subcell and returns its point, normal, parameter and
          ' intersection count.
          Dim testOBJ As IntersectionPoint = getDisplacementIntersectPoint(Po, colFounds, objInstance, objViewport, v_RTRay, nSubdiv, nSubdivInv, IVA, IVB, IVC, p1, p2, p3, n1, n2, n3, savedI, savedJ, savedK, savedV0, savedV1, savedV2, savedU, savedV, savedW, savedEdge1, savedEdge2)

          IntPoint.IntersectionCount += testOBJ.IntersectionCount

          ' Distance is measured from the original ray's P, so it compares with hits from the flat
          ' path and other objects.
          Dim vecRes_ As Point3D = testOBJ.P - v_RTRayOld.P
          testOBJ.Distance = vecRes_.Length()
          If testOBJ.Distance < IntPoint.Distance Then
            IntPoint.Distance = testOBJ.Distance
            IntPoint.P = testOBJ.P
            IntPoint.N = testOBJ.N
            IntPoint.t = testOBJ.t
            IntPoint.SubIndex = Po
          End If
        End If

        Return hitFound
      End If

      ' verifica da quale lato il raggio esce dalla cella
      Dim dirCheck As Point3DDouble = CType(v_RTRay.O, Point3DDouble) - dC
      dirCheck = Point3DDouble.Multiply(nC, dirCheck)
      ' The sign of (nC × (O - dC))·D tells on which side of the plane through C the ray passes,
      ' and so which of C's two edges it leaves through.
      Dim goesInside As Boolean = dirCheck.DOT(CType(v_RTRay.D, Point3DDouble)) > 0

      ' The corners of the exit edge stay, and C is replaced by the next cell's third corner.
      If goesInside Then
        dA = dC
        wA2 = wC2
        wA3 = wC3
      Else
        dB = dC
        wB2 = wC2
        wB3 = wC3
      End If

      ' Advances lastChg one way or the other among the six LastChange values, matching the turn
      ' just taken.
      lastChg = CType(Mod2(CInt(lastChg) + If(goesInside, 1, 5), 6), LastChange)
      Select Case lastChg
        ' Each step moves one cell index by 1. Leaving 0..nSubdiv-1 means the ray left the
        ' triangle without reaching the exit cell, so there is no hit.
        Case LastChange.iminus
          pUMin -= 1
          If pUMin < 0 Then
            Return False
          End If
          ' Example: n=4 and cell (2,1,0) stepping to i=1 gives wC2=0.5, wC3=0.25, and so
          ' wC1=0.25.
          wC2 = (pVMin + 1) * nSubdivInv
          wC3 = (pWMin + 1) * nSubdivInv
        Case LastChange.iplus
          pUMin += 1
          If pUMin >= nSubdiv Then
            Return False
          End If
          wC2 = pVMin * nSubdivInv
          wC3 = pWMin * nSubdivInv
        Case LastChange.jminus
          pVMin -= 1
          If pVMin < 0 Then
            Return False
          End If
          wC2 = pVMin * nSubdivInv
          wC3 = (pWMin + 1) * nSubdivInv
        Case LastChange.jplus
          pVMin += 1
          If pVMin >= nSubdiv Then
            Return False
          End If
          wC2 = (pVMin + 1) * nSubdivInv
          wC3 = pWMin * nSubdivInv
        Case LastChange.kminus
          pWMin -= 1
          If pWMin < 0 Then
            Return False
          End If
          wC2 = (pVMin + 1) * nSubdivInv
          wC3 = pWMin * nSubdivInv
        Case LastChange.kplus
          pWMin += 1
          If pWMin >= nSubdiv Then
            Return False
          End If
          wC2 = pVMin * nSubdivInv
          wC3 = (pWMin + 1) * nSubdivInv
        Case Else
          Return False
      End Select

      ' nuovo vertice della cella successiva
      wC1 = 1.0 - wC2 - wC3
      ' The new third corner is interpolated and displaced like the first three.
      tempV2 = p1 * wC1 + p2 * wC2 + p3 * wC3
      nC = (n1 * wC1 + n2 * wC2 + n3 * wC3).NormalizeFun()
      dC = GetDisplacedP(objInstance, objViewport, tempV2, nC)
    Next

    ' The walk ran past its cell budget without reaching the exit cell.
    Return False
  End Function


#End Region

#End Region


  ' count Poly list vertex textcoords

End Class
End Namespace
