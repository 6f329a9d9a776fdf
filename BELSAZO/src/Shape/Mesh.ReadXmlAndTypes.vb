' Loads a mesh's own geometry from space-separated attribute strings into native arrays: vertices,
' smooth normals, UV coordinates, triangle vertex indices and per-triangle UV indices. A progress
' dialog advances in quarter steps while this happens. Each face normal is then flipped to agree
' with the average of its three corner normals before the base class reads its attributes. The
' file also defines the value types the mesh works with: a two-endpoint record, a saved ray hit, a
' bilinear patch with ray intersection, and Poly3Edge, which samples points on a triangle for
' light sampling. Corner normals are stored in three blocks of triangle-count entries, so corner k
' of triangle p sits at k*(count+1)+p.
Option Compare Text

Imports System.Xml.XPath
Imports BELSAZO.Instance
Imports BELSAZO.XML
Imports BELSAZO.Scene
Imports BELSAZO.Scene.ThemeManager
Imports BELSAZO.Statistic
Imports BELSAZO.parser3D
Imports BELSAZO.GUI
Imports System.Math

Namespace Shape
    Partial Public Class Mesh
        Inherits BaseShape
        Implements IParentPrimitive
        Implements IMeshAttributes
        Implements Undo.IUndo(Of UndoAction)

        ''' <summary>
        ''' Meshes for which is_mesh_inherited is true skip all parsing and defer to the base class.
        ''' Otherwise the Try/Finally pair raises the progress flag and opens the dialog, and always
        ''' closes both again, even when parsing throws.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As Attributes)

            If is_mesh_inherited() Then
                MyBase.ReadAttributes(Attributes)
                Exit Sub
            End If

            m_bRefreshProgress = True
            ProgressDialog.StartProgress()
            Try

                Dim Read As String = Nothing
                Dim Count As Integer = 0
                Dim Vertexs() As String

                RefreshStatus(0)
                Application.DoEvents()

                ' The bounds are reset before any vertex is added, so they cover only the vertices
                ' loaded here and nothing from earlier data.
                m_BoundNative = BoundingBox.Default

                'Read the vertices
                Read = Attributes.Read("vertices", False)
                ' Tokens are split on single spaces and read three at a time. For example, "0 0 0
                ' 1 0 0 1 1 0" gives 9 tokens, so Count = 3 - 1 = 2 and three points are built.
                ' CInt rounds the quotient, so a token count that is not a multiple of three is
                ' not rejected here.
                If Read <> "" Then
                    Vertexs = Read.Split(CType(" ", Char()))
                    Count = CInt(Vertexs.Count / 3) - 1
                    ReDim m_N3DVerticesNative(Count)
                    For i As Integer = 0 To Count
                        m_N3DVerticesNative(i) = New Point3D().Parse(Vertexs(i * 3) & " " & Vertexs(i * 3 + 1) & " " & Vertexs(i * 3 + 2))
                        m_BoundNative.AddPoint(m_N3DVerticesNative(i))
                    Next
                Else
                    ' ReDim to -1 gives an empty array, so every count later derived as Length - 1
                    ' becomes -1 and loops from 0 to it do not run.
                    ReDim m_N3DVerticesNative(-1)
                End If

                RefreshStatus(25)
                Application.DoEvents()

                'Read the normals
                Read = Attributes.Read("normals", False)
                ' Unlike the vertices, this array is read by the orientation pass and by
                ' Poly3Edge.sample as three blocks of per-triangle corner normals. It therefore
                ' needs at least three times as many entries as there are triangles.
                If Read <> "" Then
                    Vertexs = Read.Split(CType(" ", Char()))
                    Count = CInt(Vertexs.Count / 3) - 1
                    ReDim m_N3DNormalsSmoothNative(Count)
                    For i As Integer = 0 To Count
                        m_N3DNormalsSmoothNative(i) = New Point3D().Parse(Vertexs(i * 3) & " " & Vertexs(i * 3 + 1) & " " & Vertexs(i * 3 + 2))
                    Next
                Else
                    ReDim m_N3DNormalsSmoothNative(-1)
                End If

                RefreshStatus(50)
                Application.DoEvents()

                'Read the TextureCoordinates
                Read = Attributes.Read("uvcoordinates", False)
                If Read <> "" Then
                    Vertexs = Read.Split(CType(" ", Char()))
                    ' UV coordinates come in pairs, so the divisor is 2. For example, 8 tokens
                    ' give Count = 3, which is four PointF2D values.
                    Count = CInt(Vertexs.Count / 2) - 1
                    ReDim m_N3DTextureCoords(Count)
                    For i As Integer = 0 To Count
                        m_N3DTextureCoords(i) = New PointF2D().Parse(Vertexs(i * 2) & " " & Vertexs(i * 2 + 1))
                    Next
                    ' m_TextureCoordsCount holds the last index, not the number of entries.
                    m_TextureCoordsCount = m_N3DTextureCoords.Count - 1
                    ' When there are at least two UVs but fewer UVs than vertices, the array is
                    ' grown to one entry per vertex, with the new entries left at their default
                    ' value. For example, 4 vertices and 2 UVs grow the array to indices 0..3.
                    ' m_TextureCoordsCount stays at 1, and a single UV is never padded.
                    If m_TextureCoordsCount > 0 Then
                        If m_N3DVerticesNative.Length - 1 > m_TextureCoordsCount Then
                            ReDim Preserve m_N3DTextureCoords(m_N3DVerticesNative.Length - 1)
                        End If
                    End If
                Else
                    ReDim m_N3DTextureCoords(-1)
                End If

                RefreshStatus(75)
                Application.DoEvents()

                'Read the Poligons
                Read = Attributes.Read("triangles", False)
                If Read <> "" Then
                    Vertexs = Read.Split(CType(" ", Char()))
                    Count = CInt(Vertexs.Count / 3) - 1
                    ' These three arrays are always sized together to one slot per triangle.
                    ' m_Poly3EdgeUsed starts as the identity map i -> i.
                    ReDim m_N3DPoligons(Count)
                    ReDim m_Poly3EdgeUsed(Count)
                    ReDim m_N3DNormalsNative(Count)

                    For i As Integer = 0 To Count
                        m_N3DPoligons(i) = New Poly3Edge().Parse(Vertexs(i * 3) & " " & Vertexs(i * 3 + 1) & " " & Vertexs(i * 3 + 2))
                        m_Poly3EdgeUsed(i) = i
                        ' Refresh_Poligon runs for each triangle right after its indices are
                        ' parsed. The vertex array is already filled at this point, and
                        ' m_N3DNormalsNative has been sized for it.
                        Refresh_Poligon(i)
                    Next
                Else
                    ReDim m_N3DPoligons(-1)
                    ReDim m_Poly3EdgeUsed(-1)
                    ReDim m_N3DNormalsNative(-1)
                End If

                'Read the Poligon TextureCoord
                Read = Attributes.Read("texels", False)
                If Read <> "" Then
                    Vertexs = Read.Split(CType(" ", Char()))
                    ' Each texel triple holds one UV index per triangle corner, parsed with the
                    ' same single-space rule as the triangles.
                    Count = CInt(Vertexs.Count / 3) - 1
                    ReDim m_PolyTextCoords(Count)

                    For i As Integer = 0 To Count
                        m_PolyTextCoords(i) = New PolyTextCoord().Parse(Vertexs(i * 3) & " " & Vertexs(i * 3 + 1) & " " & Vertexs(i * 3 + 2))
                    Next
                    m_PolyTextCoordCount = m_PolyTextCoords.Count - 1
                Else
                    ReDim m_PolyTextCoords(-1)
                End If

                ' All counts here are last indices, so -1 means empty. Quadratic polygons are
                ' always cleared on load, which makes m_Poly4EdgeCount -1.
                m_Poly3EdgeCount = m_Poly3EdgeUsed.Length - 1
                ReDim m_N3DPolyQuadratics(-1)
                m_Poly4EdgeCount = m_N3DPolyQuadratics.Length - 1

                m_VerticesCount = m_N3DVerticesNative.Length - 1
                m_PoligonCount = m_N3DPoligons.Length - 1

                m_bFinishComputed = True

                ' For each triangle p, the three corner normals are summed and normalised. If the
                ' face normal points away from that average (dot product below zero), the face
                ' normal is inverted. For example, with 2 triangles m_PoligonCount is 1, and
                ' triangle 1 averages entries 1, 3 and 5.
                For p = 0 To m_PoligonCount

                    Dim Interpol As Point3D = m_N3DNormalsSmoothNative(p) + m_N3DNormalsSmoothNative(m_PoligonCount + 1 + p) + m_N3DNormalsSmoothNative(2 * (m_PoligonCount + 1) + p)
                    Interpol.Normalize()

                    If m_N3DNormalsNative(p).DOT(Interpol) < 0 Then m_N3DNormalsNative(p).Invert()
                Next

                RefreshStatus(100)
                Application.DoEvents()

            Catch ex As System.Exception
                ' The exception is rethrown after the Finally block runs, so a failed load never
                ' reaches MyBase.ReadAttributes below.
                Throw ex
            Finally
                m_bRefreshProgress = False
                ProgressDialog.EndProgress()
            End Try

            ' The base class reads its attributes only after the mesh arrays and counts are fully
            ' set up.
            MyBase.ReadAttributes(Attributes)

        End Sub

        ''' <summary>
        ''' Only inherited meshes run the base post-read step. A mesh that loaded its own geometry
        ''' in ReadAttributes skips it.
        ''' </summary>
        Protected Overrides Sub AfterReadXml()
            If is_mesh_inherited() Then MyBase.AfterReadXml()
        End Sub

        ''' <summary>
        ''' Holds two endpoints. Each endpoint has an integer X, a normal, a point and a texture
        ''' coordinate, all stored as separate Single fields. set_Values1 fills the first endpoint
        ''' and set_Values2 the second, so each can be written without touching the other.
        ''' </summary>
        Private Structure type_ScanPhong
            Public X1 As Integer
            Public X2 As Integer

            Public N1X As Single
            Public N1Y As Single
            Public N1Z As Single
            Public N2X As Single
            Public N2Y As Single
            Public N2Z As Single

            Public P1X As Single
            Public P1Y As Single
            Public P1Z As Single
            Public P2X As Single
            Public P2Y As Single
            Public P2Z As Single

            Public T1X As Single
            Public T1Y As Single
            Public T2X As Single
            Public T2Y As Single

            Public Sub set_Values1(v_X1 As Integer, v_N1X As Single, v_N1Y As Single, v_N1Z As Single, v_P1X As Single, v_P1Y As Single, v_P1Z As Single, v_T1X As Single, v_T1Y As Single)
                X1 = v_X1
                N1X = v_N1X
                N1Y = v_N1Y
                N1Z = v_N1Z
                P1X = v_P1X
                P1Y = v_P1Y
                P1Z = v_P1Z
                T1X = v_T1X
                T1Y = v_T1Y
            End Sub

            Public Sub set_Values2(v_X2 As Integer, v_N2X As Single, v_N2Y As Single, v_N2Z As Single, v_P2X As Single, v_P2Y As Single, v_P2Z As Single, v_T2X As Single, v_T2Y As Single)
                X2 = v_X2
                N2X = v_N2X
                N2Y = v_N2Y
                N2Z = v_N2Z
                P2X = v_P2X
                P2Y = v_P2Y
                P2Z = v_P2Z
                T2X = v_T2X
                T2Y = v_T2Y
            End Sub
        End Structure

        ''' <summary>
        ''' Copies distance, count, point and normal from an IntersectionPoint and adds the integer
        ''' Po. ToIntersectionPoint drops Po and leaves any other IntersectionPoint members at their
        ''' defaults, so a round trip keeps only those four fields.
        ''' </summary>
        Public Structure SavedIntersectionPoint
            Public Distance As Single
            Public IntersectionCount As Integer
            Public P As Point3D
            Public N As Point3D
            Public Po As Integer

            Public Sub New(ByVal IntPoint As IntersectionPoint, ByVal v_Po As Integer)
                With Me
                    .Distance = IntPoint.Distance
                    .IntersectionCount = IntPoint.IntersectionCount
                    .P = IntPoint.P
                    .N = IntPoint.N
                    .Po = v_Po
                End With
            End Sub

            Public Function ToIntersectionPoint() As IntersectionPoint
                Return New IntersectionPoint With {
                    .Distance = Me.Distance,
                    .IntersectionCount = Me.IntersectionCount,
                    .P = Me.P,
                    .N = Me.N
                }
            End Function
        End Structure

        ''' <summary>
        ''' Three double-precision corner points, stored exactly as passed in.
        ''' </summary>
        Private Structure MicroTriangle
            Public pa As Point3DDouble
            Public pb As Point3DDouble
            Public pc As Point3DDouble

            Public Sub New(v_pa As Point3DDouble, v_pb As Point3DDouble, v_pc As Point3DDouble)
                pa = v_pa
                pb = v_pb
                pc = v_pc
            End Sub
        End Structure

        ''' <summary>
        ''' Four double-precision corners that define a surface by bilinear interpolation. P00 and
        ''' P11 are opposite corners.
        ''' </summary>
        Private Structure BilinearPatch
            Private P00 As Point3DDouble
            Private P01 As Point3DDouble
            Private P10 As Point3DDouble
            Private P11 As Point3DDouble

            Public Sub New(v_p00 As Point3DDouble, v_p01 As Point3DDouble, v_p10 As Point3DDouble, v_p11 As Point3DDouble)
                P00 = v_p00
                P01 = v_p01
                P10 = v_p10
                P11 = v_p11
            End Sub

            ''' <summary>
            ''' Blends the four corners with weights (1-u)(1-v), (1-u)v, u(1-v) and uv, which always
            ''' sum to 1. For example, P(0,1) returns P01 and P(0.5,0.5) returns the average of all
            ''' four corners.
            ''' </summary>
            Public Function P(u As Double, v As Double) As Point3DDouble
                Return (1 - u) * (1 - v) * P00 + (1 - u) * v * P01 + u * (1 - v) * P10 + u * v * P11
            End Function

            ''' <summary>
            ''' Recovers u for a known v from either of two linear equations. It divides by
            ''' whichever candidate denominator, b or c, has the larger magnitude, so the result
            ''' avoids the near-zero divisor.
            ''' </summary>
            Private Function getu(ByVal v As Double, ByVal M1 As Double, ByVal M2 As Double, ByVal J1 As Double, J2 As Double, ByVal K1 As Double, ByVal K2 As Double, ByVal R1 As Double, ByVal R2 As Double) As Double
                Dim a, b, c As Double
                b = v * (M1 - M2) + J1 - J2
                c = v * M1 + J1
                If (Abs(b)) > (Abs(c)) Then
                    a = (v * (K2 - K1) + R2 - R1) / b
                Else
                    a = -(v * K1 + R1) / c
                End If
                Return a
            End Function

            ''' <summary>
            ''' Gets the ray parameter from a point already on the ray by dividing along the axis
            ''' where the direction has its largest magnitude. For example, with D = (0,0,2), O.Z =
            ''' 1 and a point at Z = 5, t = (5-1)/2 = 2.
            ''' </summary>
            Private Function computet(ByVal v_rtRay As Ray, ByVal srfpos As Point3DDouble) As Double

                Dim x, y, z As Double

                x = Abs(v_rtRay.D.X)
                y = Abs(v_rtRay.D.Y)
                z = Abs(v_rtRay.D.Z)

                If x >= y And x >= z Then
                    Return (srfpos.X - v_rtRay.O.X) / v_rtRay.D.X
                ElseIf y >= z Then
                    Return (srfpos.Y - v_rtRay.O.Y) / v_rtRay.D.Y
                Else
                    Return (srfpos.Z - v_rtRay.O.Z) / v_rtRay.D.Z
                End If

            End Function

            ''' <summary>
            ''' Each patch coordinate difference is cross-multiplied with the ray direction (the D.Z
            ''' terms) to eliminate t. This leaves two equations in u and v; eliminating u gives
            ''' EQ_A*v^2 + EQ_B*v + EQ_C = 0. The Select then treats Result as the number of roots
            ''' stored in roots within [-ray_epsilon, 1+ray_epsilon].
            ''' </summary>
            Public Function RayPatchIntersection(ByVal v_rtRay As Ray, ByRef u As Double, ByRef v As Double, ByRef t As Double) As Boolean

                Dim A As Double = P11.X - P10.X - P01.X + P00.X
                Dim B As Double = P11.Y - P10.Y - P01.Y + P00.Y
                Dim C As Double = P11.Z - P10.Z - P01.Z + P00.Z
                Dim D As Double = A * v_rtRay.D.Z - C * v_rtRay.D.X
                Dim E As Double = B * v_rtRay.D.Z - C * v_rtRay.D.Y
                Dim F As Double = P10.X - P00.X
                Dim G As Double = P10.Y - P00.Y
                Dim H As Double = P10.Z - P00.Z
                Dim I As Double = F * v_rtRay.D.Z - H * v_rtRay.D.X
                Dim J As Double = G * v_rtRay.D.Z - H * v_rtRay.D.Y
                Dim K As Double = P01.X - P00.X
                Dim L As Double = P01.Y - P00.Y
                Dim M As Double = P01.Z - P00.Z
                Dim N As Double = K * v_rtRay.D.Z - M * v_rtRay.D.X
                Dim O As Double = L * v_rtRay.D.Z - M * v_rtRay.D.Y
                Dim PP As Double = P00.X - v_rtRay.O.X
                Dim Q As Double = P00.Y - v_rtRay.O.Y
                Dim R As Double = P00.Z - v_rtRay.O.Z
                Dim S As Double = PP * v_rtRay.D.Z - R * v_rtRay.D.X
                Dim TT As Double = Q * v_rtRay.D.Z - R * v_rtRay.D.Y
                Dim EQ_A As Double = E * N - D * O
                Dim EQ_B As Double = E * S - D * TT + J * N - I * O
                Dim EQ_C As Double = J * S - I * TT
                Dim roots(1) As Double
                Dim Result As Integer = QuadraticRoot(EQ_A, EQ_B, EQ_C, -ray_epsilon, 1 + ray_epsilon, roots)
                Select Case Result
                    Case 0
                        Return False
                    Case 1
                        Dim temp As Point3DDouble
                        v = roots(0)
                        u = getu(roots(0), E, D, J, I, O, N, TT, S)
                        temp = P(u, v)
                        t = computet(v_rtRay, temp)

                        ' A hit counts only when u lies within the epsilon-widened unit range and
                        ' the point is in front of the ray origin (t > 0).
                        If u < 1 + ray_epsilon And u > -ray_epsilon And t > 0 Then
                            Return True
                        Else
                            Return False
                        End If
                    ' With two candidate v values, the first is checked first. If it is valid, the
                    ' second replaces it only when its u is also in range and its t is
                    ' non-negative and no larger. If the first is invalid, the second is tried
                    ' alone, with the same u and t > 0 checks.
                    Case 2
                        Dim temp As Point3DDouble
                        Dim utemp, ttemp As Double
                        Dim temp2 As Point3DDouble

                        v = roots(0)
                        u = getu(roots(0), E, D, J, I, O, N, TT, S)
                        temp2 = P(u, v)
                        t = computet(v_rtRay, temp2)

                        If u < 1 + ray_epsilon And u > -ray_epsilon And t > 0 Then
                            utemp = getu(roots(1), E, D, J, I, O, N, TT, S)
                            If utemp < 1 + ray_epsilon And utemp > -ray_epsilon Then
                                temp = P(utemp, roots(1))
                                ttemp = computet(v_rtRay, temp)
                                ' The first hit is kept when the second lies behind the origin or
                                ' is farther away. Otherwise u, v and t are overwritten with the
                                ' nearer second hit.
                                If ttemp < 0 Or t < ttemp Then
                                    Return True
                                Else
                                    v = roots(1)
                                    u = utemp
                                    t = ttemp
                                    Return True
                                End If
                            Else
                                Return True
                            End If
                        Else
                            v = roots(1)
                            u = getu(roots(1), E, D, J, I, O, N, TT, S)
                            temp2 = P(u, v)
                            t = computet(v_rtRay, temp2)
                            If u < 1 + ray_epsilon And u > -ray_epsilon And t > 0 Then
                                Return True
                            Else
                                Return False
                            End If

                        End If
                    Case Else
                        Return False
                End Select

            End Function
        End Structure

        ''' <summary>
        ''' A triangle stored as three indices into a vertex array, plus Group, which Parse and
        ''' ToString do not touch. The solid-angle limits are in steradians: below 0.0003 or above
        ''' 6.22, sample falls back from spherical to area sampling. OneMinusEpsilon is the largest
        ''' Single below 1 and caps sampled coordinates.
        ''' </summary>
        Public Structure Poly3Edge
            Implements IFormattable
            Implements IParseable(Of Poly3Edge)

            Public IVA, IVB, IVC As Integer
            Public Group As Short

            Private Const MinSphericalSampleArea As Single = 0.0003F
            Private Const MaxSphericalSampleArea As Single = 6.22F
            Private Shared OneMinusEpsilon As Single = 0.99999994F

            Public Sub New(_IVA As Integer, _IVB As Integer, _IVC As Integer)
                IVA = _IVA
                IVB = _IVB
                IVC = _IVC
            End Sub

            ''' <summary>
            ''' Returns 0 when any index is past the end of the vertex array. Corners are
            ''' transformed by the instance only when the render engine is an IMetropolis with
            ''' NewMetropolis set; otherwise the area is in local space. The area is half the length
            ''' of the edge cross product. For example, (0,0,0), (1,0,0) and (0,1,0) give 0.5.
            ''' </summary>
            Public Function surfaceArea(ByVal RTParameters As RT_Parameters, ByVal objInstance As BaseInstance, ByRef vertices() As Point3D) As Single
                Dim MaxVertex As Integer = vertices.Count - 1
                If IVA > MaxVertex Or IVB > MaxVertex Or IVC > MaxVertex Then Return 0

                Dim Point_A As Point3D = vertices(IVA)
                Dim Point_B As Point3D = vertices(IVB)
                Dim Point_C As Point3D = vertices(IVC)

                If TypeOf RTParameters.RenderEngine Is BELSAZO.Engine.Render.IMetropolis AndAlso CType(RTParameters.RenderEngine, BELSAZO.Engine.Render.IMetropolis).NewMetropolis Then
                    Point_A = objInstance.Get_TransformPoint(Point_A)
                    Point_B = objInstance.Get_TransformPoint(Point_B)
                    Point_C = objInstance.Get_TransformPoint(Point_C)
                End If

                Dim e1 = Point_B - Point_A
                Dim e2 = Point_C - Point_A
                Return 0.5F * Point3D.Multiply(e1, e2).Length
            End Function

            ''' <summary>
            ''' A non-zero ctx.Sample is the reference point being lit. The corners are then moved
            ''' to world space and the triangle's solid angle seen from that point selects the
            ''' method. Very small or very large solid angles use area sampling converted to a
            ''' solid-angle pdf. Otherwise the spherical triangle is sampled, warped toward corners
            ''' that face ctx.N. A zero reference point uses plain untransformed area sampling with
            ''' pdf fixed at 1.
            ''' </summary>
            Public Function sample(ByVal objInstance As BaseInstance, ByRef vertices() As Point3D, ByRef normals() As Point3D, ByRef N As Point3D, ByVal v_sample As PointF2D, ByVal PolyIndex As Integer, ByVal PolyCount As Integer, ByRef pdf As Single, ByVal ctx As SampleType) As Point3D

                Dim Point_A As Point3D = vertices(IVA)
                Dim Point_B As Point3D = vertices(IVB)
                Dim Point_C As Point3D = vertices(IVC)

                If Not ctx.Sample = Point3D.Zero Then
                    Point_A = objInstance.Get_TransformPoint(Point_A)
                    Point_B = objInstance.Get_TransformPoint(Point_B)
                    Point_C = objInstance.Get_TransformPoint(Point_C)

                    Dim solAngle As Single = SolidAngle(ctx.Sample, Point_A, Point_B, Point_C)

                    ' Area sampling gives pdf = 1/area. Dividing by |cos| / distance^2 converts it
                    ' to solid angle. For example, area 2 gives pdf 0.5, and at distance 2 with
                    ' cos 1 the result is 0.5 / 0.25 = 2. A degenerate triangle makes pdf
                    ' infinite, and the check below then returns a zero pdf and point.
                    If solAngle < MinSphericalSampleArea Or solAngle > MaxSphericalSampleArea Then
                        Dim intr_p, intr_n As Point3D
                        sample(v_sample, Point_A, Point_B, Point_C, normals, PolyIndex, PolyCount, intr_p, intr_n, pdf)
                        Dim wi As Point3D = intr_p - ctx.Sample
                        If wi.LengthSquared = 0 Then
                            pdf = 0
                            Return Point3D.Zero
                        End If
                        wi = wi.NormalizeFun()
                        pdf /= (Abs(intr_n.DOT(-wi)) / (ctx.Sample - intr_p).LengthSquared())
                        If Single.IsInfinity(pdf) Then
                            pdf = 0
                            Return Point3D.Zero
                        End If
                        N = intr_n
                        Return intr_p
                    Else
                        Dim ctxP As Point3D = ctx.Sample
                        Dim v As Point3D() = {
                            (Point_A - ctxP).NormalizeFun(),
                            (Point_B - ctxP).NormalizeFun(),
                            (Point_C - ctxP).NormalizeFun()
                        }

                        ' The four bilinear weights are the absolute cosines between ctx.N and the
                        ' corner directions, ordered B, B, A, C. Each is clamped to at least 0.01,
                        ' so no corner gets zero weight.
                        Dim w = New Single() {Max(0.01, Abs(ctx.N.DOT(v(1)))), Max(0.01, Abs(ctx.N.DOT(v(1)))), Max(0.01, Abs(ctx.N.DOT(v(0)))), Max(0.01, Abs(ctx.N.DOT(v(2))))}
                        Dim u As PointF2D = v_sample
                        u = SampleBilinear(u, w)
                        pdf = BilinearPDF(u, w)
                        Dim sphTriArea As Single
                        ' sphTriArea receives 1/(spherical area) from SampleSphericalTriangle, or
                        ' 0 for a degenerate triangle. Multiplying it in makes pdf the bilinear
                        ' warp density times the uniform solid-angle density.
                        Dim b As Point3D = SampleSphericalTriangle({Point_A, Point_B, Point_C}, ctx.Sample, u, sphTriArea)
                        If sphTriArea = 0 Then Return Point3D.Zero
                        pdf *= sphTriArea
                        ' The point is the barycentric blend of the world-space corners. N starts
                        ' as the normalised edge cross product.
                        Dim p As Point3D = b.X * Point_A + b.Y * Point_B + b.Z * Point_C
                        N = ((Point_B - Point_A) * (Point_C - Point_A)).NormalizeFun()

                        ' Compute shading normal _ns_ for spherical triangle sample
                        ' Compute barycentric-weighted interpolated normal _ns_
                        Dim ns As Point3D
                        ' Corner normals are read from the three per-corner blocks. Their
                        ' barycentric blend is the shading normal that the geometric normal is
                        ' oriented against.
                        Dim ns1 As Point3D = normals(PolyIndex)
                        Dim ns2 As Point3D = normals(PolyCount + 1 + PolyIndex)
                        Dim ns3 As Point3D = normals(2 * (PolyCount + 1) + PolyIndex)
                        ns = b.X * ns1 + b.Y * ns2 + b.Z * ns3
                        ns.Normalize()

                        ' Align geometric normal with shading normal
                        N = Point3D.FaceForward(N, ns)

                        Return p

                    End If

                Else

                    ' This branch uses the untransformed vertices and reports pdf as 1, not
                    ' 1/area.
                    pdf = 1

                    ' Sample point on triangle uniformly at random
                    Dim b1 As PointF2D = v_sample.squareToUniformTriangle()

                    Dim dp02 As Point3D = Point_B - Point_A
                    Dim dp12 As Point3D = Point_C - Point_A

                    Dim p As Point3D = Point_A + dp02 * b1.X + dp12 * b1.Y

                    ' Compute surface normal for sampled point on triangle
                    Dim ns1 As Point3D = normals(PolyIndex)
                    Dim ns2 As Point3D = normals(PolyCount + 1 + PolyIndex)
                    Dim ns3 As Point3D = normals(2 * (PolyCount + 1) + PolyIndex)
                    ' A gets weight 1 - b1.X - b1.Y, B gets b1.X and C gets b1.Y. The blended
                    ' corner normal is then inverted.
                    N = (ns1 * (1 - b1.X - b1.Y) + ns2 * b1.X + ns3 * b1.Y).NormalizeFun()
                    N.Invert()

                    Return p

                End If

            End Function

            ''' <summary>
            ''' Always transforms the corners by the instance and uses area sampling, so pdf is 1
            ''' over the world-space area.
            ''' </summary>
            Public Function sample(ByVal objInstance As BaseInstance, ByRef vertices() As Point3D, ByRef normals() As Point3D, ByRef N As Point3D, ByVal v_sample As PointF2D, ByVal PolyIndex As Integer, ByVal PolyCount As Integer, ByRef pdf As Single) As Point3D

                Dim intr_p As Point3D

                Dim Point_A As Point3D = vertices(IVA)
                Dim Point_B As Point3D = vertices(IVB)
                Dim Point_C As Point3D = vertices(IVC)

                Point_A = objInstance.Get_TransformPoint(Point_A)
                Point_B = objInstance.Get_TransformPoint(Point_B)
                Point_C = objInstance.Get_TransformPoint(Point_C)

                sample(v_sample, Point_A, Point_B, Point_C, normals, PolyIndex, PolyCount, intr_p, N, pdf)

                Return intr_p
            End Function

            ''' <summary>
            ''' The two values from squareToUniformTriangle weight edges AB and AC, and the same
            ''' weights blend the three corner normals. intr_pdf is 1/area, which is infinite for a
            ''' zero-area triangle.
            ''' </summary>
            Private Sub sample(ByVal u As PointF2D, ByVal p0 As Point3D, ByVal p1 As Point3D, ByVal p2 As Point3D, ByRef normals() As Point3D, ByVal PolyIndex As Integer, ByVal PolyCount As Integer, ByRef intr_p As Point3D, ByRef intr_n As Point3D, ByRef intr_pdf As Single)
                Dim b As PointF2D = u.squareToUniformTriangle()

                Dim dp02 As Point3D = p1 - p0
                Dim dp12 As Point3D = p2 - p0

                intr_p = p0 + dp02 * b.X + dp12 * b.Y

                Dim ns1 As Point3D = normals(PolyIndex)
                Dim ns2 As Point3D = normals(PolyCount + 1 + PolyIndex)
                Dim ns3 As Point3D = normals(2 * (PolyCount + 1) + PolyIndex)

                intr_n = (ns1 * (1 - b.X - b.Y) + ns2 * b.X + ns3 * b.Y).NormalizeFun()

                intr_n.Invert()

                intr_pdf = 1 / Area(p0, p1, p2)
            End Sub

            ''' <summary>
            ''' The area after the instance transform, used as world-space area.
            ''' </summary>
            Public Function Area(ByVal objInstance As BaseInstance, ByRef vertices() As Point3D) As Single
                Dim Point_A As Point3D = vertices(IVA)
                Dim Point_B As Point3D = vertices(IVB)
                Dim Point_C As Point3D = vertices(IVC)

                Point_A = objInstance.Get_TransformPoint(Point_A)
                Point_B = objInstance.Get_TransformPoint(Point_B)
                Point_C = objInstance.Get_TransformPoint(Point_C)

                Return Area(Point_A, Point_B, Point_C)
            End Function

            Private Function Area(p0 As Point3D, p1 As Point3D, p2 As Point3D) As Single
                Return 0.5F * ((p1 - p0) * (p2 - p0)).Length
            End Function

            ''' <summary>
            ''' Projects the corners onto the unit sphere around p. The spherical triangle's area is
            ''' the solid angle the triangle covers from p.
            ''' </summary>
            Private Function SolidAngle(ByVal p As Point3D, p0 As Point3D, p1 As Point3D, p2 As Point3D) As Single
                Return SphericalTriangleArea((p0 - p).NormalizeFun(), (p1 - p).NormalizeFun(), (p2 - p).NormalizeFun())
            End Function

            Private Function SphericalTriangleArea(a As Point3D, b As Point3D, c As Point3D) As Single
                ' The spherical excess is 2*atan2(triple product, 1 + sum of pairwise dots). For
                ' the three unit axes this is 2*atan2(1, 1) = pi/2, one octant. Abs makes the
                ' winding order irrelevant.
                Dim excess As Double = 2 * Atan2(CDbl(a.DOT(b * c)), CDbl(1 + a.DOT(b) + a.DOT(c) + b.DOT(c)))
                Return Abs(excess)
            End Function

            ''' <summary>
            ''' Y is drawn first from the marginal density, which runs linearly from w0+w1 to w2+w3.
            ''' X is then drawn from the conditional density whose end weights are interpolated at
            ''' r.Y.
            ''' </summary>
            Private Function SampleBilinear(ByVal u As PointF2D, ByVal w() As Single) As PointF2D
                Dim r As PointF2D
                r.Y = SampleLinear(u.Y, w(0) + w(1), w(2) + w(3))
                r.X = SampleLinear(u.X, modNow3D.Lerp(r.Y, w(0), w(2)), modNow3D.Lerp(r.Y, w(1), w(3)))
                Return r
            End Function

            ''' <summary>
            ''' Inverts the cumulative distribution of a linear density from a to b. With a = b = 1
            ''' it returns x = u*2/(1+1) = u, so sampling is uniform. The early return avoids a
            ''' zero-over-zero, and the result is capped just below 1.
            ''' </summary>
            Private Function SampleLinear(ByVal u As Single, a As Single, b As Single) As Single
                If u = 0 And a = 0 Then Return 0
                Dim x As Single = u * (a + b) / (a + Sqrt(modNow3D.Lerp(u, modCommons.Sqr(a), modCommons.Sqr(b))))
                Return Min(x, OneMinusEpsilon)
            End Function

            ''' <summary>
            ''' Returns 0 outside the unit square and a uniform 1 when all weights are zero.
            ''' Otherwise it divides the bilinear blend by the mean weight, which is the weight sum
            ''' over 4, so the density integrates to 1. Equal weights give 1 everywhere.
            ''' </summary>
            Private Function BilinearPDF(ByVal p As PointF2D, w() As Single) As Single
                If p.X < 0 Or p.X > 1 Or p.Y < 0 Or p.Y > 1 Then Return 0
                If w(0) + w(1) + w(2) + w(3) = 0 Then Return 1
                Return 4 * ((1 - p.X) * (1 - p.Y) * w(0) + p.X * (1 - p.Y) * w(1) + (1 - p.X) * p.Y * w(2) + p.X * p.Y * w(3)) / (w(0) + w(1) + w(2) + w(3))
            End Function

            ''' <summary>
            ''' Returns barycentric weights of a point on triangle v whose direction from p is
            ''' uniform over the triangle's solid angle. pdf is set to 1/(solid angle), or 0 when
            ''' the angle sum does not exceed pi. A zero-length edge normal returns a zero vector
            ''' with pdf left at 0.
            ''' </summary>
            Private Function SampleSphericalTriangle(ByVal v() As Point3D, ByVal p As Point3D, ByVal u As PointF2D, ByRef pdf As Single) As Point3D

                pdf = 0

                Dim a = v(0) - p
                Dim B = v(1) - p
                Dim c = v(2) - p

                a = a.NormalizeFun()
                B = B.NormalizeFun()
                c = c.NormalizeFun()

                Dim n_ab = a * B
                Dim n_bc = B * c
                Dim n_ca = c * a

                If n_ab.LengthSquared = 0 Or n_bc.LengthSquared = 0 Or n_ca.LengthSquared = 0 Then Return Point3D.Zero

                n_ab = n_ab.NormalizeFun()
                n_bc = n_bc.NormalizeFun()
                n_ca = n_ca.NormalizeFun()

                ' Find angles $\alpha$, $\beta$, and $\gamma$ for spherical triangle
                Dim alpha As Single = AngleBetween(n_ab, -n_ca)
                Dim beta As Single = AngleBetween(n_bc, -n_ab)
                Dim gamma As Single = AngleBetween(n_ca, -n_bc)

                ' Uniformly sample triangle area $A$
                Dim Area = alpha + beta + gamma
                Dim A_pi = modNow3D.Lerp(u.X, Math.PI, Area)

                ' Find $\cos\beta'$ for point along _b_ for sampled area _Ap_
                Dim AreaMinusPi As Single = Area - Math.PI
                pdf = If(AreaMinusPi <= 0, 0, 1 / AreaMinusPi)

                Dim CosAlpha As Single = Cos(alpha)
                Dim SinAlpha As Single = Sin(alpha)
                Dim sinPhi As Single = Sin(A_pi) * CosAlpha - Cos(A_pi) * SinAlpha
                Dim cosPhi As Single = Cos(A_pi) * CosAlpha + Sin(A_pi) * SinAlpha

                Dim k1 = cosPhi + CosAlpha
                Dim k2 = sinPhi - SinAlpha * a.DOT(B)
                ' Solves for the cosine of the arc from a to the new corner c' on arc AC, so that
                ' triangle a, B, c' has the chosen sub-area. It is clamped to [-1, 1] against
                ' roundoff.
                Dim cosBp = (k2 + DifferenceOfProducts(k2, cosPhi, k1, sinPhi) * CosAlpha) / (SumOfProducts(k2, sinPhi, k1, cosPhi) * SinAlpha)
                cosBp = modCommons.Clamp(cosBp, -1, 1)

                ' Sample $c'$ along the arc between _A_ and _C_
                Dim sinBp = modCommons.SafeSqrt(1 - modCommons.Sqr(cosBp))
                Dim cp = cosBp * a + sinBp * GramSchmidt(c, a).NormalizeFun()

                ' Compute sampled spherical triangle direction and return barycentrics
                Dim cosTheta As Single = 1 - u.Y * (1 - cp.DOT(B))
                Dim sinTheta As Single = modCommons.SafeSqrt(1 - modCommons.Sqr(cosTheta))
                Dim w As Point3D = cosTheta * B + sinTheta * GramSchmidt(cp, B).NormalizeFun()

                ' Find barycentric coordinates for sampled direction _w_
                Dim e1 = v(1) - v(0)
                Dim e2 = v(2) - v(0)
                Dim s1 = w * e2
                Dim divisor = s1.DOT(e1)
                If divisor = 0 Then Return New Point3D(1.0F / 3.0F, 1.0F / 3.0F, 1.0F / 3.0F)
                Dim invDivisor As Single = 1 / divisor
                Dim s = p - v(0)
                Dim b1 As Single = s.DOT(s1) * invDivisor
                Dim b2 As Single = w.DOT(s * e1) * invDivisor

                ' Overcome roundoff errors and return sampled barycentrics
                b1 = modCommons.Clamp(b1, 0, 1)
                b2 = modCommons.Clamp(b2, 0, 1)
                If b1 + b2 > 1 Then
                    b1 /= b1 + b2
                    b2 /= b1 + b2
                End If

                Return New Point3D(1 - b1 - b2, b1, b2)

            End Function

            ''' <summary>
            ''' Removes from v its component along w; the result is perpendicular to w only when w
            ''' is unit length.
            ''' </summary>
            Private Function GramSchmidt(ByVal v As Point3D, ByVal w As Point3D) As Point3D
                Return v - v.DOT(w) * w
            End Function

            Private Function DifferenceOfProducts(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single) As Single
                Return a * b - c * d
            End Function

            Private Function SumOfProducts(ByVal a As Single, ByVal b As Single, ByVal c As Single, ByVal d As Single) As Single
                Return a * b + c * d
            End Function

            ''' <summary>
            ''' Measures the angle through the chord length with asin, adding the vectors instead of
            ''' subtracting them past 90 degrees, and assumes unit inputs. For orthogonal unit
            ''' vectors the chord is sqrt 2, giving 2*asin(0.7071) = pi/2.
            ''' </summary>
            Private Function AngleBetween(ByVal v1 As Point3D, ByVal v2 As Point3D) As Single
                If v1.DOT(v2) < 0 Then
                    Return Math.PI - 2 * SafeASin((v1 + v2).Length / 2)
                Else
                    Return 2 * SafeASin((v2 - v1).Length / 2)
                End If
            End Function

            Private Function SafeASin(ByVal x As Single) As Single
                Return Asin(modCommons.Clamp(x, -1, 1))
            End Function

            ''' <summary>
            ''' The format argument is ignored. The output is the three indices separated by single
            ''' spaces, the same layout Parse reads.
            ''' </summary>
            Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
                Return IVA.ToString(formatProvider) & " " & IVB.ToString(formatProvider) & " " & IVC.ToString(formatProvider)
            End Function

            Public Overloads Function ToString(ByVal format As String) As String
                Return ToString("", File.FileManager.EngCultureInfo)
            End Function

            Public Overloads Overrides Function ToString() As String
                Return ToString("")
            End Function

            Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
                Return ToString("", formatProvider)
            End Function

            ''' <summary>
            ''' Accepts exactly three integers separated by single spaces. For example, "0 1 2"
            ''' gives (0,1,2), while a double space gives four tokens and fails. Every failure is
            ''' rethrown as one "Poly3Edge type mismatch" exception, and Group is left at 0. Parse
            ''' is an instance method that returns a new value, which is why callers write New
            ''' Poly3Edge().Parse(...).
            ''' </summary>
            Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As Poly3Edge Implements IParseable(Of Poly3Edge).Parse
                Try
                    Dim vert() As String = Split(Value, " ", , CompareMethod.Text)
                    If vert.Length = 3 Then
                        Dim a As Integer = Integer.Parse(vert(0), formatProvider)
                        Dim B As Integer = Integer.Parse(vert(1), formatProvider)
                        Dim c As Integer = Integer.Parse(vert(2), formatProvider)
                        Return New Poly3Edge(a, B, c)
                    Else
                        Throw New System.Exception()
                    End If
                Catch ex As System.Exception
                    Throw New System.Exception("Poly3Edge type mismatch", ex)
                End Try
            End Function

            Public Overloads Function Parse(ByVal Value As String) As Poly3Edge
                Return Parse(Value, File.FileManager.EngCultureInfo)
            End Function
        End Structure

        ''' <summary>
        ''' Holds, for one triangle, the three indices into the UV coordinate array, using the same
        ''' space-separated text layout as Poly3Edge.
        ''' </summary>
        Public Structure PolyTextCoord
            Implements IFormattable
            Implements IParseable(Of PolyTextCoord)

            Public IVA, IVB, IVC As Integer

            Public Sub New(ByVal _IVA As Integer, ByVal _IVB As Integer, ByVal _IVC As Integer)
                IVA = _IVA
                IVB = _IVB
                IVC = _IVC
            End Sub

            Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
                Return IVA.ToString(formatProvider) & " " & IVB.ToString(formatProvider) & " " & IVC.ToString(formatProvider)
            End Function

            Public Overloads Function ToString(ByVal format As String) As String
                Return ToString("", File.FileManager.EngCultureInfo)
            End Function

            Public Overloads Overrides Function ToString() As String
                Return ToString("")
            End Function

            Public Overloads Function ToString(ByVal formatProvider As IFormatProvider) As String
                Return ToString("", formatProvider)
            End Function

            ''' <summary>
            ''' Same rules as Poly3Edge.Parse: exactly three single-space-separated integers, with
            ''' any failure rethrown as a single "PolyTextCoord type mismatch" exception.
            ''' </summary>
            Public Overloads Function Parse(ByVal Value As String, ByVal formatProvider As IFormatProvider) As PolyTextCoord Implements IParseable(Of PolyTextCoord).Parse
                Try
                    Dim vert() As String = Split(Value, " ", , CompareMethod.Text)
                    If vert.Length = 3 Then
                        Dim a As Integer = Integer.Parse(vert(0), formatProvider)
                        Dim B As Integer = Integer.Parse(vert(1), formatProvider)
                        Dim c As Integer = Integer.Parse(vert(2), formatProvider)
                        Return New PolyTextCoord(a, B, c)
                    Else
                        Throw New System.Exception()
                    End If
                Catch ex As System.Exception
                    Throw New System.Exception("PolyTextCoord type mismatch", ex)
                End Try
            End Function

            Public Overloads Function Parse(ByVal Value As String) As PolyTextCoord
                Return Parse(Value, File.FileManager.EngCultureInfo)
            End Function
        End Structure

        Partial Public Class CanExecAction
            Inherits BELSAZO.Shape.CanExecAction

        End Class

    End Class
End Namespace
