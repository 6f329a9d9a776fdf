''' <summary>
''' Builds and searches a three-dimensional kd-tree stored in a 1-based array, where slot 0 is
''' unused and node i has children 2i and 2i + 1. Balance reorders the caller's array in place into
''' that layout, recursively choosing the median along the widest side of a shrinking bounding box
''' and recording the split axis in Plane. Balance must run before either search, because the
''' searches rely on that order and on m_HalfStoredElements. locatePhotons and locatePhotonsIter
''' gather elements within the squared radius in np.dist2(0) into np.dist2 and np.index from slot 1.
''' Once full, the iterative search keeps the max nearest in a max-heap.
''' </summary>
Public Class KDTree3D : Inherits DisposableBase


#Region "Private m_BBox As BoundingBox"
  ''' <summary>
  ''' Working box for Balance_Segment. It is filled from all positions, then narrowed to each
  ''' subtree's split planes during recursion and restored afterwards.
  ''' </summary>
  Private m_BBox As BoundingBox = BoundingBox.Default
#End Region

  ''' <summary>
  ''' Nodes with an index up to this value are searched as internal nodes with a split plane; only
  ''' Balance sets it.
  ''' </summary>
  Private m_HalfStoredElements As Integer

  ''' <summary>
  ''' index must equal the element's own position in the array passed to Balance, which uses it to
  ''' move elements and write back Plane. Bool marks slots already placed during Balance's
  ''' reordering.
  ''' </summary>
  Public Structure Element
    Public position As Point3D
    Public index As Integer
    Public Plane As Byte
    Public Bool As Boolean
  End Structure

  ''' <summary>
  ''' Search state passed ByRef. max is the capacity, found is the count stored in slots 1..found,
  ''' and dist2(0) is the squared search radius. got_heap stays 0 until locatePhotonsIter turns a
  ''' full result into a max-heap. Both arrays need at least max + 1 slots.
  ''' </summary>
  Public Structure NearestElement
    Public max As Integer
    Public found As Integer
    Public got_heap As Integer
    Public SearchPosition As Point3D
    Public dist2() As Single
    Public index() As KDTree3D.Element
  End Structure

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_Disposed Then
    End If
    MyBase.Dispose(disposing)
    Me.m_Disposed = True
  End Sub

  Public Function Balance(ByRef arElements() As KDTree3D.Element) As Single
    Dim Index As Integer
    Dim itemp As KDTree3D.Element
    Dim index_in_balance, install_index, last_index, curr_index As Integer
    ' If no element follows the unused slot 0, there is nothing to build and 0 is returned.
    If (arElements.Length - 1) < 1 Then
      Return 0.0
    Else
      Me.m_BBox = BoundingBox.Default
      Dim balanced(0 To arElements.Length - 1) As KDTree3D.Element
      Dim original(0 To arElements.Length - 1) As KDTree3D.Element
      For Index = 1 To arElements.Length - 1
        original(Index) = arElements(Index)
        Me.m_BBox.AddPoint(arElements(Index).position)
      Next
      ' Fills balanced in heap order; original is partitioned in place along the way.
      Me.Balance_Segment(balanced, original, 1, 1, arElements.Length - 1)
      original = Nothing
      ' Writes each split axis back to the element's original slot before the reorder below moves
      ' the element.
      For Index = 1 To arElements.Length - 1
        arElements(balanced(Index).index).Plane = balanced(Index).Plane
      Next
      ' Applies the permutation arElements(i) = old arElements(balanced(i).index) in place by
      ' following cycles. itemp holds the element displaced at the start of a cycle, and each step
      ' pulls in the element the current slot needs. When the cycle returns to install_index, the
      ' held element is dropped in, and the next slot whose Bool is still False starts a new
      ' cycle.
      curr_index = 1
      install_index = 1
      itemp = arElements(curr_index)
      For index_in_balance = 1 To arElements.Length - 1
        last_index = balanced(curr_index).index
        balanced(curr_index).Bool = True
        If (last_index = install_index) Then
          arElements(curr_index) = itemp
          If (index_in_balance < (arElements.Length - 1)) Then
            For install_index = install_index To arElements.Length - 1
              If (Not (balanced(install_index).Bool)) Then
                Exit For
              End If
            Next
            itemp = arElements(install_index)
            curr_index = install_index
          End If
        Else
          arElements(curr_index) = arElements(last_index)
          curr_index = last_index
        End If
      Next
      balanced = Nothing
      ' Nodes past half the count have no children. CInt rounds halves to even, so 7 elements give
      ' 4 while 5 give 2. The index bound checks in both searches skip children beyond the count.
      Me.m_HalfStoredElements = CInt((arElements.Length - 1) / 2.0)
    End If
  End Function

  Private Sub Balance_Segment(ByRef pbal() As KDTree3D.Element, ByRef porg() As KDTree3D.Element, _
                                        ByVal index As Integer, ByVal lStart As Integer, ByVal lEnd As Integer)
    Dim median, j As Integer
    Dim axis As Byte
    Dim dx, dy, dz As Single
    j = 1
    ' Places the median so the left part fills a left-balanced heap. j becomes the largest power
    ' of two with 4j within the count; the split goes at lStart + 2j - 1 when 3j fits, else at
    ' lEnd - j + 1. Example: 5 elements give j = 2 and the median at position 4, leaving 3 on the
    ' left and 1 on the right. 7 elements put the median at position 4, with 3 on each side.
    While (j * 4 <= (lEnd - lStart + 1))
      j = j + j
    End While
    If ((j * 3) <= (lEnd - lStart + 1)) Then
      j = j + j
      median = j + lStart - 1
    Else
      median = lEnd - j + 1
    End If
    'Find Axis with max extent
    axis = 2
    dx = Me.m_BBox.XMax - Me.m_BBox.XMin
    dy = Me.m_BBox.YMax - Me.m_BBox.YMin
    dz = Me.m_BBox.ZMax - Me.m_BBox.ZMin
    If (dx > dy) And (dx > dz) Then
      axis = 0
    ElseIf (dy > dz) Then
      axis = 1
    Else
      axis = 2
    End If
    ' After this call porg(median) holds the element of that rank along the axis, with no larger
    ' value before it and no smaller after it, so each side can be balanced separately.
    Me.Median_Split(porg, lStart, lEnd, median, axis)
    pbal(index) = porg(median)
    pbal(index).Plane = axis
    Dim tempf As Single
    ' A single remaining element goes straight into the child slot, keeping the Plane it came
    ' with.
    If (median > lStart) Then
      If (lStart < (median - 1)) Then
        ' The left child's box ends at the node's split coordinate. The bound is restored after
        ' the call so the right branch sees the parent's box.
        Select Case axis
          Case 0
            tempf = Me.m_BBox.XMax
            Me.m_BBox.XMax = pbal(index).position.X
            Me.Balance_Segment(pbal, porg, 2 * index, lStart, median - 1)
            Me.m_BBox.XMax = tempf
          Case 1
            tempf = Me.m_BBox.YMax
            Me.m_BBox.YMax = pbal(index).position.Y
            Me.Balance_Segment(pbal, porg, 2 * index, lStart, median - 1)
            Me.m_BBox.YMax = tempf
          Case 2
            tempf = Me.m_BBox.ZMax
            Me.m_BBox.ZMax = pbal(index).position.Z
            Me.Balance_Segment(pbal, porg, 2 * index, lStart, median - 1)
            Me.m_BBox.ZMax = tempf
        End Select
      Else
        pbal((2 * index)) = porg(lStart)
      End If
    End If
    If (median < lEnd) Then
      If ((median + 1) < lEnd) Then
        Select Case axis
          Case 0
            tempf = Me.m_BBox.XMin
            Me.m_BBox.XMin = pbal(index).position.X
            Me.Balance_Segment(pbal, porg, (2 * index) + 1, median + 1, lEnd)
            Me.m_BBox.XMin = tempf
          Case 1
            tempf = Me.m_BBox.YMin
            Me.m_BBox.YMin = pbal(index).position.Y
            Me.Balance_Segment(pbal, porg, (2 * index) + 1, median + 1, lEnd)
            Me.m_BBox.YMin = tempf
          Case 2
            tempf = Me.m_BBox.ZMin
            Me.m_BBox.ZMin = pbal(index).position.Z
            Me.Balance_Segment(pbal, porg, (2 * index) + 1, median + 1, lEnd)
            Me.m_BBox.ZMin = tempf
        End Select
      Else
        pbal((2 * index + 1)) = porg(lEnd)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Quickselect: partitions p(left..right) around the value at right, then keeps only the side
  ''' that contains median until the range closes.
  ''' </summary>
  Private Sub Median_Split(ByRef p() As KDTree3D.Element, ByVal lStart As Integer, ByVal lEnd As Integer, ByVal median As Integer, ByVal axis As Integer)
    Dim left As Integer
    Dim right As Integer
    Dim v As Single
    Dim i, j As Integer
    left = lStart
    right = lEnd
    While (right > left)
      Select Case axis
        Case 0
          v = p(right).position.X
          i = (left - 1)
          j = right
          While True
            i = i + 1
            ' p(right) holds v itself, so this scan stops at right at the latest; the j scan needs
            ' its explicit j > left guard.
            Do While (p(i).position.X < v)
              i = i + 1
            Loop
            j = j - 1
            Do While (((p(j).position.X > v) And (j > left)))
              j = j - 1
            Loop
            If (i >= j) Then
              Exit While
            End If
            Me.swap(p, i, j)
          End While
        Case 1
          v = p(right).position.Y
          i = (left - 1)
          j = right
          While True
            i = i + 1
            Do While (p(i).position.Y < v)
              i = i + 1
            Loop
            j = j - 1
            Do While (((p(j).position.Y > v) And (j > left)))
              j = j - 1
            Loop
            If (i >= j) Then
              Exit While
            End If
            Me.swap(p, i, j)
          End While
        Case 2
          v = p(right).position.Z
          i = (left - 1)
          j = right
          While True
            i = i + 1
            Do While (p(i).position.Z < v)
              i = i + 1
            Loop
            j = j - 1
            Do While (((p(j).position.Z > v) And (j > left)))
              j = j - 1
            Loop
            If (i >= j) Then
              Exit While
            End If
            Me.swap(p, i, j)
          End While
      End Select
      ' Moves the pivot to i, its final rank within the range. When i equals median, both ends
      ' move past it and the loop ends.
      Me.swap(p, i, right)
      If (i >= median) Then
        right = (i - 1)
      End If
      If (i <= median) Then
        left = (i + 1)
      End If
    End While
  End Sub

  Private Sub swap(ByRef ph() As KDTree3D.Element, ByVal a As Integer, ByVal b As Integer)
    Dim temp As KDTree3D.Element
    temp = ph(a)
    ph(a) = ph(b)
    ph(b) = temp
  End Sub

  ''' <summary>
  ''' Recursive fixed-radius search from node index, starting at 1. The child on the search point's
  ''' side of the plane is visited first, the other only when the plane lies within the radius, and
  ''' the node itself is tested last. Elements are appended only while found &lt; max, with no
  ''' replacement once full, and dist2(0) is not reduced here.
  ''' </summary>
  Public Sub locatePhotons(ByRef arElements() As KDTree3D.Element, ByRef np As KDTree3D.NearestElement, ByVal index As Integer)
    Dim ele As KDTree3D.Element
    Dim dist1, dist2 As Single

    If index <= arElements.Length - 1 Then

      ele = arElements(index)
      If index <= Me.m_HalfStoredElements Then
        Select Case ele.Plane
          Case 0
            dist1 = (np.SearchPosition.X - ele.position.X)
          Case 1
            dist1 = (np.SearchPosition.Y - ele.position.Y)
          Case 2
            dist1 = (np.SearchPosition.Z - ele.position.Z)
        End Select
        ' A positive dist1 puts the search point above the split, in the 2i + 1 half.
        If (dist1 > 0.0) Then
          Me.locatePhotons(arElements, np, ((2 * index) + 1))
          If ((dist1 * dist1) < np.dist2(0)) Then
            Me.locatePhotons(arElements, np, (2 * index))
          End If
        Else
          Me.locatePhotons(arElements, np, (2 * index))
          If ((dist1 * dist1) < np.dist2(0)) Then
            Me.locatePhotons(arElements, np, (2 * index) + 1)
          End If
        End If
      End If
      dist1 = (ele.position.X - np.SearchPosition.X)
      dist2 = (dist1 * dist1)
      dist1 = (ele.position.Y - np.SearchPosition.Y)
      dist2 = (dist2 + (dist1 * dist1))
      dist1 = (ele.position.Z - np.SearchPosition.Z)
      dist2 = (dist2 + (dist1 * dist1))
      If ((dist2 < np.dist2(0)) AndAlso (np.found < np.max)) Then
        np.found = (np.found + 1)
        np.dist2(np.found) = dist2
        np.index(np.found) = ele
      End If

    End If
  End Sub

  ''' <summary>
  ''' Same query without recursion: it first gathers candidate node indices in stack2, then tests
  ''' them and keeps the closest max. stack1 and stack2 leave slot 0 unused, so UBound(stack1) &gt;=
  ''' 1 means queued subtrees remain.
  ''' </summary>
  Public Sub locatePhotonsIter(ByRef arElements() As KDTree3D.Element, ByRef np As KDTree3D.NearestElement)
    Dim index, sp As Integer
    Dim dist1 As Single
    Dim stack1(1) As Integer
    stack1(1) = 1
    Dim stack2(0) As Integer
    Dim stack3() As Integer

    Dim ele As BELSAZO.KDTree3D.Element
    Dim indexTMP As Integer

    Dim dist, heap_dist As Single
    Dim heap, heap_index, parent, child As Integer
    Dim tmp_index As BELSAZO.KDTree3D.Element

    ' Searching And Descending
    While ((UBound(stack1) >= 1))
      ' Each pass takes the far-side subtrees queued by the previous pass. From each it walks down
      ' the near side, recording every node, and queues the far child when the plane is within
      ' dist2(0). Pruning uses the radius as given, since dist2(0) only shrinks in the heap stage.
      stack3 = stack1
      stack1 = New Integer(0) {}
      indexTMP = UBound(stack3)
      For index = 1 To indexTMP
        sp = stack3(index)
        If sp <= arElements.Length - 1 Then
          Do While (sp <= Me.m_HalfStoredElements)
            ReDim Preserve stack2(UBound(stack2) + 1)
            stack2(UBound(stack2)) = sp
            ele = arElements(sp)
            Select Case ele.Plane
              Case 0
                dist1 = (np.SearchPosition.X - ele.position.X)
              Case 1
                dist1 = (np.SearchPosition.Y - ele.position.Y)
              Case 2
                dist1 = (np.SearchPosition.Z - ele.position.Z)
            End Select
            If (dist1 > 0.0) Then
              If ((dist1 * dist1) < np.dist2(0)) Then
                ReDim Preserve stack1(UBound(stack1) + 1)
                stack1(UBound(stack1)) = (2 * sp)
              End If
              sp = ((2 * sp) + 1)
            Else
              If ((dist1 * dist1) < np.dist2(0)) Then
                ReDim Preserve stack1(UBound(stack1) + 1)
                stack1(UBound(stack1)) = ((2 * sp) + 1)
              End If
              sp = (2 * sp)
            End If
          Loop
          ' sp is now past the internal nodes; it is kept as a candidate when it lies within the
          ' array.
          If sp <= arElements.Length - 1 Then
            ReDim Preserve stack2(UBound(stack2) + 1)
            stack2(UBound(stack2)) = sp
          End If
        End If
      Next
    End While
    ' Heap Adding
    For index = 1 To UBound(stack2)
      ele = arElements(stack2(index))
      dist1 = (ele.position.X - np.SearchPosition.X)
      dist = (dist1 * dist1)
      dist1 = (ele.position.Y - np.SearchPosition.Y)
      dist = (dist + (dist1 * dist1))
      dist1 = (ele.position.Z - np.SearchPosition.Z)
      dist = (dist + (dist1 * dist1))
      ' Until max results are stored, candidates simply append, as in locatePhotons.
      If (dist < np.dist2(0)) Then
        If (np.found < np.max) Then
          np.found = (np.found + 1)
          np.dist2(np.found) = dist
          np.index(np.found) = ele
        Else
          ' The first time the result is full, slots 1..found are heapified into a max-heap on
          ' dist2. Each parent is sifted down from found \ 2 to 1, so the farthest kept result
          ' sits in slot 1.
          If (np.got_heap = 0) Then
            heap = np.found \ 2
            For heap_index = heap To 1 Step -1
              parent = heap_index
              tmp_index = np.index(heap_index)
              heap_dist = np.dist2(heap_index)
              Do While (parent <= heap)
                child = (parent + parent)
                If ((child < np.found) AndAlso (np.dist2(child) < np.dist2((child + 1)))) Then
                  child = (child + 1) ' One of the two is greater
                End If
                If (heap_dist >= np.dist2(child)) Then
                  Exit Do
                End If
                np.dist2(parent) = np.dist2(child)
                np.index(parent) = np.index(child)
                parent = child
              Loop
              np.dist2(parent) = heap_dist
              np.index(parent) = tmp_index
            Next
            np.got_heap = 1
          End If
          ' Replaces the root, which is the farthest kept result, by sifting dist down from slot 1
          ' until no child is farther; dist2(0) then takes the new farthest distance. Example:
          ' kept distances 4, 9, 1 heapify to 9, 4, 1. A candidate at 2 moves 4 up to the root,
          ' lands in slot 2 and drops the 9, and dist2(0) becomes 4.
          parent = 1
          child = 2
          Do While (child <= np.found)
            If ((child < np.found) AndAlso (np.dist2(child) < np.dist2((child + 1)))) Then
              child = (child + 1)
            End If
            If (dist > np.dist2(child)) Then
              Exit Do
            End If
            np.dist2(parent) = np.dist2(child)
            np.index(parent) = np.index(child)
            parent = child
            child = (child + child)
          Loop
          If (dist < np.dist2(parent)) Then
            np.index(parent) = ele
            np.dist2(parent) = dist
          End If
          np.dist2(0) = np.dist2(1)
        End If
      End If
    Next
  End Sub

End Class
