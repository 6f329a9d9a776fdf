' Keeps the animation timeline and plays it back. A sorted map goes from frame time to the
' connections keyed there, beside a flat list of every connection that has any key. Adding,
' deleting, moving or removing keys keeps both in step and recomputes the min and max frame, and
' most edits raise onChangeFrames. Playback advances the frame by elapsed wall-clock seconds and
' calls the per-frame Animate for each step. That call finds the next key and drives every
' connection, with undo pushes locked for the whole run.
Imports BELSAZO.Node

Namespace Animation

  Partial Public Class AniManager
#Region "New and Dispose"
    Public Sub New()
      Initialize()
    End Sub

    Private Sub Initialize()
      ' No keys, no connections, frame 0: a new scene's timeline.
      Me.m_FramedValues.Clear()
      Me.m_Connections.Clear()
      Me.m_Frame = 0
      GetMinMaxFrame()
      RaiseEvent onChangeFrames()
    End Sub
    Public Overridable Sub Clear()
      ' Any exception from Initialize, including one thrown by an onChangeFrames handler, is
      ' swallowed here.
      Try
        Initialize()
      Catch ex As System.Exception

      End Try
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If Not Me.m_Disposed Then

      End If
      MyBase.Dispose(disposing)
      Me.m_Disposed = True
    End Sub
#End Region

