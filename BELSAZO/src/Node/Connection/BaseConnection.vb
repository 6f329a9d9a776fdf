' Defines the abstract base for a node's connection. A connection can be linked to another
' connection, can own sub-connections, and passes link and value-change notifications upward.
' Setting LinkedConnection moves this node's client registration to the newly linked node. It then
' clears the links held by the sub-connections and by the parent collection's owning connection,
' so that linking one level unlinks its neighbours. LockLinkedEvent keeps that clearing and the
' onLinked event from bouncing back and forth. Events from the linked connection and from the
' sub-connection collection are re-raised by this instance, filtered by m_LockEvents and
' m_LockSubValuesRefresh. Derived classes supply the value, the per-frame handling and
' BeforeLinked.
Imports System.ComponentModel
Imports BELSAZO.Animation
Imports BELSAZO.Element
Imports BELSAZO.Exception

Namespace Node.Connection
    <TypeConverter(GetType(ExpandableObjectConverter))>
    Public MustInherit Class BaseConnection
        Inherits BELSAZO.Element.BaseElement

        ''' <summary>
        ''' Pairs an ID string with a link string kept for the connection during loading; this class
        ''' only stores and returns it through LoadData.
        ''' </summary>
        Friend Structure LoadDataType
            Dim ID As String
            Dim Link As String

            Sub New(ByVal v_ID As String, ByVal v_Link As String)
                ID = v_ID
                Link = v_Link
            End Sub
        End Structure

#Region "Declarations"
        ''' <summary>
        ''' A neighbouring connection sets this while it changes this connection's link. While true,
        ''' the LinkedConnection setter skips clearing sub and parent links and raises no onLinked,
        ''' so the child and parent setters cannot keep calling each other.
        ''' </summary>
        Friend LockLinkedEvent As Boolean

#Region "Events"

        Public Event onLinked(ByVal Source As BaseConnection)
        Public Event onValueChanged()

#End Region

        ''' <summary>
        ''' When true, value changes coming from sub-connections are not re-raised as
        ''' onValueChanged; changes from the linked connection still are.
        ''' </summary>
        Protected m_LockSubValuesRefresh As Boolean

#Region "Members"

        ''' <summary>
        ''' Declared WithEvents so the collection's onLinked and onValueChanged reach the handlers
        ''' below; Initialize creates it with Me as its owner.
        ''' </summary>
        Protected WithEvents m_colSubConnection As BaseConnections
        ''' <summary>
        ''' Declared WithEvents so link and value events of the connection this one is linked to are
        ''' forwarded as this connection's own.
        ''' </summary>
        Protected WithEvents m_LinkedConnection As BaseConnection
        Protected WithEvents m_Node As BaseNode

#End Region

        Private m_LoadData As LoadDataType

        ''' <summary>
        ''' When true, this instance raises no onValueChanged, whether fired directly through
        ''' Fire_onValueChanged or forwarded from the linked connection or the sub-connections.
        ''' </summary>
        <Browsable(False)> _
        Public Property m_LockEvents As Boolean = False
#End Region

#Region "Constructor"

        ''' <summary>
        ''' A Nothing node passed here can still be supplied later through SetNode, which only fills
        ''' an empty node.
        ''' </summary>
        Public Sub New(ByVal v_Node As BaseNode)
            MyBase.New(False)

            m_Node = v_Node

            Initialize()
        End Sub

        ''' <summary>
        ''' Resets the flags to their defaults and creates a new empty sub-connection collection. It
        ''' runs from the constructor and again from Clear, so these values are also the state after
        ''' a clear. Any failure is wrapped in the library's Exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_CanFlow = True
                m_Hide = False

                m_LockSubValuesRefresh = False

                LockLinkedEvent = False

                m_colSubConnection = New BaseConnections(Me)
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

#End Region

#Region "Functions"

        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                ' The old collection is disposed before Initialize replaces it with a new empty
                ' one.
                If m_colSubConnection IsNot Nothing Then m_colSubConnection.Dispose()

                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The field is cleared directly rather than through LinkedConnection, so no onLinked is
        ''' raised and sub or parent links are left alone. References are dropped even when
        ''' disposing is false. m_Disposed is set only after the base class has run, so a second
        ''' call skips this block and reaches only the base Dispose.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not (m_Disposed) Then
                If (disposing) Then
                    'WICHTIG, muss als erstes Disposed werden!
                    If m_LinkedConnection IsNot Nothing Then
                        If m_LinkedConnection.Node IsNot Nothing Then m_LinkedConnection.Node.RemoveClient(Me.Node)
                    End If

                    If m_colSubConnection IsNot Nothing Then m_colSubConnection.Dispose()
                End If

                m_LinkedConnection = Nothing
                m_colSubConnection = Nothing
            End If

            MyBase.Dispose(disposing)

            m_Disposed = True
        End Sub

#End Region

