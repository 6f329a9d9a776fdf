' Treats its stored instances as an inverse-kinematics chain in the XY plane. BeforeAddInstance
' makes each new instance continue the chain and wires its link events. A move of the first
' element re-runs the solver, later elements have scale and size frozen, and intermediate
' positions are locked. A move of the last element, the end effector, becomes a target for
' Elaboration, which rotates earlier joints about Z until the joint before the effector is within
' one unit of the target or 100 passes are done.
Imports BELSAZO.Color
Imports System
Imports BELSAZO.Node

Namespace Constraint.Instances
    Public Class IK
        Inherits BaseConstraint

        Public Sub New()
        End Sub


        Protected Overrides Sub BeforeAddInstance(ByRef objInstance As BELSAZO.Instance.BaseInstance, ByRef Cancel As Boolean)
            ' The first element only gets the value-changed hook. Every later element must hang
            ' from the last stored element, and that father must have no other children; any
            ' violation throws, so the add fails without storing anything.
            If Count > 0 Then
                If Not (objInstance.Father Is Nothing) Then
                    If (objInstance.Father.Children.Count > 1) Then
                        Cancel = False
                        Throw New System.Exception("Instance father has more than one children!")
                    End If
                    If (Not m_colElement.Item(m_colElement.Count).Equals(objInstance.Father)) Then
                        Cancel = False
                        Throw New System.Exception("The instance must be connected with previous instance!")
                    End If
                End If

                objInstance.QuaternionTransform = Quaternion.Default
                objInstance.ExtraMatrix = Matrix4.GetIdentity

                ' A child's offset keeps its length but is laid along local X; for example,
                ' (3,4,0) becomes (5,0,0).
                If ((Not (objInstance.Father) Is Nothing)) Then objInstance.Position = New Point3D(objInstance.Position.Length, 0F, 0F)

                AddHandler objInstance.PositionLink.onBeforeValueChange, AddressOf PositionLink_onBeforeValueChange
                AddHandler objInstance.ScaleLink.onBeforeValueChange, AddressOf BlockAll_onBeforeValueChange
                AddHandler objInstance.SizeLink.onBeforeValueChange, AddressOf BlockAll_onBeforeValueChange

            Else
                AddHandler objInstance.PositionLink.onValueChanged, AddressOf Father_onValueChanged


            End If

        End Sub

        Private Sub PositionLink_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D)

            Dim EFFECTOR As BELSAZO.Instance.BaseInstance = Nothing
            Dim EFFECTOR_POS As Integer = 0

            Dim FOUND As Boolean = False

            ' Linear scan to find which element raised the event; indexes are 1-based, and the
            ' last element's index equals Count.
            For EFFECTOR_POS = 1 To Me.m_colElement.Count
                EFFECTOR = CType(Me.m_colElement.Item(EFFECTOR_POS), BELSAZO.Instance.BaseInstance)

                If ((EFFECTOR.PositionLink.Equals(Source))) Then

                    FOUND = True
                    Exit For
                End If
            Next

            If FOUND Then
                If EFFECTOR_POS <> Me.Count Then
                    ' A move of any element but the last is cancelled, while the last element's
                    ' move goes ahead and also drives the solver.
                    NewValue = OldValue

                Else
                    'END-Effector
                    Dim New_End_Pos As Point3D
                    Dim TransfPair As typeTransform
                    TransfPair = EFFECTOR.HierarchyTransform
                    New_End_Pos = TransfPair.TransformOnlyChild.VertexMultiply(NewValue)
                    Elaboration(EFFECTOR_POS, New_End_Pos)
                    Exit Sub
                End If
            End If

        End Sub

        Private Sub Father_onValueChanged()

            Dim Effector As BELSAZO.Instance.BaseInstance = CType(m_colElement.Item(m_colElement.Count), BELSAZO.Instance.BaseInstance)
            ' When the first element moves, the chain is re-aimed at the effector's current
            ' absolute position.
            Elaboration(m_colElement.Count, Effector.Get_AbsolutePosition)


        End Sub

        Private Sub BlockAll_onBeforeValueChange(ByVal Source As Object, ByVal OldValue As Point3D, ByRef NewValue As Point3D)

            NewValue = OldValue

        End Sub

        Private Sub Elaboration(ByVal EFFECTOR_POS As Integer, ByVal endPos As Point3D)


            ' Needs at least three elements, so that at least one element before the joint next to
            ' the effector can be rotated.
            If EFFECTOR_POS < 3 Then Exit Sub
            Dim RangeA As Integer = EFFECTOR_POS - 2

            Dim tentativi As Integer = 0

            Dim startPos, mid_joint, C As Point3D

            Do

                startPos = CType(Me.m_colElement.Item(RangeA), BELSAZO.Instance.BaseInstance).Get_AbsolutePosition

                mid_joint = CType(Me.m_colElement.Item(EFFECTOR_POS - 1), BELSAZO.Instance.BaseInstance).Get_AbsolutePosition

                C = endPos

                If Point3D.Distance(mid_joint, C) > 1.0F Then

                    Dim v1 As Point3D = mid_joint - startPos
                    ' Z is zeroed before normalising, so the two directions are compared in the XY
                    ' plane only.
                    v1.set_Values(v1.X, v1.Y, 0.0F)
                    Dim v2 As Point3D = C - startPos
                    v2.set_Values(v2.X, v2.Y, 0.0F)
                    v1.Normalize()
                    v2.Normalize()       ' versors

                    Dim angle As Single = v2.DOT(v1)

                    ' rotate the joint near the base
                    If angle < 0.99999 Then
                        ' No rotation is made when the dot product is 0.99999 or more, which is
                        ' about 0.26 degrees. Otherwise the sign of the Z component of v2 * v1
                        ' chooses whether the angle is subtracted or added.
                        Dim axis As Point3D = v2 * v1

                        Dim angleInRad As Single = CSng(System.Math.Acos(angle))
                        Dim angleInDeg As Single = Degree(angleInRad)       '  Convert angle to degree

                        If (axis.Z < 0.0F) Then

                            Dim newRotation As Point3D = CType(Me.m_colElement.Item(RangeA), BELSAZO.Instance.BaseInstance).Rotation
                            newRotation.Z -= angleInDeg
                            ' Keeps a Z that starts in 0..360 within that range: 10 minus 30 gives
                            ' 340, and on the other branch 350 plus 30 gives 20. One wrap is
                            ' enough because Acos never exceeds 180 degrees.
                            If newRotation.Z < 0.0F Then
                                newRotation.Z = 360.0F + newRotation.Z
                            End If
                            CType(Me.m_colElement.Item(RangeA), BELSAZO.Instance.BaseInstance).Rotation = newRotation
                        Else

                            Dim newRotation As Point3D = CType(Me.m_colElement.Item(RangeA), BELSAZO.Instance.BaseInstance).Rotation
                            newRotation.Z += angleInDeg
                            If newRotation.Z > 360.0F Then
                                newRotation.Z -= 360.0F
                            End If
                            CType(Me.m_colElement.Item(RangeA), BELSAZO.Instance.BaseInstance).Rotation = newRotation
                        End If
                    End If

                    RangeA -= 1
                    ' Walks backwards from two before the effector to the first element, then
                    ' starts again; with the effector at 4 the order is 2, 1, 2, 1.
                    If RangeA <= 0 Then RangeA = CInt(EFFECTOR_POS - 2)
                End If

                ' The exit test uses the mid_joint and C read at the top of this pass, so the loop
                ' stops once that distance was within 1 unit or after 100 passes.
                tentativi += 1

            Loop While tentativi < 100 And Point3D.Distance(mid_joint, C) > 1.0F

        End Sub


    End Class
End Namespace
