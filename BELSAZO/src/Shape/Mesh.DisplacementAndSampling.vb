' Turns ray hits on displaced micro-triangles into intersection points, tests rays against
' triangles and planes, solves quadratics, samples points on the mesh surface for light sampling,
' and resets the mesh storage. For a displaced hit, getDisplacementIntersectPoint interpolates the
' hit position from the micro-triangle corners. When m_TestNewNormal is set, it gets a smoothed
' normal from getDisplacementNormal3, which visits neighbouring grid cells through
' CheckMicroTriangle. CheckMicroTriangle moves each corner with GetDisplacedP, which reads
' m_DisplacementMap. The displacement fields are copied from the map whenever it raises
' onMapValueChanged, and that handler also flags the precalc for rebuilding. Sampling picks a
' polygon from the precalculated area distribution of the instance and multiplies the two pdfs.
Imports BELSAZO.Shape.Precalc

Namespace Shape
Partial Public Class Mesh
    Inherits BaseShape
    Implements IParentPrimitive
    Implements IMeshAttributes
    Implements BELSAZO.Undo.IUndo(Of Mesh.UndoAction)

#Region "Declarations"

    Private m_TestIntPoint As New List(Of Mesh.SavedIntersectionPoint)
    Private m_RenderSession As New RenderSession
    ''' <summary>
    ''' This field and the four after it are overwritten from m_DisplacementMap each time it raises
    ''' onMapValueChanged, so these initial values only hold until the first change.
    ''' </summary>
    Private m_DisplacementSubdivLevels As Integer = 16
    Private m_DisplacementOffset As Single = 0.0
    Private m_DisplacementScale As Single = 100
    Private m_DisplacementMax As Single = 1
    Private m_DisplacementMin As Single = 0
    ''' <summary>
    ''' When true, getDisplacementIntersectPoint replaces the flat micro-triangle normal with one
    ''' averaged from displaced neighbouring micro-triangles.
    ''' </summary>
    Private m_TestNewNormal As Boolean = True

