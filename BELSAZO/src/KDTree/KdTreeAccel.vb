' Builds a kd-tree over primitive bounding boxes using a surface area cost, then walks that tree
' to find ray hits. The constructor sizes the scratch buffers and calls buildTree once. buildTree
' fills the flat nodes array depth first, so a node's below child sits at the next index and only
' the above child index is stored. Leaves holding several primitives point into the shared
' primitiveIndices store. Intersect clips the ray to the root bounds, then visits nodes near to
' far using a small stack, and hands each leaf's primitive numbers to the parent primitive for the
' actual tests.
#Region "Imports"
Imports System
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Math
#End Region

Namespace KDTree

#Region "KdTreeAccel"
Public Class KdTreeAccel
    Inherits DisposableBase


    ''' <summary>
    ''' Packed node record. The low two bits of flags hold the split axis 0 to 2, or 3 for a leaf.
    ''' The primitive count and the above child index are kept shifted left by two bits. Because
    ''' this is a structure, InitLeaf and InitInterior must be called on the array element itself,
    ''' not on a copy.
    ''' </summary>
    Private Structure KdAccelNode

        ' KdAccelNode Methods
        Public Sub InitLeaf(ByRef primNums() As Integer, ByVal primNums_Offset As Integer, ByVal np As Integer, ByRef primitiveIndices() As Integer, ByRef primitiveIndices_length As Integer)
            ' A value of 3 marks a leaf; interior nodes never carry 3 because InitInterior writes
            ' an axis of 0 to 2.
            flags = 3
            ' The count is stored shifted by two and read back by nPrimitives; the Or relies on
            ' the field still being zero in a freshly allocated node.
            nPrims = nPrims Or (np << 2)
            ' Store primitive ids for leaf node
            If np = 0 Then
                ' Empty leaf; Intersect tests nothing here, because it reads onePrimitive only
                ' when the count is 1.
                onePrimitive = 0
            ElseIf np = 1 Then
                ' A single primitive is kept inline, so the leaf takes no slot in
                ' primitiveIndices.
                onePrimitive = primNums(0 + primNums_Offset)

            Else

                ' Two or more ids are appended at the current end of the shared store. The array
                ' and its length are ByRef, so any growth and the new length reach the owning
                ' KdTreeAccel fields.
                primitiveIndicesOffset = primitiveIndices_length

                ' Growth goes well past the need: with length 4, capacity 4 and np 3, the array
                ' becomes 14 elements, which keeps repeated appends cheap.
                If primitiveIndices_length + np > primitiveIndices.Length Then
                    ReDim Preserve primitiveIndices((primitiveIndices_length + np) * 2 - 1)
                End If

                primitiveIndices_length = primitiveIndices_length + np

                Array.Copy(primNums, primNums_Offset, primitiveIndices, _
                                primitiveIndicesOffset, np)

            End If

        End Sub
        ''' <summary>
        ''' Marks an interior node with its split coordinate, its axis and the index of its above
        ''' child; the below child is always the next node index.
        ''' </summary>
        Public Sub InitInterior(ByVal axis As Integer, ByVal ac As Integer, ByVal s As Single)
            split = s
            flags = axis
            ' ac is shifted to keep the same two-bit layout and is read back by AboveChild.
            _aboveChild = _aboveChild Or (ac << 2)
        End Sub
        Public ReadOnly Property SplitPos() As Single
            Get
                Return split
            End Get
        End Property
        Public ReadOnly Property nPrimitives() As Integer
            Get
                Return nPrims >> 2
            End Get
        End Property
        Public ReadOnly Property SplitAxis() As Integer
            Get
                Return (flags And 3)
            End Get
        End Property
        Public ReadOnly Property IsLeaf() As Boolean
            Get
                Return ((flags And 3) = 3)
            End Get
        End Property
        Public ReadOnly Property AboveChild() As Integer
            Get
                Return (_aboveChild >> 2)
            End Get
        End Property

        ' KdAccelNode Data
        Public split As Single
        Public onePrimitive As Integer
        Public primitiveIndicesOffset As Integer
        Private flags As Integer
        Private nPrims As Integer
        Private _aboveChild As Integer
    End Structure

    ''' <summary>
    ''' The comparer compares these values directly, so at equal positions Start sorts before End.
    ''' </summary>
    Private Enum EdgeType
        Start = 0
        [End] = 1
    End Enum
    ''' <summary>
    ''' One end of a primitive's extent along one axis, used when sweeping candidate split planes; t
    ''' is the coordinate and starting selects Start or End.
    ''' </summary>
    Private Structure BoundEdge
        ' BoundEdge Public Methods
        Public Sub New(ByVal bb As BoundingBox, ByVal axis As Integer, ByVal bMin As Boolean, ByVal _primNum As Integer, ByVal starting As Boolean)
            If bMin Then
                If axis = 0 Then
                    t = bb.XMin
                ElseIf axis = 1 Then
                    t = bb.YMin
                Else
                    t = bb.ZMin
                End If

            Else

                If axis = 0 Then
                    t = bb.XMax
                ElseIf axis = 1 Then
                    t = bb.YMax
                Else
                    t = bb.ZMax
                End If

            End If


            primNum = _primNum

            type = If(starting, EdgeType.Start, EdgeType.End)
        End Sub

        Public Sub New(ByVal _t As Single, ByVal _primNum As Integer, ByVal starting As Boolean)
            t = _t
            primNum = _primNum
            type = If(starting, EdgeType.Start, EdgeType.End)
        End Sub

        ' BoundEdge Data
        Public t As Single
        Public primNum As Integer
        Public type As EdgeType

        Public i As Integer
    End Structure

    Private Class ComparerBoundEdge
        Implements IComparer(Of BoundEdge)

        ' BoundEdge Comparison Function
        Public Function Compare(ByVal e0 As BoundEdge, ByVal e1 As BoundEdge) As Integer Implements System.Collections.Generic.IComparer(Of BoundEdge).Compare

            ' Orders edges by coordinate; ties put Start before End, so a box that starts exactly
            ' where another ends comes first in the sweep.
            If e0.t = e1.t Then
                Return CType(e0.type, EdgeType).CompareTo(e1.type)
            Else
                Return e0.t.CompareTo(e1.t)
            End If
        End Function
    End Class

    ''' <summary>
    ''' A deferred traversal entry: a copy of the node, its index in nodes, and the ray parameter
    ''' interval still to be searched inside it.
    ''' </summary>
    Private Structure KdToDo
        Public node As KdAccelNode
        Public iNode As Integer
        Public tMin, tMax As Single
    End Structure


    ' KdTreeAccel Private Data
    Private isectCost As Integer
    ''' <summary>
    ''' Together with isectCost these are the split cost weights in buildTree. traversalCost is
    ''' charged once per interior node, and isectCost is charged per expected primitive test.
    ''' </summary>
    Private traversalCost As Integer
    ''' <summary>
    ''' A node becomes a leaf once it holds this many primitives or fewer.
    ''' </summary>
    Private maxPrims As Integer
    ''' <summary>
    ''' Fraction taken off the test cost of a split that leaves one side empty.
    ''' </summary>
    Private emptyBonus As Single
    ''' <summary>
    ''' Indexed by primitive number; leaves store these numbers and Intersect passes them to
    ''' m_ParentPrimitive.
    ''' </summary>
    Private primitives() As BoundingBox
    ''' <summary>
    ''' Shared id store for leaves with two or more primitives. Its capacity can exceed
    ''' primitiveIndices_length, which counts only the entries in use.
    ''' </summary>
    Private primitiveIndices() As Integer = New Integer() {}
    Private primitiveIndices_length As Integer = 0
    Private nodes() As KdAccelNode
    ''' <summary>
    ''' Capacity of nodes; buildTree grows the array when nextFreeNode reaches this value.
    ''' </summary>
    Private nAllocedNodes As Integer
    Private nextFreeNode As Integer
    ''' <summary>
    ''' Union of all primitive boxes. It is the root node's box and the first clip applied to every
    ''' ray.
    ''' </summary>
    Private bounds As BoundingBox
    ''' <summary>
    ''' Chooses whether Intersect reads the current hit limit from isect.t or from isect.Distance.
    ''' </summary>
    Public use_t As Boolean = False

    ''' <summary>
    ''' Receives the primitive numbers of each leaf the ray reaches and performs the actual
    ''' intersection tests.
    ''' </summary>
    Private m_ParentPrimitive As IParentPrimitive


    ' Machine Epsilon
    Private Const MachineEpsilon As Single = 5.96E-08F

    ' Inline Functions
    Private _gamma3 As Single = gamma(3)

    ''' <summary>
    ''' Builds no tree and sets no fields.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Releases the tree by swapping each array for an empty one and dropping the parent reference.
    ''' The m_Disposed check keeps a second call from repeating that work, while the base Dispose
    ''' still runs on every call.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not Me.m_Disposed Then


            m_ParentPrimitive = Nothing

            nodes = New KdAccelNode() {}

            primitiveIndices = New Integer() {}
            primitiveIndices_length = 0

            primitives = New BoundingBox() {}

        End If

        MyBase.Dispose(disposing)

        Me.m_Disposed = True
    End Sub

    ''' <summary>
    ''' Takes the primitive boxes, the cost weights, the leaf size and a depth limit. A depth of
    ''' zero or less is replaced by a value that grows with the log of the primitive count.
    ''' </summary>
    Public Sub New(ByVal ParentPrimitive As IParentPrimitive, ByVal p() As BoundingBox, ByVal _isectCost As Integer, ByVal _traversalCost As Integer, ByVal _emptyBonus As Single, ByVal _maxPrims As Integer, ByVal maxDepth As Integer)


        m_ParentPrimitive = ParentPrimitive

        isectCost = _isectCost
        traversalCost = _traversalCost
        maxPrims = _maxPrims
        emptyBonus = _emptyBonus
        primitives = p

        ' Initialize primitives for KdTreeAccel construction
        nAllocedNodes = 0
        nextFreeNode = 0
        If maxDepth <= 0 Then

            ' Example: 1000 primitives give a log2 of about 9.97; CInt rounds that to 10, so
            ' maxDepth = 8 + 13 = 21.
            maxDepth = CInt(8 + 1.3F * CInt(Log(primitives.Length, 2)))
        End If

        ' Compute bounds for kd-tree construction
        Dim primBboundss(primitives.Length - 1) As BoundingBox

        Dim primBboundsIndex As Integer = 0

        For Each prim As BoundingBox In primitives
            ' bounds accumulates each primitive box through the BoundingBox + operator.
            bounds = bounds + prim
            primBboundss(primBboundsIndex) = prim
            primBboundsIndex += 1
        Next


        ' Allocate working memory for kd-tree construction

        Dim edges(2)() As BoundEdge

        For i As Integer = 0 To 2
            ' Each axis gets room for one start edge and one end edge per primitive. Every
            ' recursion level reuses these buffers.
            ReDim edges(i)(2 * primitives.Length - 1)
        Next

        ' prims0 holds the below child's list and is reused at every level. This works because
        ' each call copies its input into edges before it overwrites prims0.
        Dim prims0(primitives.Length - 1) As Integer
        ' prims1 gives each level its own segment past its parent's, so an above list waiting its
        ' turn is not overwritten while the deeper below subtree is being built.
        Dim prims1((maxDepth + 1) * primitives.Length - 1) As Integer

        ' Initialize _primNums_ for kd-tree construction
        Dim primNums(primitives.Length - 1) As Integer

        ' The root starts with every primitive, in order.
        For i As Integer = 0 To primitives.Length - 1
            primNums(i) = i
        Next

        ' Start recursive construction of kd-tree
        buildTree(0, bounds, primBboundss, primNums, 0, primitives.Length, maxDepth, edges, prims0, prims1, 0, 0)

    End Sub


    ' KdTreeAccel Private Methods
    Private Function Diagonal(ByVal bb As BoundingBox) As Point3D
        Return (New Point3D(bb.XMax - bb.XMin, bb.YMax - bb.YMin, bb.ZMax - bb.ZMin))
    End Function
    Private Function SurfaceArea(ByVal bb As BoundingBox) As Single
        Dim d As Point3D = Diagonal(bb)
        ' Example: a 10 by 2 by 2 box gives 2 * (20 + 20 + 4) = 88.
        Return 2 * (d.X * d.Y + d.X * d.Z + d.Y * d.Z)

    End Function
    Private Function MaximumExtent(ByVal bb As BoundingBox) As Integer
        Dim d As Point3D = Diagonal(bb)

        ' Ties go to the later axis: a cube returns 2, and equal X and Y larger than Z returns 1.
        If d.X > d.Y And d.X > d.Z Then
            Return 0
        ElseIf d.Y > d.Z Then
            Return 1
        Else
            Return 2
        End If

    End Function
    Private Function pMax(ByVal bb As BoundingBox, ByVal axis As Integer) As Single

        ' Axis 0 and 1 select X and Y; any other value selects Z.
        If axis = 0 Then
            Return bb.XMax

        ElseIf axis = 1 Then
            Return bb.YMax

        Else
            Return bb.ZMax

        End If

    End Function

    Private Function pMin(ByVal bb As BoundingBox, ByVal axis As Integer) As Single

        ' Axis 0 and 1 select X and Y; any other value selects Z.
        If axis = 0 Then
            Return bb.XMin

        ElseIf axis = 1 Then
            Return bb.YMin

        Else
            Return bb.ZMin

        End If

    End Function

    ''' <summary>
    ''' Fills nodes(nodeNum) from the given primitive list, then builds its children depth first.
    ''' The below child goes at nodeNum + 1, and the above child at whatever index is free once the
    ''' below subtree is done. depth counts down to zero. badRefines carries, along one branch, how
    ''' many chosen splits cost more than a leaf would.
    ''' </summary>
    Private Sub buildTree(ByVal nodeNum As Integer, ByVal nodeBounds As BoundingBox, ByVal allPrimBounds() As BoundingBox, ByVal primNums() As Integer, ByVal primNums_Offset As Integer, ByVal nPrimitives As Integer, ByVal depth As Integer, ByVal edges()() As BoundEdge, ByVal prims0() As Integer, ByVal prims1() As Integer, ByVal prims1_Offset As Integer, ByVal badRefines As Integer)

        ' Get next free node from _nodes_ array
        If nextFreeNode = nAllocedNodes Then

            ' Capacity doubles, to at least 512, and the existing nodes are copied into the new
            ' array.
            Dim nAlloc As Integer = Max(2 * nAllocedNodes, 512)
            ' Allocate more nodes in _nodes_ array
            Dim n(nAlloc - 1) As KdAccelNode

            If nAllocedNodes > 0 Then

                For i As Integer = 0 To nAllocedNodes - 1
                    n(i) = nodes(i)
                Next

            End If

            nodes = n
            nAllocedNodes = nAlloc
        End If
        ' Claims nodeNum. Callers pass either nextFreeNode or nodeNum + 1, and at this point both
        ' equal the next free index.
        nextFreeNode += 1
        ' Initialize leaf node if termination criteria met
        If nPrimitives <= maxPrims Or depth = 0 Then

            nodes(nodeNum).InitLeaf(primNums, primNums_Offset, nPrimitives, primitiveIndices, primitiveIndices_length)
            Return

        End If

        ' Initialize interior node and continue recursion
        ' Choose split axis position for interior node

        Dim bestAxis As Integer = -1, bestOffset As Integer = -1
        Dim bestCost As Single = Single.MaxValue
        ' Cost of making this node a leaf: one intersection test per primitive.
        Dim oldCost As Single = isectCost * CSng(nPrimitives)

        Dim totalSA As Single = SurfaceArea(nodeBounds)
        Dim invTotalSA As Single = 1 / totalSA

        ' Extents along each axis; the two perpendicular to the candidate axis give the fixed face
        ' of each child box.
        Dim d() As Single = {nodeBounds.XMax - nodeBounds.XMin, nodeBounds.YMax - nodeBounds.YMin, nodeBounds.ZMax - nodeBounds.ZMin}


        ' Choose which axis to split along

        Dim axis As Integer = MaximumExtent(nodeBounds)

        ' Up to two retries: when an axis gives no usable plane, the next axes are tried in turn.
        Dim retries As Integer = 0

        While True
            ' Initialize edges for _axis_
            For i As Integer = 0 To nPrimitives - 1

                Dim pn As Integer = primNums(i + primNums_Offset)

                Dim bbb As BoundingBox = allPrimBounds(pn)

                edges(axis)(2 * i) = New BoundEdge(bbb, axis, True, pn, True)
                edges(axis)(2 * i + 1) = New BoundEdge(bbb, axis, False, pn, False)
            Next


            ' Only the 2 * nPrimitives entries used by this node are sorted; the rest of the
            ' buffer holds leftover edges from other nodes.
            Array.Sort(Of BoundEdge)(edges(axis), 0, 2 * nPrimitives, New ComparerBoundEdge())


            ' Compute cost of all splits for _axis_ to find best

            Dim nBelow As Integer = 0, nAbove As Integer = nPrimitives

            Dim min As Single = pMin(nodeBounds, axis)
            Dim max As Single = pMax(nodeBounds, axis)
            Dim otherAxis0 As Integer = (axis + 1) Mod 3
            Dim otherAxis1 As Integer = (axis + 2) Mod 3
            Dim d0 As Single = d(otherAxis0)
            Dim d1 As Single = d(otherAxis1)

            ' Sweep over the sorted edges. nAbove drops when an End is reached, before the plane
            ' is priced; nBelow rises after a Start is passed. Example with A from 1 to 3 and B
            ' from 2 to 6: at A's end, t = 3, nBelow is 2 and nAbove is 1.
            For i As Integer = 0 To (2 * nPrimitives) - 1
                If edges(axis)(i).type = EdgeType.End Then
                    nAbove -= 1
                End If
                Dim edget As Single = edges(axis)(i).t
                ' Planes on the node boundary are skipped because they would not divide the node.
                If edget > min And edget < max Then

                    ' Compute cost for split at _i_th edge
                    Dim belowSA As Single = 2 * (d0 * d1 + (edget - min) * (d0 + d1))
                    ' Each child's area comes from the fixed face d0*d1 plus its length along the
                    ' axis. A 10 by 2 by 2 node split at 4 gives belowSA 40 and aboveSA 56 out of
                    ' a totalSA of 88.
                    Dim aboveSA As Single = 2 * (d0 * d1 + (max - edget) * (d0 + d1))
                    Dim pBelow As Single = belowSA * invTotalSA
                    Dim pAbove As Single = aboveSA * invTotalSA
                    Dim eb As Single = If((nAbove = 0 Or nBelow = 0), emptyBonus, 0)
                    ' The chance of entering each child is its share of the area. Continuing the
                    ' example with nBelow 1, nAbove 2, isectCost 80, traversalCost 1 and no bonus:
                    ' 1 + 80 * (0.455 + 1.273) ≈ 139, against a leaf cost of 240 for three
                    ' primitives.
                    Dim cost As Single = traversalCost + isectCost * (1 - eb) * (pBelow * nBelow + pAbove * nAbove)

                    ' Update best split if this is lowest cost so far

                    If cost < bestCost Then


                        bestCost = cost
                        bestAxis = axis
                        bestOffset = i

                    End If

                End If

                If edges(axis)(i).type = EdgeType.Start Then
                    nBelow += 1
                End If

            Next


            ' Stops once any axis has given a split, or after three axes have been tried.
            If Not (bestAxis = -1 And retries < 2) Then
                Exit While
            End If

            retries += 1
            axis = (axis + 1) Mod 3
        End While


        ' Create leaf if no good splits were found

        If bestCost > oldCost Then
            ' A costly split is still allowed, but the third one along a branch forces a leaf.
            badRefines += 1
        End If

        ' A leaf is made when the split is over four times the leaf cost on a small node, when no
        ' plane lay strictly inside on any axis, or at the third costly split.
        If (bestCost > 4 * oldCost And nPrimitives < 16) Or bestAxis = -1 Or badRefines = 3 Then

            nodes(nodeNum).InitLeaf(primNums, primNums_Offset, nPrimitives, primitiveIndices, primitiveIndices_length)
            Return

        End If

        ' Classify primitives with respect to split

        Dim n0 As Integer = 0, n1 As Integer = 0

        ' The below list gets each primitive whose Start lies before the chosen edge, and the
        ' above list each one whose End lies after it, so a box crossing the plane goes into both.
        For i As Integer = 0 To bestOffset - 1

            If edges(bestAxis)(i).type = EdgeType.Start Then
                prims0(n0) = edges(bestAxis)(i).primNum
                n0 += 1
            End If

        Next

        For i As Integer = bestOffset + 1 To (2 * nPrimitives) - 1

            If edges(bestAxis)(i).type = EdgeType.End Then

                ' Written from prims1_Offset, inside this level's own segment.
                prims1(n1 + prims1_Offset) = edges(bestAxis)(i).primNum
                n1 += 1

            End If

        Next


        ' Recursively initialize children nodes

        Dim tSplit As Single = edges(bestAxis)(bestOffset).t

        ' The below box is the node box with its maximum on the split axis lowered to tSplit.
        ' tSplit is read before recursing because the children overwrite edges.
        Dim nb0 As Single = If(bestAxis = 0, tSplit, nodeBounds.XMax)
        Dim nb1 As Single = If(bestAxis = 1, tSplit, nodeBounds.YMax)
        Dim nb2 As Single = If(bestAxis = 2, tSplit, nodeBounds.ZMax)

        Dim b0 As New BoundingBox(nb0, nb1, nb2, nodeBounds.XMin, nodeBounds.YMin, nodeBounds.ZMin)


        ' The above box is the node box with its minimum on the split axis raised to tSplit.
        Dim nb3 As Single = If(bestAxis = 0, tSplit, nodeBounds.XMin)
        Dim nb4 As Single = If(bestAxis = 1, tSplit, nodeBounds.YMin)
        Dim nb5 As Single = If(bestAxis = 2, tSplit, nodeBounds.ZMin)

        Dim b1 As New BoundingBox(nodeBounds.XMax, nodeBounds.YMax, nodeBounds.ZMax, nb3, nb4, nb5)


        ' The below child is built first so it lands at nodeNum + 1; its deeper levels use prims1
        ' beyond this level's segment.
        buildTree(nodeNum + 1, b0, allPrimBounds, prims0, 0, n0, depth - 1, edges, prims0, prims1, _
                  prims1_Offset + nPrimitives, badRefines)


        ' With the below subtree complete, the next free index is where the above child goes.
        Dim aboveChild As Integer = nextFreeNode

        ' Set only now because the above index is known only after the first recursion. nodes may
        ' have been reallocated in the meantime, so the element is reached by index.
        nodes(nodeNum).InitInterior(bestAxis, aboveChild, tSplit)


        buildTree(aboveChild, b1, allPrimBounds, prims1, prims1_Offset, n1, depth - 1, _
              edges, prims0, prims1, prims1_Offset + nPrimitives, badRefines)


    End Sub

    Private Function AxElem(ByVal p As Point3D, ByVal axis As Integer) As Single


        ' Axis 0 and 1 select X and Y; any other value selects Z.
        If axis = 0 Then
            Return p.X
        ElseIf axis = 1 Then
            Return p.Y
        Else
            Return p.Z
        End If
    End Function

    Private Function gamma(ByVal n As Integer) As Single
        ' Rounding error bound for n floating point steps; gamma(3) is cached in _gamma3.
        Return (n * MachineEpsilon) / (1 - n * MachineEpsilon)

    End Function
    ''' <summary>
    ''' Slab test. It clips the interval from 0 to rayTMax against each axis's pair of planes and
    ''' returns what survives. Example: origin x 0, direction x 2 and a box from x 4 to 10 give
    ''' tNear 2 and tFar 5.
    ''' </summary>
    Private Function IntersectP(ByVal bb As BoundingBox, ByVal ray As Ray, ByVal rayTMax As Single, ByRef hitt0 As Single, ByRef hitt1 As Single) As Boolean

        Dim t0 As Single = 0, t1 As Single = rayTMax

        For i As Integer = 0 To 2

            ' Update interval for _i_th bounding box slab
            Dim invRayDir As Single = 1 / AxElem(ray.D, i)

            Dim tNear As Single = (pMin(bb, i) - AxElem(ray.O, i)) * invRayDir
            Dim tFar As Single = (pMax(bb, i) - AxElem(ray.O, i)) * invRayDir


            ' Update parametric interval from slab intersection $t$ values
            If tNear > tFar Then
                ' A negative direction makes the far plane give the smaller value, so the two are
                ' swapped.
                Dim tmp As Single = tNear
                tNear = tFar
                tFar = tmp

            End If


            ' Update _tFar_ to ensure robust ray--bounds intersection
            tFar *= 1 + 2 * _gamma3
            t0 = If((tNear > t0), tNear, t0)
            t1 = If((tFar < t1), tFar, t1)

            ' An empty interval means the ray misses the box within its range.
            If t0 > t1 Then
                Return False
            End If

        Next

        hitt0 = t0
        hitt1 = t1

        Return True
    End Function

    ''' <summary>
    ''' Returns True when any leaf test reported a hit. isect is passed ByRef into every leaf test,
    ''' and its t or Distance is read both as the starting limit and again before each node.
    ''' </summary>
    Public Function Intersect(ByVal ray As Ray, ByRef isect As IntersectionPoint) As Boolean


        ' Compute initial parametric range of ray inside kd-tree extent
        Dim tmin As Single
        Dim tmax As Single

        If use_t Then
            If Not IntersectP(bounds, ray, isect.t, tmin, tmax) Then
                Return False
            End If
        Else
            If Not IntersectP(bounds, ray, isect.Distance, tmin, tmax) Then
                Return False
            End If
        End If


        ' Prepare to traverse kd-tree for ray
        Dim invDir() As Single = {1 / ray.D.X, 1 / ray.D.Y, 1 / ray.D.Z}

        ' Holds up to 63 pending far children. If it is full when another entry is needed,
        ' traversal stops with the hits found so far.
        Dim todo(64 - 1) As KdToDo
        Dim todoPos As Integer = 0
        Dim didHit As Boolean = False

        ' Traverse kd-tree nodes in order for ray
        Dim currentNode As Integer = 0
        Dim node As KdAccelNode = nodes(currentNode)
        Dim firstChild As Integer = 0
        Dim secondChild As Integer = 0

        ' The loop ends through Exit While: on a closer hit, on an empty stack after a leaf, or on
        ' a full stack.
        While Not IsNothing(node)

            ' Bail out if we found a hit closer than the current node
            If use_t Then
                ' A hit nearer than this node's entry point cannot be beaten by anything further
                ' along the ray.
                If isect.t < tmin Then
                    Exit While
                End If
            Else
                If isect.Distance < tmin Then
                    Exit While
                End If

            End If

            If Not node.IsLeaf Then

                ' Process kd-tree interior node

                ' Compute parametric distance along ray to split plane
                Dim axis As Integer = node.SplitAxis
                ' Ray parameter at which the ray crosses the split plane.
                Dim tPlane As Single = (node.SplitPos - AxElem(ray.O, axis)) * invDir(axis)


                ' Get node children pointers for ray
                Dim belowFirst As Boolean = (AxElem(ray.O, axis) < _
                                            node.SplitPos) Or (AxElem(ray.O, axis) = _
                                            node.SplitPos And AxElem(ray.D, axis) <= 0)

                Dim firstChildNode As KdAccelNode

                Dim secondChildNode As KdAccelNode


                ' The below child comes first when the origin is under the plane, or on it with a
                ' direction that does not increase along the axis.
                If belowFirst Then
                    firstChild = currentNode + 1
                    firstChildNode = nodes(firstChild)
                    secondChild = node.AboveChild
                    secondChildNode = nodes(secondChild)

                Else

                    firstChild = node.AboveChild
                    firstChildNode = nodes(firstChild)
                    secondChild = currentNode + 1
                    secondChildNode = nodes(secondChild)

                End If


                ' Advance to next child node, possibly enqueue other child
                If tPlane > tmax Or tPlane <= 0 Then

                    ' The plane lies beyond the exit point or behind the origin, so only the near
                    ' child is crossed.
                    node = firstChildNode
                    currentNode = firstChild
                ElseIf tPlane < tmin Then

                    ' The plane lies before the entry point, so only the far child is crossed.
                    node = secondChildNode
                    currentNode = secondChild
                Else

                    ' Enqueue _secondChild_ in todo list
                    If todoPos >= todo.Length - 1 Then Exit While

                    ' Both children are crossed: the far child is saved with the interval tPlane
                    ' to tmax, and the near child is searched up to tPlane.
                    todo(todoPos).node = secondChildNode
                    todo(todoPos).iNode = secondChild
                    todo(todoPos).tMin = tPlane
                    todo(todoPos).tMax = tmax

                    todoPos += 1

                    node = firstChildNode
                    currentNode = firstChild
                    tmax = tPlane
                End If

            Else

                ' Check for intersections inside leaf node
                Dim nPrimitives As Integer = node.nPrimitives

                ' A count of 0 tests nothing. A count of 1 passes the inline primitive. Larger
                ' counts copy the leaf's slice of primitiveIndices into a new array for the
                ' parent.
                If nPrimitives = 1 Then

                    Dim onePrimitive() As Integer = {node.onePrimitive}

                    If m_ParentPrimitive.Intersects(onePrimitive, ray, isect) Then
                        didHit = True
                    End If


                ElseIf nPrimitives > 1 Then


                    Dim indexes As Integer() = New Integer(nPrimitives - 1) {}
                    Array.Copy(primitiveIndices, node.primitiveIndicesOffset, indexes, 0, nPrimitives)

                    If m_ParentPrimitive.Intersects(indexes, ray, isect) Then
                        didHit = True
                    End If
                End If

                ' Grab next node to process from todo list
                If todoPos > 0 Then

                    ' Resumes the most recently deferred far child with its saved interval.
                    todoPos -= 1
                    currentNode = todo(todoPos).iNode
                    node = todo(todoPos).node
                    tmin = todo(todoPos).tMin
                    tmax = todo(todoPos).tMax

                Else
                    Exit While
                End If

            End If
        End While


        Return didHit
    End Function


End Class
#End Region



End Namespace
