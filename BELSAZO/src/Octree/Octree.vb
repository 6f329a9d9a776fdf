' Builds and queries an octree of generic items with axis-aligned bounds. Node holds one cell's
' bound, up to eight child cells and an item list, and Octree owns the root. Items are placed at
' once by Add through addPrivate, or, when OctreeR is set, parked on the root with their bounds
' and split by ReleaseNode when Release runs. Release then merges sparse subtrees in OptimizeNode
' and packs each children array in OptimizeChildren, which reorders the children. Call ResetRoot
' to give the root its bound before adding, Release after the last Add, and Traversal afterwards
' to gather the items of the cells a ray reaches.
Imports System.Runtime.InteropServices

Namespace Octree
''' <summary>
''' One cell of the tree. Before packing, children slot i covers the upper half on X when bit 4 of i
''' is set, on Y for bit 2 and on Z for bit 1, and the lower half otherwise.
''' </summary>
Public Class Node(Of T)
    Inherits DisposableBase

    Public Bound As BoundingBox
    Public children() As Node(Of T)
    Public objects As List(Of T)
    Public Depth As Integer
    Public Optimized As Boolean

    Public Sub New()
        Initialize()
    End Sub
    Private Sub Initialize()
        Try
            ' Eight slots, all Nothing until a child is created on demand. Dispose and the
            ' collapse steps replace this with a zero-length array, so later code checks Length
            ' instead of assuming eight.
            children = New Node(Of T)(7) {}
            If objects IsNot Nothing Then
                objects.Clear() : objects = Nothing
            End If
            objects = New List(Of T)
            Depth = 0
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Installs an empty children array and item list without disposing the old children; ResetRoot
    ''' disposes first.
    ''' </summary>
    Public Overridable Sub Clear()
        Try
            Initialize()
        Catch ex As System.Exception
            Throw New System.Exception("Clear Error", ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                ' Disposes the whole subtree depth-first, skipping empty slots.
                For Each c As Node(Of T) In children
                    If c IsNot Nothing Then c.Dispose()
                Next
                ReDim children(-1)
                If objects IsNot Nothing Then objects.Clear()
            End If
            ' Both fields are dropped on either path, so a disposed node has no children array or
            ' list until Clear runs Initialize again, as ResetRoot does.
            children = Nothing : objects = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Appends without a duplicate check; addPrivate calls it once per node where its recursion
    ''' stops, so one item can sit in several nodes.
    ''' </summary>
    <DebuggerStepThrough> Friend Sub push_back(dataItem As T)
        objects.Add(dataItem)
    End Sub
End Class

Public Class Octree(Of T)
    Inherits DisposableBase

    '3 axis for 2 max leaf intersection in a node's dimension 
    Protected m_MaxDepth As Integer = 4
    ''' <summary>
    ''' Item threshold: ReleaseNode stops splitting a node holding this many items or fewer, and
    ''' OptimizeNode collapses leaf children holding between 1 and this many distinct items.
    ''' </summary>
    Private m_MinNObjs As Integer = 1
    Protected m_Root As Node(Of T)
    ''' <summary>
    ''' Live node count including the root, raised when a child is created and lowered when Release
    ''' or OptimizeNode disposes one.
    ''' </summary>
    Private m_Nodes As Integer
    ''' <summary>
    ''' m_bOctreeR selects the deferred build in Add; m_ItemBound keeps each item's bound for that
    ''' build and is filled only then, so adding the same item twice in that mode throws from
    ''' Dictionary.Add.
    ''' </summary>
    Private m_bOctreeR As Boolean, m_ItemBound As Dictionary(Of T, BoundingBox)
    Public Sub New()
        MyBase.New()

        Initialize()
    End Sub
    Private Sub Initialize()
        Try
            If m_Root IsNot Nothing Then
                ' The old root and its subtree are disposed before the root is replaced.
                m_Root.Dispose() : m_Root.Clear() : m_Root = Nothing
            End If
            m_Root = New Node(Of T)
            m_Nodes = 1
            m_bOctreeR = False
            If m_ItemBound IsNot Nothing Then
                m_ItemBound.Clear() : m_ItemBound = Nothing
            End If
            m_ItemBound = New Dictionary(Of T, BoundingBox)
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub
    Public Overridable Sub Clear()
        Try
            Initialize()
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub
    Protected Overrides Sub Dispose(disposing As Boolean)
        If Not m_Disposed Then
            If disposing Then
                If m_Root IsNot Nothing Then m_Root.Dispose()
            End If
            m_Root = Nothing
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    Public Property MaxDepth() As Integer
        Get
            Return m_MaxDepth
        End Get
        Set(value As Integer)
            m_MaxDepth = value
        End Set
    End Property
    Public Property MinFindElements() As Integer
        Get
            Return m_MinNObjs
        End Get
        Set(value As Integer)
            m_MinNObjs = value
        End Set
    End Property
    Public ReadOnly Property Root() As Node(Of T)
        Get
            Return m_Root
        End Get
    End Property
    Public ReadOnly Property NodesCount() As Integer
        Get
            Return m_Nodes
        End Get
    End Property
    ''' <summary>
    ''' Set this before the first Add, because Add picks its path per call and Release splits only
    ''' items parked on the root.
    ''' </summary>
    Public Property OctreeR() As Boolean
        Get
            Return m_bOctreeR
        End Get
        Set(value As Boolean)
            m_bOctreeR = value
        End Set
    End Property

    ''' <summary>
    ''' Discards every child and item and sets the root bound that both build paths subdivide, so it
    ''' belongs before any Add. Clear follows Dispose because Dispose leaves the root without a
    ''' children array or list.
    ''' </summary>
    Sub ResetRoot(ByVal RootBound As BoundingBox)
        If m_Root IsNot Nothing Then
            m_Root.Dispose() : m_Root.Clear()
        End If
        m_Root.Bound = RootBound
        m_Nodes = 1
        m_ItemBound.Clear()
    End Sub

    Sub Add(DataItem As T, DataBound As BoundingBox)
        If m_bOctreeR Then 'Octree-R
            ' Deferred mode: the item only joins the root list here, and ReleaseNode distributes
            ' it later using the stored bound.
            m_ItemBound.Add(DataItem, DataBound) : m_Root.objects.Add(item:=DataItem)
        Else
            ' Immediate mode: descends from depth 0 with the item's squared diagonal, so
            ' addPrivate can stop where cells become smaller than the item.
            addPrivate(m_Root, m_Root.Bound, DataItem, DataBound, BBoxDistanceSquared(DataBound), 0)
        End If
    End Sub
    Sub Release()
        If m_bOctreeR Then 'Octree-R
            ' The root counts as depth 1, so with MaxDepth 4 a node at depth 4 may still be split,
            ' giving children at depth 5 that are not split further.
            ReleaseNode(m_Root, 1)
        End If

        ' OptimizeNode collapses only the children of the nodes it visits, so the root's own
        ' children are collapsed here when they qualify.
        Dim optimizedObjects As List(Of T) = OptimizeNode(m_Root)
        If optimizedObjects IsNot Nothing Then
            ' Only direct children are disposed and counted off; OptimizeNode returns a list only
            ' when none of them has children.
            For i As Integer = 0 To 7
                If m_Root.children(i) IsNot Nothing Then
                    m_Nodes -= 1 : m_Root.children(i).Dispose()
                End If
            Next
            ReDim m_Root.children(-1)

            ' The root's own items are merged in without duplicates, leaving the root a single
            ' leaf.
            If m_Root.objects.Count > 0 Then
                For Each o As T In m_Root.objects
                    If Not optimizedObjects.Contains(o) Then optimizedObjects.Add(o)
                Next
            End If
            m_Root.objects = optimizedObjects : optimizedObjects = Nothing
        End If
        ' Packing comes after the collapse, because OptimizeNode indexes slots 0 to 7 of any
        ' non-empty children array.
        OptimizeChildren(m_Root)

        ' Forces a full collection and blocks until pending finalizers have run, so Release
        ' returns only after both finish.
        GC.Collect() : GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Returns, once each, every item held by a node whose box the ray passes. The reciprocal of D
    ''' is computed here once and handed down with O, so TraversalNode receives 1/D, not D.
    ''' </summary>
    Public Overridable Overloads Function Traversal(ByRef O As Point3D, ByRef D As Point3D) As List(Of T)
        Dim colFounds As New List(Of T)
        TraversalNode(m_Root, colFounds, O, New Point3D(1.0F / D.X, 1.0F / D.Y, 1.0F / D.Z))
        Return colFounds
    End Function
    ''' <summary>
    ''' Same as the point form, taking origin and direction from Ray.
    ''' </summary>
    Public Overridable Overloads Function Traversal(Ray As Ray) As List(Of T)
        Dim colFounds As New List(Of T)
        TraversalNode(m_Root, colFounds, Ray.O, New Point3D(1.0F / Ray.D.X, 1.0F / Ray.D.Y, 1.0F / Ray.D.Z))
        Return colFounds
    End Function
    ''' <summary>
    ''' Recursively splits a node into octants until it holds at most MinFindElements items or Depth
    ''' exceeds MaxDepth. Items move to the children they overlap and the node's list is emptied, so
    ''' in this mode only leaves hold items. Example: with MinFindElements 1, a root holding two
    ''' items in opposite corners gets two children with one item each, and those stop there.
    ''' </summary>
    Private Sub ReleaseNode(v_Node As Node(Of T), Depth As Integer)
        If v_Node.objects.Count <= m_MinNObjs Or Depth > m_MaxDepth Then Return

        Dim Center As New Point3D((v_Node.Bound.XMin + v_Node.Bound.XMax) * 0.5,
                                  (v_Node.Bound.YMin + v_Node.Bound.YMax) * 0.5,
                                  (v_Node.Bound.ZMin + v_Node.Bound.ZMax) * 0.5)

        'Setup new children
        ReDim v_Node.children(7)

        Dim Bound As BoundingBox
        ' Row i of m_delta selects upper halves, matching addPrivate's slot layout. For i = 5 the
        ' row is (1,0,1), giving X from Center.X to XMax, Y from YMin to Center.Y and Z from
        ' Center.Z to ZMax.
        For i As Integer = 0 To 7
            Bound = BoundingBox.Default
            Bound.AddPoint(IIf(m_delta(i, 0) <> 0, Center.X, v_Node.Bound.XMin),
                           IIf(m_delta(i, 1) <> 0, Center.Y, v_Node.Bound.YMin),
                           IIf(m_delta(i, 2) <> 0, Center.Z, v_Node.Bound.ZMin))
            Bound.AddPoint(IIf(m_delta(i, 0) <> 0, v_Node.Bound.XMax, Center.X),
                           IIf(m_delta(i, 1) <> 0, v_Node.Bound.YMax, Center.Y),
                           IIf(m_delta(i, 2) <> 0, v_Node.Bound.ZMax, Center.Z))

            ' An item touching the midplane overlaps both neighbouring octants, because the
            ' overlap test treats shared faces as intersecting, so it is copied into each.
            For Each o As T In v_Node.objects
                If Intersect_AABB_AABB(Bound, m_ItemBound(o)) Then
                    ' Children are created only for octants that receive an item, so empty octants
                    ' stay Nothing until OptimizeChildren packs them out.
                    If v_Node.children(i) Is Nothing Then
                        m_Nodes += 1
                        v_Node.children(i) = New Node(Of T)
                        v_Node.children(i).objects = New List(Of T)
                        v_Node.children(i).Bound = Bound
                    End If

                    v_Node.children(i).objects.Add(o)
                End If
            Next

            If v_Node.children(i) IsNot Nothing Then
                ReleaseNode(v_Node.children(i), Depth + 1)
            End If
        Next
        ' Cleared only after all eight octants are filled, because the loop reads this list for
        ' each of them.
        v_Node.objects.Clear()
    End Sub
    ''' <summary>
    ''' Per-slot half selectors in X, Y, Z order; each row is the slot index written in binary.
    ''' </summary>
    Private m_delta(,) As Integer = {{0, 0, 0},
                                     {0, 0, 1},
                                     {0, 1, 0},
                                     {0, 1, 1},
                                     {1, 0, 0},
                                     {1, 0, 1},
                                     {1, 1, 0},
                                     {1, 1, 1}}
    ''' <summary>
    ''' Boxes intersect unless one lies strictly beyond the other on some axis, so equal edges
    ''' count: X ranges 0..1 and 1..2 intersect.
    ''' </summary>
    Private Function Intersect_AABB_AABB(Bound1 As BoundingBox, Bound2 As BoundingBox) As Boolean
        If Bound1.XMax < Bound2.XMin Then
            Return False
        ElseIf Bound2.XMax < Bound1.XMin Then
            Return False
        ElseIf Bound1.YMax < Bound2.YMin Then
            Return False
        ElseIf Bound2.YMax < Bound1.YMin Then
            Return False
        ElseIf Bound1.ZMax < Bound2.ZMin Then
            Return False
        ElseIf Bound2.ZMax < Bound1.ZMin Then
            Return False
        End If
        Return True
    End Function

    'Find the optimal dividing place 
    '[grades: X-axis(0), Y-axis(1), Z-axis(2)]
    Private Function findDividingPlane(v_node As Node(Of T), axis As Integer) As Single
        Dim n As Integer = 0.05 * v_node.objects.Count
        Dim Min As Single, Max As Single
        Select Case axis
            Case 0
                Min = v_node.Bound.XMin
                Max = v_node.Bound.XMax
            Case 1
                Min = v_node.Bound.YMin
                Max = v_node.Bound.YMax
            Case 2
                Min = v_node.Bound.ZMin
                Max = v_node.Bound.ZMax
        End Select
        Dim leftTriangles As Integer, rightTriangles As Integer, maxdelta As Integer = n + 10
        Dim midPos As Single = (Min + Max) * 0.5, count As Integer = 0
        Dim splitPos As Single
        count += 1
        While (maxdelta > n And count < 10)
            splitPos = (Min + Max) / 2.0F
            leftTriangles = 0
            rightTriangles = 0
            For Each o As T In v_node.objects
                Dim leftMask As Integer = 0, rightMask As Integer = 0
                Dim objectBounds = m_ItemBound(o)
                Dim omin As Single, omax As Single
                Select Case axis
                    Case 0
                        omin = objectBounds.XMin
                        omax = objectBounds.XMax
                    Case 1
                        omin = objectBounds.YMin
                        omax = objectBounds.YMax
                    Case 2
                        omin = objectBounds.ZMin
                        omax = objectBounds.ZMax
                End Select
                If omin > splitPos Then rightMask = 1 Else leftMask = 1
                If omax > splitPos Then rightMask = 1 Else leftMask = 1

                If leftMask = 1 And rightMask = 1 Then Continue For
                If leftMask = 1 Then leftTriangles += 1
                If rightMask = 1 Then rightTriangles += 1
                count += 1
            Next
            If leftTriangles >= rightTriangles Then Max = splitPos Else Min = splitPos
            maxdelta = Math.Abs(rightTriangles - leftTriangles)
        End While
        'At first, we get a rough value. Next we'll calculate a minimum SAH around this value.
        Dim sample As Integer = 10
        Dim width As Single = Max - Min
        Dim height As Single, depth As Single, deltaSplit As Single
        Select Case axis
            Case 0 'X=0
                height = v_node.Bound.YMax - v_node.Bound.YMin
                depth = v_node.Bound.ZMax - v_node.Bound.ZMin
            Case 1 'Y=1
                height = v_node.Bound.ZMax - v_node.Bound.ZMin
                depth = v_node.Bound.XMax - v_node.Bound.XMin
            Case 2 'Z=2
                height = v_node.Bound.XMax - v_node.Bound.XMin
                depth = v_node.Bound.YMax - v_node.Bound.YMin
        End Select
        Dim tmpMinSAH As Single = Single.PositiveInfinity, minSAHpos As Single = midPos
        For i As Integer = 0 To sample
            Dim pos As Single = (splitPos - midPos) / sample * i + midPos
            Dim leftS As Single = pos - Min
            Dim leftCount As Integer = 0, rightCount As Integer = 0, bothCount As Integer = 0
            For Each o As T In v_node.objects
                Dim leftMask As Integer = 0, rightMask As Integer = 0
                Dim objectBounds = m_ItemBound(o)
                Dim omin As Single, omax As Single
                Select Case axis
                    Case 0
                        omin = objectBounds.XMin
                        omax = objectBounds.XMax
                    Case 1
                        omin = objectBounds.YMin
                        omax = objectBounds.YMax
                    Case 2
                        omin = objectBounds.ZMin
                        omax = objectBounds.ZMax
                End Select
                If omin > pos Then rightMask = 1 Else leftMask = 1
                If omax > pos Then rightMask = 1 Else leftMask = 1
                If leftMask <> 0 And rightMask <> 0 Then
                    bothCount += 1
                ElseIf leftMask <> 0 Then
                    leftCount += 1
                Else
                    rightCount += 1
                End If
            Next
            Dim deltaOther As Single = width * (height + depth) + height * depth
            Dim tmpSAH As Single = (leftS * (height + depth) + height * depth) / deltaOther * leftCount + ((width - leftS) * (height + depth) + height * depth) / deltaOther * rightCount +
                (width * (height + depth) + 2.0 * height * depth) / deltaOther * bothCount
            If tmpSAH < tmpMinSAH Then
                tmpMinSAH = tmpSAH : minSAHpos = pos
            End If
        Next
        Return minSAHpos
    End Function
    ''' <summary>
    ''' Squared diagonal length; the min-minus-max differences are negative, but squaring removes
    ''' the sign. Example: X 0..1, Y 0..2, Z 0..2 gives 1 + 4 + 4 = 9.
    ''' </summary>
    Private Function BBoxDistanceSquared(DataBound As BoundingBox) As Single
        Dim wi As Single = DataBound.XMin - DataBound.XMax
        Dim he As Single = DataBound.YMin - DataBound.YMax
        Dim de As Single = DataBound.ZMin - DataBound.ZMax
        Return wi * wi + he * he + de * de
    End Function

    ''' <summary>
    ''' Pushes the item into every octant its box overlaps and stores it wherever the recursion
    ''' stops, so one item may sit in many nodes. Unlike ReleaseNode, interior nodes can hold items
    ''' here. Recursion stops at MaxDepth, or once the cell's squared diagonal is smaller than the
    ''' item's.
    ''' </summary>
    Private Sub addPrivate(node As Node(Of T), nodeBound As BoundingBox, dataItem As T,
                           dataBound As BoundingBox, diag2 As Single, depth As Integer)
        Dim tw As Single = nodeBound.XMin - nodeBound.XMax
        Dim th As Single = nodeBound.YMin - nodeBound.YMax
        Dim td As Single = nodeBound.ZMin - nodeBound.ZMax
        Dim ndiag2 As Single = tw * tw + th * th + td * td
        ' Example: a root cube 0..8 (192) and an item cube of side 3 (27). Depth 1 cells give 48,
        ' and depth 2 cells of side 2 give 12 < 27, so the item is stored at depth 2 in each
        ' overlapped cell.
        If depth = m_MaxDepth Or ndiag2 < diag2 Then
            node.push_back(dataItem) : node.Depth = depth : Return
        End If

        Dim midx As Single = (nodeBound.XMin + nodeBound.XMax) * 0.5F
        Dim midy As Single = (nodeBound.YMin + nodeBound.YMax) * 0.5F
        Dim midz As Single = (nodeBound.ZMin + nodeBound.ZMax) * 0.5F
        ' Slot layout matches ReleaseNode: bit 4 selects the upper X half, bit 2 the upper Y half
        ' and bit 1 the upper Z half.
        Dim overlap As Boolean() = New Boolean(7) {}
        ' A lower half counts when the item's minimum is at or below the midpoint, and an upper
        ' half when its maximum is above it. An item spanning the midpoint, or starting exactly on
        ' it, therefore goes to both.
        overlap(0) = dataBound.XMin <= midx : overlap(1) = overlap(0) : overlap(2) = overlap(0)
        overlap(3) = overlap(0) : overlap(4) = dataBound.XMax > midx : overlap(5) = overlap(4) : overlap(6) = overlap(4)
        ' Y test: slots 0, 1, 4 and 5 are lower Y; slots 2, 3, 6 and 7 are upper Y.
        overlap(7) = overlap(4) : overlap(0) = overlap(0) And dataBound.YMin <= midy : overlap(1) = overlap(1) And dataBound.YMin <= midy
        overlap(4) = overlap(4) And dataBound.YMin <= midy : overlap(5) = overlap(5) And dataBound.YMin <= midy
        overlap(2) = overlap(2) And dataBound.YMax > midy : overlap(3) = overlap(3) And dataBound.YMax > midy
        overlap(6) = overlap(6) And dataBound.YMax > midy : overlap(7) = overlap(7) And dataBound.YMax > midy
        ' Z test: even slots are lower Z and odd slots upper Z.
        overlap(0) = overlap(0) And dataBound.ZMin <= midz : overlap(2) = overlap(2) And dataBound.ZMin <= midz
        overlap(4) = overlap(4) And dataBound.ZMin <= midz : overlap(6) = overlap(6) And dataBound.ZMin <= midz
        overlap(1) = overlap(1) And dataBound.ZMax > midz : overlap(3) = overlap(3) And dataBound.ZMax > midz
        overlap(5) = overlap(5) And dataBound.ZMax > midz : overlap(7) = overlap(7) And dataBound.ZMax > midz

        For i As Integer = 0 To 7
            If overlap(i) Then
                If node.children(i) Is Nothing Then
                    node.children(i) = New Node(Of T) : m_Nodes += 1
                End If

                ' The child bound is rebuilt from the parent on each visit and reassigned, always
                ' giving the same box, and the recursion receives it as nodeBound.
                Dim oBound As BoundingBox
                If (i And 4) <> 0 Then oBound.XMin = midx Else oBound.XMin = nodeBound.XMin
                If (i And 4) <> 0 Then oBound.XMax = nodeBound.XMax Else oBound.XMax = midx
                If (i And 2) <> 0 Then oBound.YMin = midy Else oBound.YMin = nodeBound.YMin
                If (i And 2) <> 0 Then oBound.YMax = nodeBound.YMax Else oBound.YMax = midy
                If (i And 1) <> 0 Then oBound.ZMin = midz Else oBound.ZMin = nodeBound.ZMin
                If (i And 1) <> 0 Then oBound.ZMax = nodeBound.ZMax Else oBound.ZMax = midz

                node.children(i).Bound = oBound
                addPrivate(node.children(i), oBound, dataItem, dataBound, diag2, depth + 1)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Post-order collapse. After folding qualifying grandchildren into each child, it returns the
    ''' distinct items of this node's children when there are between 1 and MinFindElements of them
    ''' and no child has children of its own; otherwise it returns Nothing. The caller disposes
    ''' those children and merges the list into the node. Example: MinFindElements 1 and three leaf
    ''' children all holding item A returns {A}.
    ''' </summary>
    Private Function OptimizeNode(node As Node(Of T)) As List(Of T)
        For Each c In node.children
            If c IsNot Nothing Then
                Dim res As List(Of T) = OptimizeNode(c)
                If res IsNot Nothing Then
                    ' A result here means c still has its eight-slot array, because an empty array
                    ' yields no items and so Nothing.
                    For i As Integer = 0 To 7
                        If c.children(i) IsNot Nothing Then
                            m_Nodes -= 1 : c.children(i).Dispose()
                        End If
                    Next
                    ' The zero-length array marks c as a leaf; later loops check Length before
                    ' indexing.
                    ReDim c.children(-1)

                    If c.objects.Count > 0 Then
                        For Each o As T In c.objects
                            If Not res.Contains(o) Then res.Add(o)
                        Next
                    End If
                    ' c's own items are appended after its children's items, skipping duplicates.
                    c.objects = res : res = Nothing
                End If
            End If
        Next

        Dim countTotal As New List(Of T), repeat As Boolean = False, countObjects As List(Of T) = Nothing
        For Each c In node.children
            If c IsNot Nothing Then
                'Don't optimize if have children in octree
                If c.children.Length > 0 Then
                    For i As Integer = 0 To 7
                        If c.children(i) IsNot Nothing Then
                            repeat = True : Exit For
                        End If
                    Next
                End If

                For Each o As T In c.objects
                    If Not countTotal.Contains(o) Then countTotal.Add(o)
                Next
            End If
        Next
        ' A node whose children hold no items at all is never collapsed, because Count must be
        ' above zero.
        If countTotal.Count > 0 And countTotal.Count <= m_MinNObjs And repeat = False Then countObjects = countTotal
        Return countObjects
    End Function
    ''' <summary>
    ''' Replaces each children array that contains Nothing with a packed array of the non-Nothing
    ''' children in reverse slot order, then recurses, so afterwards no children array holds
    ''' Nothing. A full array of eight keeps its order, and an array with no children becomes
    ''' zero-length. After packing, slot positions no longer tell which octant a child covers.
    ''' </summary>
    Private Sub OptimizeChildren(node As Node(Of T))
        Dim res(7) As Node(Of T), index As Integer = -1, last As Integer = node.children.Length - 1

        For i As Integer = last To 0 Step -1
            If node.children(i) IsNot Nothing Then
                index += 1 : res(index) = node.children(i)
            End If
        Next
        If index < last Then
            ReDim Preserve res(index) : node.children = res
        End If

        For Each c In node.children
            ' Every c here is non-Nothing, because the array has just been packed.
            OptimizeChildren(c)
        Next
    End Sub

    'Function of traversal in list mode , viable for scenes or big meshes
    Private Sub TraversalNode(Node As Node(Of T), ByRef colFounds As List(Of T), ByRef O As Point3D, ByRef InvD As Point3D)
        ' A miss on the node box prunes its whole subtree. Children are searched before the node's
        ' own items, and Contains keeps each item once at linear cost per add.
        If Not Node.Bound.RT_CheckAlignBox(O.X, O.Y, O.Z, InvD.X, InvD.Y, InvD.Z) Then Return

        ' Parse node's children recurrently
        For Each c In Node.children
            If c IsNot Nothing Then TraversalNode(c, colFounds, O, InvD)
        Next
        For Each item In Node.objects
            If colFounds.Contains(item) Then Continue For
            colFounds.Add(item)
        Next
    End Sub

End Class
End Namespace
