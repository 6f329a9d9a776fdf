' Restricts, axis by axis, how an instance's position, rotation, scale and size can change. When
' Instance is assigned, SetInstance binds the four WithEvents fields to the instance's link
' objects. Each link's onBeforeValueChange handler then edits the proposed value in place before
' it is applied. A component that is blocked, or that would leave its lower/upper range, keeps its
' old value instead of being clamped, while the other components pass through. Flags and limits
' are read at each change, so editing them affects only later changes.
Imports BELSAZO.Node

Namespace Constraint.Instance
    Public Class Blocker
        Inherits BaseConstraint

        Private WithEvents m_Position As Connection.Point3D
        ''' <summary>
        ''' The defaults leave every axis free and the limits at the Point3D extremes, so a new
        ''' Blocker lets changes through until flags or limits are set.
        ''' </summary>
        Private m_PositionBlock As Flag3D = Flag3D.False
        ''' <summary>
        ''' Nothing keeps a lower limit below its upper limit. If LowerLimit.X exceeds UpperLimit.X,
        ''' every new X fails one of the two tests and is reverted.
        ''' </summary>
        Private m_PositionUpperLimit As Point3D = Point3D.MaxValue
        Private m_PositionLowerLimit As Point3D = Point3D.MinValue

        Private WithEvents m_Rotation As Connection.Point3D
        Private m_RotationBlock As Flag3D = Flag3D.False
        Private m_RotationUpperLimit As Point3D = Point3D.MaxValue
        Private m_RotationLowerLimit As Point3D = Point3D.MinValue

        Private WithEvents m_Scale As Connection.Point3D
        Private m_ScaleBlock As Flag3D = Flag3D.False
        Private m_ScaleUpperLimit As Point3D = Point3D.MaxValue
        Private m_ScaleLowerLimit As Point3D = Point3D.MinValue

        Private WithEvents m_Size As Connection.Point3D
        Private m_SizeBlock As Flag3D = Flag3D.False
        Private m_SizeUpperLimit As Point3D = Point3D.MaxValue
        Private m_SizeLowerLimit As Point3D = Point3D.MinValue