#Region "Properties"
        <Browsable(False)> _
        Friend Property LoadData As LoadDataType
            Get
                Return m_LoadData
            End Get
            Set(value As LoadDataType)
                m_LoadData = value
            End Set
        End Property

        <Browsable(False)> _
        Public Overrides Property Name() As String
            Get
                Return MyBase.Name
            End Get
            Set(ByVal value As String)
                MyBase.Name = value
            End Set
        End Property

        <Browsable(False)> _
        Public Property ParentConnections() As BaseConnections
            Get
                Return m_ParentConnections

            End Get
            Set(ByVal value As BaseConnections)
                m_ParentConnections = value
            End Set
        End Property
        Protected m_ParentConnections As BaseConnections

        <Browsable(False)> _
        Public Property ParentNameSpace() As XML.NameSpace
            Get
                Return m_ParentNameSpace
            End Get
            Set(ByVal value As XML.NameSpace)
                m_ParentNameSpace = value
            End Set
        End Property
        Protected m_ParentNameSpace As XML.NameSpace


        <Browsable(False)> _
        Public Property CanFlow() As Boolean
            Get
                Return m_CanFlow
            End Get
            Set(ByVal value As Boolean)
                m_CanFlow = value
            End Set
        End Property
        Protected m_CanFlow As Boolean

        <Browsable(False)> _
        Public Property CanAnimate() As Boolean
            Get
                ' With sub-connections present, the value is derived rather than stored: true if
                ' any sub-connection can animate. For example, two subs with False and True give
                ' True. Only a connection without sub-connections returns its own m_CanAnimate.
                If m_colSubConnection.Count > 0 Then
                    For Each m_Connection As BaseConnection In m_colSubConnection
                        If m_Connection.CanAnimate Then
                            Return True
                        End If
                    Next

                    Return False
                Else
                    Return m_CanAnimate
                End If
            End Get
            Set(ByVal value As Boolean)
                ' With sub-connections, the value is pushed to every sub-connection and
                ' m_CanAnimate is left unchanged.
                If m_colSubConnection.Count > 0 Then
                    For Each m_Connection As BaseConnection In m_colSubConnection
                        m_Connection.CanAnimate = value
                    Next
                Else
                    m_CanAnimate = value
                End If
            End Set
        End Property

        <Browsable(False)> _
        Public Property Hide() As Boolean
            Get
                Return m_Hide
            End Get
            Set(ByVal value As Boolean)
                m_Hide = value
            End Set
        End Property
        Protected m_Hide As Boolean

        Protected m_CanAnimate As Boolean

        <Browsable(False)> _
        Public ReadOnly Property Node() As BaseNode
            Get
                Return m_Node
            End Get
        End Property

        <Browsable(False)> _
        Public Overridable ReadOnly Property SubConnections() As BaseConnections
            Get
                Return m_colSubConnection
            End Get
        End Property

        <Browsable(False)> _
        Public Overridable ReadOnly Property Type() As Type
            Get
                Return Nothing

            End Get
        End Property

        ''' <summary>
        ''' Default indexed property keyed by frame number; in this class the getter returns Nothing
        ''' and the setter ignores the value.
        ''' </summary>
        <Browsable(False)> _
        Default Public Overridable Property FrameValue(ByVal v_Frame As Single) As Object
            Get
                Return Nothing
            End Get
            Set(ByVal value As Object)

            End Set
        End Property

        <Browsable(False)> _
        Public Overridable Property LinkedConnection() As BaseConnection
            Get
                Return m_LinkedConnection
            End Get
            Set(ByVal value As BaseConnection)
                ' BeforeLinked sees the new link while m_LinkedConnection still holds the old one.
                BeforeLinked(value)

                ' Client registration moves from the old linked node to the new one. A link whose
                ' Node is Nothing is stored without any registration.
                If m_LinkedConnection IsNot Nothing Then
                    If m_LinkedConnection.Node IsNot Nothing Then m_LinkedConnection.Node.RemoveClient(Me.Node)
                End If

                m_LinkedConnection = value

                If m_LinkedConnection IsNot Nothing Then
                    If m_LinkedConnection.Node IsNot Nothing Then m_LinkedConnection.Node.AddClient(Me.Node)
                End If

                'setze alle sub connections auf Nothing
                If m_colSubConnection IsNot Nothing AndAlso Not (Me.LockLinkedEvent) Then
                    ' Each sub-connection is unlinked with its LockLinkedEvent set, so its own
                    ' setter neither walks back to this connection nor raises onLinked. Finally
                    ' resets the flag even when the assignment throws.
                    For Each sce As BaseConnection In m_colSubConnection
                        Try
                            sce.LockLinkedEvent = True

                            sce.LinkedConnection = Nothing
                        Catch ex As System.Exception
                            Throw ex
                        Finally
                            sce.LockLinkedEvent = False
                        End Try
                    Next
                End If

                'setze wenn vorhanden die parent collection zu Nothing
                If Me.ce IsNot Nothing AndAlso Not (Me.LockLinkedEvent) Then
                    ' The same is done for the ParentConnection reached by casting ce to
                    ' BaseConnections, so linking a sub-connection drops any link its parent held.
                    Try
                        DirectCast(Me.ce, BaseConnections).ParentConnection.LockLinkedEvent = True

                        DirectCast(Me.ce, BaseConnections).ParentConnection.LinkedConnection = Nothing
                    Catch ex As System.Exception
                        Throw ex
                    Finally
                        DirectCast(Me.ce, BaseConnections).ParentConnection.LockLinkedEvent = False
                    End Try
                End If

                ' Only the connection whose link was set from outside raises onLinked; the
                ' neighbours changed above stay silent because of their lock.
                If Not (Me.LockLinkedEvent) Then Fire_onLinked(Me)
            End Set
        End Property

        Protected MustOverride Sub BeforeLinked(ByVal NewLink As BaseConnection)

