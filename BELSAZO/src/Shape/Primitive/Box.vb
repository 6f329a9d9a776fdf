' Builds a box mesh centred on the origin whose full extents come from a Point3D size, either as
' eight corners and six quads when both tessellation counts are 1, or as subdivided faces joined
' along their edges by separate strips of quads. The constructors and the Size setter (when
' m_bAutoRefresh is set) call Refresh(True), and BuildShape hands the current detail and size to
' Builder, which picks the path. BuildBox first fills one flat x,y,z array face by face while
' recording where each face's vertices begin, then BuildFace, BuildEdgeZ and BuildEdgeX append
' quad records indexing into that array. Size is written as English-culture text both for undo
' snapshots and for the "size" XML attribute, and read back with the same culture.
Namespace Shape.Primitive
    Public Class Box
        Inherits BaseUVTessellation
        Implements Undo.IUndo(Of UndoAction)

#Region "Public Enums"

        ''' <summary>
        ''' Only size is handled by this class's PushUndo and PopUndo; it is pinned to 10 while the
        ''' other members take 0 to 2, and every value other than size is passed on to the base
        ''' class.
        ''' </summary>
        Public Enum UndoAction
            name
            details
            uvdetails
            size = 10
        End Enum

#End Region ' Public Enums

#Region "Public Constants"

        ''' <summary>
        ''' Full edge lengths, not half-lengths, used by constructors given no size; the generated
        ''' vertices therefore lie at ±2000 on each axis.
        ''' </summary>
        Public Shared ReadOnly DefaultSize As Point3D = New Point3D(4000, 4000, 4000)

#End Region ' Public Constants

#Region "Private members"

        ''' <summary>
        ''' Full extents of the box; the builders halve each component to place vertices
        ''' symmetrically around the origin.
        ''' </summary>
        Private m_Size As Point3D

#End Region ' Private members

#Region "Constructor"

        Public Sub New()
            Me.New(New UVTessellation(16, 16), DefaultSize)
        End Sub

        Public Sub New(ByVal v_Details As Integer)
            Me.New(New UVTessellation(v_Details, v_Details), DefaultSize)
        End Sub

        Public Sub New(ByVal v_Size As Point3D)
            Me.New(New UVTessellation(16, 16), v_Size)
        End Sub

        Public Sub New(ByVal v_Details As UVTessellation)
            Me.New(v_Details, DefaultSize)
        End Sub

        Public Sub New(ByVal v_Details As Integer, ByVal v_Size As Point3D)
            Me.New(New UVTessellation(v_Details, v_Details), v_Size)
        End Sub

        ''' <summary>
        ''' Every other constructor funnels here, supplying 16×16 detail and DefaultSize where not
        ''' given; m_Size is assigned before Refresh(True) so that call sees the requested size.
        ''' </summary>
        Public Sub New(ByVal v_Details As UVTessellation, ByVal v_Size As Point3D)
            MyBase.New(v_Details)

            m_Size = v_Size

            Me.Refresh(True)
        End Sub

#End Region ' Constructor

#Region "Public methods"

        Public Property Size() As Point3D
            Get
                Return m_Size
            End Get

            Set(ByVal value As Point3D)
                ' The action is opened while m_Size still holds the old value and closed after the
                ' assignment; PushUndo, for the size action, serializes whatever m_Size holds when
                ' it runs.
                Dim tActionID As Integer = Me.PushActionStart(UndoAction.size)

                m_Size = value

                Me.PushActionEnd(tActionID)

                If m_bAutoRefresh Then
                    Me.Refresh(True)
                End If
            End Set
        End Property

        Public Overrides Function getSemplifyShape() As Mesh
            ' Returns a box of this box's size with one detail, six quads.
            Return New Box(1, m_Size)
        End Function

        ''' <summary>
        ''' Fixed at 12, twice the six quads that the one-detail box from getSemplifyShape contains.
        ''' </summary>
        Public Overrides Function getSemplifyPolygonCount() As Integer
            Return 12
        End Function

        ''' <summary>
        ''' Builder may replace m_UVDetails and m_Details, so the detail stored on the object can
        ''' differ after a build from what was set.
        ''' </summary>
        Public Overrides Sub BuildShape()
            Builder(m_UVDetails, m_Size)
        End Sub

