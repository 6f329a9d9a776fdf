' Ray holds one traced ray: a fixed origin O and direction D with a type, plus per-hit fields that
' callers fill in. Shared factory functions build child rays from a RenderSession's current ray,
' hit point P and normal N (reflections, refractions, shadow and light rays), each starting 0.1
' away from the surface. Refraction uses a stack of refractive indices (arIors, IorCount) that
' grows by one when a medium is entered and shrinks by one when it is left. Each child starts from
' its parent's stack through the constructor that takes a previous ray. RT_CheckAlignBox tests the
' ray against an axis-aligned box using slope values computed on the first call and cached.
Option Strict On
Public Class Ray
#Region "   Members"
    ''' <summary>
    ''' All-zero origin and direction with type Screen; isZero compares a ray against exactly these
    ''' three values.
    ''' </summary>
    Public Shared Zero As New Ray(Point3D.Zero, Point3D.Zero, RayType.Screen)

    ''' <summary>
    ''' Count of AddRay calls since the last ResetStatistics, shared by all rays and all threads.
    ''' </summary>
    Private Shared m_TotalCount As Long
    Public Shared ReadOnly Property TotalCount As Long
        Get
            Return m_TotalCount
        End Get
    End Property

    ''' <summary>
    ''' Clears the shared total, so TotalCount afterwards counts only later AddRay calls.
    ''' </summary>
    Friend Shared Sub ResetStatistics()
        m_TotalCount = 0
    End Sub

    ''' <summary>
    ''' Interlocked.Increment keeps the count exact when several threads add rays at once; each call
    ''' adds one, whatever the type.
    ''' </summary>
    Friend Shared Sub AddRay(ByVal type As Ray.RayType)
        System.Threading.Interlocked.Increment(m_TotalCount)
    End Sub

    ''' <summary>
    ''' Constructor without a parent: IorCount stays 0 and arIors stays Nothing, which the
    ''' refraction code treats as air.
    ''' </summary>
    Sub New(ByVal Origin As Point3D, ByVal Direction As Point3D, ByVal v_Type As Ray.RayType)
        O = Origin
        D = Direction
        Type = v_Type
    End Sub
    ''' <summary>
    ''' Child constructor: it links back to v_Previous and takes the parent's stack. The array is
    ''' assigned by reference, so parent and child share it until one of them is resized with ReDim
    ''' Preserve, which allocates a new array.
    ''' </summary>
    Sub New(ByVal Origin As Point3D, ByVal Direction As Point3D, ByVal v_Type As Ray.RayType, ByRef v_Previous As Ray)
        O = Origin
        D = Direction
        Type = v_Type
        Previous = v_Previous
        IorCount = v_Previous.IorCount
        arIors = v_Previous.arIors
    End Sub
    ''' <summary>
    ''' Shadow constructor: Type is always Shadow and v_ShadowCheckLength is the distance to test;
    ''' it has no parent and an empty stack.
    ''' </summary>
    Sub New(ByVal Origin As Point3D, ByVal Direction As Point3D, ByVal v_ShadowCheckLength As Single)
        O = Origin
        D = Direction
        ShadowCheckLength = v_ShadowCheckLength
        Type = RayType.Shadow
    End Sub
    'copy oldRay with positions from Shader
    Sub New(ByRef r_oldRay As Ray)
        ' The slope cache is copied only if the source had computed it; otherwise the copy
        ' computes it on its first box test, giving the same values because O and D are copied
        ' too. arIors is cloned, so edits to the copy's stack leave the source alone.
        ' ShadowCheckLength, two_sides, PrevIntersection, PrevIntersectDistance and the
        ' differential fields are not copied and keep their defaults.
        With r_oldRay
            D = .D
            Index = .Index
            Inside = .Inside
            IorCount = .IorCount
            Length = .Length
            m_Classification = .m_Classification
            m_PrecalcRayCheckBBox = .m_PrecalcRayCheckBBox
            If m_PrecalcRayCheckBBox Then
                m_ibyj = .m_ibyj
                m_jbyi = .m_jbyi
                m_jbyk = .m_jbyk
                m_kbyj = .m_kbyj
                m_ibyk = .m_ibyk
                m_kbyi = .m_kbyi

                m_c_xy = .m_c_xy
                m_c_xz = .m_c_xz
                m_c_yx = .m_c_yx
                m_c_yz = .m_c_yz
                m_c_zx = .m_c_zx
                m_c_zy = .m_c_zy
            End If
            N = .N
            O = .O
            P = .P
            Previous = .Previous
            Tir = .Tir
            Type = .Type
            'local
            If Not IsNothing(.arIors) Then arIors = CType(.arIors.Clone, Single())
        End With
    End Sub

    ''' <summary>
    ''' Test distance for shadow rays. Refraction also stores the ratio eta = IorIn / IorOut here on
    ''' the rays it returns, including totally reflected ones.
    ''' </summary>
    Public ShadowCheckLength As Single
    ''' <summary>
    ''' O and D are assigned only in constructors, which is what lets the box-test cache be computed
    ''' once.
    ''' </summary>
    Public ReadOnly O As Point3D
    Public ReadOnly D As Point3D
    Public ReadOnly Type As RayType
    Public Length As Single
    ''' <summary>
    ''' True on the ray Refraction returns when total internal reflection replaced the refraction.
    ''' </summary>
    Public Tir As Boolean
    Public Index As Integer
    ''' <summary>
    ''' Decides whether the refraction code takes the top entry off the IOR stack (leaving a medium)
    ''' or adds one (entering).
    ''' </summary>
    Public Inside As Boolean
    ''' <summary>
    ''' Parent ray, set only by the constructor that takes a previous ray and by the copy
    ''' constructor.
    ''' </summary>
    Public Previous As Ray
    Public P As Point3D
    Public N As Point3D
    'vector of IORs
    Public arIors() As Single
    ''' <summary>
    ''' Top of the IOR stack. Entries 1..IorCount of arIors hold the media entered, index 0 is never
    ''' read as a medium, and after each change the array's upper bound equals IorCount. Zero means
    ''' the ray is in air (1.0003).
    ''' </summary>
    Public IorCount As Integer

    'for visuals
    Public two_sides As Boolean
    Public PrevIntersection As Point3D
    Public PrevIntersectDistance As Single


    Enum RayType
        Dummy = -1
        Refraction = 0
        Reflect = 1
        Screen = 2
        Diffuse = 3
        Shadow = 4
        Direct = 5
        Environment = 6
    End Enum

#End Region

#Region "   Raytracing"
    ''' <summary>
    ''' Tests whether the ray, taken as a half-line from O, meets the box. It returns no hit
    ''' distance and ignores Length. Each case first rejects when O lies beyond the box on the side
    ''' the ray moves away from. Then, for each coordinate plane where both components are non-zero,
    ''' it checks the projected ray line against the box corners it must pass.
    ''' </summary>
    Public Function RT_CheckAlignBox(ByVal XMin As Single, ByVal YMin As Single, _
                               ByVal ZMin As Single, ByVal XMax As Single, _
                               ByVal YMax As Single, ByVal ZMax As Single) As Boolean

        ' The cache is filled on the first box test; later tests on the same ray reuse it.
        If Not m_PrecalcRayCheckBBox Then
            PrecalcRayCheckBBox()
            m_PrecalcRayCheckBBox = True
        End If

        ' MMM example: O=(5,5,5), D=(-1,-1,-1) gives m_jbyi=1 and m_c_xy=0, so the xy projection
        ' is y = x. For a box with x in [0,1] and y in [3,4], the first slope test gives
        ' 1*0-4+0=-4 and passes. The second gives 1*3-1+0=2 > 0: at y=3 the ray is at x=3, past
        ' XMax, so it returns False.
        Select Case m_Classification
            Case Classification.MMM
                If O.X < XMin Then Return False
                If O.Y < YMin Then Return False
                If O.Z < ZMin Then Return False
                ' m_jbyi*X + m_c_xy is the projected ray's y at a given x; a positive result here
                ' means the ray is still above YMax when it leaves the x range at XMin.
                If (m_jbyi * XMin - YMax + m_c_xy) > 0.0F Then Return False
                If (m_ibyj * YMin - XMax + m_c_yx) > 0.0F Then Return False
                If (m_jbyk * ZMin - YMax + m_c_zy) > 0.0F Then Return False
                If (m_kbyj * YMin - ZMax + m_c_yz) > 0.0F Then Return False
                If (m_kbyi * XMin - ZMax + m_c_xz) > 0.0F Then Return False
                If (m_ibyk * ZMin - XMax + m_c_zx) > 0.0F Then Return False
            Case Classification.MMP
                If O.X < XMin Then Return False
                If O.Y < YMin Then Return False
                If O.Z > ZMax Then Return False
                If (m_jbyi * XMin - YMax + m_c_xy) > 0.0F Then Return False
                If (m_ibyj * YMin - XMax + m_c_yx) > 0.0F Then Return False
                If (m_jbyk * ZMax - YMax + m_c_zy) > 0.0F Then Return False
                If (m_kbyj * YMin - ZMin + m_c_yz) < 0.0F Then Return False
                If (m_kbyi * XMin - ZMin + m_c_xz) < 0.0F Then Return False
                If (m_ibyk * ZMax - XMax + m_c_zx) > 0.0F Then Return False
            Case Classification.MPM
                If O.X < XMin Then Return False
                If O.Y > YMax Then Return False
                If O.Z < ZMin Then Return False
                If (m_jbyi * XMin - YMin + m_c_xy) < 0.0F Then Return False
                If (m_ibyj * YMax - XMax + m_c_yx) > 0.0F Then Return False
                If (m_jbyk * ZMin - YMin + m_c_zy) < 0.0F Then Return False
                If (m_kbyj * YMax - ZMax + m_c_yz) > 0.0F Then Return False
                If (m_kbyi * XMin - ZMax + m_c_xz) > 0.0F Then Return False
                If (m_ibyk * ZMin - XMax + m_c_zx) > 0.0F Then Return False
            Case Classification.MPP
                If O.X < XMin Then Return False
                If O.Y > YMax Then Return False
                If O.Z > ZMax Then Return False
                If (m_jbyi * XMin - YMin + m_c_xy) < 0.0F Then Return False
                If (m_ibyj * YMax - XMax + m_c_yx) > 0.0F Then Return False
                If (m_jbyk * ZMax - YMin + m_c_zy) < 0.0F Then Return False
                If (m_kbyj * YMax - ZMin + m_c_yz) < 0.0F Then Return False
                If (m_kbyi * XMin - ZMin + m_c_xz) < 0.0F Then Return False
                If (m_ibyk * ZMax - XMax + m_c_zx) > 0.0F Then Return False
            Case Classification.PMM
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Z < ZMin Then Return False
                If (m_jbyi * XMax - YMax + m_c_xy) > 0.0F Then Return False
                If (m_ibyj * YMin - XMin + m_c_yx) < 0.0F Then Return False
                If (m_jbyk * ZMin - YMax + m_c_zy) > 0.0F Then Return False
                If (m_kbyj * YMin - ZMax + m_c_yz) > 0.0F Then Return False
                If (m_kbyi * XMax - ZMax + m_c_xz) > 0.0F Then Return False
                If (m_ibyk * ZMin - XMin + m_c_zx) < 0.0F Then Return False
            Case Classification.PMP
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Z > ZMax Then Return False
                If (m_jbyi * XMax - YMax + m_c_xy) > 0.0F Then Return False
                If (m_ibyj * YMin - XMin + m_c_yx) < 0.0F Then Return False
                If (m_jbyk * ZMax - YMax + m_c_zy) > 0.0F Then Return False
                If (m_kbyj * YMin - ZMin + m_c_yz) < 0.0F Then Return False
                If (m_kbyi * XMax - ZMin + m_c_xz) < 0.0F Then Return False
                If (m_ibyk * ZMax - XMin + m_c_zx) < 0.0F Then Return False
            Case Classification.PPM
                If O.X > XMax Then Return False
                If O.Y > YMax Then Return False
                If O.Z < ZMin Then Return False
                If (m_jbyi * XMax - YMin + m_c_xy) < 0.0F Then Return False
                If (m_ibyj * YMax - XMin + m_c_yx) < 0.0F Then Return False
                If (m_jbyk * ZMin - YMin + m_c_zy) < 0.0F Then Return False
                If (m_kbyj * YMax - ZMax + m_c_yz) > 0.0F Then Return False
                If (m_kbyi * XMax - ZMax + m_c_xz) > 0.0F Then Return False
                If (m_ibyk * ZMin - XMin + m_c_zx) < 0.0F Then Return False
            Case Classification.PPP
                If O.X > XMax Then Return False
                If O.Y > YMax Then Return False
                If O.Z > ZMax Then Return False
                If (m_jbyi * XMax - YMin + m_c_xy) < 0.0F Then Return False
                If (m_ibyj * YMax - XMin + m_c_yx) < 0.0F Then Return False
                If (m_jbyk * ZMax - YMin + m_c_zy) < 0.0F Then Return False
                If (m_kbyj * YMax - ZMin + m_c_yz) < 0.0F Then Return False
                If (m_kbyi * XMax - ZMin + m_c_xz) < 0.0F Then Return False
                If (m_ibyk * ZMax - XMin + m_c_zx) < 0.0F Then Return False
            ' When a component is zero, the slopes that divide by it are Infinity or NaN. These
            ' cases never read them and instead require O to lie within that axis's range, since
            ' the ray never changes that coordinate.
            Case Classification.OMM
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Z < ZMin Then Return False
                If (m_jbyk * ZMin - YMax + m_c_zy) > 0.0F Then Return False
                If (m_kbyj * YMin - ZMax + m_c_yz) > 0.0F Then Return False
            Case Classification.OMP
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Z > ZMax Then Return False
                If (m_jbyk * ZMax - YMax + m_c_zy) > 0.0F Then Return False
                If (m_kbyj * YMin - ZMin + m_c_yz) < 0.0F Then Return False
            Case Classification.OPM
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Y > YMax Then Return False
                If O.Z < ZMin Then Return False
                If (m_jbyk * ZMin - YMin + m_c_zy) < 0.0F Then Return False
                If (m_kbyj * YMax - ZMax + m_c_yz) > 0.0F Then Return False
            Case Classification.OPP
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Y > YMax Then Return False
                If O.Z > ZMax Then Return False
                If (m_jbyk * ZMax - YMin + m_c_zy) < 0.0F Then Return False
                If (m_kbyj * YMax - ZMin + m_c_yz) < 0.0F Then Return False
            Case Classification.MOM
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
                If O.X < XMin Then Return False
                If O.Z < ZMin Then Return False
                If (m_kbyi * XMin - ZMax + m_c_xz) > 0.0F Then Return False
                If (m_ibyk * ZMin - XMax + m_c_zx) > 0.0F Then Return False
            Case Classification.MOP
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
                If O.X < XMin Then Return False
                If O.Z > ZMax Then Return False
                If (m_kbyi * XMin - ZMin + m_c_xz) < 0.0F Then Return False
                If (m_ibyk * ZMax - XMax + m_c_zx) > 0.0F Then Return False
            Case Classification.POM
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
                If O.X > XMax Then Return False
                If O.Z < ZMin Then Return False
                If (m_kbyi * XMax - ZMax + m_c_xz) > 0.0F Then Return False
                If (m_ibyk * ZMin - XMin + m_c_zx) < 0.0F Then Return False
            Case Classification.POP
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
                If O.X > XMax Then Return False
                If O.Z > ZMax Then Return False
                If (m_kbyi * XMax - ZMin + m_c_xz) < 0.0F Then Return False
                If (m_ibyk * ZMax - XMin + m_c_zx) < 0.0F Then Return False
            Case Classification.MMO
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
                If O.X < XMin Then Return False
                If O.Y < YMin Then Return False
                If (m_jbyi * XMin - YMax + m_c_xy) > 0.0F Then Return False
                If (m_ibyj * YMin - XMax + m_c_yx) > 0.0F Then Return False
            Case Classification.MPO
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
                If O.X < XMin Then Return False
                If O.Y > YMax Then Return False
                If (m_jbyi * XMin - YMin + m_c_xy) < 0.0F Then Return False
                If (m_ibyj * YMax - XMax + m_c_yx) > 0.0F Then Return False
            Case Classification.PMO
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If (m_jbyi * XMax - YMax + m_c_xy) > 0.0F Then Return False
                If (m_ibyj * YMin - XMin + m_c_yx) < 0.0F Then Return False
            Case Classification.PPO
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
                If O.X > XMax Then Return False
                If O.Y > YMax Then Return False
                If (m_jbyi * XMax - YMin + m_c_xy) < 0.0F Then Return False
                If (m_ibyj * YMax - XMin + m_c_yx) < 0.0F Then Return False
            ' With two zero components the ray runs parallel to one axis, so only the origin
            ' checks remain.
            Case Classification.MOO
                If O.X < XMin Then Return False
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
            Case Classification.POO
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
            Case Classification.OMO
                If O.Y < YMin Then Return False
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
            Case Classification.OPO
                If O.Y > YMax Then Return False
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Z < ZMin Then Return False
                If O.Z > ZMax Then Return False
            Case Classification.OOM
                If O.Z < ZMin Then Return False
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
            Case Classification.OOP
                If O.Z > ZMax Then Return False
                If O.X < XMin Then Return False
                If O.X > XMax Then Return False
                If O.Y < YMin Then Return False
                If O.Y > YMax Then Return False
            ' Reached only if m_Classification holds a value outside the enum, since
            ' RayClassification returns only listed members.
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Letters give the signs of D.X, D.Y and D.Z in that order: M negative, P positive, O zero.
    ''' For example, MOP means D.X &lt; 0, D.Y = 0, D.Z &gt; 0.
    ''' </summary>
    Enum Classification
        MMM
        MMP
        MPM
        MPP
        PMM
        PMP
        PPM
        PPP
        POO
        MOO
        OPO
        OMO
        OOP
        OOM
        OMM
        OMP
        OPM
        OPP
        MOM
        MOP
        POM
        POP
        MMO
        MPO
        PMO
        PPO
    End Enum

    ''' <summary>
    ''' Slopes of one direction component over another (ibyj = D.X / D.Y, and so on) and matching
    ''' intercepts c_ab, so that the ray projected onto the a-b plane is b = slope * a + c_ab.
    ''' </summary>
    Private m_ibyj As Single
    Private m_jbyi As Single
    Private m_jbyk As Single
    Private m_kbyj As Single
    Private m_ibyk As Single
    Private m_kbyi As Single
    Private m_c_xy As Single
    Private m_c_yx As Single
    Private m_c_zy As Single
    Private m_c_yz As Single
    Private m_c_xz As Single
    Private m_c_zx As Single
    Private m_Classification As Classification
    ''' <summary>
    ''' Set by RT_CheckAlignBox after the first PrecalcRayCheckBBox call, and carried over by the
    ''' copy constructor.
    ''' </summary>
    Private m_PrecalcRayCheckBBox As Boolean = False

    ''' <summary>
    ''' Takes each reciprocal once and multiplies by it instead of dividing per slope. A zero
    ''' component gives an Infinity reciprocal (Single division does not throw), and 0 times
    ''' Infinity gives NaN. RayClassification then picks a class whose tests never read those
    ''' values.
    ''' </summary>
    Private Sub PrecalcRayCheckBBox()
        Dim divx As Single = 1.0F / D.X
        Dim divy As Single = 1.0F / D.Y
        Dim divz As Single = 1.0F / D.Z

        m_ibyj = D.X * divy
        m_jbyi = D.Y * divx
        m_jbyk = D.Y * divz
        m_kbyj = D.Z * divy
        m_ibyk = D.X * divz
        m_kbyi = D.Z * divx
        m_c_xy = O.Y - m_jbyi * O.X
        m_c_xz = O.Z - m_kbyi * O.X
        m_c_yx = O.X - m_ibyj * O.Y
        m_c_yz = O.Z - m_kbyj * O.Y
        m_c_zx = O.X - m_ibyk * O.Z
        m_c_zy = O.Y - m_jbyk * O.Z
        m_Classification = RayClassification(D.X, D.Y, D.Z)
    End Sub

    ''' <summary>
    ''' Nested sign tests map each direction to one of the 26 classes. An all-zero direction, as in
    ''' Ray.Zero, falls through to OOP. A NaN component fails every comparison, so (NaN,NaN,NaN)
    ''' ends at PPP.
    ''' </summary>
    Private Function RayClassification(ByVal i As Single, ByVal j As Single, ByVal k As Single) As Classification
        If (i < 0.0F) Then
            If (j < 0.0F) Then
                If (k < 0.0F) Then
                    Return Classification.MMM
                ElseIf (k > 0.0F) Then
                    Return Classification.MMP
                Else
                    Return Classification.MMO
                End If
            ElseIf (k < 0.0F) Then
                If (j = 0.0F) Then
                    Return Classification.MOM
                Else
                    Return Classification.MPM
                End If
            ElseIf ((j = 0.0F) And (k = 0.0F)) Then
                Return Classification.MOO
            ElseIf (k = 0.0F) Then
                Return Classification.MPO
            ElseIf (j = 0.0F) Then
                Return Classification.MOP
            Else
                Return Classification.MPP
            End If
        ElseIf (j < 0.0F) Then
            If (k < 0.0F) Then
                If (i = 0.0F) Then
                    Return Classification.OMM
                Else
                    Return Classification.PMM
                End If
            ElseIf ((i = 0.0F) And (k = 0.0F)) Then
                Return Classification.OMO
            ElseIf (k = 0.0F) Then
                Return Classification.PMO
            ElseIf (i = 0.0F) Then
                Return Classification.OMP
            Else
                Return Classification.PMP
            End If
        ElseIf (k < 0.0F) Then
            If ((i = 0.0F) And (j = 0.0F)) Then
                Return Classification.OOM
            ElseIf (i = 0.0F) Then
                Return Classification.OPM
            ElseIf (j = 0.0F) Then
                Return Classification.POM
            Else
                Return Classification.PPM
            End If
        ElseIf (i = 0.0F) Then
            If (j = 0.0F) Then
                Return Classification.OOP
            ElseIf (k = 0.0F) Then
                Return Classification.OPO
            Else
                Return Classification.OPP
            End If
        ElseIf ((j = 0.0F) And (k = 0.0F)) Then
            Return Classification.POO
        ElseIf (j = 0.0F) Then
            Return Classification.POP
        ElseIf (k = 0.0F) Then
            Return Classification.PPO
        Else
            Return Classification.PPP
        End If
    End Function
