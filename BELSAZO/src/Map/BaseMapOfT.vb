' A typed map takes its value from one input connection of type T, scales it through
' ApplyMapAttributes with the intensity, and caches the result while the input stays unlinked. The
' constructor and Clear both go through Initialize, which registers the connection under the key
' "Connection" and subscribes to its value changes so the map can raise its own change event.
' MapConverter shows a map in property grids as its intensity followed by a source node name or
' input values.
Imports System.ComponentModel

Namespace Map
<TypeConverter(GetType(MapConverter))> _
Public MustInherit Class BaseMap(Of T)
    Inherits BaseMap

    ''' <summary>
    ''' Receives the raw input and m_Intensity; whatever it returns is what Get_Value caches and
    ''' returns.
    ''' </summary>
    Public MustOverride Function ApplyMapAttributes(ByRef OldValue As T, ByVal v_Intensity As Single) As T


    Public Sub New(ByRef r_InConnection As Node.Connection.BaseConnection(Of T))

        Me.Initialize(r_InConnection)

    End Sub

    ''' <summary>
    ''' Remove comes before Add, so a repeat call such as the one from Clear replaces the earlier
    ''' entry under the same key. Both fields point to the same connection, and only the typed one
    ''' is WithEvents.
    ''' </summary>
    Private Sub Initialize(ByRef r_InConnection As Node.Connection.BaseConnection(Of T))

        Try
            r_InConnection.ParentNameSpace = New XML.NameSpace("map", "BELSAZO.Map.Maps")
            m_InConnection = r_InConnection
            m_InConnectionT = r_InConnection

            m_colInConnection.Remove("Connection")
            m_colInConnection.Add(m_InConnection, "Connection", False)

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try

    End Sub

    Public Overridable Overloads Sub Clear(ByRef r_InConnection As Node.Connection.BaseConnection(Of T))

        Try
            ' Base state is cleared first, then the given connection is installed.
            MyBase.Clear()

            Me.Initialize(r_InConnection)

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try

    End Sub

    Private WithEvents m_InConnectionT As Node.Connection.BaseConnection(Of T)

    <Browsable(False)> _
    Public ReadOnly Property InConnection() As Node.Connection.BaseConnection(Of T)
        Get
            Return m_InConnectionT
        End Get
    End Property


    Private m_LastValue As T
    <Browsable(False)> _
    Public ReadOnly Property LastValue() As T
        Get
            Return m_LastValue
        End Get
    End Property

    Public Property NodeValue() As T
        Get
            ' Unlinked, the connection's own Value is used. Linked, its OldValue is returned and
            ' the setter does nothing.
            If m_InConnectionT.LinkedConnection Is Nothing Then
                Return Me.m_InConnectionT.Value
            End If
            Return Me.m_InConnectionT.OldValue
        End Get
        Set(ByVal Value As T)
            If m_InConnectionT.LinkedConnection Is Nothing Then
                Me.m_InConnectionT.Value = Value
            End If
        End Set
    End Property

    Public Shadows Function Get_Value(ByVal r_RenderSession As RenderSession) As T

        ' Once an unlinked input has been evaluated, later calls return the cached value without
        ' touching the session.
        If m_bJustValued Then
            Return m_LastValue
        End If

        ' P, N and V are multiplied by m_Flip before the input is evaluated, and again after it.
        If m_Flip <> Flag3D.False Then
            r_RenderSession.P = r_RenderSession.P * m_Flip
            r_RenderSession.N = r_RenderSession.N * m_Flip
            r_RenderSession.V = r_RenderSession.V * m_Flip
        End If

        Dim v_val As T = Me.m_InConnectionT.GetValue(r_RenderSession)

        v_val = ApplyMapAttributes(v_val, m_Intensity)

        m_LastValue = v_val

        If m_Flip <> Flag3D.False Then
            r_RenderSession.P = r_RenderSession.P * m_Flip
            r_RenderSession.N = r_RenderSession.N * m_Flip
            r_RenderSession.V = r_RenderSession.V * m_Flip
        End If

        ' Only an unlinked input sets the cache flag, since a linked source may give a different
        ' value on the next call.
        If Not Me.m_InConnectionT.ConnectionIsLinked Then
            m_bJustValued = True
        End If

        Return v_val
    End Function

    ''' <summary>
    ''' Same flipping as Get_Value, but without intensity and without the cache check. LastValue,
    ''' which Get_Value returns from its cache, is left as it is.
    ''' </summary>
    Public Function Get_ValueNoIntensity(ByVal r_RenderSession As RenderSession) As T

        If m_Flip <> Flag3D.False Then
            r_RenderSession.P = r_RenderSession.P * m_Flip
            r_RenderSession.N = r_RenderSession.N * m_Flip
            r_RenderSession.V = r_RenderSession.V * m_Flip
        End If

        Dim v_val As T = Me.m_InConnectionT.GetValue(r_RenderSession)

        If m_Flip <> Flag3D.False Then
            r_RenderSession.P = r_RenderSession.P * m_Flip
            r_RenderSession.N = r_RenderSession.N * m_Flip
            r_RenderSession.V = r_RenderSession.V * m_Flip
        End If

        Return v_val
    End Function

    Private Sub m_InConnection_onValueChanged() Handles m_InConnectionT.onValueChanged

        Me.FireMapValueChanged()

    End Sub

End Class


Friend Class MapConverter
    Inherits ExpandableObjectConverter
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object

        ' A linked input is shown as "intensity (node name)"; otherwise the name list comes from
        ' the sub-connection summary.
        If destinationType Is GetType(String) AndAlso TypeOf (value) Is BaseMap Then

            Dim map As BaseMap = value

            If Not map.InConnectionLinked Is Nothing Then
                Return map.Intensity.ToString & " (" & map.InConnectionLinked.Node.Name & ")"
            Else
                Return map.Intensity.ToString & " (" & getSubConnectionNodes(map) & ")"
            End If

        End If

        Return MyBase.ConvertTo(context, culture, value, destinationType)

    End Function

    ''' <summary>
    ''' Example: one sub-connection linked to node Noise and one unlinked with value 0.5 give
    ''' "Noise,0.5". When no sub-connection is linked, the built list is dropped and the input's own
    ''' value is shown instead.
    ''' </summary>
    Private Function getSubConnectionNodes(ByVal myMap As BaseMap) As String
        Dim sResult As String = ""
        Dim found As Boolean = False
        For Each sub_conn As Node.Connection.BaseConnection In myMap.InConnection.SubConnections
            If Not sub_conn.LinkedConnection Is Nothing Then
                sResult &= sub_conn.LinkedConnection.Node.Name & ","
                found = True
            Else
                sResult &= sub_conn.GetValue.ToString & ","
            End If
        Next

        If Not found Then
            sResult = myMap.InConnection.GetValue.ToString
        Else
            sResult = sResult.Substring(0, sResult.Length - 1)
        End If

        Return sResult
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
        ' Reports every destination type as supported; conversions other than to String go to the
        ' base converter.
        Return True
    End Function

End Class
End Namespace
