' Provides an abstract instance whose scale, while locked, is recomputed before every transform
' from the camera and screen. This makes its drawn size follow the camera instead of a user-set
' scale. The stored m_sScaleLocked is the reference scale, and RescaleToScreen multiplies it by
' camera and screen factors into the base Scale. While locked, the public Scale and Size read as
' zero and ignore writes. The Scale input connection is hidden and any "scale" XML attribute is
' dropped on write and on read.
Option Explicit On
Option Infer On
Option Strict On

Imports System.ComponentModel
Imports BELSAZO.Camera
Imports BELSAZO.Color
Imports BELSAZO.Exception

Namespace Instance
    Public MustInherit Class SizeLocked
        Inherits BaseInstance

#Region "SizeLocked members"

        ''' <summary>
        ''' This is the reference scale that RescaleToScreen starts from each time. It is set at
        ''' construction and refreshed from the base scale when Size is set while unlocked.
        ''' </summary>
        Protected m_sScaleLocked As Point3D
        Protected m_bScaleLocked As Boolean

#End Region

#Region "SizeLocked constructor"
        Sub New(ByVal StartScale As Point3D)
            MyBase.New()

            Initialize(StartScale)
        End Sub

        ''' <summary>
        ''' MyBase.Scale is written directly, so the lock check in the overridden Scale setter never
        ''' applies here. The flag is raised only after the reference scale is in place.
        ''' </summary>
        Private Sub Initialize(ByVal StartScale As Point3D)
            Try
                Dim LockPushID As Integer = Undo.g_UndoManager.LockPush
                If m_colInConnection.Contains("Scale") Then m_colInConnection("Scale").Hide = True
                m_NoScaleToChild = True
                m_sScaleLocked = StartScale
                MyBase.Scale = m_sScaleLocked
                m_bScaleLocked = True
                Undo.g_UndoManager.UnLockPush(LockPushID)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Public methods"
        ''' <summary>
        ''' After the base reset, Initialize runs again with the remembered reference scale. This
        ''' re-hides the connection and locks the scale even if ScaleLocked had been turned off.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                Initialize(m_sScaleLocked)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Transform(ByVal objCamera As BaseCamera)
            ' The rescale runs before the base Transform, so the new scale is already in effect
            ' for this frame.
            If m_bScaleLocked Then RescaleToScreen(objCamera)
            MyBase.Transform(objCamera)
        End Sub

        ''' <summary>
        ''' Here is a trace with the reference scale at 1 on each axis. FOV 90 gives tan(45 degrees)
        ''' = 1. A kVector of 22 gives a factor of 1. Hierarchy scale 1, ScreenSize.Y 1080 and a
        ''' 1080-high working area give a scale of about 0.000926 on each axis. The result is
        ''' proportional to kVector, so doubling it to 44 doubles the scale.
        ''' </summary>
        Public Sub RescaleToScreen(ByVal objCamera As BaseCamera)
            Dim LockPushID As Integer = Undo.g_UndoManager.LockPush
            Dim OSize As Point3D = m_sScaleLocked
            OSize *= CSng(Math.Tan(Radians(objCamera.FOV) / 2))
            Dim Distance As Point3D = Position
            ' The position goes through the hierarchy transform and then the camera transform.
            ' GetProjectionW therefore gets the point in camera space and returns kVector through
            ' its ByRef argument.
            Distance = HierarchyTransform.TransformOnlyChild.VertexMultiply(Distance)
            Distance = objCamera.CameraTransform.Transform.VertexMultiply(Distance)
            Dim kVector As Single
            objCamera.GetProjectionW(Distance, kVector)
            OSize *= kVector / 22
            Dim s = HierarchyTransform.TransformOnlyChild.getScale()
            ' Dividing by the hierarchy scale cancels scaling inherited from parents. A zero
            ' component gives an infinite or NaN Single on that axis.
            OSize.X /= s.X : OSize.Y /= s.Y : OSize.Z /= s.Z
            Dim SY = objCamera.ScreenSize.Y
            OSize *= CSng(1 / SY)
            Dim SSize As Size = Screen.PrimaryScreen.WorkingArea.Size
            Dim HeightRatio As Single = SSize.Height
            OSize *= (HeightRatio / 1080)
            MyBase.Scale = OSize
            Undo.g_UndoManager.UnLockPush(LockPushID)
        End Sub
#End Region

#Region "SizeLocked properties"

        <Browsable(False)> _
        Public Property ScaleLocked As Boolean
            Get
                Return m_bScaleLocked
            End Get

            Set(ByVal Value As Boolean)
                m_bScaleLocked = Value

                ' The flag is cleared before Scale is set, so the overridden setter lets the reset
                ' to One through. Re-locking changes nothing until the next Transform.
                If Not m_bScaleLocked Then Scale = Point3D.One
            End Set

        End Property

        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Overrides Property Scale As Point3D
            Get
                ' Returns zero while locked so the computed scale is not exposed. Code in this
                ' class reads MyBase.Scale instead.
                If m_bScaleLocked Then Return Point3D.Zero
                Return MyBase.Scale
            End Get
            Set(ByVal Value As Point3D)
                Dim LockPushID As Integer = Undo.g_UndoManager.LockPush
                If Not m_bScaleLocked Then MyBase.Scale = Value
                Undo.g_UndoManager.UnLockPush(LockPushID)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Overrides Property Size As Point3D
            Get
                If m_bScaleLocked Then Return Point3D.Zero
                Return MyBase.Size
            End Get
            Set(ByVal Value As Point3D)
                Dim LockPushID As Integer = Undo.g_UndoManager.LockPush
                If Not m_bScaleLocked Then
                    ' When unlocked, the base scale that results from the new size becomes the
                    ' reference used after re-locking.
                    MyBase.Size = Value
                    m_sScaleLocked = MyBase.Scale
                End If
                Undo.g_UndoManager.UnLockPush(LockPushID)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Overrides ReadOnly Property ScaleLink() As BELSAZO.Node.Connection.Point3D
            Get
                Return MyBase.ScaleLink
            End Get
        End Property

        <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
        Public Overrides ReadOnly Property SizeLink() As BELSAZO.Node.Connection.Point3D
            Get
                Return MyBase.SizeLink
            End Get
        End Property


#End Region

#Region "XML"
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' Se l'istanza impone una scala unitaria, allora deve essere annullato l'attributo relativo alla scala eventualmente presente dalla classe BaseInstance.
            If Attributes.Contains("scale") Then Attributes.Remove("scale")
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Se l'istanza impone una scala unitaria, allora deve essere annullato l'attributo relativo alla scala eventualmente presente dalle classi base.
            ' Qualora dovesse essere presente, prevale la scala imposta implicitamente dei parametri dell'istanza e non dall'attributo "scale".
            If Attributes.Contains("scale") Then Attributes.Remove("scale")
            MyBase.ReadAttributes(Attributes)
        End Sub

#End Region

    End Class
End Namespace
