' Models a sphere that is intersected analytically around its instance's transformed position
' rather than through its mesh. Building the shape creates a Sphere scan-line mesh, which is also
' used for hit testing, plus three circles of radius R in the coordinate planes.
' Get_ShapePrecalcInstance creates a per-instance copy of the radius, and the intersection, area,
' width and world-space sampling read that copy. Sampling maps UV uniformly over the surface,
' samples the cone a sphere fills as seen from a point, or inverts the UV mapping from a
' direction. Radius changes are undoable, and the radius and normal inversion are saved as XML
' attributes.
Imports BELSAZO.Undo

Namespace Shape.Primitive
    ''' <summary>
    ''' Perfect Sphere Parametric real
    ''' </summary>
    Public Class SpherePerfect
        Inherits Path
        Implements IUndo(Of SpherePerfect.UndoAction)

        ''' <summary>
        ''' Passed to the Sphere mesh and also divides the 0 to 36000 angle range, so it is the
        ''' vertex count of each circle; it starts at 32 and Details keeps it in 16 to 256.
        ''' </summary>
        Private m_MeshDetails As Integer '//** Definisce quanti punti tiene la mesh
        ''' <summary>
        ''' Multiplies each angle index before the N3DSin and N3DCos lookups; at 1, the indices stay
        ''' within 0 to 35999.
        ''' </summary>
        Private m_lAngResPrimitives As Integer
        ''' <summary>
        ''' The constructor, the Radius setter and SpherePerfectCompute keep this within 1e-9 to
        ''' 2e9.
        ''' </summary>
        Private m_Radius As Single '32 Bit '//** Raggio della Sfera
        ''' <summary>
        ''' Flips the normals reported by the intersection and is reapplied to each newly built
        ''' scan-line mesh.
        ''' </summary>
        Private m_InvertNormal As Boolean

#Region "Constructors"
        Public Sub New()
            ' The default sphere has a radius of 2000.
            Me.New(2000.0F)
        End Sub
        Public Sub New(ByVal v_Radius As Single)
            'Limito il Raggio tra 1e-009 e 2e+009
            m_Radius = modCommons.Clamp(v_Radius, 1.0E-09F, 2.0E+09F)
            ' These fields are set before Refresh(True), so anything it computes sees the final
            ' radius and detail values.
            m_lAngResPrimitives = 1
            m_MeshDetails = 32
            Refresh(True)
        End Sub


#End Region

#Region "Parameters"

        Public Property Radius As Single
            Get
                Return m_Radius
            End Get
            Set(ByVal value As Single)
                ' The store is bracketed by PushActionStart and PushActionEnd through handle l;
                ' the clamp turns -5 into 1e-9 and 3e9 into 2e9.
                Dim l As Integer = PushActionStart(UndoAction.radius)
                'Limito il Raggio tra 1e-009 e 2e+009
                m_Radius = modCommons.Clamp((value), 1.0E-09F, 2.0E+09F)
                PushActionEnd(l)
                'Calcolo non appena cambia il raggio
                If m_bAutoRefresh Then
                    ' Without auto-refresh, the mesh and circles keep the previous radius until
                    ' the next refresh.
                    Refresh(True)
                End If
            End Set
        End Property

        Public Property InvertNormal As Boolean
            Get
                Return m_InvertNormal
            End Get
            Set(ByVal value As Boolean)
                ' The mesh is flipped only when the flag actually changes, so setting the same
                ' value twice does not undo the flip; this needs ShapeScanLine to already hold a
                ' built Sphere.
                If m_InvertNormal <> value Then CType(ShapeScanLine, Sphere).InvertNormals()
                m_InvertNormal = value
            End Set
        End Property

        ''' <summary>
        ''' Hidden from property browsing and limited to the assembly.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        Friend Property Details As Integer
            Get
                Details = m_MeshDetails
            End Get
            Set(ByVal Value As Integer)
                'Limito Det tra 16 e 256
                m_MeshDetails = modCommons.Clamp(Value, 16, 256)
                ' Unlike Radius, this records no undo entry and does not refresh; it only clamps
                ' the value and calls Clear.
                Clear()
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Solves the ray-sphere quadratic directly, reporting the nearest positive hit, its point
        ''' and normal, with the hit count set to 2 or 1 on a hit and 0 on a miss.
        ''' </summary>
        Protected Overrides Function Get_ShapeIntersectRay(ByVal objInstance As BELSAZO.Instance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint
            Dim Int As New IntersectionPoint(Me)
            Dim b, c, d As Double
            Dim t As Single
            Dim t1, t2 As Single
            Dim Rq, Rr, Rs As Single
            Dim InvRadius As Single
            Dim RadiusSQR As Single
            Dim Center As Point3D
            'Raggio-Sfera nella SJ
            With CType(objInstance.PrecalcShape, BELSAZO.Shape.Precalc.SpherePerfect)
                InvRadius = .InvRadius
                RadiusSQR = .RadiusSQR
            End With

            ' The sphere is centered at the instance's transformed position.
            Center = objInstance.TransformedPosition

            Rq = Center.X - v_RTRay.O.X
            Rr = Center.Y - v_RTRay.O.Y
            Rs = Center.Z - v_RTRay.O.Z

            ' With origin O and direction D, |O+tD-C|² = r² gives t² + b·t + c = 0 where b =
            ' -2·D·(C-O); the leading coefficient is taken as 1, so D is expected to be unit
            ' length.
            b = -2.0F * (Rq * v_RTRay.D.X + Rr * v_RTRay.D.Y + Rs * v_RTRay.D.Z)

            c = Rq * Rq + Rr * Rr + Rs * Rs - RadiusSQR

            ' The test below is strict, so a ray that only grazes the sphere (d = 0) counts as a
            ' miss.
            d = b * b - (4.0F * c)

            If (d > 0.0) Then
                d = Math.Sqrt(d)

                ' Example: O at the origin, D=(0,0,1), center (0,0,10), r=2, so b=-20, c=96 and
                ' d=16; the roots are 8 and 12.
                t1 = CSng(-b - d) * 0.5F
                t2 = CSng(-b + d) * 0.5F

                ' Roots of opposite sign (or one exactly zero) mean the origin is inside the
                ' sphere, and only one crossing lies ahead.
                If Math.Sign(t1) <> Math.Sign(t2) Then
                    Int.IntersectionCount = 1
                    ' A Screen ray starting inside the sphere is reported as a miss.
                    If v_RTRay.Type = Ray.RayType.Screen Then
                        'Raggio Screen da dentro a fuori
                        Int.Distance = Scene.RT_MaxLenght
                        Int.IntersectionCount = 0
                        Return Int
                    End If
                Else
                    ' Same-sign roots are either both ahead of the ray or both behind it.
                    Int.IntersectionCount = 2
                End If

                'Cerco il T più piccolo Positivo
                If t1 < 0 Then t1 = t2
                ' Because d > 0 makes t2 > t1, the smaller positive root is used; after t1 takes
                ' t2, this still rejects the case where both roots are negative.
                If t1 > 0 And t2 > 0 Then
                    'Mi salvo il Tempo Migliore
                    t = t1

                    'Calcolo il Punto d'Intersezione
                    Dim px, py, pz As Single
                    px = v_RTRay.O.X + t * v_RTRay.D.X
                    py = v_RTRay.O.Y + t * v_RTRay.D.Y
                    pz = v_RTRay.O.Z + t * v_RTRay.D.Z
                    Int.P.X = px
                    Int.P.Y = py
                    Int.P.Z = pz

                    'Salvo il Tempo
                    Int.Distance = t
                    Int.t = t
                    ' The normal is (Center - P)/r; in the example, P=(0,0,8) gives N=(0,0,1),
                    ' pointing from the hit toward the center.
                    Dim FromIntToCenter_X As Single = -(px - Center.X)
                    Dim FromIntToCenter_Y As Single = -(py - Center.Y)
                    Dim FromIntToCenter_Z As Single = -(pz - Center.Z)
                    Int.N.X = FromIntToCenter_X * InvRadius
                    Int.N.Y = FromIntToCenter_Y * InvRadius
                    Int.N.Z = FromIntToCenter_Z * InvRadius

                    ' Applied after the normal is scaled, so the flipped normal also has unit
                    ' length.
                    If m_InvertNormal Then Int.N.Invert()
                Else
                    ' Dietro alla camera (sia se siamo dentro la sfera sia se è dietro a noi)
                    Int.Distance = Scene.RT_MaxLenght
                    Int.IntersectionCount = 0
                End If
            Else
                'Non attraverso la Sfera
                Int.Distance = Scene.RT_MaxLenght
                Int.IntersectionCount = 0
            End If

            Return Int
        End Function

        Public Overrides Sub BuildShape()
            ' The sphere's geometry is built in SpherePerfectCompute.
            SpherePerfectCompute()
        End Sub

        'FUNZIONI PER REAL-PERFECT....
        Private Sub SpherePerfectCompute()
            Dim i As Single
            Dim R As Single
            Dim lStepAng As Single
            Dim liVertexNum As Integer
            Dim liVertexCount As Integer
            Dim liPointArray() As Integer
            Dim lPointArray As Integer
            Dim lPointArray_CurrentElement As Integer

            'Limito il Raggio tra 1e-009 e 2e+009
            m_Radius = modCommons.Clamp(m_Radius, 1.0E-09F, 2.0E+09F)

            ' A new mesh is built from the current details and radius, so a flag set earlier must
            ' be reapplied to it on the next line.
            ShapeScanLine = New Sphere(m_MeshDetails, m_Radius)
            ShapeHitTest = ShapeScanLine
            If m_InvertNormal Then CType(ShapeScanLine, Sphere).InvertNormals()

            ' With 32 details, the step is 1125, and the loops visit 0, 1125, … 34875, which is 32
            ' angles.
            lStepAng = 36000 / m_MeshDetails

            'Utilizzo i coseni/seni precalcolati
            liVertexNum = 35999
            R = m_Radius

            ' This counting loop sizes the index array, so its bounds and step must match the
            ' three vertex loops below; 32 details give 31 here.
            lPointArray = -1
            For i = 0 To liVertexNum Step lStepAng
                lPointArray += 1
            Next i

            '   //Sfera R Asse X
            liVertexCount = -1
            lPointArray_CurrentElement = -1

            ' ReDim with upper bound lPointArray gives lPointArray+1 slots, one per loop pass.
            ReDim liPointArray(lPointArray)

            '//------------------< X as Radius >--------------------------------
            ' Ritorna Y^2+Z^2=R^2
            For i = 0 To liVertexNum Step lStepAng
                ' First circle, in the plane y = 0, starting at (0,0,R).
                Add_PathVertex(-R * N3DSin(CInt((i * m_lAngResPrimitives))), 0.0F, R * N3DCos(CInt((i * m_lAngResPrimitives))))
                liVertexCount += 1
                lPointArray_CurrentElement += 1
                ' liVertexCount is not reset between circles, so with 32 details the three paths
                ' index vertices 0–31, 32–63 and 64–95 in the order they were added.
                liPointArray(lPointArray_CurrentElement) = liVertexCount
            Next i

            Add_Path(0, liPointArray)

            '//------------------< Y as Radius >--------------------------------
            ' Ritorna X^2+Z^2=R^2
            lPointArray_CurrentElement = -1
            ' A fresh array per circle keeps the array given to the previous Add_Path from being
            ' overwritten.
            ReDim liPointArray(lPointArray)
            For i = 0 To liVertexNum Step lStepAng
                ' Second circle, in the plane x = 0, starting at (0,0,R).
                Add_PathVertex(0.0F, -R * N3DSin(CInt(i * m_lAngResPrimitives)), R * N3DCos(CInt(i * m_lAngResPrimitives)))
                liVertexCount += 1
                lPointArray_CurrentElement += 1
                liPointArray(lPointArray_CurrentElement) = liVertexCount
            Next i

            Add_Path(0, liPointArray)

            '//------------------< Z as Radius >--------------------------------
            ' Ritorna X^2+Y^2=R^2
            lPointArray_CurrentElement = -1
            ReDim liPointArray(lPointArray)
            For i = 0 To liVertexNum Step lStepAng
                ' Third circle, in the plane z = 0, starting at (0,R,0).
                Add_PathVertex(-R * N3DSin(CInt(i * m_lAngResPrimitives)), R * N3DCos(CInt(i * m_lAngResPrimitives)), 0.0F)
                liVertexCount += 1
                lPointArray_CurrentElement += 1
                liPointArray(lPointArray_CurrentElement) = liVertexCount
            Next i

            Add_Path(0, liPointArray)

        End Sub

#Region "Engine"
        Public Overrides ReadOnly Property CanSample As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Maps UV uniformly onto the unit sphere with z = 2u-1 and angle 2πv; UV=(0.5,0.25) gives
        ''' N close to (0,1,0).
        ''' </summary>
        Public Overrides Sub Sample(UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D, objInstance As Instance.BaseInstance, Optional ByVal ctx As SampleType = Nothing)
            Dim z As Single = 2.0F * UV.X - 1.0F
            Dim R As Single = CSng(Math.Sqrt(1.0F - z * z))
            Dim Phi As Single = CSng(Math.PI * 2 * UV.Y)
            Dim px As Single = CSng(R * Math.Cos(Phi))
            Dim py As Single = CSng(R * Math.Sin(Phi))
            N = New Point3D(px, py, z)
            Dim ActRadius As Single = m_Radius
            Dim Center As Point3D = Point3D.Zero
            ' If ctx.Sample equals Point3D.Zero, the point lies on a sphere of m_Radius at the
            ' origin; otherwise the precalc radius and the instance-transformed center are used.
            If Not (ctx.Sample = Point3D.Zero) Then
                ActRadius = CType(objInstance.PrecalcShape, BELSAZO.Shape.Precalc.SpherePerfect).Radius
                Center = objInstance.Get_TransformPoint(Center)
            End If
            P = Center + N * ActRadius
        End Sub

        ''' <summary>
        ''' Samples a direction inside the cone that the sphere fills as seen from point, returning
        ''' the cone's PDF and the matching surface point and normal.
        ''' </summary>
        Public Overrides Sub Sample(point As Point3D, UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D, ByRef PDF As Single, objInstance As Instance.BaseInstance, Optional ByVal ctx As SampleType = Nothing)
            Dim Center As Point3D = Point3D.Zero
            If Not (ctx.Sample = Point3D.Zero) Then
                Center = objInstance.Get_TransformPoint(Center)
            End If
            Dim local As Point3D = Center - point
            Dim dist2 As Single = local.LengthSquared
            Dim invDist As Single = CSng((1.0F / Math.Sqrt(dist2)))
            Dim ActRadius As Single = Me.m_Radius
            If Not (ctx.Sample = Point3D.Zero) Then
                ActRadius = CType(objInstance.PrecalcShape, BELSAZO.Shape.Precalc.SpherePerfect).Radius
            End If
            ' sinThetaMax = r/dist, so point is expected to lie outside the sphere for the square
            ' root on the next line.
            Dim sinThetaMax As Single = ActRadius * invDist
            Dim cosThetaMax As Single = CSng(Math.Sqrt(1.0F - sinThetaMax * sinThetaMax))
            Dim w As Point3D = local * invDist
            Dim u As Point3D, v As Point3D
            Point3D.coordinateSystem(w, u, v)
            Dim l As Point3D = Point3D.squareToUniformCone(cosThetaMax, UV)
            Dim Ws As Point3D = Point3D.LocalToWorld(l, u, v, w)
            ' The PDF is per solid angle of the cone, not per unit of surface area.
            PDF = modNow3D.squareToUniformConePdf(cosThetaMax)
            Dim dc As Single = local.DOT(Ws)
            ' Choosing ds = dist²/(local·Ws) puts hitp on the plane through the center that is
            ' perpendicular to the point–center axis.
            Dim ds As Single = dist2 / dc
            Dim hitp As Point3D = point + Ws * ds
            Dim buffer As Point3D = Center - hitp
            Dim dist2Buffer As Single = buffer.LengthSquared
            Dim distBuffer As Single = buffer.DOT(Ws)
            Dim t0 As Single, t1 As Single
            ' Solves |hitp + t·Ws - Center|² = r² for a unit Ws; when there is no real root, t0
            ' falls back to the closest approach along the ray.
            If Not modNow3D.solveQuadratic(1.0F, -2.0F * distBuffer, dist2Buffer - ActRadius * ActRadius, t0, t1) Then
                t0 = distBuffer
            End If
            ' The normal comes from the center toward the found point, and P is snapped onto the
            ' sphere along it.
            N = (Ws * t0 - buffer).NormalizeFun
            P = Center + N * ActRadius
        End Sub

        Public Overrides Sub Sample(UV As PointF2D, objInstance As Instance.BaseInstance, ByRef N As Point3D, ByRef P As Point3D, ByRef pdf As Single)
            ' Uses world space through a non-zero ctx, with a PDF uniform over area; for a precalc
            ' radius of 2, the area is 16π ≈ 50.27 and the pdf ≈ 0.0199.
            Me.Sample(UV, N, P, objInstance, New SampleType(Point3D.One, Point3D.One, 1.0F))
            pdf = 1.0F / Me.Area(objInstance)
        End Sub

        'GET UV Mapping from a normalized vector
        Public Overrides Sub SampleByDirection(V As Point3D, objInstance As Instance.BaseInstance, ByRef N As Point3D, ByRef P As Point3D, ByRef UV As PointF2D)
            ' V is taken as the unit normal, and P lies on the untransformed sphere of m_Radius.
            N = V
            P = N * m_Radius
            ' Inverts z = 2u-1, so z=-1, 0 and 1 give u = 0, 0.5 and 1.
            UV.X = (N.Z + 1.0F) / 2.0F

            Dim lSqrt As Single = CSng(Math.Sqrt(1.0F - N.Z * N.Z))
            Dim lUV As Single
            ' This is cos φ = x/√(1-z²), clamped to [-1,1] before Math.Acos.
            Dim lTan As Single = N.X / lSqrt
            If lTan > 1 Then
                lUV = 1
            ElseIf lTan < -1 Then
                lUV = -1
            Else
                lUV = lTan
            End If

            Dim lAcos As Single = CSng(Math.Acos(lUV))

            ' Acos only returns 0 to π, so v falls in 0 to 0.5 and covers half the circle.
            UV.Y = CSng((lAcos / modCommons.Pi / 2))
            Dim lSampledNormal As Point3D = Nothing, lSampledPoint As Point3D = Nothing
            Me.Sample(UV, lSampledNormal, lSampledPoint, objInstance)
            ' A sample that disagrees with N tries the mirrored angle: for V=(0.6,-0.8,0), v≈0.148
            ' gives (0.6,0.8,0) with a dot of -0.28, and 1-v≈0.852 gives (0.6,-0.8,0).
            If Math.Abs(lSampledNormal.DOT(N)) < 0.9 Then
                UV.Y = 1.0F - UV.Y
                Me.Sample(UV, lSampledNormal, lSampledPoint, objInstance)
                If Math.Abs(lSampledNormal.DOT(N)) < 0.9 Then
                    ' Last attempt, taking the angle from y/√(1-z²) instead of x.
                    lAcos = CSng(Math.Acos(N.Y / lSqrt))

                    UV.Y = CSng((lAcos / modCommons.Pi / 2))
                    If UV.Y < 0 Then UV.Y = -UV.Y

                    Me.Sample(UV, lSampledNormal, lSampledPoint, objInstance)
                End If
            End If

        End Sub
#End Region

#Region "IPrimitive2D"
        ''' <summary>
        ''' Uses the precalc radius: r=2 gives 4π·4 ≈ 50.27.
        ''' </summary>
        Public Overrides Function Area(objInstance As Instance.BaseInstance) As Single
            Dim r As Single = CType(objInstance.PrecalcShape, BELSAZO.Shape.Precalc.SpherePerfect).Radius
            Return CSng(4 * Math.PI * (r * r))
        End Function

        Public Overrides Function MaxWidth(objInstance As Instance.BaseInstance) As Single
            ' The diameter, from the instance's precalc radius.
            Return CType(objInstance.PrecalcShape, BELSAZO.Shape.Precalc.SpherePerfect).Radius * 2
        End Function
