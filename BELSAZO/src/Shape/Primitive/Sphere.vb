' Builds a UV sphere mesh of a given radius from a latitude/longitude tessellation, with undo
' tracking and XML storage for the radius. BuildShape clamps the detail counts, then calls
' SphereCompute and then SpherePointToPoly. SphereCompute appends the top pole, the rings from top
' to bottom and the bottom pole as one flat vertex array. SpherePointToPoly lays out the matching
' texture coordinates and emits triangle fans at the poles and quads between rings. The two steps
' share the ring count through a Shared field, so they must run in that order within one build.
' Both the undo record and the XML attribute hold the radius as English-culture text.
Imports BELSAZO.Undo
Imports BELSAZO.XML
Imports BELSAZO.File

Namespace Shape.Primitive

    ''' <summary>
    ''' Sphere primitive whose geometry is rebuilt from m_Radius and the inherited m_UVDetails; of
    ''' its undo actions it handles only the radius itself and hands the rest to the base class.
    ''' </summary>
    Public Class Sphere
        Inherits BaseUVTessellation
        Implements IUndo(Of Sphere.UndoAction)

        ''' <summary>
        ''' Count of latitude rings between the poles, reset by BuildSphere and incremented once per
        ''' ring in SphereCompute; SpherePointToPoly reads it to size the texture rows and polygon
        ''' bands. Being Shared, it is one value for all spheres, so it only describes the current
        ''' build right after that build's SphereCompute.
        ''' </summary>
        Private Shared m_NumFascia As Integer
        Private Shared m_NumParal As Integer
        ''' <summary>
        ''' Multiplier applied to every angle before it is rounded with CInt and passed to N3DSin or
        ''' N3DCos; BuildSphere sets it to 1, so angles pass through unscaled.
        ''' </summary>
        Private Shared m_lAngResPrimitives As Integer
        ''' <summary>
        ''' The setter and BuildSphere keep this within 1e-9..2e9, but the constructor and
        ''' ReadAttributes store it unclamped until the next build.
        ''' </summary>
        Private m_Radius As Single