#Region "Frame Animations"
    Public Event onAnimate(ByVal Frame As Single)
    Public Event onChangeFrames()
    Public Event onSelectFrame(ByVal Frame As Single)

    'Frame actual
    Private m_Frame As Single = 0
    ''' <summary>
    ''' Frame time to the connections keyed at that time; being sorted, keys iterate in ascending
    ''' time, which GetEndSecond and the next-key search rely on.
    ''' </summary>
    Private m_FramedValues As New Generic.SortedDictionary(Of Single, Generic.List(Of Connection.BaseConnection))
    ''' <summary>
    ''' Every connection with at least one key, without duplicates; this is the set Animate drives.
    ''' </summary>
    Private m_Connections As New Generic.List(Of Connection.BaseConnection)
    ''' <summary>
    ''' Lowest and highest key, refreshed by GetMinMaxFrame after each timeline edit.
    ''' </summary>
    Private m_sFrameMin As Single
    Private m_sFrameMax As Single
    Public Property Frame() As Single
      Get
        Return m_Frame
      End Get
      Set(ByVal Value As Single)
        ' Only stores the value and raises onSelectFrame when it lands exactly on a key; it moves
        ' no connection.
        If Me.m_Frame <> Value Then
          m_Frame = Value
          If Me.m_FramedValues.ContainsKey(Me.m_Frame) Then
            RaiseEvent onSelectFrame(Me.m_Frame)
          End If
        End If
      End Set

    End Property
    Private _AutoKey As Boolean = False
    Public Property AutoKey() As Boolean
      Get
        Return _AutoKey
      End Get
      Set(ByVal value As Boolean)
        _AutoKey = value
      End Set
    End Property

    ''' <summary>
    ''' When False, Animate still moves connections but raises no onAnimate.
    ''' </summary>
    Private _AnimationEvents As Boolean = True
    Public Property AnimationEvents() As Boolean
      Get
        Return _AnimationEvents
      End Get
      Set(ByVal value As Boolean)
        _AnimationEvents = value
      End Set
    End Property
    ''' <summary>
    ''' True while playback or a single Animate call runs; the playback loop checks it each step, so
    ''' StopAnimation ends playback.
    ''' </summary>
    Private _AnimationState As Boolean = False
    Friend Property AnimationState() As Boolean
      Get
        Return _AnimationState
      End Get
      Set(ByVal value As Boolean)
        _AnimationState = value
      End Set
    End Property

    Public ReadOnly Property Animation() As Boolean
      Get
        Return AnimationState
      End Get
    End Property
    Public Sub StopAnimation()
      AnimationState = False
    End Sub

    Public ReadOnly Property FramedValues() As Generic.SortedDictionary(Of Single, Generic.List(Of Connection.BaseConnection))
      Get
        Return Me.m_FramedValues
      End Get
    End Property
    <System.ComponentModel.TypeConverter(GetType(FrameTypeDescriptor))> _
    Default Public ReadOnly Property ConnectionsByFrame(ByVal v_Frame As Single) As Generic.List(Of Connection.BaseConnection)
      Get
        ' An unknown frame gets a new list that is not stored, so adding to it does not change the
        ' timeline.
        If Me.m_FramedValues.ContainsKey(v_Frame) Then
          Return Me.m_FramedValues(v_Frame)
        Else
          Return New Generic.List(Of Connection.BaseConnection)
        End If
      End Get
    End Property

    Public Function GetEndSecond() As Single
      ' The sorted map makes its last key the end time; with no keys the result is 0.
      If Me.m_FramedValues.Keys.Count > 0 Then
        Return Me.m_FramedValues.Keys.ElementAt(Me.m_FramedValues.Keys.Count - 1)
      Else
        Return 0
      End If
    End Function

    Public Function TotalFrames(ByVal v_FramesPerSecond As Integer) As Integer
      ' E.g. an end of 2.5 at 24 frames per second gives CInt(60.0) = 60.
      Return CInt(Me.GetEndSecond() * v_FramesPerSecond)
    End Function
    Public Sub Animate()
      Me.AnimationState = True
      Dim Lock As Integer = -1
      Lock = Undo.UndoModule.g_UndoManager.LockPush
      Try
        For Each Connection As Connection.BaseConnection In Me.m_Connections
          ' Each connection is first called with both frames at 0 before the timed loop begins.
          Connection.Animation(0, 0)
        Next
        Dim l_Sec As Date = Now
        Dim l_sFrameActual As Single = Me.m_Frame
        Dim l_FrameActual As Single = l_sFrameActual
        Dim ReachEnd As Boolean = False
        ' Frames are seconds: elapsed time plus the start frame, e.g. starting at 1.0, after 500
        ' ms the frame is 1.5. Once past the max, it is clamped to the last key and ReachEnd lets
        ' one final step run there.
        While l_FrameActual <= Me.m_sFrameMax

          Me.Animate(l_FrameActual)

          ' Checked after each step, so a StopAnimation called from an onAnimate handler stops
          ' playback at once.
          If Not Me.AnimationState OrElse ReachEnd Then Exit While

          l_FrameActual = CSng((Now - l_Sec).TotalMilliseconds / 1000.0) + l_sFrameActual
          If l_FrameActual > Me.m_sFrameMax Then
            ReachEnd = True
            l_FrameActual = Me.m_sFrameMax
          End If
        End While
      Catch ex As System.Exception
        MsgBox(ex.Message)
      Finally
        ' Runs even after an exception, so the state is cleared and the undo lock taken above is
        ' released.
        Me.AnimationState = False
        Undo.UndoModule.g_UndoManager.UnLockPush(Lock)
      End Try
    End Sub

    Public Sub Animate(ByVal v_sFrameActual As Single)
      ' If playback is already running, no second undo lock is taken and errors go back to the
      ' playback loop. A standalone call takes its own lock and shows errors itself.
      Dim actual As Boolean = Me.AnimationState
      Dim Lock As Integer = -1
      If Not actual Then
        Me.AnimationState = True
        Lock = Undo.UndoModule.g_UndoManager.LockPush
      End If
      Try
        Dim l_sFrameSig As Single = Me.m_sFrameMax
        ' First key at or after the requested frame, e.g. keys 0, 1, 3 and frame 1.5 give 3; past
        ' every key it falls back to the max.
        For Each l_Actual As Single In Me.m_FramedValues.Keys
          If l_Actual >= v_sFrameActual Then
            l_sFrameSig = l_Actual
            Exit For
          End If
        Next
        For Each Connection As Connection.BaseConnection In Me.m_Connections
          Connection.Animation(l_sFrameSig, v_sFrameActual)
        Next
        ' Written to the field, not the property, so onSelectFrame is not raised during playback.
        Me.m_Frame = v_sFrameActual
        If Me.AnimationEvents Then
          RaiseEvent onAnimate(v_sFrameActual)
        End If
      Catch ex As System.Exception
        If Not actual Then
          MsgBox(ex.Message)
        Else
          ' Passed up so the outer playback's handler shows it once.
          Throw ex
        End If
      Finally
        If Not actual Then
          Me.AnimationState = False
          Undo.UndoModule.g_UndoManager.UnLockPush(Lock)
        End If
      End Try
    End Sub
    ''' <summary>
    ''' Registers the connection once in the flat list and once under the frame, creating that
    ''' frame's list when the key is new.
    ''' </summary>
    Public Sub addFrameConnection(ByVal Connection As Connection.BaseConnection, ByVal v_Frame As Single)
      If Not Me.m_Connections.Contains(Connection) Then Me.m_Connections.Add(Connection)
      If Me.m_FramedValues.ContainsKey(v_Frame) Then
        If Not Me.m_FramedValues(v_Frame).Contains(Connection) Then
          Me.m_FramedValues(v_Frame).Add(Connection)
        End If
      Else
        Dim nCon As New Generic.List(Of Connection.BaseConnection)
        nCon.Add(Connection)
        Me.m_FramedValues.Add(v_Frame, nCon)
      End If
      GetMinMaxFrame()
      RaiseEvent onChangeFrames()
    End Sub

    ''' <summary>
    ''' With no keys the min stays at Single.MaxValue and the max at Single.MinValue.
    ''' </summary>
    Private Sub GetMinMaxFrame()
      Me.m_sFrameMin = Single.MaxValue
      Me.m_sFrameMax = Single.MinValue
      For Each l_Frame As Single In Me.m_FramedValues.Keys
        If l_Frame < Me.m_sFrameMin Then
          Me.m_sFrameMin = l_Frame
        End If
        If l_Frame > Me.m_sFrameMax Then
          Me.m_sFrameMax = l_Frame
        End If
      Next
    End Sub

    Public Sub DeleteFrame(ByVal v_Frame As Single)
      If Me.m_FramedValues.ContainsKey(v_Frame) Then
        ' Walks backwards because items are removed from this same list inside the loop.
        For i As Integer = Me.m_FramedValues(v_Frame).Count - 1 To 0 Step -1
          Dim mCon As Connection.BaseConnection = Me.m_FramedValues(v_Frame).Item(i)

          mCon.DeleteFrame(v_Frame)

          ' A connection left with no keys after its own DeleteFrame is dropped from the driven
          ' set.
          If mCon.FramesCount = 0 Then Me.m_Connections.Remove(mCon)
          Me.m_FramedValues(v_Frame).Remove(mCon)

        Next

        Me.m_FramedValues.Remove(v_Frame)
      End If
      ' Recomputed and announced even when the frame had no key.
      GetMinMaxFrame()

      RaiseEvent onChangeFrames()
    End Sub

    Public Sub RemoveConnnection(ByVal Connection As Connection.BaseConnection)
      If Me.m_Connections.Contains(Connection) Then
        Me.m_Connections.Remove(Connection)
        ' Backwards by index so removing an emptied frame does not shift keys still to be visited.
        For i As Integer = Me.m_FramedValues.Count - 1 To 0 Step -1
          Dim l_Frame As Single = Me.m_FramedValues.Keys(i)
          If Me.m_FramedValues(l_Frame).Contains(Connection) Then
            Me.m_FramedValues(l_Frame).Remove(Connection)
          End If
          If Me.m_FramedValues(l_Frame).Count = 0 Then
            Me.m_FramedValues.Remove(l_Frame)
          End If
        Next
      End If
      GetMinMaxFrame()
      RaiseEvent onChangeFrames()
    End Sub

    Public Sub ChangeFrame(ByVal v_FrameOld As Single, ByVal v_FrameNew As Single)
      ' Moves only when the old key exists and the new time is free; the same list object is
      ' re-keyed and each connection moves its own key.
      If Me.m_FramedValues.Keys.Contains(v_FrameOld) AndAlso Not Me.m_FramedValues.ContainsKey(v_FrameNew) Then
        Dim Lista As Generic.List(Of Connection.BaseConnection) = Me.m_FramedValues(v_FrameOld)
        Me.m_FramedValues.Remove(v_FrameOld)
        Me.m_FramedValues.Add(v_FrameNew, Lista)
        For Each Connection As Connection.BaseConnection In Lista
          Connection.ChangeFrame(v_FrameOld, v_FrameNew)
        Next
        GetMinMaxFrame()
      End If
    End Sub
    Public Function FramesByNode(ByVal v_Node As BaseNode) As Generic.List(Of Single)
      ' Used as a set, so each frame appears once and in ascending order even when several of the
      ' node's connections share it.
      Dim List As New Generic.SortedDictionary(Of Single, Single)
      For Each l_Frame As Single In Me.m_FramedValues.Keys
        Dim mConnections As Generic.List(Of Connection.BaseConnection) = Me.m_FramedValues(l_Frame)
        For Each mConnection As Connection.BaseConnection In mConnections
          If v_Node.Equals(mConnection.Node) Then
            If Not List.ContainsKey(l_Frame) Then
              List.Add(l_Frame, l_Frame)
            End If
          End If
        Next
      Next

      Return List.Keys.ToList
    End Function
#End Region

  End Class

End Namespace