#End Region

        Protected Overrides Function Get_ShapePrecalcInstance(ByVal v_Instance As BELSAZO.Instance.BaseInstance) As BELSAZO.Shape.Precalc.BasePrecalc
            ' Each instance gets its own copy of the radius, its inverse and its square, taken at
            ' this call.
            Return New BELSAZO.Shape.Precalc.SpherePerfect(v_Instance, Me)
        End Function

#Region " Undo Redo "
        Public Overloads Function PushActionStart(ByVal v_UndoAction As SpherePerfect.UndoAction) As Integer Implements IUndo(Of SpherePerfect.UndoAction).PushActionStart
            ' Converting to [Enum] reaches the base overload; the returned handle goes back to
            ' PushActionEnd.
            Return PushActionStart(CType(v_UndoAction, [Enum]))
        End Function
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
            Dim UndoAct As SpherePerfect.UndoAction = r_UndoValue.ActionEnum
            Select Case UndoAct
                Case SpherePerfect.UndoAction.radius
                    ' Restores through the Radius property, so the clamp and auto-refresh run,
                    ' using the same culture that PushUndo formats with.
                    Radius = Single.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub
        Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As UndoValue
            Dim UndoValue As New UndoValue(GetType(SpherePerfect.UndoAction), v_UndoAction)
            Dim UndoAct As SpherePerfect.UndoAction = CType(v_UndoAction, SpherePerfect.UndoAction)
            Select Case UndoAct
                Case SpherePerfect.UndoAction.radius
                    ' Formatted with the file manager's culture, so the Single.Parse in PopUndo
                    ' reads it back the same way.
                    UndoValue.Value = m_Radius.ToString(File.FileManager.EngCultureInfo)
                    UndoValue.Description = "Radius Sphere '" & m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select
            Return UndoValue
        End Function