#Region "New"
        ''' <summary>
        ''' Default sphere: 32 segments each way and radius 2000.
        ''' </summary>
        Public Sub New()
            MyClass.New(New UVTessellation(32, 32), 2000)
        End Sub
        ''' <summary>
        ''' The integer overloads use the same count for U and V; overloads without a radius use
        ''' 2000.
        ''' </summary>
        Public Sub New(ByVal v_Details As Integer)
            MyClass.New(New UVTessellation(v_Details, v_Details), 2000)
        End Sub
        Public Sub New(ByVal v_Details As Integer, ByVal v_Radius As Single)
            MyClass.New(New UVTessellation(v_Details, v_Details), v_Radius)
        End Sub
        Public Sub New(ByVal v_Details As UVTessellation)
            MyClass.New(v_Details, 2000)
        End Sub
        Public Sub New(ByVal v_Details As UVTessellation, ByVal v_Radius As Single)
            MyBase.New(v_Details)
            m_Radius = v_Radius
            ' The radius is assigned before Refresh(True), so a rebuild it triggers reads the
            ' requested value; the field is written directly, so no undo entry is pushed and
            ' clamping waits for BuildSphere.
            Refresh(True)
        End Sub
#End Region

#Region "Public Property e Functions"
        ''' <summary>
        ''' Only radius is handled by this class; PushUndo and PopUndo pass every other value to
        ''' MyBase.
        ''' </summary>
        Public Enum UndoAction
            name
            details
            uvdetails
            radius = 10
        End Enum

        Public Property Radius() As Single
            Get
                Return m_Radius
            End Get
            Set(ByVal Value As Single)
                ' The assignment sits between PushActionStart and PushActionEnd, so the undo entry
                ' opened for UndoAction.radius brackets exactly this change.
                Dim lUndo As Integer = PushActionStart(UndoAction.radius)
                ' Out-of-range values are pulled to the nearest bound rather than rejected; for
                ' example 0 or a negative value becomes 1e-9.
                m_Radius = Clamp(Value, 1.0E-09!, 2000000000.0!)
                PushActionEnd(lUndo)
                ' Without auto-refresh, the mesh keeps the old radius until Refresh is called.
                If m_bAutoRefresh = True Then
                    Refresh(True)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Always a 16 by 16 sphere of this sphere's radius, whatever this sphere's detail.
        ''' </summary>
        Public Overrides Function getSemplifyShape() As BELSAZO.Shape.Mesh
            Return New Sphere(16, m_Radius)
        End Function
        ''' <summary>
        ''' Triangle count of the 16-detail simplified sphere. With V = 16 the step is 2250, giving
        ''' 4 upper and 3 lower rings (7 in all): 16 top-fan triangles + 6 bands * 16 quads * 2 + 16
        ''' bottom-fan triangles = 224. It must change together with getSemplifyShape.
        ''' </summary>
        Public Overrides Function getSemplifyPolygonCount() As Integer
            Return 224
        End Function
        Public Overrides Sub BuildShape()
            ' U below 3 is raised to 3 and V below 4 to 4. V = 4 gives step 9000 and a single ring
            ' at 36000, the equator. With V = 3 the first ring would start at 39000, past 36000,
            ' and no ring would be built at all.
            BuildSphere(CInt(QuickMax(m_UVDetails.DetailsU, 3)), CInt(QuickMax(m_UVDetails.DetailsV, 4)))
        End Sub

        ''' <summary>
        ''' Re-clamps the radius and resets the shared counters before each build, because
        ''' SphereCompute only ever increments m_NumFascia.
        ''' </summary>
        Private Sub BuildSphere(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer)
            m_Radius = Clamp(m_Radius, 1.0E-09!, 2000000000.0!)
            m_lAngResPrimitives = 1
            m_NumFascia = 0
            m_NumParal = 0
            ' Order matters: SpherePointToPoly needs m_NumFascia as SphereCompute leaves it, and
            ' it refers to vertices by the order SphereCompute appends them.
            SphereCompute(v_DetailsU, v_DetailsV)
            SpherePointToPoly(v_DetailsU, v_DetailsV)
        End Sub

        ''' <summary>
        ''' Writes one vertex at angles P (around) and F (latitude) with ring radius XApp, plus its
        ''' texture coordinate. lIndex and tIndex point at the last filled slot, so writing starts
        ''' at +1. On overflow the array is regrown to twice the needed top index, so repeated calls
        ''' do not reallocate every time.
        ''' </summary>
        Private Sub add_sphere_vertex(ByRef lIndex As Integer, ByRef Vertices() As Single, ByRef tIndex As Integer, ByRef TextCoords() As PointF2D, ByVal XApp As Single, ByVal P As Single, ByVal F As Single, ByVal U As Single, ByVal V As Single)
            If lIndex + 3 > Vertices.Length - 1 Then ReDim Preserve Vertices(((lIndex + 3) * 2))
            Vertices(lIndex + 1) = -XApp * N3DSin(CInt(P * m_lAngResPrimitives))
            Vertices(lIndex + 2) = -m_Radius * N3DSin(CInt(F * m_lAngResPrimitives))
            Vertices(lIndex + 3) = XApp * N3DCos(CInt(P * m_lAngResPrimitives))
            lIndex = lIndex + 3
            If tIndex + 1 > TextCoords.Length - 1 Then ReDim Preserve TextCoords(((tIndex + 1) * 2))
            TextCoords(tIndex + 1) = New PointF2D(U, V)
            tIndex = tIndex + 1
        End Sub
        ''' <summary>
        ''' Appends one texture coordinate with the same growth rule; tIndex ends on the entry just
        ''' written.
        ''' </summary>
        Private Sub add_sphere_texture_vertex(ByRef tIndex As Integer, ByRef TextCoords() As PointF2D, ByVal U As Single, ByVal V As Single)
            If tIndex + 1 > TextCoords.Length - 1 Then ReDim Preserve TextCoords(((tIndex + 1) * 2))
            TextCoords(tIndex + 1) = New PointF2D(U, V)
            tIndex = tIndex + 1
        End Sub

        ''' <summary>
        ''' Angles use units where 36000 is a full turn and 9000 a quarter. U steps by 36000/U from
        ''' 0 up to 35999, so the seam angle is not repeated. Latitude runs 27000..36000 for the
        ''' upper half, then continues from the wrapped value toward 9000. y is -R*sin(lat) and the
        ''' ring radius is R*cos(lat), so rings come out from the top pole downward.
        ''' </summary>
        Private Sub SphereCompute(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer)

            Dim UAngResPrimitives As Single
            Dim VAngResPrimitives As Single
            Dim VAngStart As Single
            Dim VAngEnd As Single
            Dim VAng As Single
            Dim UAng As Single
            Dim AppRadius As Single
            Dim VertValue() As Single = New Single() {}
            Dim lCont As Integer = -1

            VAngResPrimitives = 36000.0! / v_DetailsV
            UAngResPrimitives = 36000.0! / v_DetailsU
            Dim UAngEnd As Integer = 35999

            Dim NewPoint() As PointF2D = New PointF2D(-1) {}
            Dim nPoint As Integer = -1

            ' Here lCont is the next free float, unlike the helpers above; each vertex takes three
            ' floats x, y, z.
            lCont = 0
            ' Vertex 0 is the top pole (0, R, 0); the top fan in SpherePointToPoly refers to it as
            ' index 0.
            ReDim Preserve VertValue(lCont + 2)
            VertValue(lCont) = 0
            VertValue(lCont + 1) = m_Radius
            VertValue(lCont + 2) = 0
            lCont = lCont + 3

            ' Worked example, V = 32: step 1125, upper rings at 28125, 29250 ... 36000, which is 8
            ' rings ending with the equator at 36000, where y = 0 and the ring radius is R.
            VAngResPrimitives = 36000.0! / v_DetailsV
            VAngStart = 27000.0! + VAngResPrimitives
            VAngEnd = 36000.0!
            For VAng = VAngStart To VAngEnd Step VAngResPrimitives
                Dim V As Single = VAng / (VAngEnd - VAngStart)
                m_NumFascia = m_NumFascia + 1
                AppRadius = m_Radius * N3DCos(CInt(VAng * m_lAngResPrimitives))

                ' U = 32 gives step 1125 and angles 0..34875, so 32 vertices per ring; ring k
                ' (1-based) occupies vertex indices U*(k-1)+1 .. U*k.
                For UAng = 0 To UAngEnd Step UAngResPrimitives
                    Dim U As Single = UAng / UAngEnd

                    ' Regrows to twice the needed top index when the next three floats would not
                    ' fit.
                    If lCont + 2 > VertValue.Length - 1 Then ReDim Preserve VertValue(((lCont + 2) * 2))
                    VertValue(lCont) = -AppRadius * N3DSin(CInt(UAng * m_lAngResPrimitives))
                    VertValue(lCont + 1) = -m_Radius * N3DSin(CInt(VAng * m_lAngResPrimitives))
                    VertValue(lCont + 2) = AppRadius * N3DCos(CInt(UAng * m_lAngResPrimitives))

                    lCont = lCont + 3
                Next UAng
            Next VAng

            ' From the first latitude past the last upper ring to one step short of 9000, so
            ' neither the equator ring nor the bottom pole repeats. With 32 details this adds 7
            ' rings, 15 in all: 15 * 32 + 2 = 482 vertices.
            VAngStart = VAng - 36000.0!
            VAngEnd = 9000.0! - VAngResPrimitives
            For VAng = VAngStart To VAngEnd Step VAngResPrimitives
                Dim V As Single = VAng / (VAngEnd - VAngStart)
                m_NumFascia = m_NumFascia + 1
                AppRadius = m_Radius * N3DCos(CInt(VAng * m_lAngResPrimitives))

                For UAng = 0 To UAngEnd Step UAngResPrimitives
                    Dim U As Single = UAng / UAngEnd

                    If lCont + 2 > VertValue.Length - 1 Then ReDim Preserve VertValue(((lCont + 2) * 2))
                    VertValue(lCont) = -AppRadius * N3DSin(CInt(UAng * m_lAngResPrimitives))
                    VertValue(lCont + 1) = -m_Radius * N3DSin(CInt(VAng * m_lAngResPrimitives))
                    VertValue(lCont + 2) = AppRadius * N3DCos(CInt(UAng * m_lAngResPrimitives))
                    lCont = lCont + 3
                Next UAng
            Next VAng

            ' The bottom pole (0, -R, 0) is appended last, so its index is NumFascia*U + 1; the
            ' ReDim also trims the array to exactly its last float.
            ReDim Preserve VertValue(lCont + 2)
            VertValue(lCont) = 0
            VertValue(lCont + 1) = -m_Radius
            VertValue(lCont + 2) = 0
            lCont = lCont + 3

            ' After the trim, the flat array holds exactly 3 floats per vertex.
            Add_Vertices(VertValue)
            VertValue = Nothing
        End Sub

        ''' <summary>
        ''' Builds texture coordinates row by row, from v = 1 at the top to v = 0 at the bottom. It
        ''' then builds Poli, where each polygon is its vertex count followed by that many vertex
        ''' indices, and alongside it VIndex, with texture indices per triangle and two triangles
        ''' per quad. Ring rows have U+1 texture entries, so the seam column gets u = 0 on one side
        ''' and u = 1 on the other, while polygon vertex indices wrap to the ring's first vertex.
        ''' </summary>
        Private Sub SpherePointToPoly(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer)
            Dim ntex1, ntex2, ntex3, ntex4 As Integer
            Dim nPloymain As Integer
            Dim nFascia As Integer
            Dim PInd As Integer
            Dim nPolyLine() As BELSAZO.Shape.Mesh.PolyTextCoord
            Dim nTexVert As Single
            Dim Poli() As Integer = New Integer() {}
            Dim lCont As Integer = -1
            Dim nPoliCount As Integer
            Dim NewPoint() As PointF2D = New PointF2D(-1) {}
            Dim nPoint As Integer = -1

            ' Top pole row: U entries at v = 1, one per fan triangle, each centred in its column;
            ' for example, U = 32 puts the first at u = 1 - 1/64.
            nTexVert = 1
            For ntex1 = 1 To v_DetailsU
                Dim TextU As Single = CType(ntex1 - 1, Double) / CType(v_DetailsU, Double) + (1 / CType(v_DetailsU, Double)) / 2.0
                add_sphere_texture_vertex(nPoint, NewPoint, 1.0! - TextU, nTexVert)
            Next ntex1

            ' Ring k gets v = (NumFascia + 1 - k) / (NumFascia + 1); with 15 rings, v runs 15/16,
            ' 14/16 ... 1/16, leaving equal gaps to the poles at 1 and 0.
            nTexVert = m_NumFascia / (m_NumFascia + 1)
            For ntex1 = 1 To v_DetailsU + 1
                Dim TextU As Single = CType(ntex1 - 1, Double) / CType(v_DetailsU, Double)
                add_sphere_texture_vertex(nPoint, NewPoint, 1.0! - TextU, nTexVert)
            Next ntex1

            ' Middle rings 2 .. NumFascia-1; with one or two rings this loop does not run.
            For ntex2 = 1 To m_NumFascia - 2
                nTexVert = CSng(m_NumFascia - ntex2) / CSng(m_NumFascia + 1)
                For ntex1 = 1 To v_DetailsU + 1
                    Dim TextU As Single = CType(ntex1 - 1, Double) / CType(v_DetailsU, Double)

                    add_sphere_texture_vertex(nPoint, NewPoint, 1.0! - TextU, nTexVert)
                Next ntex1
            Next ntex2

            ' Last ring row; skipped with a single ring (V = 4), since the row above already
            ' produced it at v = 1/2.
            If m_NumFascia > 1 Then
                nTexVert = 1 / (m_NumFascia + 1)
                For ntex1 = 1 To v_DetailsU + 1
                    Dim TextU As Single = CType(ntex1 - 1, Double) / CType(v_DetailsU, Double)
                    add_sphere_texture_vertex(nPoint, NewPoint, 1.0! - TextU, nTexVert)
                Next ntex1
            End If

            ' Bottom pole row at v = 0, centred per column like the top row.
            nTexVert = 0.0!
            For ntex1 = 1 To v_DetailsU
                Dim TextU As Single = CType(ntex1 - 1, Double) / CType(v_DetailsU, Double) + (1 / CType(v_DetailsU, Double)) / 2.0
                add_sphere_texture_vertex(nPoint, NewPoint, 1.0! - TextU, nTexVert)
            Next ntex1

            ' nPoint is the last texture index; raising it to m_VerticesCount before the ReDim
            ' below gives the texture array at least m_VerticesCount + 1 entries.
            If nPoint < m_VerticesCount Then nPoint = m_VerticesCount
            ' NVerticePolyM tracks the texture index of the last entry used in the current row;
            ' starting at -1 makes the first top-fan triangle use texture index 0.
            Dim NVerticePolyM As Integer = -1

            Dim VIndex() As BELSAZO.Shape.Mesh.PolyTextCoord = New BELSAZO.Shape.Mesh.PolyTextCoord() {}
            Dim PolyCount As Integer = -1
            lCont = 0
            ' Top fan: triangle (pole 0, ring-1 vertex i+1, ring-1 vertex i), with i+1 wrapping to
            ' 1 at i = U. Its texture indices are pole entry i-1 and row-1 entries U+i and U+i-1;
            ' for i = 1 that is (0, U+1, U).
            For ntex1 = 1 To v_DetailsU
                If lCont + 3 > Poli.Length - 1 Then ReDim Preserve Poli(((lCont + 3) * 2))
                Poli(lCont) = 3
                Poli(lCont + 1) = 0
                Poli(lCont + 2) = CInt(IIf(ntex1 = v_DetailsU, 1, ntex1 + 1))
                Poli(lCont + 3) = ntex1
                lCont = lCont + 4

                If PolyCount + 1 > VIndex.Length - 1 Then ReDim Preserve VIndex(((PolyCount + 1) * 2))
                VIndex(PolyCount + 1) = New BELSAZO.Shape.Mesh.PolyTextCoord(NVerticePolyM + 1, v_DetailsU + 1 + NVerticePolyM + 1, v_DetailsU + 1 + NVerticePolyM)
                PolyCount += 1
                NVerticePolyM = NVerticePolyM + 1
            Next ntex1
            ' After the fan, NVerticePolyM is U-1; adding U+1 makes it 2U, the last entry of ring
            ' row 1, which starts at U and has U+1 entries.
            NVerticePolyM = NVerticePolyM + (v_DetailsU + 1)

            ' Band n joins ring n (vertices U*(n-1)+f) to ring n+1 (U*n+f) with one quad per
            ' column; at f = U the +1 neighbours wrap back to the ring's first vertex.
            For nPloymain = 1 To m_NumFascia - 1
                For nFascia = 1 To v_DetailsU
                    If lCont + 4 > Poli.Length - 1 Then ReDim Preserve Poli(((lCont + 4) * 2))
                    Poli(lCont) = 4
                    Poli(lCont + 1) = (v_DetailsU * (nPloymain - 1)) + nFascia
                    Poli(lCont + 2) = CInt(IIf(nFascia = v_DetailsU, v_DetailsU * (nPloymain - 1) + 1, (v_DetailsU * (nPloymain - 1) + nFascia + 1)))
                    Poli(lCont + 3) = CInt(IIf(nFascia = v_DetailsU, v_DetailsU * nPloymain + 1, v_DetailsU * nPloymain + nFascia + 1))
                    Poli(lCont + 4) = v_DetailsU * nPloymain + nFascia
                    lCont = lCont + 5

                    ' Each quad gives two texture triangles from the current row (M-U, M-U+1) and
                    ' the next row (M+1, M+2), with M = NVerticePolyM. For the first quad of band
                    ' 1, M = 2U gives (U, U+1, 2U+2) and (2U+2, 2U+1, U).
                    If PolyCount + 2 > VIndex.Length - 1 Then ReDim Preserve VIndex(((PolyCount + 2) * 2))
                    VIndex(PolyCount + 1) = New BELSAZO.Shape.Mesh.PolyTextCoord(NVerticePolyM - v_DetailsU, NVerticePolyM - v_DetailsU + 1, NVerticePolyM + 1 + 1)
                    VIndex(PolyCount + 2) = New BELSAZO.Shape.Mesh.PolyTextCoord(NVerticePolyM + 1 + 1, NVerticePolyM + 1, NVerticePolyM - v_DetailsU)
                    PolyCount += 2
                    NVerticePolyM = NVerticePolyM + 1
                Next nFascia
                ' One extra step per band skips the duplicated seam entry, so M advances by U+1
                ' per ring row.
                NVerticePolyM = NVerticePolyM + 1
            Next nPloymain

            ' Bottom fan: triangles (last-ring vertex i, vertex i+1 wrapped, PInd), where PInd
            ' from m_VerticesCount stands for the bottom pole that SphereCompute appended last.
            nFascia = m_NumFascia
            PInd = m_VerticesCount
            For ntex1 = 1 To v_DetailsU
                If lCont + 3 > Poli.Length - 1 Then ReDim Preserve Poli(((lCont + 3) * 2))
                Poli(lCont) = 3
                Poli(lCont + 1) = v_DetailsU * (nFascia - 1) + ntex1
                Poli(lCont + 2) = v_DetailsU * (nFascia - 1) + CInt(IIf(ntex1 = v_DetailsU, 1, ntex1 + 1))
                Poli(lCont + 3) = PInd
                lCont = lCont + 4

                If PolyCount + 1 > VIndex.Length - 1 Then ReDim Preserve VIndex(((PolyCount + 1) * 2))
                ' Texture indices: last-ring-row entries M-U and M-U+1, plus bottom-row entry M+1,
                ' which is the first bottom entry when i = 1.
                VIndex(PolyCount + 1) = New BELSAZO.Shape.Mesh.PolyTextCoord(NVerticePolyM - v_DetailsU, NVerticePolyM - v_DetailsU + 1, NVerticePolyM + 1)
                PolyCount += 1
                NVerticePolyM = NVerticePolyM + 1
            Next ntex1

            ' The arrays grew in doubling steps and are cut back before being handed to the mesh.
            ReDim Preserve NewPoint(nPoint)
            Add_TextureCoords(NewPoint)
            ReDim Preserve VIndex(PolyCount)
            ' One texture triangle per entry: U + 2U(NumFascia-1) + U = 2U*NumFascia, for example
            ' 224 for U = 16 and 7 rings.
            PolyTextCoords = VIndex
            ReDim Preserve Poli(lCont)
            nPoliCount = 0
            Add_Poligons(Poli, nPoliCount)

            Get_Surface(0, -1)
            Poli = Nothing
        End Sub