#End Region ' Public methods

#Region "Private methods"

        Private Sub Builder(ByVal v_Details As UVTessellation, ByVal v_Size As Point3D)
            If v_Details.DetailsU = 1 And v_Details.DetailsV = 1 Then
                BuildBoxU1V1(v_Details.DetailsU, v_Details.DetailsV, v_Size.X, v_Size.Y, v_Size.Z)
            Else
                ' With exactly one count at 1, that count is raised to 2 and written back to
                ' m_UVDetails and m_Details, so BuildBox always gets at least 2 subdivisions per
                ' direction and the change persists beyond this build. The test reads m_UVDetails,
                ' which is the same value BuildShape passes as v_Details.
                If m_UVDetails.DetailsU = 1 Then
                    m_UVDetails = New UVTessellation(2, v_Details.DetailsV)
                    m_Details = m_UVDetails.Details
                ElseIf m_UVDetails.DetailsV = 1 Then
                    m_UVDetails = New UVTessellation(v_Details.DetailsU, 2)
                    m_Details = m_UVDetails.Details
                End If

                BuildBox(m_UVDetails.DetailsU, m_UVDetails.DetailsV, v_Size.X, v_Size.Y, v_Size.Z)
            End If
        End Sub

        Private Sub BuildBoxU1V1(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer, ByVal v_SizeX As Single, ByVal v_SizeY As Single, ByVal v_SizeZ As Single)
            Dim SizeX2 As Single = v_SizeX / 2
            Dim SizeY2 As Single = v_SizeY / 2
            Dim SizeZ2 As Single = v_SizeZ / 2

            ' Corners 0 to 3 lie on the +Z side and 4 to 7 on the -Z side, each set ordered (-,-),
            ' (+,-), (+,+), (-,+) in X and Y.
            Add_Vertex(-SizeX2, -SizeY2, SizeZ2)
            Add_Vertex(SizeX2, -SizeY2, SizeZ2)
            Add_Vertex(SizeX2, SizeY2, SizeZ2)
            Add_Vertex(-SizeX2, SizeY2, SizeZ2)
            Add_Vertex(-SizeX2, -SizeY2, -SizeZ2)
            Add_Vertex(SizeX2, -SizeY2, -SizeZ2)
            Add_Vertex(SizeX2, SizeY2, -SizeZ2)
            Add_Vertex(-SizeX2, SizeY2, -SizeZ2)

            ' Each quad lists its corners counter-clockwise as seen from outside, so the
            ' right-hand normal points outward; for example 0,1,2,3 faces +Z and 5,4,7,6 faces -Z.
            Add_Poligon4Edge(0, 1, 2, 3)
            Add_Poligon4Edge(5, 4, 7, 6)
            Add_Poligon4Edge(1, 0, 4, 5)
            Add_Poligon4Edge(7, 3, 2, 6)
            Add_Poligon4Edge(1, 5, 6, 2)
            Add_Poligon4Edge(4, 0, 3, 7)
        End Sub

        ''' <summary>
        ''' Lays out vertices in six blocks in the order Up (y = -SizeY2), Down (y = +SizeY2), Front
        ''' (z = -SizeZ2), Back (z = +SizeZ2), Left (x = -SizeX2), Right (x = +SizeX2). Up and Down
        ''' hold the full grid, while Front, Back, Left and Right leave out the points at y =
        ''' ±SizeY2 because Up or Down already contain them.
        ''' </summary>
        Private Sub BuildBox(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer, ByVal v_SizeX As Single, ByVal v_SizeY As Single, ByVal v_SizeZ As Single)
            Dim i As Integer, j As Integer

            Dim SizeX2 As Single = v_SizeX / 2
            Dim SizeY2 As Single = v_SizeY / 2
            Dim SizeZ2 As Single = v_SizeZ / 2

            ' Steps are computed from the subdivision counts before those become point counts
            ' below; Y and Z each get a U-based and a V-based step because each face runs U along
            ' one axis and V along the other.
            Dim stepX As Single = v_SizeX / v_DetailsU
            Dim stepY As Single = v_SizeY / v_DetailsU
            Dim stepZ As Single = v_SizeZ / v_DetailsU
            Dim stepXV As Single = v_SizeX / v_DetailsV
            Dim stepYV As Single = v_SizeY / v_DetailsV
            Dim stepZV As Single = v_SizeZ / v_DetailsV

            ' From here the counts mean grid points per side, one more than subdivisions.
            v_DetailsU = v_DetailsU + 1
            v_DetailsV = v_DetailsV + 1

            ' halfX works out to SizeX/2 plus one step, so i = 1 lands on -SizeX/2 and i =
            ' v_DetailsU on +SizeX/2; with SizeX 4000 and 2 subdivisions, stepX is 2000, halfX is
            ' 4 × 2000 / 2 = 4000, and i = 1, 2, 3 give -2000, 0, 2000.
            Dim halfX As Single = (v_DetailsU + 1) * stepX / 2
            Dim halfY As Single = (v_DetailsU + 1) * stepY / 2
            Dim halfZ As Single = (v_DetailsU + 1) * stepZ / 2
            Dim halfXV As Single = (v_DetailsV + 1) * stepXV / 2
            Dim halfYV As Single = (v_DetailsV + 1) * stepYV / 2
            Dim halfZV As Single = (v_DetailsV + 1) * stepZV / 2

            Dim tmpZ As Single
            Dim lpIndex As Integer = 0
            Dim iUp As Integer
            ' Flat x,y,z triples; lpIndex is the next free slot and is a multiple of 3 between
            ' points.
            Dim tmpXYZ() As Single = {}

            ' Up
            iUp = 0

            For j = 1 To v_DetailsV
                ' The row coordinate keeps its fraction, like the column coordinates.
                tmpZ = j * stepZV - halfZV

                For i = 1 To v_DetailsU
                    ' Grows the upper bound to about twice the needed index when the next triple
                    ' would not fit; the first pass turns the empty array into one with upper
                    ' bound 4. Excess slots are trimmed after all six faces.
                    If (lpIndex + 2) > tmpXYZ.Length - 1 Then
                        ReDim Preserve tmpXYZ((lpIndex + 2) * 2)
                    End If

                    tmpXYZ(lpIndex) = i * stepX - halfX
                    tmpXYZ(lpIndex + 1) = -SizeY2
                    tmpXYZ(lpIndex + 2) = tmpZ

                    lpIndex += 3
                Next
            Next
            ' The / operator yields a Double converted back to Integer; the result is exact
            ' because lpIndex only advances by 3. iDown is the index of the first Down vertex, and
            ' iFront, iBack, iLeft and iRight below mark their blocks the same way.
            Dim iDown As Integer = lpIndex / 3

            ' Down
            For j = 1 To v_DetailsV
                tmpZ = j * stepZV - halfZV

                For i = 1 To v_DetailsU
                    If (lpIndex + 2) > tmpXYZ.Length - 1 Then
                        ReDim Preserve tmpXYZ((lpIndex + 2) * 2)
                    End If

                    tmpXYZ(lpIndex) = i * stepX - halfX
                    tmpXYZ(lpIndex + 1) = SizeY2
                    tmpXYZ(lpIndex + 2) = tmpZ

                    lpIndex += 3
                Next
            Next
            Dim iFront As Integer = lpIndex / 3

            ' Front
            For j = 2 To v_DetailsV - 1
                ' tmpZ holds a Y value here; rows j = 1 and j = v_DetailsV would fall on y =
                ' ±SizeY2, already in Up and Down, so the loop runs from 2 to v_DetailsV - 1 and
                ' the face has v_DetailsV - 2 rows.
                tmpZ = j * stepYV - halfYV

                For i = 1 To v_DetailsU
                    If (lpIndex + 2) > tmpXYZ.Length - 1 Then
                        ReDim Preserve tmpXYZ((lpIndex + 2) * 2)
                    End If

                    tmpXYZ(lpIndex) = i * stepX - halfX
                    tmpXYZ(lpIndex + 1) = tmpZ
                    tmpXYZ(lpIndex + 2) = -SizeZ2

                    lpIndex += 3
                Next
            Next
            Dim iBack As Integer = lpIndex / 3

            ' Back
            For j = 2 To v_DetailsV - 1
                tmpZ = j * stepYV - halfYV

                For i = 1 To v_DetailsU
                    If (lpIndex + 2) > tmpXYZ.Length - 1 Then
                        ReDim Preserve tmpXYZ((lpIndex + 2) * 2)
                    End If

                    tmpXYZ(lpIndex) = i * stepX - halfX
                    tmpXYZ(lpIndex + 1) = tmpZ
                    tmpXYZ(lpIndex + 2) = SizeZ2

                    lpIndex += 3
                Next
            Next
            Dim iLeft As Integer = lpIndex / 3

            ' Left
            For j = 1 To v_DetailsV
                tmpZ = j * stepZV - halfZV

                ' Columns i = 1 and i = v_DetailsU would fall on y = ±SizeY2, already present in
                ' Up and Down, so each row holds v_DetailsU - 2 points.
                For i = 2 To v_DetailsU - 1
                    If (lpIndex + 2) > tmpXYZ.Length - 1 Then
                        ReDim Preserve tmpXYZ((lpIndex + 2) * 2)
                    End If

                    tmpXYZ(lpIndex) = -SizeX2
                    tmpXYZ(lpIndex + 1) = i * stepY - halfY
                    tmpXYZ(lpIndex + 2) = tmpZ

                    lpIndex += 3
                Next
            Next
            Dim iRight As Integer = lpIndex / 3

            ' Right
            For j = 1 To v_DetailsV
                tmpZ = j * stepZV - halfZV

                For i = 2 To v_DetailsU - 1
                    If (lpIndex + 2) > tmpXYZ.Length - 1 Then
                        ReDim Preserve tmpXYZ((lpIndex + 2) * 2)
                    End If

                    tmpXYZ(lpIndex) = SizeX2
                    tmpXYZ(lpIndex + 1) = i * stepY - halfY
                    tmpXYZ(lpIndex + 2) = tmpZ

                    lpIndex += 3
                Next
            Next

            ' Cuts the grown buffer back to exactly lpIndex entries before the vertices are handed
            ' over.
            ReDim Preserve tmpXYZ(lpIndex - 1)

            Add_Vertices(tmpXYZ)

            ' -----------------------------------------------

            lpIndex = 0

            ' Quad records of five ints each: the corner count 4 followed by four vertex indices
            ' into the array passed to Add_Vertices; lpIndex is reused as the write position.
            Dim iFaces() As Integer = {}

            ' Up uses the inverted corner order and Down the normal one, so the two grids wind in
            ' opposite directions.
            BuildFace(lpIndex, iFaces, v_DetailsV, v_DetailsU, iUp, True)

            BuildFace(lpIndex, iFaces, v_DetailsV, v_DetailsU, iDown, False)

            ' Front has only v_DetailsV - 2 rows, so its outer rows are not joined to Up and Down
            ' by BuildFace; the two BuildEdgeZ calls add a strip between Front's last row
            ' (v_DetailsV - 3) and Down's first row, and between Front's first row and Up's first
            ' row.
            BuildFace(lpIndex, iFaces, v_DetailsV - 2, v_DetailsU, iFront, False)

            BuildEdgeZ(lpIndex, iFaces, v_DetailsU, iFront, iDown, True, 1, v_DetailsV - 3, -1)

            BuildEdgeZ(lpIndex, iFaces, v_DetailsU, iFront, iUp, False, 1, 0, -1)

            BuildFace(lpIndex, iFaces, v_DetailsV - 2, v_DetailsU, iBack, True)
            ' For Back the starting counter (v_DetailsU - 1) × (v_DetailsV - 1) with Y =
            ' v_DetailsV - 1 makes i2 start at (v_DetailsV - 1) × v_DetailsU, the first point of
            ' the last row of Down or Up, which lies at z = +SizeZ2 beside Back.
            BuildEdgeZ(lpIndex, iFaces, v_DetailsU, iBack, iDown, False, v_DetailsV - 1, v_DetailsV - 3, (v_DetailsU - 1) * (v_DetailsV - 1))
            BuildEdgeZ(lpIndex, iFaces, v_DetailsU, iBack, iUp, True, v_DetailsV - 1, 0, (v_DetailsU - 1) * (v_DetailsV - 1))

            ' Left is gridded with v_DetailsU - 2 points per row; the two BuildEdgeX calls after
            ' it join Left's last column to Down's column 0 and Left's first column to Up's column
            ' 0.
            BuildFace(lpIndex, iFaces, v_DetailsV, v_DetailsU - 2, iLeft, False)
            ' With 3 subdivisions (4 points per side) the first pass gives the quad iLeft + 1,
            ' iLeft + 3, iDown + 4, iDown: the last point of Left's rows 0 and 1, then Down's
            ' column 0 in rows 1 and 0. Passing iDown - 1 with X = 1 is what puts i1 on Down's
            ' column 0.
            BuildEdgeX(lpIndex, iFaces, v_DetailsU - 2, v_DetailsV, iDown - 1, iLeft, False, 1, v_DetailsU - 2, v_DetailsU, v_DetailsU - 2, 0, -1, v_DetailsU - 2, 0, -1, 0)
            BuildEdgeX(lpIndex, iFaces, v_DetailsU - 2, v_DetailsV, iLeft - 1, iUp, False, 1, 1, v_DetailsU - 2, v_DetailsU, 0, 0, v_DetailsU - 4, v_DetailsU - 2, -1, -1)

            BuildFace(lpIndex, iFaces, v_DetailsV, v_DetailsU - 2, iRight, True)
            ' Here i1 and i2 + 1 walk the last point of Right's rows while i4 and i3 - 1 walk the
            ' last column of Down, the one at x = +SizeX2.
            BuildEdgeX(lpIndex, iFaces, v_DetailsU - 2, v_DetailsV, iRight, iDown + 1, False, v_DetailsU - 3, v_DetailsU - 1, v_DetailsU - 2, v_DetailsU, 0, 0, 0, 0, -1, -1)
            BuildEdgeX(lpIndex, iFaces, v_DetailsU - 2, v_DetailsV, iRight - 1, iUp + 1, True, 1, v_DetailsU - 1, v_DetailsU - 2, v_DetailsU, 0, 0, v_DetailsU - 4, 0, -1, -1)

            ' Trims the quad buffer to exactly the records written.
            ReDim Preserve iFaces(lpIndex - 1)

            Dim iPolStartIndex As Integer = 0
            Add_Poligons(iFaces, iPolStartIndex)

            tmpXYZ = Nothing

            iFaces = Nothing
        End Sub

        ''' <summary>
        ''' Appends (v_DetailsV - 1) × (v_DetailsU - 1) quads over a block of v_DetailsV rows of
        ''' v_DetailsU points starting at iOffset. b is the point at row i, column k, and c the
        ''' point at row i - 1, column k - 1, because j counts quads already emitted and adding i -
        ''' 1 skips one extra point per finished row; with 3 points per row the first quad uses c =
        ''' 0, c + 1 = 1, b = 4, b - 1 = 3, plus iOffset.
        ''' </summary>
        Private Sub BuildFace(ByRef lIndex As Integer, ByRef Poligons() As Integer, ByVal v_DetailsV As Integer, ByVal v_DetailsU As Integer, ByVal iOffset As Integer, ByVal bInvert As Boolean)
            Dim a As Integer, b As Integer, c As Integer

            Dim j As Integer = -1

            For i As Integer = 1 To v_DetailsV - 1
                a = i * v_DetailsU

                For k As Integer = 1 To v_DetailsU - 1
                    j += 1

                    b = iOffset + a + k
                    c = iOffset + j + (i - 1)

                    If (lIndex + 4) > Poligons.Length - 1 Then
                        ReDim Preserve Poligons((lIndex + 4) * 2)
                    End If

                    Poligons(lIndex) = 4
                    Poligons(lIndex + 1) = c
                    ' bInvert only swaps the second and fourth corners, which reverses the winding
                    ' and so the facing of the quad; BuildEdgeZ and BuildEdgeX use the same swap.
                    If bInvert Then Poligons(lIndex + 2) = c + 1
                    If Not bInvert Then Poligons(lIndex + 2) = b - 1
                    Poligons(lIndex + 3) = b
                    If bInvert Then Poligons(lIndex + 4) = b - 1
                    If Not bInvert Then Poligons(lIndex + 4) = c + 1

                    lIndex += 5
                Next
            Next
        End Sub

        ''' <summary>
        ''' Appends v_DetailsU - 1 quads joining row Y2 of the block at iOffsetX to one row of the
        ''' block at iOffsetY; i1 walks the first block's row from column 1, and i2 walks the second
        ''' block from VertexActual + 1 + (Y - 1), one column behind.
        ''' </summary>
        Private Sub BuildEdgeZ(ByRef lIndex As Integer, ByRef Poligons() As Integer, ByVal v_DetailsU As Integer, ByVal iOffsetX As Integer, ByVal iOffsetY As Integer, ByVal bInvert As Boolean, ByVal Y As Integer, ByVal Y2 As Integer, ByVal VertexActual As Integer)
            Dim tmp1 As Integer = Y2 * v_DetailsU

            Dim i1 As Integer
            Dim i2 As Integer

            For t As Integer = 1 To v_DetailsU - 1
                VertexActual += 1

                ' A negative row number is clamped to row 0.
                If tmp1 < 0 Then tmp1 = 0

                i1 = iOffsetX + tmp1 + t
                i2 = iOffsetY + VertexActual + (Y - 1)


                If (lIndex + 4) > Poligons.Length - 1 Then
                    ReDim Preserve Poligons((lIndex + 4) * 2)
                End If

                Poligons(lIndex) = 4
                Poligons(lIndex + 1) = i2
                If bInvert Then Poligons(lIndex + 2) = i2 + 1
                If Not bInvert Then Poligons(lIndex + 2) = i1 - 1
                Poligons(lIndex + 3) = i1
                If bInvert Then Poligons(lIndex + 4) = i1 - 1
                If Not bInvert Then Poligons(lIndex + 4) = i2 + 1

                lIndex += 5
            Next
        End Sub

        ''' <summary>
        ''' Appends v_DetailsV - 1 quads, one per step k along the shared edge, each made of two
        ''' points from the block at iOffsetX (i1 and i2 + 1) and two from the block at iOffsetY (i3
        ''' - 1 and i4). Each side keeps a running counter that grows by its column (X or X2) plus
        ''' IncBefore before use and by IncAfter after each quad, while MulYPerDim and MulYPerDim2
        ''' give the row lengths so tmp1 and tmp2 point at row k.
        ''' </summary>
        Private Sub BuildEdgeX(ByRef lIndex As Integer, ByRef Poligons() As Integer, ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer, ByVal iOffsetX As Integer, ByVal iOffsetY As Integer, ByVal bInvert As Boolean, ByVal X As Integer, ByVal X2 As Integer, ByVal MulYPerDim As Integer, ByVal MulYPerDim2 As Integer, ByVal IncBeforeVertexActual As Integer, ByVal IncBeforeVertexActual2 As Integer, ByVal IncAfterVertexActual As Integer, ByVal IncAfterVertexActual2 As Integer, ByVal VertexActual As Integer, ByVal VertexActual2 As Integer)
            Dim tmp1 As Integer, tmp2 As Integer

            Dim i1 As Integer
            Dim i2 As Integer

            Dim i3 As Integer
            Dim i4 As Integer

            For k As Integer = 1 To v_DetailsV - 1
                tmp1 = k * MulYPerDim
                VertexActual += X + IncBeforeVertexActual

                i1 = iOffsetX + tmp1 + X
                i2 = iOffsetX + VertexActual + (k - 1)


                tmp2 = k * MulYPerDim2
                VertexActual2 += X2 + IncBeforeVertexActual2

                i3 = iOffsetY + tmp2 + X2
                i4 = iOffsetY + VertexActual2 + (k - 1)

                If (lIndex + 4) > Poligons.Length - 1 Then
                    ReDim Preserve Poligons((lIndex + 4) * 2)
                End If

                Poligons(lIndex) = 4
                Poligons(lIndex + 1) = i4
                If bInvert Then Poligons(lIndex + 2) = i2 + 1
                If Not bInvert Then Poligons(lIndex + 2) = i3 - 1
                Poligons(lIndex + 3) = i1
                If bInvert Then Poligons(lIndex + 4) = i3 - 1
                If Not bInvert Then Poligons(lIndex + 4) = i2 + 1

                lIndex += 5

                VertexActual += IncAfterVertexActual
                VertexActual2 += IncAfterVertexActual2
            Next
        End Sub

#End Region ' Private methods

#Region "Implements IUndo"

        ''' <summary>
        ''' Typed entry point required by IUndo(Of UndoAction); it only forwards the enum value to
        ''' the base implementation.
        ''' </summary>
        Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of Box.UndoAction).PushActionStart
            Return MyBase.PushActionStart(v_UndoAction)
        End Function

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.size
                    Dim tSize As New Point3D()

                    ' The snapshot is parsed with the same English culture used when it was
                    ' written and assigned through the Size property, so the restore itself runs
                    ' the setter's PushActionStart/PushActionEnd pair and its auto-refresh check.
                    Me.Size = tSize.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        ''' <summary>
        ''' Builds the snapshot for a size action from m_Size as it is at call time; for any other
        ''' action the base class's UndoValue is returned and the one created here is discarded.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As Undo.UndoValue
            Dim tUndoValue As New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.size
                    tUndoValue.Value = m_Size.ToString(File.FileManager.EngCultureInfo)
                    tUndoValue.Description = "Size Box '" & m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

            Return tUndoValue
        End Function