#Region " proprieta "

        ''' <summary>
        ''' Each X, Y and Z flag that is set freezes that component of Position; the Rotation, Scale
        ''' and Size flags below work the same way on their own links.
        ''' </summary>
        Public Property PositionBlock() As Flag3D
            Get
                Return m_PositionBlock
            End Get
            Set(ByVal value As Flag3D)
                m_PositionBlock = value
            End Set
        End Property

        Public Property PositionUpperLimit() As Point3D
            Get
                Return m_PositionUpperLimit
            End Get
            Set(ByVal value As Point3D)
                m_PositionUpperLimit = value
            End Set
        End Property

        Public Property PositionLowerLimit() As Point3D
            Get
                Return m_PositionLowerLimit
            End Get
            Set(ByVal value As Point3D)
                m_PositionLowerLimit = value
            End Set
        End Property

        Public Property RotationBlock() As Flag3D
            Get
                Return m_RotationBlock
            End Get
            Set(ByVal value As Flag3D)
                m_RotationBlock = value
            End Set
        End Property

        Public Property RotationUpperLimit() As Point3D
            Get
                Return m_RotationUpperLimit
            End Get
            Set(ByVal value As Point3D)
                m_RotationUpperLimit = value
            End Set
        End Property

        Public Property RotationLowerLimit() As Point3D
            Get
                Return m_RotationLowerLimit
            End Get
            Set(ByVal value As Point3D)
                m_RotationLowerLimit = value
            End Set
        End Property

        Public Property ScaleBlock() As Flag3D
            Get
                Return m_ScaleBlock
            End Get
            Set(ByVal value As Flag3D)
                m_ScaleBlock = value
            End Set
        End Property

        Public Property ScaleUpperLimit() As Point3D
            Get
                Return m_ScaleUpperLimit
            End Get
            Set(ByVal value As Point3D)
                m_ScaleUpperLimit = value
            End Set
        End Property

        Public Property ScaleLowerLimit() As Point3D
            Get
                Return m_ScaleLowerLimit
            End Get
            Set(ByVal value As Point3D)
                m_ScaleLowerLimit = value
            End Set
        End Property

        Public Property SizeBlock() As Flag3D
            Get
                Return m_SizeBlock
            End Get
            Set(ByVal value As Flag3D)
                m_SizeBlock = value
            End Set
        End Property

        Public Property SizeUpperLimit() As Point3D
            Get
                Return m_SizeUpperLimit
            End Get
            Set(ByVal value As Point3D)
                m_SizeUpperLimit = value
            End Set
        End Property

        Public Property SizeLowerLimit() As Point3D
            Get
                Return m_SizeLowerLimit
            End Get
            Set(ByVal value As Point3D)
                m_SizeLowerLimit = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Assigning a WithEvents field detaches its handler from the previous link and attaches it
        ''' to the new one, so re-assigning Instance moves the constraint rather than adding a
        ''' second subscription. The instance must expose all four links, since none is
        ''' null-checked.
        ''' </summary>
        Protected Overrides Sub SetInstance()
            m_Position = m_Instance.PositionLink
            m_Rotation = m_Instance.RotationLink
            m_Scale = m_Instance.ScaleLink
            m_Size = m_Instance.SizeLink
        End Sub

        ''' <summary>
        ''' NewValue is ByRef, so overwriting a component changes what the link will store. For
        ''' example, with upper X = 10, an old value of (5,0,0) and a new value of (12,3,0) give
        ''' (5,3,0): the X change is dropped whole rather than cut to 10.
        ''' </summary>
        Private Sub m_Position_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Position.onBeforeValueChange
            If m_PositionBlock.X Or NewValue.X > m_PositionUpperLimit.X Or NewValue.X < m_PositionLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_PositionBlock.Y Or NewValue.Y > m_PositionUpperLimit.Y Or NewValue.Y < m_PositionLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_PositionBlock.Z Or NewValue.Z > m_PositionUpperLimit.Z Or NewValue.Z < m_PositionLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

        ''' <summary>
        ''' Rotation uses the same per-axis rule as the position handler.
        ''' </summary>
        Private Sub m_Rotation_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Rotation.onBeforeValueChange
            If m_RotationBlock.X Or NewValue.X > m_RotationUpperLimit.X Or NewValue.X < m_RotationLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_RotationBlock.Y Or NewValue.Y > m_RotationUpperLimit.Y Or NewValue.Y < m_RotationLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_RotationBlock.Z Or NewValue.Z > m_RotationUpperLimit.Z Or NewValue.Z < m_RotationLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

        ''' <summary>
        ''' Scale follows the same revert-on-block-or-out-of-range rule.
        ''' </summary>
        Private Sub m_Scale_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Scale.onBeforeValueChange
            If m_ScaleBlock.X Or NewValue.X > m_ScaleUpperLimit.X Or NewValue.X < m_ScaleLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_ScaleBlock.Y Or NewValue.Y > m_ScaleUpperLimit.Y Or NewValue.Y < m_ScaleLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_ScaleBlock.Z Or NewValue.Z > m_ScaleUpperLimit.Z Or NewValue.Z < m_ScaleLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub

        ''' <summary>
        ''' Size uses the same rule; a component exactly equal to a limit is accepted because both
        ''' comparisons are strict.
        ''' </summary>
        Private Sub m_Size_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D) Handles m_Size.onBeforeValueChange
            If m_SizeBlock.X Or NewValue.X > m_SizeUpperLimit.X Or NewValue.X < m_SizeLowerLimit.X Then
                NewValue.X = OldValue.X
            End If
            If m_SizeBlock.Y Or NewValue.Y > m_SizeUpperLimit.Y Or NewValue.Y < m_SizeLowerLimit.Y Then
                NewValue.Y = OldValue.Y
            End If
            If m_SizeBlock.Z Or NewValue.Z > m_SizeUpperLimit.Z Or NewValue.Z < m_SizeLowerLimit.Z Then
                NewValue.Z = OldValue.Z
            End If
        End Sub
    End Class
End Namespace