#End Region
#Region "Helper"
    ''' <summary>
    ''' True only when O, D and Type match Ray.Zero; all other fields are ignored.
    ''' </summary>
    Public Function isZero() As Boolean
        If O <> Point3D.Zero Then Return False
        If D <> Point3D.Zero Then Return False
        If Type <> RayType.Screen Then Return False
        Return True
    End Function

#End Region

#Region "   Shadow Rays"

    ''' <summary>
    ''' Mirrors the current direction about the session normal with d - 2(d·N)N. For d=(0,-1,0) and
    ''' N=(0,1,0), dot=2 and the result is (0,1,0). The result is not renormalized, so it keeps d's
    ''' length when N has unit length. The origin is moved 0.1 against N, and the child takes the
    ''' current ray's IOR stack.
    ''' </summary>
    Public Shared Function Reflection(ByRef r_RenderSession As RenderSession) As Ray
        Dim dot As Single
        Dim dx, dy, dz As Single
        Dim newRay As Point3D
        dx = r_RenderSession.Ray.D.X
        dy = r_RenderSession.Ray.D.Y
        dz = r_RenderSession.Ray.D.Z
        With r_RenderSession.N
            dot = -(dx * .X + dy * .Y + dz * .Z) * 2.0F
            newRay.X = dx + .X * dot
            newRay.Y = dy + .Y * dot
            newRay.Z = dz + .Z * dot
            Return New Ray(r_RenderSession.P + -r_RenderSession.N * 0.1F, newRay, RayType.Reflect, r_RenderSession.Ray)
        End With
    End Function

    ''' <summary>
    ''' Normalizes the new direction and starts 0.1 along it from P, so the offset follows the new
    ''' direction rather than the normal. The child links to the current ray and takes its stack.
    ''' </summary>
    Public Shared Function GetRayByNewDirection(ByRef r_RenderSession As RenderSession, _
                                                 ByVal NewDirection As Point3D, _
                                                 ByVal v_RayType As RayType) As Ray
        NewDirection.Normalize()
        Return New Ray(r_RenderSession.P + NewDirection * 0.1F, NewDirection, v_RayType, r_RenderSession.Ray)

    End Function

    ''' <summary>
    ''' Same offset rule, but with no parent: Previous is Nothing, IorCount 0 and arIors Nothing.
    ''' </summary>
    Public Shared Function GetRayByNewDirection(ByVal Origin As Point3D, _
                                                ByVal NewDirection As Point3D, _
                                                ByVal v_RayType As RayType) As Ray
        NewDirection.Normalize()
        Return New Ray(Origin + NewDirection * 0.1F, NewDirection, v_RayType)

    End Function