#Region "Displament Mapping"
    ''' <summary>
    ''' a, b and c are the corners of the hit micro-triangle in object space, and b0..b2 are the
    ''' barycentric weights of the hit on them. Most other arguments are only passed on to
    ''' getDisplacementNormal3. The returned point always has IntersectionCount 1, and its Distance
    ''' stays at Scene.RT_MaxLenght.
    ''' </summary>
    Private Function getDisplacementIntersectPoint(ByVal Po As Integer, ByVal colFounds As List(Of Integer), ByVal objInstance As Instance.BaseInstance, ByVal objViewport As Viewport, ByVal v_RTRay As Ray, ByVal N As Integer, ByVal delta As Double, ByVal IVA As Integer, ByVal IVB As Integer, ByVal IVC As Integer, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal p3 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble, ByVal n3 As Point3DDouble, ByVal i As Integer, ByVal j As Integer, ByVal k As Integer, ByVal a As Point3DDouble, ByVal b As Point3DDouble, ByVal c As Point3DDouble, ByVal b0 As Double, ByVal b1 As Double, ByVal b2 As Double, ByVal e1 As Point3DDouble, ByVal e2 As Point3DDouble) As IntersectionPoint

        ' The interpolated hit point. For example, b0 = 0.5 and b1 = b2 = 0.25 give half of a plus
        ' a quarter each of b and c.
        Dim vUV As Point3DDouble = a * b0 + b * b1 + c * b2
        Dim NR As Point3DDouble
        Dim IntersPoint As New IntersectionPoint(Me)
        IntersPoint.IntersectionCount = 0
        IntersPoint.Distance = Scene.RT_MaxLenght

        ' The flat normal is the product of the two edge vectors. It also serves as the starting
        ' value for each corner accumulator when a smoothed normal is requested.
        NR = Point3DDouble.Multiply(e1, e2).NormalizeFun

        If Me.m_TestNewNormal = True Then

            NR = Me.getDisplacementNormal3(Po, colFounds, v_RTRay, objInstance, objViewport, N, delta, i, j, k, IVA, IVB, IVC, p1, p2, p3, n1, n2, n3, NR, a, b, c, b0, b1, b2)

        End If

        ' The normal is normalized again and then negated, so the returned normal points opposite
        ' to the e1-by-e2 orientation.
        NR = NR.NormalizeFun
        NR = -NR

        If modNow3D.g_displacement_check_tmin = True Then

            ' t is measured in object space from the ray origin to vUV, while P below is moved
            ' into instance space.
            IntersPoint.t = (vUV.toPoint3D - v_RTRay.O).Length

        End If


        ' Normals go through NormalTransformMatrix and positions through TransformMatrix, so both
        ' end up in the instance frame.
        IntersPoint.N = objInstance.NormalTransformMatrix.VertexMultiply(NR.toPoint3D)
        IntersPoint.P = objInstance.TransformMatrix.VertexMultiply(vUV.toPoint3D)
        IntersPoint.IntersectionCount = 1

        getDisplacementIntersectPoint = IntersPoint

    End Function
    ''' <summary>
    ''' Compares each axis separately against ray_epsilon, which amounts to a box test rather than a
    ''' Euclidean distance. Two points that differ by exactly ray_epsilon on all three axes still
    ''' count as similar. The first axis over the tolerance returns False.
    ''' </summary>
    Private Function CheckSimilar_Point3DDouble(ByVal a As Point3DDouble, ByVal b As Point3DDouble) As Boolean

        If Math.Abs(a.X - b.X) > ray_epsilon Then

            CheckSimilar_Point3DDouble = False
            Exit Function

        End If

        If Math.Abs(a.Y - b.Y) > ray_epsilon Then

            CheckSimilar_Point3DDouble = False
            Exit Function

        End If

        If Math.Abs(a.Z - b.Z) > ray_epsilon Then

            CheckSimilar_Point3DDouble = False
            Exit Function

        End If

        CheckSimilar_Point3DDouble = True

    End Function
    ''' <summary>
    ''' Visits the 26 cells around (i, j, k) in the index grid, skipping the centre and any index
    ''' outside 0..N-1. Each accepted neighbour adds its displaced face normal to one of three
    ''' corner accumulators. The result is the barycentric blend of those accumulators using b0..b2,
    ''' normalized.
    ''' </summary>
    Private Function getDisplacementNormal3(ByVal PoT As Integer, ByVal colFounds As List(Of Integer), ByVal v_RTRay As Ray, ByVal objInstance As Instance.BaseInstance, ByVal objViewport As Viewport, ByVal N As Integer, ByVal Delta As Double, ByVal i As Integer, ByVal j As Integer, ByVal k As Integer, ByVal IVA As Integer, ByVal IVB As Integer, ByVal IVC As Integer, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal p3 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble, ByVal n3 As Point3DDouble, ByVal nnT As Point3DDouble, ByVal aT As Point3DDouble, ByVal bT As Point3DDouble, ByVal cT As Point3DDouble, ByVal b0 As Double, ByVal b1 As Double, ByVal b2 As Double) As Point3DDouble

        Dim mx As Integer = 0
        ' Every accumulator starts at the flat normal nnT. If no neighbour matches, the blend is
        ' nnT times (b0+b1+b2), so the result has the direction of nnT.
        Dim NewANormal As Point3DDouble = nnT
        Dim NewBNormal As Point3DDouble = nnT
        Dim NewCNormal As Point3DDouble = nnT

        ' One list is shared by all 26 neighbour calls. CheckMicroTriangle rejects a neighbour
        ' whose corner coincides with one that was already processed, so no face normal is added
        ' twice.
        Dim OffsetTriangles As New List(Of MicroTriangle)

        'getDisplacementNormal3
        If Me.m_TestNewNormal = True Then

            Dim mxt As Integer
            Dim IT As Integer
            Dim JT As Integer

            For mxt = -1 To 1
                For IT = -1 To 1
                    For JT = -1 To 1

                        ' mx counts the centre cell and each neighbour that contributed, but the
                        ' returned normal does not depend on it.
                        If mxt = 0 And IT = 0 And JT = 0 Then
                            mx += 1
                        Else

                            Dim III As Integer = i + mxt
                            Dim JJJ As Integer = j + IT
                            Dim KKK As Integer = k + JT

                            ' The empty branches act as a bounds filter. With N = 16 and i = 15,
                            ' the offset mxt = +1 gives III = 16, and that cell is skipped.
                            If III < 0 Or JJJ < 0 Or KKK < 0 Then
                            ElseIf III >= N Or JJJ >= N Or KKK >= N Then
                            Else

                                ' NewANormal, NewBNormal and NewCNormal are passed ByRef and can
                                ' each grow during this call.
                                Dim bFound As Boolean = Me.CheckMicroTriangle(objInstance, objViewport, N, Delta, III, JJJ, KKK, p1, p2, p3, n1, n2, n3, aT, bT, cT, NewANormal, NewBNormal, NewCNormal, OffsetTriangles)

                                If bFound = True Then
                                    mx += 1
                                End If

                            End If

                        End If

                    Next
                Next
            Next

        End If

        Dim vNe As Point3DDouble

        vNe = NewANormal * b0 + NewBNormal * b1 + NewCNormal * b2

        vNe = vNe.NormalizeFun

        getDisplacementNormal3 = vNe

    End Function
    ''' <summary>
    ''' Blend for corner p0. Four cubic weights come from the Beta-to-Gamma ratio, and they scale
    ''' four vector terms built from the edges p0-p1 and p0-p2 and their normals. P1h and P2h follow
    ''' the same pattern for the other corners.
    ''' </summary>
    Private Function getDisplacement_P0h(ByVal Alpha As Double, ByVal Beta As Double, ByVal Gamma As Double, ByVal p0 As Point3DDouble, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal n0 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble) As Point3DDouble

        Dim h0 As Double = Me.getDisplacement_Hermit(0, Beta, Gamma)
        Dim h1 As Double = Me.getDisplacement_Hermit(1, Beta, Gamma)
        Dim h2 As Double = Me.getDisplacement_Hermit(2, Beta, Gamma)
        Dim h3 As Double = Me.getDisplacement_Hermit(3, Beta, Gamma)

        Dim Cahp0p1 As Point3DDouble = Me.getDisplacement_H(n1, n0, p1, p0, Alpha)
        Dim C1hp0 As Point3DDouble = Me.getDisplacement_H1(n1, p1, p0)
        Dim C2hp0 As Point3DDouble = Me.getDisplacement_H1(n0, p2, p0)
        Dim Cahp0p2 As Point3DDouble = Me.getDisplacement_H(n2, n0, p2, p0, Alpha)

        getDisplacement_P0h = h0 * Cahp0p1 + h1 * C1hp0 + h2 * C2hp0 + h3 * Cahp0p2

    End Function
    ''' <summary>
    ''' Same structure as getDisplacement_P0h, but the weights come from Alpha and Gamma and the
    ''' curve terms are taken along the edges into p1.
    ''' </summary>
    Private Function getDisplacement_P1h(ByVal Alpha As Double, ByVal Beta As Double, ByVal Gamma As Double, ByVal p0 As Point3DDouble, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal n0 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble) As Point3DDouble

        Dim h0 As Double = Me.getDisplacement_Hermit(0, Alpha, Gamma)
        Dim h1 As Double = Me.getDisplacement_Hermit(1, Alpha, Gamma)
        Dim h2 As Double = Me.getDisplacement_Hermit(2, Alpha, Gamma)
        Dim h3 As Double = Me.getDisplacement_Hermit(3, Alpha, Gamma)

        Dim Cahp0p1 As Point3DDouble = Me.getDisplacement_H(n0, n1, p0, p1, Beta)
        Dim C1hp0 As Point3DDouble = Me.getDisplacement_H1(n0, p0, p1)
        Dim C2hp0 As Point3DDouble = Me.getDisplacement_H1(n1, p2, p1)
        Dim Cahp0p2 As Point3DDouble = Me.getDisplacement_H(n2, n1, p2, p1, Beta)

        getDisplacement_P1h = h0 * Cahp0p1 + h1 * C1hp0 + h2 * C2hp0 + h3 * Cahp0p2

    End Function
    ''' <summary>
    ''' Same structure again, with the weights from Alpha and Beta and Gamma as the curve parameter.
    ''' </summary>
    Private Function getDisplacement_P2h(ByVal Alpha As Double, ByVal Beta As Double, ByVal Gamma As Double, ByVal p0 As Point3DDouble, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal n0 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble) As Point3DDouble

        Dim h0 As Double = Me.getDisplacement_Hermit(0, Alpha, Beta)
        Dim h1 As Double = Me.getDisplacement_Hermit(1, Alpha, Beta)
        Dim h2 As Double = Me.getDisplacement_Hermit(2, Alpha, Beta)
        Dim h3 As Double = Me.getDisplacement_Hermit(3, Alpha, Beta)

        Dim Cahp0p1 As Point3DDouble = Me.getDisplacement_H(n0, n1, p0, p1, Gamma)
        Dim C1hp0 As Point3DDouble = Me.getDisplacement_H1(n0, p0, p1)
        Dim C2hp0 As Point3DDouble = Me.getDisplacement_H1(n1, p2, p1)
        Dim Cahp0p2 As Point3DDouble = Me.getDisplacement_H(n2, n1, p2, p1, Gamma)

        getDisplacement_P2h = h0 * Cahp0p1 + h1 * C1hp0 + h2 * C2hp0 + h3 * Cahp0p2

    End Function
    Private Function getDisplacement_H(ByVal n0 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal p0 As Point3DDouble, ByVal p1 As Point3DDouble, ByVal BaryCoords As Double) As Point3DDouble

        ' At s = 0 or s = 1 both terms vanish. At s = 0.5 both scalar factors are 0.125, so the
        ' result is 0.125 times the difference of the two normal-edge products.
        getDisplacement_H = n0 * (p0 - p1) * (1 - BaryCoords) ^ 2 * BaryCoords - n1 * (p0 - p1) * (1 - BaryCoords) * BaryCoords ^ 2

    End Function
    Private Function getDisplacement_H1(ByVal n As Point3DDouble, ByVal p0 As Point3DDouble, ByVal p1 As Point3DDouble) As Point3DDouble

        getDisplacement_H1 = (p0 - p1) * n

    End Function
    ''' <summary>
    ''' x is the share of the first coordinate in the pair. For 0.25 and 0.75, x = 0.25, which gives
    ''' h0 = 0.421875, h1 = 0.234375, h2 = 0.046875 and h3 = 0.015625. If both inputs are 0, x is
    ''' NaN and so is every weight. Any iH outside 0..3 returns 0.
    ''' </summary>
    Private Function getDisplacement_Hermit(ByVal iH As Integer, ByVal BaryCoords1 As Double, ByVal BaryCoords2 As Double) As Double

        Dim bx As Double

        Dim x As Double = BaryCoords1 / (BaryCoords1 + BaryCoords2)

        Select Case iH

            Case Is = 0
                bx = (1 - x) ^ 3
            Case Is = 1
                bx = (1 - x ^ 2) * x
            Case Is = 2
                bx = (1 - x) * x ^ 2
            Case Is = 3
                bx = x ^ 3

        End Select

        getDisplacement_Hermit = bx

    End Function
    Private Function getDisplacement_f(ByVal t As Double) As Double

        ' This is a smooth step: f(0) = 0, f(0.5) = 0.5 and f(1) = 1. It has zero slope at both
        ' ends.
        getDisplacement_f = 3 * t ^ 2 - 2 * t ^ 3

    End Function
    Private Function getDisplacement_sigma(ByVal alpha As Double, ByVal beta As Double, ByVal gamma As Double) As Double
        getDisplacement_sigma = getDisplacement_f(alpha) + getDisplacement_f(beta) + getDisplacement_f(gamma)
    End Function
    Private Function getDisplacement_b(ByVal BaryCoord As Double, ByVal alpha As Double, ByVal beta As Double, ByVal gamma As Double) As Double
        ' Dividing by the sum makes the three weights from getDisplacement_Hb add up to 1. For
        ' example, alpha = 1 and beta = gamma = 0 give the weights (1, 0, 0).
        Return getDisplacement_f(BaryCoord) / getDisplacement_sigma(alpha, beta, gamma)
    End Function
    Private Function getDisplacement_Hb(ByVal Alpha As Double, ByVal Beta As Double, ByVal Gamma As Double, ByVal p0 As Point3DDouble, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal n0 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble) As Point3DDouble

        Dim bAlpha As Double = Me.getDisplacement_b(Alpha, Alpha, Beta, Gamma)

        Dim bBeta As Double = Me.getDisplacement_b(Beta, Alpha, Beta, Gamma)

        Dim bGamma As Double = Me.getDisplacement_b(Gamma, Alpha, Beta, Gamma)

        Dim P0h As Point3DDouble = Me.getDisplacement_P0h(Alpha, Beta, Gamma, p0, p1, p2, n0, n1, n2)

        Dim P1h As Point3DDouble = Me.getDisplacement_P1h(Alpha, Beta, Gamma, p0, p1, p2, n0, n1, n2)

        Dim P2h As Point3DDouble = Me.getDisplacement_P2h(Alpha, Beta, Gamma, p0, p1, p2, n0, n1, n2)

        ' The three corner blends are weighted by their smoothed barycentric shares.
        Return bAlpha * P0h + bBeta * P1h + bGamma * P2h

    End Function
    ''' <summary>
    ''' Converts the grid indices (iMT, jMT, kMT) into three barycentric corners spaced by Delta,
    ''' displaces them, and adds the displaced face normal to the accumulator of whichever target
    ''' corner (aT, bT or cT) it touches. Returns True only when a normal was added.
    ''' </summary>
    Private Function CheckMicroTriangle(ByVal objInstance As Instance.BaseInstance, ByVal objViewport As Viewport, ByVal N As Integer, ByVal Delta As Double, ByVal iMT As Integer, ByVal jMT As Integer, ByVal kMT As Integer, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal p3 As Point3DDouble, ByVal n1 As Point3DDouble, ByVal n2 As Point3DDouble, ByVal n3 As Point3DDouble, ByVal aT As Point3DDouble, ByVal bT As Point3DDouble, ByVal cT As Point3DDouble, ByRef NewANormal As Point3DDouble, ByRef NewBNormal As Point3DDouble, ByRef NewCNormal As Point3DDouble, ByRef arTriangles As List(Of MicroTriangle)) As Boolean

        Dim PointAlpha As Double
        Dim PointBeta As Double
        Dim PointGamma As Double

        Dim Alpha As Double
        Dim Beta As Double
        Dim Gamma As Double

        Dim PointAlpha2 As Double
        Dim PointBeta2 As Double
        Dim PointGamma2 As Double

        ' Cells on the outer diagonal use one corner layout, and the other cells use the flipped
        ' layout. For N = 4, Delta = 0.25 and (1, 1, 1), the sum is 3 = N-1. The corners are then
        ' (0.5,0.25,0.25), (0.25,0.5,0.25) and (0.25,0.25,0.5), and each adds up to N·Delta.
        If CInt(iMT + jMT + kMT) = N - 1 Then

            PointAlpha = (iMT + 1) * Delta   'BARICENTRICH NORMALI PER P0
            PointBeta = jMT * Delta
            PointGamma = kMT * Delta
            Alpha = iMT * Delta    'BARICENTRICH PER P1
            Beta = (jMT + 1) * Delta
            Gamma = kMT * Delta
            PointAlpha2 = iMT * Delta  'BARICENTRICH NORMALI PER P2
            PointBeta2 = jMT * Delta
            PointGamma2 = (kMT + 1) * Delta

        Else

            ' In this layout each corner's weights add up to (iMT+jMT+kMT+2)·Delta.
            PointAlpha = (iMT + 1) * Delta 'BARICENTRICH NORMALI PER P0
            PointBeta = jMT * Delta
            PointGamma = (kMT + 1) * Delta
            Alpha = (iMT + 1) * Delta   'BARICENTRICH PER P1
            Beta = (jMT + 1) * Delta
            Gamma = kMT * Delta
            PointAlpha2 = iMT * Delta  'BARICENTRICH NORMALI PER P2
            PointBeta2 = (jMT + 1) * Delta
            PointGamma2 = (kMT + 1) * Delta

        End If

        Dim PA As Point3DDouble = p1 * PointAlpha + p2 * PointBeta + p3 * PointGamma 'NUOVO VERTICE N3D1
        Dim PB As Point3DDouble = p1 * Alpha + p2 * Beta + p3 * Gamma 'NUOVO VERTICE BELSAZO
        Dim PC As Point3DDouble = p1 * PointAlpha2 + p2 * PointBeta2 + p3 * PointGamma2 'NUOVO VERTICE N3D3
        Dim Nn1 As Point3DDouble
        Dim Nn2 As Point3DDouble
        Dim Nn3 As Point3DDouble
        Dim PoP1 As Point3DDouble
        Dim PoP2 As Point3DDouble
        Dim PoP3 As Point3DDouble
        Dim NR As Point3DDouble

        ' If any stored triangle has its matching-slot corner within tolerance of the new one (pa
        ' to PA, pb to PB, pc to PC), the cell is rejected and nothing is added.
        For Each ox As Mesh.MicroTriangle In arTriangles

            If CheckSimilar_Point3DDouble(ox.pa, PA) = True Or CheckSimilar_Point3DDouble(ox.pb, PB) = True Or CheckSimilar_Point3DDouble(ox.pc, PC) = True Then

                CheckMicroTriangle = False
                Exit Function

            End If

        Next

        ' The triangle is recorded before its displacement is tested, so later cells in the same
        ' walk are checked against it even if it matches no target corner.
        arTriangles.Add(New MicroTriangle(PA, PB, PC))

        ' The smooth vertex normals are interpolated and normalized at each corner, and these are
        ' the directions the corners are displaced along.
        NR = n1 * PointAlpha + n2 * PointBeta + n3 * PointGamma
        Nn1 = NR.NormalizeFun
        NR = n1 * Alpha + n2 * Beta + n3 * Gamma
        Nn2 = NR.NormalizeFun
        NR = n1 * PointAlpha2 + n2 * PointBeta2 + n3 * PointGamma2
        Nn3 = NR.NormalizeFun

        PoP1 = GetDisplacedP(objInstance, objViewport, PA, Nn1)
        PoP2 = GetDisplacedP(objInstance, objViewport, PB, Nn2)
        PoP3 = GetDisplacedP(objInstance, objViewport, PC, Nn3)

        ' The targets are tried in the order aT, bT, cT. A micro-triangle that touches both aT and
        ' bT only feeds the A accumulator.
        If Me.CheckSimilar_Point3DDouble(PoP1, aT) = True Or Me.CheckSimilar_Point3DDouble(PoP2, aT) = True Or Me.CheckSimilar_Point3DDouble(PoP3, aT) = True Then

            Dim PoVCA As Point3DDouble
            Dim PoVCB As Point3DDouble

            PoVCA = PoP2 - PoP1
            PoVCB = PoP3 - PoP1
            ' The face normal of the displaced micro-triangle, taken from its two edges out of
            ' PoP1.
            NR = Point3DDouble.Multiply(PoVCA, PoVCB).NormalizeFun
            NewANormal = NewANormal + NR
            CheckMicroTriangle = True

        ElseIf Me.CheckSimilar_Point3DDouble(PoP2, bT) = True Or Me.CheckSimilar_Point3DDouble(PoP3, bT) = True Or Me.CheckSimilar_Point3DDouble(PoP1, bT) = True Then

            Dim PoVCA As Point3DDouble
            Dim PoVCB As Point3DDouble

            PoVCA = PoP2 - PoP1
            PoVCB = PoP3 - PoP1
            NR = Point3DDouble.Multiply(PoVCA, PoVCB).NormalizeFun
            NewBNormal = NewBNormal + NR
            CheckMicroTriangle = True

        ElseIf Me.CheckSimilar_Point3DDouble(PoP3, cT) = True Or Me.CheckSimilar_Point3DDouble(PoP1, cT) = True Or Me.CheckSimilar_Point3DDouble(PoP2, cT) = True Then

            Dim PoVCA As Point3DDouble
            Dim PoVCB As Point3DDouble

            PoVCA = PoP2 - PoP1
            PoVCB = PoP3 - PoP1
            NR = Point3DDouble.Multiply(PoVCA, PoVCB).NormalizeFun
            NewCNormal = NewCNormal + NR
            CheckMicroTriangle = True

        Else

            CheckMicroTriangle = False

        End If

    End Function
    ''' <summary>
    ''' Gives a non-negative remainder for positive b. Mod2(-1, 16) is 15, while -1 Mod 16 is -1.
    ''' Integer Mod throws when b = 0.
    ''' </summary>
    Private Function Mod2(ByVal a As Integer, ByVal b As Integer) As Integer

        Return ((a Mod b) + b) Mod b

    End Function
    ''' <summary>
    ''' Looks up the map value at pbase and moves pbase along n by that value plus
    ''' m_DisplacementOffset. For example, a value of 0.3, an offset of 0.1 and n = (0,0,1) move the
    ''' point 0.4 along +Z. The length of n scales the move, which is why callers pass normalized
    ''' normals.
    ''' </summary>
    Private Function GetDisplacedP(ByVal objInstance As BELSAZO.Instance.BaseInstance, ByVal objViewport As Viewport, ByVal pbase As Point3DDouble, ByVal n As Point3DDouble) As Point3DDouble

        Dim Nc As Point3DDouble
        Dim pc As Point3DDouble

        ' The session gets the negated normal in instance space. The second negation below
        ' restores n before it is used for displacement.
        n = -n

        ' A new session is built on every call, so m_RenderSession is never touched here.
        Dim objRenderSession As New RenderSession

        objRenderSession.Instance = objInstance
        objRenderSession.Viewport = objViewport
        objRenderSession.Camera = objViewport.Camera
        objRenderSession.N = objInstance.NormalTransformMatrix.VertexMultiply(n.toPoint3D)
        objRenderSession.NOld = objRenderSession.N
        objRenderSession.P = objInstance.TransformMatrix.VertexMultiply(pbase.toPoint3D)

        n = -n
        Nc = n

        ' The map value comes from the session built above, which holds P and N in the instance
        ' frame.
        Dim displ As Double = m_DisplacementMap.Get_Value(objRenderSession)

        Nc *= displ + m_DisplacementOffset
        pc = pbase + Nc

        GetDisplacedP = pc

    End Function
#End Region

    ''' <summary>
    ''' Computes the plane of p1, p2 and p3 as A·x + b·y + c·z + d = 0, whose normal (A, b, c) is
    ''' unnormalized. It then finds t, checks the hit against the bounding box and projects onto the
    ''' axis-aligned plane where the triangle is largest. The barycentric test there decides the
    ''' result. On success, b0, b1 and b2 are the weights of p1, p2 and p3.
    ''' </summary>
    Public Shared Function intersectTri(ByVal v_rtRay As Ray, ByVal PolyBBOX As BoundingBox, ByVal p1 As Point3DDouble, ByVal p2 As Point3DDouble, ByVal p3 As Point3DDouble, ByVal e1 As Point3DDouble, ByVal e2 As Point3DDouble, ByRef b0 As Double, ByRef b1 As Double, ByRef b2 As Double, ByRef t As Double, Optional ByRef Inters2DX As Double = 0, Optional ByRef Inters2DY As Double = 0, Optional ByRef CalculateUV As Boolean = False) As Boolean

        Dim N As Point3DDouble = Point3DDouble.Multiply(e1, e2).NormalizeFun
        Dim A As Double = p1.Y * (p2.Z - p3.Z) + p2.Y * (p3.Z - p1.Z) + p3.Y * (p1.Z - p2.Z)
        Dim b As Double = p1.Z * (p2.X - p3.X) + p2.Z * (p3.X - p1.X) + p3.Z * (p1.X - p2.X)
        Dim c As Double = p1.X * (p2.Y - p3.Y) + p2.X * (p3.Y - p1.Y) + p3.X * (p1.Y - p2.Y)
        Dim d As Double = -p1.X * (p2.Y * p3.Z - p3.Y * p2.Z) - p2.X * (p3.Y * p1.Z - p1.Y * p3.Z) - p3.X * (p1.Y * p2.Z - p2.Y * p1.Z)
        Dim NdX As Double = A * v_rtRay.D.X + b * v_rtRay.D.Y + c * v_rtRay.D.Z
        ' t = Dist / NdX. The sign test below drops any hit where the two values have different
        ' signs, which means a negative t. For example, Dist = 2 and NdX = -1 is rejected. Dist =
        ' 0 with a negative NdX is also rejected, because Xor is true.
        Dim Dist As Double = -(A * v_rtRay.O.X + b * v_rtRay.O.Y + c * v_rtRay.O.Z + d)

        'fix versione 7.0.6.1
        If (Dist < 0.0# Xor NdX < 0.0#) Then

            intersectTri = False
            Exit Function

        ElseIf NdX = 0 Then

            'superficie parallela
            intersectTri = False
            Exit Function

        End If

        ' NdX is nonzero here, because the parallel case has already returned.
        t = Dist / NdX

        Dim P As Point3DDouble
        Dim i As Short

        ' P = O + t·D, which is the hit point on the plane.
        P = v_rtRay.O
        P.X += t * v_rtRay.D.X
        P.Y += t * v_rtRay.D.Y
        P.Z += t * v_rtRay.D.Z

        #Region "Test MAX"

        'modifica 7.0.8.1
        If P.X > PolyBBOX.XMax Then

            ' This test and the five after it reject any hit outside PolyBBOX. It is a cheap early
            ' exit, since a point inside the triangle must lie inside its box.
            intersectTri = False
            Exit Function

        End If

        If P.X < PolyBBOX.XMin Then

            intersectTri = False
            Exit Function

        End If

        If P.Y > PolyBBOX.YMax Then

            intersectTri = False
            Exit Function

        End If

        If P.Y < PolyBBOX.YMin Then

            intersectTri = False
            Exit Function

        End If

        If P.Z > PolyBBOX.ZMax Then

            intersectTri = False
            Exit Function

        End If

        If P.Z < PolyBBOX.ZMin Then

            intersectTri = False
            Exit Function

        End If

        #End Region


        #Region "get asse proiezione"

        ' Drops the axis where the normal is largest, so the projected triangle keeps the most
        ' area. For N = (0.2, 0.9, 0.1), i = 2 and the projection is onto XZ. Ties favour X, then
        ' Y.
        If Math.Abs(N.X) >= Math.Abs(N.Y) And Math.Abs(N.X) >= Math.Abs(N.Z) Then

            i = 1

        ElseIf Math.Abs(N.Y) >= Math.Abs(N.X) And Math.Abs(N.Y) >= Math.Abs(N.Z) Then

            i = 2

        Else

            i = 0

        End If


            #End Region

        Dim x1 As Double
        Dim x2 As Double
        Dim x3 As Double
        Dim y1 As Double
        Dim y2 As Double
        Dim y3 As Double
        Dim alpha As Double
        Dim beta As Double
        Dim gamma As Double

        Select Case i

            Case 0
                x1 = p1.X : y1 = p1.Y : x2 = p2.X : y2 = p2.Y : x3 = p3.X : y3 = p3.Y
                Inters2DX = P.X
                Inters2DY = P.Y
            Case 1
                x1 = p1.Z : y1 = p1.Y : x2 = p2.Z : y2 = p2.Y : x3 = p3.Z : y3 = p3.Y
                Inters2DX = P.Z
                Inters2DY = P.Y
            Case 2
                x1 = p1.X : y1 = p1.Z : x2 = p2.X : y2 = p2.Z : x3 = p3.X : y3 = p3.Z
                Inters2DX = P.X
                Inters2DY = P.Z

        End Select


        Dim uv As Boolean

        ' Inters2DX and Inters2DY are ByRef, so they carry the projected hit out to the caller.
        uv = Get_BarycentricDouble(x1, y1, x2, y2, x3, y3, Inters2DX, Inters2DY, alpha, beta)

        If uv Then

            ' Alpha weights p2 and Beta weights p3, so the remainder goes to p1. For example,
            ' triangle (0,0), (1,0), (0,1) and point (0.25, 0.5) give alpha 0.25, beta 0.5 and
            ' gamma 0.25.
            gamma = 1 - (alpha + beta)
            b0 = gamma
            b1 = alpha
            b2 = beta

            intersectTri = True

        Else

            intersectTri = False

        End If

    End Function
    ''' <summary>
    ''' Solves P = P1 + Alpha·(P2−P1) + Beta·(P3−P1) in 2D. It accepts the point only if Alpha ≥
    ''' -1e-14, Beta is between -1e-14 and 1, and Alpha + Beta ≤ 1, so points on the edges count as
    ''' inside.
    ''' </summary>
    Private Shared Function Get_BarycentricDouble(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal X3 As Double, ByVal Y3 As Double, ByVal PointX As Double, ByVal PointY As Double, ByRef Alpha As Double, ByRef Beta As Double) As Boolean

        Dim delta_X, delta_Y, x1x2, x1x3, y1y2, y1y3 As Double

        x1x2 = X2 - X1
        x1x3 = X3 - X1

        ' When the first edge has no X extent, Beta comes from X alone and Alpha from Y. If the
        ' second edge is also vertical, the projected triangle is degenerate and the test fails.
        If x1x2 = 0.0# Then

            If x1x3 = 0.0# Then

                Return False

            End If

            x1x2 = PointX - X1
            Beta = x1x2 / x1x3

            If Beta < -1.0E-14F Then

                Return False

            End If

            If Beta > 1.0# Then

                Return False

            End If

            y1y2 = Y2 - Y1

            If y1y2 = 0.0# Then

                Return False

            End If

            x1x3 = PointY - Y1
            y1y3 = Y3 - Y1
            Alpha = (x1x3 - Beta * y1y3) / y1y2

        Else

            y1y2 = Y2 - Y1
            y1y3 = Y3 - Y1
            ' This is the 2D determinant of the two edges. If it is zero, the edges are parallel
            ' and no unique answer exists.
            Beta = y1y3 * x1x2 - x1x3 * y1y2

            If Beta = 0.0# Then

                Return False

            End If


            delta_X = PointX - X1
            delta_Y = PointY - Y1
            ' Cramer's rule. Alpha is then recovered from the X equation, which is safe because
            ' x1x2 is nonzero in this branch.
            Beta = (delta_Y * x1x2 - delta_X * y1y2) / Beta

            If Beta < -1.0E-14F Then

                Return False

            End If

            If Beta > 1.0# Then

                Return False

            End If

            Alpha = (delta_X - Beta * x1x3) / x1x2

        End If

        If Alpha < -1.0E-14F Then

            Return False

        End If

        If (Alpha + Beta) > 1.0# Then

            Return False

        End If

        Return True

    End Function
    ''' <summary>
    ''' t = n·(p − O) / n·D. It fails only when the ray is parallel to within 1e-9. A negative t,
    ''' meaning the plane is behind the origin, is still returned as True.
    ''' </summary>
    Private Shared Function intersectPlane(ByVal v_rtRay As Ray, ByVal p As Point3DDouble, ByVal n As Point3DDouble, ByRef t As Double) As Boolean

        Dim Nd As Double = n.DOT(v_rtRay.D)

        If Math.Abs(Nd) < 0.000000001F Then

            intersectPlane = False
            Exit Function

        End If

        t = n.DOT(p - v_rtRay.O) / Nd
        intersectPlane = True

    End Function
    ''' <summary>
    ''' Returns how many real roots of a·u² + b·u + c lie strictly inside (min, max) and puts the
    ''' first one in u(0). u must have at least two slots. The two-root case does not sort them: a =
    ''' 1, b = 3, c = 2 gives u(0) = -1 and u(1) = -2.
    ''' </summary>
    Public Shared Function QuadraticRoot(ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal min As Double, ByVal max As Double, ByRef u() As Double) As Integer
        'in mangler distinguere il caso di una sola causa.
        Dim A1 As Double
        Dim Q As Double

        ' Both slots are cleared to min − min, which is 0 for any finite min, before any root is
        ' written.
        u(1) = min - min
        'start code


        u(0) = u(1)
        If a = 0.0# Then
            'alle base siamo un'equazione di primo grado
            If b <> 0.0# Then
                'use minf for 3-point collisions
                u(0) = -c / b

                ' In the linear case, b = 2 and c = -4 give u(0) = 2, which counts only if 2 lies
                ' inside (min, max).
                If u(0) > min And u(0) < max Then
                    Return 1
                Else
                    Return 0
                End If
            Else
                'equazione degenere = non ci sono radici
                Return 0
            End If
        End If

        'equazione di 2o grado garantita

        A1 = b * b - 4.0# * a * c
        'A1 è il discriminante

        'comportamenti possibili:
        'A>0.0 Intersezioni in due punti:A1>=min And A1 <=max
        'A>0.0 Intersezione in un solo punto A1=Max
        'A>0.0 Intersezione in un solo punto A1=min

        'A=0.0 Una radice reale (doppia)  => A1=min==max
        'A<0.0 Nessuna radice reale => quindi A<min

        If A1 <= 0.0# Then
            'caso a) no intersezione
            'caso b) A1 = 0 allora c'è l'intersezione con se stessa ma quella non ci interssa (come vettore)

            If A1 = 0.0# Then
                'caso c) caso limite di intersezione con se stessa
                u(0) = -b / (2.0# * a)
                ' A double root is counted once.
                If u(0) > min And u(0) < max Then
                    Return 1
                Else
                    Return 0
                End If
            End If

            Return 0
        End If
        'A1 qui deve essere necessariamente maggiore di zero
        Q = -0.5 * (b + copysign(System.Math.Sqrt(A1), b))
        ' The Q form avoids subtracting two nearly equal numbers. For a = 1, b = -3 and c = 2, Q =
        ' 2, which gives u(0) = 1 and u(1) = 2.
        u(0) = c / Q
        u(1) = Q / a

        'due intersezionii
        If u(0) > min And u(0) < max Then
            If u(1) > min And u(1) < max Then
                Return 2
            End If
        End If

        'una sola intersezione
        If u(0) > min And u(0) < max Then
            Return 1
        Else

            ' Only u(1) is in range, so it is moved into u(0). Callers can always read the single
            ' root from slot 0.
            If u(1) > min And u(1) < max Then

                'inverte il valore, l'incrocio con la x minore dev'essere il primo valore
                modCommons.Swap(u(0), u(1))
                Return 1
                'in questo caso deve essere 1 e non 2 perchè stiamo entrando o uscendo da un estremo

            Else

                Return 0


            End If

        End If

    End Function
    ''' <summary>
    ''' Returns the magnitude of x with the sign of y. Because the test is Not (y &gt; 0), a y of
    ''' zero or NaN gives the negative value, so copysign(3, 0) = -3.
    ''' </summary>
    Public Shared Function copysign(ByVal x As Double, ByVal y As Double) As Double

        If Not (y > 0.0#) Then

            copysign = -Math.Abs(x)

        Else

            copysign = Math.Abs(x)

        End If

    End Function
    ''' <summary>
    ''' Uses the plain quadratic formula, with x1 taking the + root. For a = 1, b = -3 and c = 2, x1
    ''' = 2 and x2 = 1. When a = 0, the Double divisions give infinities or NaN instead of throwing.
    ''' </summary>
    Public Shared Function Quadratic(ByVal a As Double, ByVal b As Double, ByVal c As Double, ByRef x1 As Double, ByRef x2 As Double) As Boolean

        Dim deltatemp As Double = b * b - 4.0 * a * c

        If deltatemp > 0.0 Then

            x1 = (-b + Math.Sqrt(deltatemp)) / (2.0 * a)
            x2 = (-b - Math.Sqrt(deltatemp)) / (2.0 * a)
            Quadratic = True

        ElseIf deltatemp = 0.0 Then

            x1 = (-b + Math.Sqrt(deltatemp)) / (2.0 * a)
            x2 = x1
            Quadratic = True

        Else

            Quadratic = False

        End If


    End Function

    ''' <summary>
    ''' Copies every displacement setting from the map, notifies listeners, and marks the precalc
    ''' for rebuilding so the new settings take effect on the next render.
    ''' </summary>
    Private Sub m_DisplacementMap_onMapValueChanged() Handles m_DisplacementMap.onMapValueChanged

        Me.m_DisplacementSubdivLevels = Me.m_DisplacementMap.Subdivision
        Me.m_DisplacementOffset = Me.m_DisplacementMap.Offset
        Me.m_DisplacementScale = Me.m_DisplacementMap.Intensity
        Me.m_DisplacementMax = Me.m_DisplacementMap.Max
        Me.m_DisplacementMin = Me.m_DisplacementMap.Min
        Me.m_TestNewNormal = Me.m_DisplacementMap.TestNewNormal

        Me.Fire_UpdateEvent()

        Me.m_bRefreshPrecalc = True

    End Sub

#Region "Sampling"
    Public Overrides ReadOnly Property CanSample As Boolean
        Get
            Return True
        End Get
    End Property


    Public Overloads Overrides Sub Sample(ByVal UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D, ByVal objInstance As Instance.BaseInstance, Optional ByVal ctx As SampleType = Nothing)

        ' The literal zeros fill the ByRef index and pdf slots, so the chosen polygon and its
        ' probability are discarded here.
        Sample(UV, N, P, objInstance, 0, 0, ctx)
        'Note that we must return the true geometric normal for numerical stability
        'in motion blur. There’s a slight problem with this: we have to select the
        'epsilon for self intersection tests carefully. In our implementation, we
        'chose a small epsilon (10−4) and compute the intersection so that it
        'returns the closest hit (useful for GI and shadow rays) or the farthest hit
        'that is closer than t (useful if we see through objects, e.g. simple shadow
        ' computation with transparencies, but only up to some extent).

    End Sub

    Private Overloads Sub Sample(ByVal UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D, ByVal objInstance As Instance.BaseInstance, ByRef Index As Integer, ByRef pdf As Single, Optional ByVal SampleContext As SampleType = Nothing)


        ' A uniform random value picks a polygon from the area distribution of the instance. pdf
        ' receives the probability of that choice.
        Index = DirectCast(objInstance.PrecalcShape, Precalc.Mesh).areaDistr.SampleDiscrete(modCommons.RandUnit, pdf)

        Dim arV As Point3D() = GetArrayVerticesNative()
        Dim arN As Point3D() = GetArrayNormalsSmoothNative()

        Dim triPdf As Single

        ' The polygon samples a point and normal inside itself. Its own pdf is multiplied in
        ' below, so pdf becomes the product of the two.
        P = m_N3DPoligons(Index).sample(objInstance, arV, arN, N, UV, Index, m_PoligonCount, triPdf, SampleContext)
        pdf *= triPdf


    End Sub

    '-------------


    Public Overrides Sub Sample(ByVal point As Point3D, ByVal UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D, ByRef PDF As Single, ByVal objInstance As Instance.BaseInstance, Optional ByVal ctx As SampleType = Nothing)

        'Note that we must return the true geometric normal for numerical stability
        ' in motion blur. There’s a slight problem with this: we have to select the
        ' epsilon for self intersection tests carefully. In our implementation, we
        ' chose a small epsilon (10−4) and compute the intersection so that it
        ' returns the closest hit (useful for GI and shadow rays) or the farthest hit
        ' that is closer than t (useful if we see through objects, e.g. simple shadow
        ' computation with transparencies, but only up to some extent).

        Dim index As Integer

        ' index comes back from the private overload and tells SamplePdf which polygon's weight to
        ' use.
        Sample(UV, N, P, objInstance, index, PDF, ctx)

        If ctx.Sample = Point3D.Zero Then

            ' Only when ctx.Sample is zero is the pdf converted from area measure by the distance
            ' and angle factor from SamplePdf.
            PDF *= SamplePdf(point, N, P, objInstance, index)

        End If

    End Sub


    Public Overrides Sub Sample(ByVal UV As PointF2D, ByVal objInstance As Instance.BaseInstance, ByRef N As Point3D, ByRef P As Point3D, ByRef pdf As Single)

        Dim index As Integer
        Dim arV As Point3D()
        Dim arN As Point3D()
        Dim triPDF As Single

        index = DirectCast(objInstance.PrecalcShape, Precalc.Mesh).areaDistr.SampleDiscrete(modCommons.RandUnit(), pdf)

        arV = GetArrayVerticesNative()
        arN = GetArrayNormalsSmoothNative()

        ' This is the same selection-then-polygon sampling as the private overload, but without
        ' passing a sample context.
        P = m_N3DPoligons(index).sample(objInstance, arV, arN, N, UV, index, m_PoligonCount, triPDF)
        pdf *= triPDF

    End Sub

    ''' <summary>
    ''' Returns the squared distance divided by |cos| times the distribution weight of the polygon.
    ''' For example, a distance of 2, a cosine of 0.5 and a weight of 1 give 4 / 0.5 = 8. The
    ''' absolute value makes back-facing samples count the same as front-facing ones.
    ''' </summary>
    Private Function SamplePdf(point As Point3D, N As Point3D, P As Point3D, objInstance As Instance.BaseInstance, index As Integer) As Single
        'based on mitsuba
        Dim ww As Point3D = P - point
        Dim d As Point3D = ww.NormalizeFun
        Dim wi As Point3D = -d

        Dim cosP As Single = N.DOT(wi)
        cosP = Math.Abs(cosP)

        If (cosP = 0.0F) Then

            'sampleDirect() can produce such samples, but they are not useful. However, sometimes
            'zero is returned by accident, so out of paranoia, the test is made BSDF::zero():
            'this prevents a crash inside Luminaire::pdfDirect
            Return 0

        End If

        Dim distSqr As Single = Point3D.DistanceSquared(P, point)
        ' areaDistr.func(index) is the same distribution the polygon was drawn from in Sample.
        Dim divPdf As Single = cosP * DirectCast(objInstance.PrecalcShape, Precalc.Mesh).areaDistr.func(index)
        Return distSqr / divPdf

    End Function

    Public Overrides Sub SampleByDirection(ByVal V As Point3D, ByVal objInstance As Instance.BaseInstance, ByRef N As Point3D, ByRef P As Point3D, ByRef UV As PointF2D)
        ' V is not used, so the result is an ordinary area sample and not one chosen by direction.
        Sample(UV, N, P, objInstance, 0, 0)
    End Sub
