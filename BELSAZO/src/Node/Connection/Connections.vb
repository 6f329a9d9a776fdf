' Defines the Color and Single connection types that nodes use. A Color connection keeps its own
' ColorF value and also owns three Single sub-connections, R, G and B, which can be linked
' separately. Reading the color merges linked channels with stored ones. Writing it pushes the
' three channels down, and editing a channel while none is linked rebuilds the stored color.
' Single is a plain scalar connection with text parsing, change detection and linear
' interpolation.
Namespace Node.Connection

    Public Class Color
        Inherits BaseConnection(Of BELSAZO.Color.ColorF)

#Region "Delcarations"
        Public ReadOnly R As [Single]
        Public ReadOnly G As [Single]
        Public ReadOnly B As [Single]
#End Region

        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)

            R = New [Single](v_Filter)
            G = New [Single](v_Filter)
            B = New [Single](v_Filter)

            ' All three channel events go to one routine, which rebuilds the whole color from the
            ' three channel values.
            AddHandler R.onValueChanged, AddressOf Connections_onValueChanged
            AddHandler G.onValueChanged, AddressOf Connections_onValueChanged
            AddHandler B.onValueChanged, AddressOf Connections_onValueChanged

            m_colSubConnection.Add(R, "R", False)
            m_colSubConnection.Add(G, "G", False)
            m_colSubConnection.Add(B, "B", False)
        End Sub

#Region "Overridables"
        Protected Overrides Sub GetSubConnectionValue(ByRef myValue As BELSAZO.Color.ColorF, ByVal parameter As ConnectionParameter)
            Dim M_R As Boolean = (Not R.LinkedConnection Is Nothing)
            Dim M_G As Boolean = (Not G.LinkedConnection Is Nothing)
            Dim M_B As Boolean = (Not B.LinkedConnection Is Nothing)

            ' Once any channel is linked, the color is assembled channel by channel. For example,
            ' if R is linked and yields 0.2 while unlinked G and B hold 0.5 and 0.1, the result is
            ' ColorF(0.2, 0.5, 0.1).
            If M_R Or M_G Or M_B Then

                Dim R_tmp As Single
                Dim G_tmp As Single
                Dim B_tmp As Single

                If M_R Then
                    R_tmp = R.GetValue(parameter)
                Else
                    R_tmp = R.Value
                End If

                If M_G Then
                    G_tmp = G.GetValue(parameter)
                Else
                    G_tmp = G.Value
                End If

                If M_B Then
                    B_tmp = B.GetValue(parameter)
                Else
                    B_tmp = B.Value
                End If

                myValue = New BELSAZO.Color.ColorF(R_tmp, G_tmp, B_tmp)
            Else
                ' With no channel linked, the stored color is returned unchanged.
                myValue = m_Value

            End If
        End Sub

        Protected Overrides Sub SetSubConnectionValue(ByRef myValue As BELSAZO.Color.ColorF)
            ' The lock makes Connections_onValueChanged skip while the three channels are written
            ' one by one, so m_Value is never rebuilt from a mix of new and old channels.
            m_LockSubValuesRefresh = True

            R.SetValue(myValue.R)
            G.SetValue(myValue.G)
            B.SetValue(myValue.B)

            m_LockSubValuesRefresh = False
        End Sub

        Private Sub Connections_onValueChanged()
            If Not m_LockSubValuesRefresh Then
                ' This rebuild happens only when no channel is linked. With any link present,
                ' GetSubConnectionValue assembles the color at read time instead.
                If R.LinkedConnection Is Nothing And G.LinkedConnection Is Nothing And B.LinkedConnection Is Nothing Then
                    m_Value = New BELSAZO.Color.ColorF(R.Value, G.Value, B.Value)
                End If
            End If
        End Sub
#End Region
    End Class


    Public Class [Single]
        Inherits BaseConnection(Of Single)

        Public Sub New(ByVal v_Filter As BaseNode)
            MyBase.New(v_Filter)
        End Sub

        Public Sub New(ByVal v_Filter As BaseNode, ByVal v_Linkable As Boolean)
            MyBase.New(v_Filter, v_Linkable)
        End Sub

#Region "Overridables"
        ''' <summary>
        ''' A scalar has no sub-connections, so both sub-connection hooks do nothing.
        ''' </summary>
        Protected Overrides Sub GetSubConnectionValue(ByRef myValue As Single, ByVal parameter As ConnectionParameter)
        End Sub

        Protected Overrides Sub SetSubConnectionValue(ByRef myValue As Single)
        End Sub


        Public Overrides Sub SetValueFromString(ByVal Value As String)
            ' Parses with File.FileManager.EngCultureInfo rather than the current culture. Text
            ' that does not parse makes Single.Parse throw.
            SetValue(Single.Parse(Value, File.FileManager.EngCultureInfo))
        End Sub

        Public Overrides Function CheckValues(ByVal oldValue As Single, ByVal newValue As Single) As Boolean
            ' Returns True only when the two values differ; equal values report no change.
            If oldValue = newValue Then
                Return False
            Else
                Return True
            End If
        End Function

        Protected Overrides Function InterpolateValues(ByVal v_ValuePrev As Single, ByVal v_ValueNew As Single, ByVal v_PercentageOfNew As Single) As Single
            ' Linear interpolation: prev 2, new 4 and percentage 0.25 give 2*0.75 + 4*0.25 = 2.5.
            ' A percentage of 0 returns prev, and 1 returns new.
            Return v_ValuePrev * (1.0F - v_PercentageOfNew) + v_ValueNew * v_PercentageOfNew
        End Function
#End Region

    End Class

End Namespace