#End Region

#Region "   Visibility Rays"

    ''' <summary>
    ''' Starts 0.1 toward EndPoint and trims 0.11 from the length, so the tested segment stops 0.01
    ''' short of EndPoint. From (0,0,0) to (0,0,10), the ray starts at z=0.1 with ShadowCheckLength
    ''' 9.89, ending at z=9.99.
    ''' </summary>
    Public Shared Function GetShadowRay(ByVal StartPoint As Point3D, ByVal EndPoint As Point3D) As Ray
        Dim Direction As Point3D
        Dim Length As Single
        Direction = (EndPoint - StartPoint).NormalizeFun
        Length = (EndPoint - StartPoint).Length
        Return New Ray(StartPoint + Direction * 0.1F, Direction, Length - 0.11000001F)
    End Function

    ''' <summary>
    ''' Unlike the point overload, the origin moves 0.1 against N. Direction and length are measured
    ''' from the unshifted P, less 0.1.
    ''' </summary>
    Public Shared Function GetShadowRay(ByRef r_RenderSession As RenderSession, ByVal EndPoint As Point3D) As Ray
        Dim Direction As Point3D
        Dim Length As Single
        Direction = (EndPoint - r_RenderSession.P).NormalizeFun
        Length = (EndPoint - r_RenderSession.P).Length
        Return New Ray(r_RenderSession.P + -r_RenderSession.N * 0.1F, Direction, Length - 0.1F)
    End Function

    ''' <summary>
    ''' The start is offset first, and direction and length come from the offset start before 0.1 is
    ''' trimmed. Start (0,0,0), normal (0,1,0), end (0,5,0) gives start (0,-0.1,0), length 5.1,
    ''' direction (0,1,0) and ShadowCheckLength 5.0.
    ''' </summary>
    Public Shared Function GetVisibilityRay(ByVal Start As Point3D, ByVal StartNormal As Point3D, ByVal EndPoint As Point3D) As Ray

        Dim Direction As Point3D
        Dim Length As Single
        Start = Start + -StartNormal * 0.1F
        Direction = EndPoint - Start
        Length = Direction.Length
        Direction *= 1.0F / Length
        Length -= 0.1F
        Return New Ray(Start, Direction, Length)
    End Function

    ''' <summary>
    ''' The distance from the offset origin to Sample, less 0.1, comes back only through sLenRay;
    ''' the ray's ShadowCheckLength stays 0. The child takes the caller's type and inherits the
    ''' current ray's stack.
    ''' </summary>
    Public Shared Function GetRayDirectLight(ByRef r_RenderSession As RenderSession, ByVal Sample As Point3D, ByRef sLenRay As Single, ByVal v_RayType As RayType) As Ray
        Dim Origin As Point3D
        Dim Direction As Point3D
        Origin = r_RenderSession.P + -r_RenderSession.N * 0.1F
        Direction = Sample - Origin
        sLenRay = Direction.Length - 0.1F
        Direction.Normalize()
        Return New Ray(Origin, Direction, v_RayType, r_RenderSession.Ray)
    End Function
#End Region

#Region "   Explicit Rays"
    ''' <summary>
    ''' Applies the same stack edit to the current ray as GetRefractionRay and returns the two
    ''' indices without building a ray. When leaving, IorIn is the surface index and IorOut the
    ''' entry below the top, or air once the stack empties. When entering, IorIn is the current top
    ''' or air, and SurfIor is added on top.
    ''' </summary>
    Shared Sub GetRefractionIor(ByRef r_RenderSession As RenderSession, ByVal cosTheta_i As Single, ByVal SurfIor As Single, ByRef IorIn As Single, ByRef IorOut As Single)
        Dim iorCount As Integer
        With r_RenderSession.Ray
            ' Trace: from an empty stack, entering glass 1.5 gives IorIn 1.0003 and stack [_,1.5].
            ' Entering water 1.33 inside it gives IorIn 1.5 and [_,1.5,1.33]. Leaving the water
            ' gives IorIn 1.33, IorOut 1.5 and trims back to [_,1.5].
            If .Inside Then
                IorIn = SurfIor
                iorCount = .IorCount - 1
                If iorCount > 0 Then
                    IorOut = .arIors(iorCount)
                    .IorCount -= 1
                    ' ReDim Preserve allocates a new array with upper bound IorCount, so any ray
                    ' still holding the old reference keeps the old contents.
                    ReDim Preserve .arIors(.IorCount)
                Else
                    IorOut = 1.0003 'AIR
                    .IorCount = 0
                    ' Leaving with one entry or none resets to air with an array of upper bound 0,
                    ' so the count never goes below zero here.
                    ReDim Preserve .arIors(0)
                End If
            Else
                If .IorCount > 0 Then
                    IorIn = .arIors(.IorCount)

                Else
                    IorIn = 1.0003 'AIR
                End If
                IorOut = SurfIor
                .IorCount += 1
                ReDim Preserve .arIors(.IorCount)
                .arIors(.IorCount) = IorOut

            End If
        End With
    End Sub

    ''' <summary>
    ''' Edits the current ray's stack before building the child. The child then starts from the
    ''' updated count and array through the constructor taking a previous ray, except a totally
    ''' reflected child, which keeps the count and array from before the edit.
    ''' </summary>
    Shared Function GetRefractionRay(ByRef r_RenderSession As RenderSession, ByVal SurfIor As Single) As Ray
        Dim IorOut As Single
        Dim IorIn As Single
        ' Count and array reference are saved before the edit. ReDim Preserve replaces the array
        ' rather than changing it, so savedIors keeps the contents from before the edit.
        Dim savedCount As Integer = r_RenderSession.Ray.IorCount
        Dim savedIors() As Single = r_RenderSession.Ray.arIors
        Dim iorCount As Integer
        With r_RenderSession.Ray
            ' Same stack edit as GetRefractionIor; the trace there applies here too.
            If .Inside Then
                IorIn = SurfIor
                iorCount = .IorCount - 1
                If iorCount > 0 Then
                    IorOut = .arIors(iorCount)
                    .IorCount -= 1
                    ReDim Preserve .arIors(.IorCount)
                Else
                    IorOut = 1.0003 'AIR
                    .IorCount = 0
                    ReDim Preserve .arIors(0)
                End If
            Else
                If .IorCount > 0 Then
                    IorIn = .arIors(.IorCount)

                Else
                    IorIn = 1.0003 'AIR
                End If
                IorOut = SurfIor
                .IorCount += 1
                ReDim Preserve .arIors(.IorCount)
                .arIors(.IorCount) = IorOut

            End If
        End With

        ' Refraction builds the child from the edited current ray, so a refracted child starts
        ' with the updated stack.
        Dim newRay As Ray = Refraction(r_RenderSession, r_RenderSession.Ray.Inside, IorIn, IorOut)
        ' A totally reflected ray stays on the same side of the surface.
        If newRay.Tir Then
            newRay.IorCount = savedCount
            newRay.arIors = savedIors
        End If
        Return newRay
    End Function
    ''' <summary>
    ''' Works on a copy with a cloned array, so r_oldRay keeps its stack. The copy loses its top
    ''' entry; at count 0 the copy is returned with its stack unchanged.
    ''' </summary>
    Shared Function GetBackStepRefractionRay(ByRef r_oldRay As Ray) As Ray
        Dim rray As New Ray(r_oldRay)
        With rray
            If .IorCount > 0 Then
                .IorCount -= 1
                ReDim Preserve .arIors(.IorCount)
            End If
        End With
        Return rray
    End Function
