' Abstract base for editing helpers that follow another instance. Initialisation turns off
' selection, saving, scanline rendering, undo and animation, sets ZOrder to 255 and asks the
' subclass to build its mesh. Setting InstanceLinked, or a Changed event from the linked instance,
' copies that instance's absolute position and hierarchy rotation into this editor's transform.
' The copied transform has unit scale and identity extra matrix.
Namespace Editing
    <System.ComponentModel.Browsable(False)> _
    Public MustInherit Class Editor
        Inherits Instance.SizeLocked

        Protected MustOverride Sub CreateMesh()
        Sub New(ByVal StartScale As Point3D)
            MyBase.New(StartScale)
            Initialize()
        End Sub
        Private Sub Initialize()
            Try
                m_InstanceLinked = Nothing
                m_ZOrder = 255
                m_CanSelect = False
                m_CanSave = False
                m_CanRenderScanline = False
                m_EnableUndo = False
                m_CanAnimate = False
                ' Runs from within the base constructor chain, so field initialisers of a subclass
                ' have not run yet when CreateMesh is called.
                CreateMesh()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reapplies the editor flags and rebuilds the mesh after the base reset.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                ' Clearing the WithEvents field also detaches the Changed handler before base
                ' disposal.
                m_InstanceLinked = Nothing
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        Public Overrides Property Father() As Instance.BaseInstance
            Get
                Return MyBase.Father
            End Get
            Set(ByVal value As Instance.BaseInstance)
                ' A Scene parent is silently ignored, and the previous father is kept.
                If Not TypeOf value Is Scene Then
                    MyBase.Father = value
                End If
            End Set
        End Property

        Protected WithEvents m_InstanceLinked As Instance.BaseInstance
        Public Overridable Property InstanceLinked() As Instance.BaseInstance
            Get
                Return m_InstanceLinked
            End Get
            Set(ByVal value As Instance.BaseInstance)
                m_InstanceLinked = value
                Refresh_InstanceLinked()
            End Set
        End Property
        Private Sub m_InstanceLinked_Changed() Handles m_InstanceLinked.Changed
            Refresh_InstanceLinked()
        End Sub
        Private Sub Refresh_InstanceLinked()
            If m_InstanceLinked IsNot Nothing Then
                Dim l_AttributesList(0) As TrasformList
                l_AttributesList = Refresh_InstanceLinked_Attributes()
                If l_AttributesList IsNot Nothing Then
                    Me.Refresh_Trasform(l_AttributesList)
                End If
            End If
        End Sub
        ''' <summary>
        ''' Overridable so subclasses can supply other transform lists; an override returning
        ''' Nothing makes the refresh skip the transform update.
        ''' </summary>
        Protected Overridable Function Refresh_InstanceLinked_Attributes() As TrasformList()
            Dim l_return() As TrasformList = {TrasformList.Default}
            Dim myposition As Point3D
            myposition = Me.m_InstanceLinked.Get_AbsolutePosition
            With l_return(0)
                .PosX = myposition.X : .PosY = myposition.Y : .PosZ = myposition.Z
                .AngX = 0 : .AngY = 0 : .AngZ = 0
                .ScaleX = 1.0 : .ScaleY = 1.0 : .ScaleZ = 1.0
                .Scale = 1.0
                .Quaternion = Quaternion.Default
                .ExtraMatrix = Matrix4.GetIdentity
                .EditorMatrix = Me.m_InstanceLinked.HierarchyTransform.Rotation
            End With
            ' Besides returning them in the list, sets this editor's own matrices directly.
            ExtraMatrix = Matrix4.GetIdentity
            EditorMatrix = Me.m_InstanceLinked.HierarchyTransform.Rotation
            Return l_return
        End Function
    End Class
End Namespace