#End Region ' Implements IUndo

#Region "Implements IXMLable"

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            ' Registers two schema versions for Box, 1.1 first and then 1.0, each with inner
            ' schemas of the matching version; only 1.1 adds the Maps 2.0 schema and gives
            ' BaseShape the extra "sh" argument.
            Dim tSchemaType As XML.SchemaType = New XML.SchemaType("BELSAZO.Shape.Primitive.Box", "Schemas/BELSAZO.Shape.Primitive.Box.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F)

            tSchemaType.InnerSchemas = New System.Collections.Generic.List(Of BELSAZO.XML.SchemaType)

            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "sh"))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F))

            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F))

            Schemas.Add(tSchemaType)


            tSchemaType = New XML.SchemaType("BELSAZO.Shape.Primitive.Box", "Schemas/BELSAZO.Shape.Primitive.Box.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F)

            tSchemaType.InnerSchemas = New System.Collections.Generic.List(Of BELSAZO.XML.SchemaType)

            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))
            tSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F))

            Schemas.Add(tSchemaType)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            ' Base attributes are written first, then size as English-culture text so
            ' ReadAttributes and PopUndo parse it the same way on any locale.
            Attributes.Add(New XML.Attribute("size", m_Size.ToString(File.FileManager.EngCultureInfo)))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            MyBase.ReadAttributes(Attributes)

            Dim attValue As String = Attributes.Read("size")
            ' When the size attribute is absent, m_Size keeps whatever the constructor set. The
            ' field is written directly, so no undo entry is recorded and no refresh is requested
            ' here.
            If attValue IsNot Nothing Then
                Dim tSize As New Point3D()
                Me.m_Size = tSize.Parse(attValue, File.FileManager.EngCultureInfo)
            End If
        End Sub

#End Region ' Implements IXMLable

    End Class
End Namespace