#Region " Metodi Prevenzione errore "

        ''' <summary>
        ''' Typed entry point for IUndo; it forwards to the base overload taking System.Enum and
        ''' returns its result, which the caller passes to PushActionEnd.
        ''' </summary>
        Public Overloads Function PushActionStart(ByVal v_UndoAction As Sphere.UndoAction) As Integer Implements IUndo(Of Sphere.UndoAction).PushActionStart
            Return PushActionStart(CType(v_UndoAction, System.Enum))
        End Function
        ''' <summary>
        ''' Restores through the Radius property, so clamping and auto-refresh run just as for an
        ''' edit; the English culture matches the text PushUndo wrote.
        ''' </summary>
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
            Dim UndoAction As Sphere.UndoAction = CType(r_UndoValue.ActionEnum, Sphere.UndoAction)
            Select Case UndoAction
                Case Sphere.UndoAction.radius
                    Radius = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub
        ''' <summary>
        ''' Records the current radius as English-culture text, with a description naming the
        ''' sphere. Other actions return the base result instead of r_UndoValue.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
            Dim r_UndoValue As UndoValue = New UndoValue(GetType(Sphere.UndoAction), v_UndoAction)
            Dim UndoAction As Sphere.UndoAction = CType(v_UndoAction, Sphere.UndoAction)
            Select Case UndoAction
                Case Sphere.UndoAction.radius
                    r_UndoValue.Value = m_Radius.ToString(FileManager.EngCultureInfo)
                    r_UndoValue.Description = "Radius Sphere '" & Me.m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select
            Return r_UndoValue
        End Function
#End Region

#End Region

#Region "XML"
        ''' <summary>
        ''' Registers two root schema entries, version 1.1 first and then 1.0. Each lists the
        ''' schemas of the types the sphere builds on. The 1.1 entry points at the 1.1 base-shape,
        ''' tessellation and UV-tessellation schemas, with BaseShape under prefix "sh", and also
        ''' adds Map.Maps 2.0.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim SchemaRoot As SchemaType

            SchemaRoot = New SchemaType("BELSAZO.Shape.Primitive.Sphere",
                                        "Schemas/BELSAZO.Shape.Primitive.Sphere.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, "")
            SchemaRoot.InnerSchemas = New List(Of SchemaType)
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Element",
                                                       "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode",
                                                       "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape",
                                                       "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections",
                                                       "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape",
                                                       "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, "sh"))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation",
                                                       "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation",
                                                       "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps",
                                                       "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
            Schemas.Add(SchemaRoot)

            SchemaRoot = New SchemaType("BELSAZO.Shape.Primitive.Sphere",
                                        "Schemas/BELSAZO.Shape.Primitive.Sphere.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, "")
            SchemaRoot.InnerSchemas = New List(Of SchemaType)
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Element",
                                                       "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode",
                                                       "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape",
                                                       "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections",
                                                       "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape",
                                                       "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation",
                                                       "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            SchemaRoot.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation",
                                                       "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            Schemas.Add(SchemaRoot)
        End Sub

        ''' <summary>
        ''' Base attributes first, then the radius as English-culture text, the form ReadAttributes
        ''' parses.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            Attributes.Add(New XML.Attribute( _
                                       "radius", _
                                       m_Radius.ToString(FileManager.EngCultureInfo)))
        End Sub

        ''' <summary>
        ''' A missing radius attribute leaves m_Radius unchanged. A present one is parsed with the
        ''' English culture and stored directly, with no clamping, undo or refresh; it takes effect
        ''' at the next build, where BuildSphere clamps it. Malformed text makes Single.Parse throw.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim Content As String

            MyBase.ReadAttributes(Attributes)

            Content = Attributes.Read("radius", False)
            If Content IsNot Nothing Then m_Radius = Single.Parse(Content, FileManager.EngCultureInfo)
        End Sub

#End Region

    End Class

End Namespace
