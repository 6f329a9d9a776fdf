Namespace Shape.Primitive

    ''' <summary>
    ''' Geodesic sphere: every face of a base solid is split into Details rows (Details squared
    ''' triangles) and each point is moved onto the sphere of the given radius. Details 1 is the
    ''' base solid itself.
    ''' </summary>
    Public Class GeoSphere
        Inherits BaseTessellation

        ''' <summary>
        ''' The base solid. The names are stored in files and undo values.
        ''' </summary>
        Public Enum GeoEnum
            Tetra
            Octa
            Icosa
        End Enum

        Private m_Radius As Single
        Private m_GeoType As GeoEnum

#Region "New"
        Public Sub New(ByVal v_Details As Integer, ByVal v_GeoType As GeoEnum)
            Me.New(v_Details, 2000, v_GeoType)
        End Sub

        Public Sub New(ByVal v_Details As Integer, ByVal v_Radius As Single, ByVal v_GeoType As GeoEnum)
            MyBase.New(v_Details)
            m_Radius = v_Radius
            m_GeoType = v_GeoType
            Refresh(True)
        End Sub
#End Region

#Region "Properties"
        Public Property Radius() As Single
            Get
                Return m_Radius
            End Get
            Set(ByVal Value As Single)
                m_Radius = Value
                If m_bAutoRefresh Then Refresh(True)
            End Set
        End Property

        Public Property GeoType() As GeoEnum
            Get
                Return m_GeoType
            End Get
            Set(ByVal Value As GeoEnum)
                m_GeoType = Value
                If m_bAutoRefresh Then Refresh(True)
            End Set
        End Property
#End Region

        Public Overrides Sub BuildShape()
            ' Base vertices as x, y, z triples and faces as index triples, each face
            ' counter-clockwise seen from outside, as the other primitives wind them.
            Dim V() As Single
            Dim F() As Integer
            Select Case m_GeoType
                Case GeoEnum.Tetra
                    V = {1, 1, 1, 1, -1, -1, -1, 1, -1, -1, -1, 1}
                    F = {0, 1, 2, 0, 3, 1, 0, 2, 3, 1, 3, 2}
                Case GeoEnum.Octa
                    V = {1, 0, 0, -1, 0, 0, 0, 1, 0, 0, -1, 0, 0, 0, 1, 0, 0, -1}
                    F = {4, 0, 2, 4, 2, 1, 4, 1, 3, 4, 3, 0, 5, 2, 0, 5, 1, 2, 5, 3, 1, 5, 0, 3}
                Case Else
                    Dim t As Single = CSng((1 + Math.Sqrt(5)) / 2)
                    V = {-1, t, 0, 1, t, 0, -1, -t, 0, 1, -t, 0, 0, -1, t, 0, 1, t, 0, -1, -t, 0, 1, -t, t, 0, -1, t, 0, 1, -t, 0, -1, -t, 0, 1}
                    F = {0, 11, 5, 0, 5, 1, 0, 1, 7, 0, 7, 10, 0, 10, 11, 1, 5, 9, 5, 11, 4, 11, 10, 2, 10, 7, 6, 7, 1, 8,
                         3, 9, 4, 3, 4, 2, 3, 2, 6, 3, 6, 8, 3, 8, 9, 4, 9, 5, 2, 4, 11, 6, 2, 10, 8, 6, 7, 9, 8, 1}
            End Select

            Dim n As Integer = Math.Max(m_Details, 1)
            Dim Index As New Dictionary(Of String, Integer)
            Dim Grid(n, n) As Integer

            For k As Integer = 0 To F.Length - 1 Step 3
                ' Grid(i, j) is A + i/n (B - A) + j/n (C - A).
                For i As Integer = 0 To n
                    For j As Integer = 0 To n - i
                        Grid(i, j) = GetVertex(Index, V, F(k), n - i - j, F(k + 1), i, F(k + 2), j, n)
                    Next
                Next
                For i As Integer = 0 To n - 1
                    For j As Integer = 0 To n - 1 - i
                        Add_Poligon(Grid(i, j), Grid(i + 1, j), Grid(i, j + 1))
                        If i + j < n - 1 Then Add_Poligon(Grid(i + 1, j), Grid(i + 1, j + 1), Grid(i, j + 1))
                    Next
                Next
            Next

            Get_Surface(0, -1)
        End Sub

        ''' <summary>
        ''' A point is named by the weights of the base vertices, so a point on an edge or corner
        ''' shared by several faces is added once and the smooth normals join there.
        ''' </summary>
        Private Function GetVertex(ByVal Index As Dictionary(Of String, Integer), ByVal V() As Single,
                                   ByVal a As Integer, ByVal wa As Integer, ByVal b As Integer, ByVal wb As Integer,
                                   ByVal c As Integer, ByVal wc As Integer, ByVal n As Integer) As Integer
            Dim W(V.Length \ 3 - 1) As Integer
            W(a) += wa : W(b) += wb : W(c) += wc
            Dim Key As String = String.Join(",", W)
            Dim Result As Integer
            If Index.TryGetValue(Key, Result) Then Return Result

            Dim X As Single = (V(a * 3) * wa + V(b * 3) * wb + V(c * 3) * wc) / n
            Dim Y As Single = (V(a * 3 + 1) * wa + V(b * 3 + 1) * wb + V(c * 3 + 1) * wc) / n
            Dim Z As Single = (V(a * 3 + 2) * wa + V(b * 3 + 2) * wb + V(c * 3 + 2) * wc) / n
            Dim k As Single = CSng(m_Radius / Math.Sqrt(X * X + Y * Y + Z * Z))
            Add_Vertex(X * k, Y * k, Z * k)

            Result = Index.Count
            Index.Add(Key, Result)
            Return Result
        End Function

    End Class

End Namespace
