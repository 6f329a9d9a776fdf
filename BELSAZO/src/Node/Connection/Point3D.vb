' Connection carrying a Point3D whose X, Y and Z parts are also exposed as Single sub-connections
' that can be linked one by one. While no part is linked, m_Value holds the whole point and the
' parts' change handler rebuilds it from their local values; once any part is linked,
' GetSubConnectionValue assembles the point at read time. SetSubConnectionValue pushes a whole
' point down into the parts. The parameter form of SetValue switches GetValue to reading
' Point3DValue from the parameter it is given.
Imports BELSAZO.XML
Imports BELSAZO.File

Namespace Node.Connection

Public Class Point3D

    Inherits BaseConnection(Of BELSAZO.Point3D)

#Region "Variables"

    ''' <summary>
    ''' Only ever set to True, by the parameter form of SetValue; from then on GetValue returns the
    ''' parameter's Point3DValue instead of the base value.
    ''' </summary>
    Private m_GetValueByParameter As Boolean = False

    Public ReadOnly X As Connection.Single

    Public ReadOnly Y As Connection.Single

    Public ReadOnly Z As Connection.Single

#End Region

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

        ' The parts belong to the same node as this connection, v_Filter, and are registered below
        ' under the names X, Y and Z.
        X = New Connection.Single(v_Filter)
        Y = New Connection.Single(v_Filter)
        Z = New Connection.Single(v_Filter)

        AddHandler X.onValueChanged, AddressOf Connections_onValueChanged
        AddHandler Y.onValueChanged, AddressOf Connections_onValueChanged
        AddHandler Z.onValueChanged, AddressOf Connections_onValueChanged

        m_colSubConnection.Add(X, "X", False)
        m_colSubConnection.Add(Y, "Y", False)
        m_colSubConnection.Add(Z, "Z", False)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As BELSAZO.Point3D, ByVal parameter As ConnectionParameter)

        Dim x_Linked As Boolean = X.LinkedConnection IsNot Nothing
        Dim y_Linked As Boolean = Y.LinkedConnection IsNot Nothing
        Dim z_Linked As Boolean = Z.LinkedConnection IsNot Nothing

        ' Any single link switches to per-part assembly: with X linked and yielding 2, local Y 5
        ' and local Z 0, the result is (2, 5, 0).
        If x_Linked Or y_Linked Or z_Linked Then

            Dim l_Value_X As Single

            If x_Linked Then
                l_Value_X = X.GetValue(parameter)
            Else
                l_Value_X = X.Value
            End If

            Dim l_Value_Y As Single

            If y_Linked Then
                l_Value_Y = Y.GetValue(parameter)
            Else
                l_Value_Y = Y.Value
            End If

            Dim l_Value_Z As Single

            If z_Linked Then
                l_Value_Z = Z.GetValue(parameter)
            Else
                l_Value_Z = Z.Value
            End If

            myValue = New BELSAZO.Point3D(l_Value_X, l_Value_Y, l_Value_Z)

        Else

            myValue = m_Value

        End If

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As BELSAZO.Point3D)

        ' While the flag is set, any onValueChanged raised by the three writes is ignored, so
        ' m_Value is not rebuilt from a new X paired with the old Y and Z.
        m_LockSubValuesRefresh = True

        X.SetValue(myValue.X)
        Y.SetValue(myValue.Y)
        Z.SetValue(myValue.Z)

        m_LockSubValuesRefresh = False

    End Sub

#End Region

#Region "Events"

    Private Sub Connections_onValueChanged()

        If m_LockSubValuesRefresh = False _
            AndAlso (X.LinkedConnection Is Nothing _
            And Y.LinkedConnection Is Nothing _
            And Z.LinkedConnection Is Nothing) Then

            m_Value = New BELSAZO.Point3D(X.Value, Y.Value, Z.Value)

        End If

    End Sub

#End Region

#Region "Accessors"

    ''' <summary>
    ''' parameter must not be Nothing, since its Point3DValue is written before the base call.
    ''' </summary>
    Overrides Sub SetValue(ByVal myValue As BELSAZO.Point3D, ByRef parameter As ConnectionParameter)

        m_GetValueByParameter = True
        parameter.Point3DValue = myValue
        MyBase.SetValue(myValue, parameter)

    End Sub

    Overrides Function GetValue(ByVal parameter As ConnectionParameter) _
        As BELSAZO.Point3D

        If m_GetValueByParameter Then
            Return parameter.Point3DValue
        Else
            Return MyBase.GetValue(parameter)
        End If

    End Function

#End Region

#Region "Animation"

    Public Overrides Function CheckValues(ByVal oldValue As BELSAZO.Point3D, ByVal newValue As BELSAZO.Point3D) As Boolean

        Return oldValue <> newValue

    End Function

    ''' <summary>
    ''' Linear per component with no clamping of v_PercentageOfNew: prev (0, 0, 0), new (10, 20, -4)
    ''' and 0.25 give (2.5, 5, -1); 0 returns prev and 1 returns new.
    ''' </summary>
    Protected Overrides Function InterpolateValues(ByVal v_ValuePrev As BELSAZO.Point3D, ByVal v_ValueNew As BELSAZO.Point3D, ByVal v_PercentageOfNew As Single) As BELSAZO.Point3D

        Return New BELSAZO.Point3D(v_ValuePrev.X * (1.0F - v_PercentageOfNew) + v_ValueNew.X * v_PercentageOfNew,
                                v_ValuePrev.Y * (1.0F - v_PercentageOfNew) + v_ValueNew.Y * v_PercentageOfNew,
                                v_ValuePrev.Z * (1.0F - v_PercentageOfNew) + v_ValueNew.Z * v_PercentageOfNew)

    End Function

#End Region

End Class

End Namespace