#End Region

#Region "   Refractions"
    ''' <summary>
    ''' Refracts by Snell's law with eta = IorIn / IorOut. The incident vector is the unit vector
    ''' from P back to the current ray's origin, negated when bInside. When 1 - eta²(1 - cos²) is
    ''' not positive (zero included), it returns the reflected ray with Tir True instead.
    ''' </summary>
    Public Shared Function Refraction(ByRef r_RenderSession As RenderSession, ByVal bInside As Boolean, ByVal IorIn As Single, ByVal IorOut As Single) As Ray
        Dim dx, dy, dz, len As Single
        dx = r_RenderSession.Ray.O.X - r_RenderSession.P.X
        dy = r_RenderSession.Ray.O.Y - r_RenderSession.P.Y
        dz = r_RenderSession.Ray.O.Z - r_RenderSession.P.Z
        len = CType(Math.Sqrt(dx * dx + dy * dy + dz * dz), Single)

        ' If O equals P the vector stays zero; que is then 0 and n_Kbenm becomes 1 - eta².
        If len <> 0.0F Then
            len = 1.0F / len
            dx *= len
            dy *= len
            dz *= len
        End If

        'multi-material fix
        If bInside Then
            dx = -dx
            dy = -dy
            dz = -dz
        End If
        With r_RenderSession.N
            Dim n_Ior1 As Single = IorIn
            Dim n_Ior2 As Single = IorOut
            Dim eta As Single = n_Ior1 / n_Ior2

            Dim que As Single = -(dx * .X + dy * .Y + dz * .Z)      'CosThetha
            'direction -cost
            'GetCos
            'cosO2 = sqrt(1 - eta ^ 2 * (1 - cosO1 ^ 2))
            Dim n_Kbenm As Single
            ' Example: eta = 1.5 and que = 0.5 give 1 - 2.25*0.75 = -0.6875, so the ray is totally
            ' reflected.
            n_Kbenm = 1.0F - eta * eta * (1.0F - que * que)
            If n_Kbenm > 0.0F Then
                n_Kbenm = CType(Math.Sqrt(n_Kbenm), Single)
            Else
                Dim Ray As Ray = Reflection(r_RenderSession)
                Ray.Tir = True
                ' Tir and eta are set on the object Reflection built from the session's current
                ' ray.
                Ray.ShadowCheckLength = eta
                Return Ray
            End If
            'GetDir
            n_Kbenm = eta * que - n_Kbenm
            Dim returnVector As Point3D
            returnVector.X = n_Kbenm * .X + dx * eta
            returnVector.Y = n_Kbenm * .Y + dy * eta
            returnVector.Z = n_Kbenm * .Z + dz * eta
            If Not bInside Then returnVector.Invert()

            returnVector.Normalize()

            ' The start moves 0.1 along -N when leaving and along +N when entering, and
            ' ShadowCheckLength carries eta in both cases.
            If bInside Then
                Return New Ray(r_RenderSession.P + -r_RenderSession.N * 0.1F, returnVector, RayType.Refraction, r_RenderSession.Ray) With {.Tir = False, .ShadowCheckLength = eta}
            Else
                Return New Ray(r_RenderSession.P + r_RenderSession.N * 0.1F, returnVector, RayType.Refraction, r_RenderSession.Ray) With {.Tir = False, .ShadowCheckLength = eta}
            End If

        End With
    End Function

#End Region

#Region "   Differentials"

    ''' <summary>
    ''' Origins and directions of the x and y differential rays; the copy constructor does not copy
    ''' them.
    ''' </summary>
    Private rxOrigin As Point3D
    Private ryOrigin As Point3D
    Private rxDirection As Point3D
    Private ryDirection As Point3D

    ''' <summary>
    ''' Scales each differential's offset from O or D by s. With O=(0,0,0), rxOrigin=(1,0,0) and
    ''' s=0.5, rxOrigin becomes (0.5,0,0); s=1 leaves all four unchanged.
    ''' </summary>
    Public Sub ScaleDifferentials(ByVal s As Single)
        rxOrigin = Me.O + (Me.rxOrigin - Me.O) * s
        ryOrigin = Me.O + (Me.ryOrigin - Me.O) * s
        rxDirection = Me.D + (Me.rxDirection - Me.D) * s
        ryDirection = Me.D + (Me.ryDirection - Me.D) * s
    End Sub

#End Region

End Class