#End Region

#Region "Events"

        ''' <summary>
        ''' A link change on the linked connection is reported as this connection's own onLinked,
        ''' keeping the original source, so it travels along the whole chain of links.
        ''' </summary>
        Private Sub m_LinkedConnection_onLinked(ByVal Source As BaseConnection) Handles m_LinkedConnection.onLinked
            Fire_onLinked(Source)
        End Sub
        Friend Sub Fire_onLinked(ByVal Source As BaseConnection)
            RaiseEvent onLinked(Source)
        End Sub

        Friend Sub Fire_onValueChanged()
            If Not (m_LockEvents) Then
                RaiseEvent onValueChanged()
            End If
        End Sub

#End Region

#Region "Functions"

        ''' <summary>
        ''' True when this connection has a link or any direct sub-connection has one; deeper levels
        ''' are not checked. For example, with no own link and subs linked to Nothing and X, the
        ''' result is True. The collection is locked during the scan.
        ''' </summary>
        Public Function ConnectionIsLinked() As Boolean

            Dim Linked As Boolean = False

            If Me.m_LinkedConnection IsNot Nothing Then
                Linked = True
            Else
                SyncLock m_colSubConnection
                    For Each m_Connection As BaseConnection In m_colSubConnection
                        If m_Connection.LinkedConnection IsNot Nothing Then Linked = True : Exit For

                    Next
                End SyncLock
            End If

            Return Linked

        End Function

        ''' <summary>
        ''' Turns the global animation state on around AnimateFrame and turns it off afterwards only
        ''' if it was off before, so a caller that is already animating keeps its state.
        ''' </summary>
        Public Sub Animation(ByVal v_Frame As Single, ByVal v_FrameActual As Single)
            Dim AnimationOn As Boolean = AniModule.g_AniManager.AnimationState
            If Not AnimationOn Then
                AniModule.g_AniManager.AnimationState = True
            End If

            AnimateFrame(v_Frame, v_FrameActual)

            If Not AnimationOn Then
                AniModule.g_AniManager.AnimationState = False
            End If

        End Sub

        ''' <summary>
        ''' Empty here; derived classes override it, and Animation calls it with the global
        ''' animation state switched on.
        ''' </summary>
        Protected Overridable Sub AnimateFrame(ByVal v_Frame As Single, ByVal v_FrameActual As Single)

        End Sub

        Public Overridable Sub ChangeFrame(ByVal v_FrameOld As Single, ByVal v_FrameNew As Single)

        End Sub

        Public Overridable Sub DeleteFrame(ByVal v_Frame As Single)

        End Sub

        <Browsable(False)> _
        Public Overridable ReadOnly Property FramesCount() As Integer
            Get

            End Get
        End Property

        Public MustOverride Function GetValue() As Object

#End Region

#Region "Events"

        ''' <summary>
        ''' Link changes inside the sub-connections are forwarded with their original source
        ''' unchanged.
        ''' </summary>
        Private Sub m_colSubConnection_onLinked(ByVal Source As BaseConnection) Handles m_colSubConnection.onLinked
            Fire_onLinked(Source)
        End Sub

        ''' <summary>
        ''' Sub-connection value changes are dropped when either m_LockEvents or
        ''' m_LockSubValuesRefresh is set.
        ''' </summary>
        Private Sub m_colSubConnection_onValueChanged() Handles m_colSubConnection.onValueChanged
            If Not (m_LockEvents) AndAlso Not (m_LockSubValuesRefresh) Then
                RaiseEvent onValueChanged()
            End If
        End Sub

        Private Sub m_LinkedConnection_onValueChanged() Handles m_LinkedConnection.onValueChanged
            If Not (m_LockEvents) Then
                RaiseEvent onValueChanged()
            End If
        End Sub

#End Region

#Region "Internal Functions"

        ''' <summary>
        ''' Assigns the node only once; an existing node is never replaced.
        ''' </summary>
        Friend Sub SetNode(ByVal v_Node As BaseNode)
            If m_Node Is Nothing Then m_Node = v_Node
        End Sub

#End Region


    End Class
End Namespace
