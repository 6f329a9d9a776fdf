' Two-dimensional counterpart of the Point3D connection: a PointF2D whose X and Y parts are Single
' sub-connections that can be linked separately. Unlinked, m_Value is kept in step with the parts
' by the change handler; with any part linked, the point is assembled when read. The parameter
' form of SetValue makes later reads come from PointF2DValue on the parameter passed in.
Imports BELSAZO.XML
Imports BELSAZO.File

Namespace Node.Connection

Public Class PointF2D

    Inherits BaseConnection(Of BELSAZO.PointF2D)

#Region "Variables"

    ''' <summary>
    ''' Set to True only by the parameter form of SetValue, after which GetValue no longer consults
    ''' the base value.
    ''' </summary>
    Private m_GetValueByParameter As Boolean = False

    Public ReadOnly X As Connection.Single

    Public ReadOnly Y As Connection.Single

#End Region

#Region "Initialize/Dispose"

    Public Sub New(ByVal v_Filter As BaseNode)

        MyBase.New(v_Filter)

        X = New Connection.Single(v_Filter)
        Y = New Connection.Single(v_Filter)

        AddHandler X.onValueChanged, AddressOf Connections_onValueChanged
        AddHandler Y.onValueChanged, AddressOf Connections_onValueChanged

        m_colSubConnection.Add(X, "X", False)
        m_colSubConnection.Add(Y, "Y", False)

    End Sub

#End Region

#Region "Elaborations"

    Protected Overrides Sub GetSubConnectionValue(ByRef myValue As BELSAZO.PointF2D, ByVal parameter As ConnectionParameter)

        Dim x_Linked As Boolean = X.LinkedConnection IsNot Nothing
        Dim y_Linked As Boolean = Y.LinkedConnection IsNot Nothing

        ' For example, Y linked and yielding 3 with local X 1.5 gives (1.5, 3).
        If x_Linked Or y_Linked Then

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

            myValue = New BELSAZO.PointF2D(l_Value_X, l_Value_Y)

        Else

            myValue = m_Value

        End If

    End Sub

    Protected Overrides Sub SetSubConnectionValue(ByRef myValue As BELSAZO.PointF2D)

        ' Locking keeps Connections_onValueChanged from rebuilding m_Value between the X and Y
        ' writes.
        m_LockSubValuesRefresh = True

        X.SetValue(myValue.X)
        Y.SetValue(myValue.Y)

        m_LockSubValuesRefresh = False

    End Sub

#End Region

#Region "Events"

    Private Sub Connections_onValueChanged()

        ' m_Value is rebuilt only when unlocked and neither part is linked; a linked part's value
        ' is known only at read time.
        If m_LockSubValuesRefresh = False _
            AndAlso (X.LinkedConnection Is Nothing _
            And Y.LinkedConnection Is Nothing) Then

            m_Value = New BELSAZO.PointF2D(X.Value, Y.Value)

        End If

    End Sub

#End Region

#Region "Accessors"

    Overrides Sub SetValue(ByVal myValue As BELSAZO.PointF2D, ByRef parameter As ConnectionParameter)

        m_GetValueByParameter = True
        parameter.PointF2DValue = myValue
        MyBase.SetValue(myValue, parameter)

    End Sub

    Overrides Function GetValue(ByVal parameter As ConnectionParameter) _
        As BELSAZO.PointF2D

        If m_GetValueByParameter Then
            Return parameter.PointF2DValue
        Else
            Return MyBase.GetValue(parameter)
        End If

    End Function

#End Region


End Class

End Namespace