#End Region
#Region "Tests"
    Public Overrides Function Area(objInstance As Instance.BaseInstance) As Single
        ' The area is read from the precalc of the instance, so it reflects whatever the last
        ' precalc computed.
        Return DirectCast(objInstance.PrecalcShape, Precalc.Mesh).SurfaceArea
    End Function
    Public Overrides Function MaxWidth(objInstance As Instance.BaseInstance) As Single
        ' The length of the transformed size vector, which is the diagonal of the instance extent.
        Return objInstance.TransformedSize.Length()
    End Function

#End Region

#End Region

#Region "Declarations"

    ''' <summary>
    ''' In VB the number is the last index, so (2) gives three slots, (1) two and (3) four.
    ''' </summary>
    Private m_arNormalSmoothTransformation(2) As Point3D        'Matrice Dinamica delle normali SMOOTH
    Private m_arP4NormalTransformation(1) As Point3D  'Matrice dinamica delle normali per poligoni FLAT
    Private m_arP3VectorsTransformation(2) As Point3D
    Private m_arP4VectorsTransformation(3) As Point3D
    Private m_arP3VectorsPerspective(2) As Point2D
    Private m_arP4VectorsPerspective(3) As Point2D

    Private m_CanUseKDTree As Boolean = True
    Private m_KDTreePrecalc As Boolean = False
    Private m_OcTreePrecalc As Boolean = False
    Private m_MinPolyForSemplify As Integer = 500000

#End Region

    Public Sub New()

        Initialize()

    End Sub

    ''' <summary>
    ''' ReDim (0) leaves one slot, while ReDim (-1) leaves an empty array. The counts set to -1
    ''' follow the last-index convention, meaning no items. The existing octree and kd tree are
    ''' disposed before new ones replace them. The group collection is created once and cleared on
    ''' later calls, so the same object is kept. Any failure is rethrown wrapped in
    ''' BELSAZO.Exception.Exception.
    ''' </summary>
    Private Sub Initialize()

        Try


            ReDim m_N3DVerticesNative(0)
            ReDim m_N3DNormalsNative(0)
            ReDim m_N3DNormalsSmoothNative(0)
            ReDim m_N3DPoligons(0)
            ReDim m_PolyTextCoords(-1)
            m_PolyTextCoordCount = -1
            ReDim m_N3DPolyQuadratics(0)
            ReDim m_Poly3EdgeUsed(0)
            ReDim m_N3DTextureCoords(-1)
            ReDim m_PlaneEquations(0)
            ReDim m_BoundingPoligons(0)
            m_PolyListID = New List(Of Integer)
            m_PolyListID.Clear()

            m_PoligonCount = -1
            m_VerticesCount = -1
            m_TextureCoordsCount = -1
            m_NormalsCount = -1
            m_Poly4EdgeCount = -1
            m_Poly3EdgeCount = -1

            m_NormalsInverted = False

            m_TestZBuffer = True

            ' On the first call from New these are still Nothing, so only later calls through
            ' Clear dispose anything.
            If Not m_OcTree Is Nothing Then
                m_OcTree.Dispose()
            End If
            m_OcTree = New BELSAZO.Octree.OctreeMesh

            If Not cc Is Nothing Then
                cc.Dispose()
            End If
            cc = New BELSAZO.KDTree.KdTreeAccel

            If m_colGroup Is Nothing Then
                m_colGroup = New MeshGroups(Me)
            Else
                m_colGroup.Clear()
            End If

            ' Forces the precalc to be rebuilt, because all the geometry it was built from has
            ' just been reset.
            m_bRefreshPrecalc = True


        Catch ex As System.Exception

            Throw New BELSAZO.Exception.Exception(ex)

        End Try

    End Sub

    ''' <summary>
    ''' The base class is cleared first, then the mesh storage is reset. GC.Collect then forces a
    ''' full collection so the dropped arrays and trees are reclaimed right away.
    ''' </summary>
    Public Overrides Sub Clear()

        Try

            MyBase.Clear()
            Initialize()
            GC.Collect()
        Catch ex As System.Exception

            Throw New BELSAZO.Exception.Exception(ex)

        End Try

    End Sub

End Class
End Namespace