#End Region

#Region "I/O File"

        ''' <summary>
        ''' Three versions are registered, newest first; only 1.2 adds BaseShape v1.1 with "sh" and
        ''' Maps v2.0, and 1.1 and 1.0 list the same inner schemas.
        ''' </summary>
        Public Overrides Sub SetSchemas(Schemas As List(Of XML.SchemaType))
            Dim mSchema As XML.SchemaType
            mSchema = New XML.SchemaType("BELSAZO.Shape.Primitive.SpherePerfect", "Schemas/BELSAZO.Shape.Primitive.SpherePerfect.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2)
            mSchema.InnerSchemas = New List(Of XML.SchemaType)
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "sh"))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            Schemas.Add(mSchema)

            mSchema = New XML.SchemaType("BELSAZO.Shape.Primitive.SpherePerfect", "Schemas/BELSAZO.Shape.Primitive.SpherePerfect.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1)
            mSchema.InnerSchemas = New List(Of XML.SchemaType)
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            Schemas.Add(mSchema)

            mSchema = New XML.SchemaType("BELSAZO.Shape.Primitive.SpherePerfect", "Schemas/BELSAZO.Shape.Primitive.SpherePerfect.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0)
            mSchema.InnerSchemas = New List(Of XML.SchemaType)
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            mSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            Schemas.Add(mSchema)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New XML.Attribute("radius", m_Radius.ToString(File.FileManager.EngCultureInfo)))
            ' The output is lower-cased to "true" or "false"; Boolean.Parse in ReadAttributes
            ' ignores case.
            Attributes.Add(New XML.Attribute("invert_normal", m_InvertNormal.ToString(File.FileManager.EngCultureInfo).ToLower))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Base attributes are read first, matching WriteAttributes, which writes them first.
            MyBase.ReadAttributes(Attributes)

            Dim mValue As String
            mValue = Attributes.Read("radius", False)
            ' Written to the field directly, so there is no clamp or undo entry here; BuildShape
            ' clamps it. The shape is built at once: its instance links it before AfterReadXml and
            ' checks its scale against this bound.
            If mValue IsNot Nothing Then m_Radius = Single.Parse(mValue, File.FileManager.EngCultureInfo)
            Refresh()
            ' Read after Refresh so a built mesh exists for the InvertNormal setter to flip; the
            ' setter flips only when the value differs from the current flag.
            mValue = Attributes.Read("invert_normal", False)
            If mValue IsNot Nothing Then InvertNormal = Boolean.Parse(mValue)

        End Sub

#End Region

        ''' <summary>
        ''' name is 0 and radius is 10; only radius is handled here, and every other code is passed
        ''' to the base class.
        ''' </summary>
        Public Enum UndoAction As Integer
            name = 0
            radius = 10
        End Enum

    End Class
End Namespace
