' Builds a rational bicubic patch surface from 4x4 grids of control points and tessellates it into
' an internal Mesh, which handles intersection, hit testing and drawing. AddShape appends patches,
' growing the control-point and weight arrays by one slice per patch; weights start at 1 and can
' be changed with SetWeight. GetTable fills a cubic Bernstein table for Details sample points.
' RefreshMesh uses that table to evaluate each patch on a Details-by-Details grid, join the
' samples into quads and assign smooth per-triangle normals from GetNormals. Every path that
' changes Details (the property, undo and XML attributes) rebuilds the table; the mesh itself is
' rebuilt by RefreshMesh, called from BuildShape or from the Details setter when auto-refresh is
' on.
Imports System.Drawing.Drawing2D

Namespace Shape

    Public Class Nurbs
        Inherits BaseReturnMesh
        Implements IMeshAttributes
        Implements ITessellation
        Implements Undo.IUndo(Of UndoAction)

#Region "Types"

        ''' <summary>
        ''' Only details is handled by this class's undo methods; name falls through to the base
        ''' class.
        ''' </summary>
        Public Enum UndoAction
            name
            details

        End Enum

#End Region


        ''' <summary>
        ''' Number of patches added; the arrays keep slice 0 allocated even when this is 0.
        ''' </summary>
        Private m_iPatchCount As Integer
        ''' <summary>
        ''' Control points indexed (row, column, patch); AddShape stores CVrc at (r-1, c-1).
        ''' </summary>
        Private m_arCP(3, 3, 0) As Point3D
        Private m_Weights(3, 3, 0) As Single
        ''' <summary>
        ''' Bernstein table indexed (basis 0..3, sample 0..Details-1), built by GetTable.
        ''' </summary>
        Private m_BTable(,) As Single
        ''' <summary>
        ''' Samples per patch direction, always clamped to the range 4..128; the parameterless
        ''' constructor uses 16.
        ''' </summary>
        Protected m_sDetails As Integer

        '********************************************************************
        '*************** Constructors e Destructors Oggetto *****************
        '********************************************************************

        Public Sub New()
            MyClass.New(16)
        End Sub

        Public Sub New(ByVal iDettaglio As Integer)
            MyBase.New()
            m_sDetails = iDettaglio
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                m_Mesh = New Mesh
                ' Clamps the constructor value before the table is sized from it; for example, 2
                ' becomes 4 and 200 becomes 128.
                m_sDetails = Clamp(m_sDetails, 4, 128)
                m_iPatchCount = 0
                m_BoundNative = Nothing
                If Not m_Mesh Is Nothing Then m_Mesh.Clear()
                GetTable(m_sDetails)

                ' Resets both arrays to one empty patch slot; AddShape's ReDim Preserve grows the
                ' last dimension from here, and its first call reuses slot 0.
                ReDim m_arCP(3, 3, 0)
                ReDim m_Weights(3, 3, 0)
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub


        '********************************************************************
        '********************** Proprieta Tessellation **********************
        '********************************************************************

        Public Property Details() As Integer Implements ITessellation.Details
            Get
                Return m_sDetails
            End Get
            Set(ByVal Value As Integer)
                ' The value is clamped and the table regenerated between opening and closing the
                ' undo action. The mesh is only rebuilt here when auto-refresh is on; otherwise it
                ' keeps the old tessellation until RefreshMesh runs.
                Dim id As Integer = PushActionStart(Nurbs.UndoAction.details)
                m_sDetails = Clamp(Value, 4, 128)

                GetTable(m_sDetails)

                PushActionEnd(id)
                If m_bAutoRefresh = True Then RefreshMesh()
            End Set
        End Property

        Public ReadOnly Property PoligonsCount() As Integer Implements IMeshAttributes.PoligonsCount
            Get
                ' Calls Refresh(True) first when patches or weights have changed since
                ' FinishCompute, then reports the internal mesh's count.
                If m_bFinishComputed = False Then Refresh(True)
                If m_Mesh Is Nothing Then
                    Return 0
                Else
                    Return m_Mesh.PoligonsCount
                End If
            End Get
        End Property

        Public ReadOnly Property VerticesCount() As Integer Implements IMeshAttributes.VerticesCount
            Get
                If m_bFinishComputed = False Then Refresh(True)
                If m_Mesh Is Nothing Then
                    Return 0
                Else
                    Return m_Mesh.VerticesCount
                End If
            End Get
        End Property


        '********************************************************************
        '************* Proprieta Shape, Controlli e Metodi Shape ************
        '********************************************************************
        Public Sub SetWeight(ByVal indexPatch As Integer, ByVal indexCV As Integer, ByVal sWeight As Single)
            ' Control-vertex index 0..15 splits into ki = index Mod 4 and kj = index \ 4; for
            ' example, 6 gives ki 2 and kj 1.
            Dim ki As Integer = indexCV Mod 4
            Dim kj As Integer = indexCV \ 4 'le parti fratte sono castrate, per cui due interi nella divisione danno intero
            m_Weights(ki, kj, indexPatch) = sWeight

            ' Only marks the shape as not computed; the tessellation is not rebuilt here.
            m_bFinishComputed = False
        End Sub

        Public Sub AddShape(ByVal CV11 As Point3D, ByVal CV12 As Point3D, ByVal CV13 As Point3D, ByVal CV14 As Point3D, _
                       ByVal CV21 As Point3D, ByVal CV22 As Point3D, ByVal CV23 As Point3D, ByVal CV24 As Point3D, _
                       ByVal CV31 As Point3D, ByVal CV32 As Point3D, ByVal CV33 As Point3D, ByVal CV34 As Point3D, _
                       ByVal CV41 As Point3D, ByVal CV42 As Point3D, ByVal CV43 As Point3D, ByVal CV44 As Point3D)

            ' Takes the next patch index and grows the last dimension of both arrays, keeping
            ' earlier patches.
            Dim PatchIndex As Integer = m_iPatchCount : m_iPatchCount += 1
            ReDim Preserve m_Weights(3, 3, PatchIndex)
            For ki As Integer = 0 To 3
                For kj As Integer = 0 To 3
                    ' New patches start with all weights 1, which evaluates as a plain Bézier
                    ' patch.
                    m_Weights(ki, kj, PatchIndex) = 1
                Next kj
            Next ki
            ReDim Preserve m_arCP(3, 3, PatchIndex)

            m_arCP(0, 0, PatchIndex) = CV11 : m_arCP(0, 1, PatchIndex) = CV12 : m_arCP(0, 2, PatchIndex) = CV13 : m_arCP(0, 3, PatchIndex) = CV14
            m_arCP(1, 0, PatchIndex) = CV21 : m_arCP(1, 1, PatchIndex) = CV22 : m_arCP(1, 2, PatchIndex) = CV23 : m_arCP(1, 3, PatchIndex) = CV24
            m_arCP(2, 0, PatchIndex) = CV31 : m_arCP(2, 1, PatchIndex) = CV32 : m_arCP(2, 2, PatchIndex) = CV33 : m_arCP(2, 3, PatchIndex) = CV34
            m_arCP(3, 0, PatchIndex) = CV41 : m_arCP(3, 1, PatchIndex) = CV42 : m_arCP(3, 2, PatchIndex) = CV43 : m_arCP(3, 3, PatchIndex) = CV44

            ' The native bound grows to contain all 16 control points. With positive weights the
            ' patch lies inside their convex hull, so this box encloses it.
            For ki As Integer = 0 To 3
                For kj As Integer = 0 To 3
                    m_BoundNative.AddPoint(m_arCP(ki, kj, PatchIndex))
                Next kj
            Next ki

            m_bFinishComputed = False
        End Sub

        ''' <summary>
        ''' Only sets the computed flag; tessellation is done by RefreshMesh.
        ''' </summary>
        Public Overrides Sub FinishCompute()
            If Not m_bFinishComputed Then
                m_bFinishComputed = True
            End If
        End Sub


        Public Overrides Function Get_IntersectRay(ByVal objInstance As Instance.BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As Scene.RT_Parameters) As IntersectionPoint

            Return m_Mesh.Get_IntersectRay(objInstance, v_RTRay, RTParameters)
        End Function

        ''' <summary>
        ''' Passes the internal mesh to its own GetPrecalcInstance as the shape, so precalculation
        ''' works on the tessellated polygons and the v_Shape argument is not used.
        ''' </summary>
        Public Overrides Function GetPrecalcInstance(ByVal v_Instance As Instance.BaseInstance, ByVal v_Shape As Shape.BaseShape) As Precalc.BasePrecalc
            Return m_Mesh.GetPrecalcInstance(v_Instance, m_Mesh)
        End Function


        Public Overrides ReadOnly Property Bound2D() As BoundingBox
            Get
                Return m_Mesh.Bound2D
            End Get
        End Property

        Public Overloads Overrides Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera) As Single
            Return m_Mesh.HitTest(X, Y, objInstance, objCamera)
        End Function


        Public Overrides Sub Gouraud(ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)
            m_Mesh.Gouraud(objInstance, objCamera, objViewPort, colLights)
        End Sub

        Public Overloads Overrides Sub Phong(ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera, ByRef objViewPort As Viewport, ByRef colLights() As Instance.Light)
            m_Mesh.Phong(objInstance, objCamera, objViewPort, colLights)
        End Sub

        Public Overrides Sub WireFrame(ByRef objInstance As Instance.BaseInstance, ByRef objCamera As Instance.BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As GraphicsPath = Nothing)
            m_Mesh.WireFrame(objInstance, objCamera, objViewPort, GP)
        End Sub

        ''' <summary>
        ''' Shifts the control points and the native bound together; the existing tessellation is
        ''' not rebuilt here.
        ''' </summary>
        Public Overrides Sub Translate(ByVal ShiftValue As Point3D)
            For kHM As Integer = 0 To m_iPatchCount - 1
                For ki As Integer = 0 To 3
                    For kj As Integer = 0 To 3
                        m_arCP(ki, kj, kHM) += ShiftValue
                    Next kj
                Next ki
            Next kHM
            m_BoundNative.Translate(ShiftValue)

            Fire_UpdateEvent()
        End Sub

        Public Overrides Sub BuildShape()
            RefreshMesh()

        End Sub


        ''' <summary>
        ''' Discards the current tessellation and rebuilds every patch from the current control
        ''' points, weights and table.
        ''' </summary>
        Public Sub RefreshMesh()
            Dim ki As Integer, kj As Integer
            Dim PasoK As Integer, PasoJ As Integer
            Dim PosNew As Point3D
            Dim FactorTotal As Single, Factor As Single, SumFactors As Single
            Dim PosO As Integer
            Dim PosF As Integer
            Dim PosFA As Integer
            Dim BaseVertexHM As Integer = 0


            m_Mesh.Clear()

            ' One vertex and one normal per grid sample, so patches times Details squared; for
            ' example, 2 patches at 16 give 512.
            Dim NumVertexs As Integer = m_iPatchCount * m_sDetails * m_sDetails
            Dim Normals(NumVertexs - 1) As Point3D
            Dim IndexNormale As Integer = -1

            For kHM As Integer = 0 To m_iPatchCount - 1
                'costruizione dei vertici
                For ki = 0 To m_sDetails - 1
                    ' kj varies fastest, so sample (ki, kj) gets index ki*Details + kj within its
                    ' patch. Normals is filled in the same order as the mesh vertices.
                    For kj = 0 To m_sDetails - 1
                        PosNew = New Point3D(0, 0, 0)
                        FactorTotal = 0
                        For PasoK = 0 To 3
                            For PasoJ = 0 To 3
                                ' Rational evaluation: each control point is weighted by
                                ' Bu(ki)·Bv(kj)·w, and the sum is divided by the total factor.
                                ' With all weights 1 the Bernstein products sum to 1, giving the
                                ' plain Bézier point.
                                Factor = m_BTable(PasoK, ki) * m_BTable(PasoJ, kj) * m_Weights(PasoK, PasoJ, kHM)
                                PosNew += m_arCP(PasoK, PasoJ, kHM) * Factor
                                FactorTotal += Factor
                            Next PasoJ
                        Next PasoK

                        SumFactors = 1 / FactorTotal
                        PosNew *= SumFactors
                        m_Mesh.Add_Vertex(PosNew.X, PosNew.Y, PosNew.Z)

                        IndexNormale += 1
                        Normals(IndexNormale) = GetNormals(ki, kj, kHM)
                    Next kj
                Next ki

                'costruizione delle facce  poligonali
                Dim StartIndex As Integer = -1
                ' StartIndex restarts at -1 for each patch and counts quads; adding kj - 1 skips
                ' the last grid column so that PosFA lands one grid row before PosF. With Details
                ' 4 the first quads are (0,1,5,4), (1,2,6,5), (2,3,7,6), then (4,5,9,8).
                For kj = 1 To m_sDetails - 1
                    PosO = kj * m_sDetails
                    For ki = 1 To m_sDetails - 1
                        StartIndex += 1
                        PosF = PosO + ki
                        PosFA = StartIndex + (kj - 1)
                        Me.m_Mesh.Add_Poligon4Edge(PosFA + BaseVertexHM, PosFA + 1 + BaseVertexHM, PosF + BaseVertexHM, PosF - 1 + BaseVertexHM)

                    Next ki
                Next kj
                ' Offsets the next patch's indices past all vertices added so far; each patch
                ' contributes (Details-1) squared quads.
                BaseVertexHM = m_Mesh.VerticesCount
            Next kHM

            '***************************************************************************
            '********************* Calcolo Normali Trinagolo ***************************
            '***************************************************************************
            Me.m_Mesh.Get_Surface(0, -1)

            ' Normals is indexed by each triangle's vertex indices, which works because vertices
            ' and normals were appended in the same global order.
            Dim PoliEdge As Mesh.Poly3Edge() = Me.m_Mesh.GetArrayPoly3Edge

            With Me.m_Mesh
                For ki = 0 To .PoligonsCount - 1
                    .SetSmoothPoligonNormals(ki, Normals(PoliEdge(ki).IVA), Normals(PoliEdge(ki).IVB), Normals(PoliEdge(ki).IVC))
                Next ki
            End With

            Fire_UpdateEvent()
        End Sub

        Private Sub GetTable(ByVal steps As Integer)
            ' Samples u evenly on [0, 1]; steps 4 gives u = 0, 1/3, 2/3, 1, the last reached by
            ' repeated addition. Row r holds the cubic Bernstein weight of control point r; for
            ' example, u = 1/3 gives 8/27, 12/27, 6/27 and 1/27, which sum to 1.
            Dim StepIncr As Single = 1 / (steps - 1)
            Dim X As Single = 0
            Dim USquare As Single, UCube As Single, InvU As Single, InvUSquare As Single
            ReDim m_BTable(3, steps - 1)

            For i As Integer = 1 To steps
                USquare = X * X
                UCube = USquare * X
                InvU = 1 - X
                InvUSquare = InvU * InvU

                m_BTable(0, i - 1) = InvU * InvUSquare
                m_BTable(1, i - 1) = 3 * X * InvUSquare
                m_BTable(2, i - 1) = 3 * USquare * InvU
                m_BTable(3, i - 1) = UCube
                X += StepIncr
            Next i

        End Sub

        ''' <summary>
        ''' Computes a normal at sample (iU, iV) of patch iP from two tangent sums, each built from
        ''' differences of neighbouring control points weighted by table entries.
        ''' </summary>
        Private Function GetNormals(ByVal iU As Integer, ByVal iV As Integer, ByVal iP As Integer) As Point3D
            Dim NormU As Point3D = New Point3D()
            Dim NormV As Point3D
            Dim NormR As Point3D

            ' Calculate the first part of the U derivative
            For i As Integer = 0 To 3
                ' U-tangent sum: differences along the second control-point index, weighted by
                ' basis rows 0..2 at iV. At the last iV sample the row-3 term is also added.
                For j As Integer = 0 To 2
                    NormU += m_BTable(i, iU) * m_BTable(j, iV) * (m_arCP(i, j + 1, iP) - _
                            m_arCP(i, j, iP))
                Next j
            Next i

            ' If it is the last row then add the final section in
            If iV = m_sDetails - 1 Then
                For i As Integer = 0 To 3
                    NormU += m_BTable(i, iU) * m_BTable(3, iV) * (m_arCP(i, 3, iP) - _
                            m_arCP(i, 2, iP))
                Next i

            End If

            ' Multiply by 2 ***Required
            NormU *= 2
            ' Initiate the V derivative
            NormV = New Point3D()
            'u, V, Patch
            ' Calculate the first part of the V derivative
            For i As Integer = 0 To 2
                For j As Integer = 0 To 3
                    ' V-tangent sum: differences along the first control-point index, weighted by
                    ' basis rows 0..2 at iU, with the row-3 term added at the last iU sample.
                    NormV += m_BTable(i, iU) * m_BTable(j, iV) * (m_arCP(i + 1, j, iP) - _
                            m_arCP(i, j, iP))
                Next j
            Next i

            ' If it is the last row then add the final section in
            If iU = m_sDetails - 1 Then
                For j As Integer = 0 To 3
                    NormV += m_BTable(3, iU) * m_BTable(j, iV) * (m_arCP(3, j, iP) - _
                            m_arCP(2, j, iP))
                Next j
            End If

            ' Multiply by 2 ***Required
            NormV *= 2
            ' Get the cross product to get the complete normal
            NormR = NormU * NormV
            ' The cross product is reversed and scaled to unit length before RefreshMesh uses it
            ' as a smooth vertex normal.
            NormR.Invert()
            NormR.Normalize()
            Return NormR
        End Function


#Region "Undo Functions"

        ''' <summary>
        ''' Exposes the base PushActionStart through the typed IUndo interface.
        ''' </summary>
        Public Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements BELSAZO.Undo.IUndo(Of UndoAction).PushActionStart

            Return MyBase.PushActionStart(v_UndoAction)
        End Function


        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Dim v_UndoAction As UndoAction = r_UndoValue.ActionEnum

            Select Case v_UndoAction
                Case UndoAction.details
                    ' Restores through the Details setter, so the value is clamped, the table
                    ' rebuilt and the mesh refreshed when auto-refresh is on.
                    Me.Details = Integer.Parse(r_UndoValue.Value)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As BELSAZO.Undo.UndoValue
            Dim v_UndoValue As Undo.UndoValue = New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            Dim UndoEnumInstance As UndoAction = CType(v_UndoAction, UndoAction)

            Select Case UndoEnumInstance
                Case UndoAction.details
                    ' Stores the current detail as text, which PopUndo parses back; other actions
                    ' are handled by the base class.
                    v_UndoValue.Value = Me.m_sDetails.ToString()
                    v_UndoValue.Description = "Details '" & Me.m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select
            Return v_UndoValue
        End Function

        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

            Dim v_SchemaType As XML.SchemaType
            Dim v_InnerSchemaType As XML.SchemaType

            ' Registers two schema descriptions for this type. Version 1.1 uses the 1.1 base-shape
            ' and 2.0 maps schemas; version 1.0, under PlugIns, uses the 1.0 base-shape schema and
            ' no maps schema.
            v_SchemaType = New XML.SchemaType("BELSAZO.Shape.Nurbs", "Schemas/BELSAZO.Shape.Nurbs.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "")
            v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "sh") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            Schemas.Add(v_SchemaType)


            v_SchemaType = New XML.SchemaType("BELSAZO.Shape.Nurbs", "PlugIns/Schemas/BELSAZO.Shape.Nurbs.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "")
            v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            v_InnerSchemaType = New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "") : v_SchemaType.InnerSchemas.Add(v_InnerSchemaType)
            Schemas.Add(v_SchemaType)

        End Sub


        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' Formats the detail count with FileManager.EngCultureInfo rather than the current
            ' culture.
            Attributes.Add(New XML.Attribute("details", m_sDetails.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Clamped like the setter, and the table rebuilt before the base attributes are read.
            ' This bypasses the Details setter, so no undo action is recorded and the mesh is not
            ' rebuilt.
            Me.m_sDetails = Clamp(Integer.Parse(Attributes.Read("details", True)), 4, 128)
            GetTable(Me.m_sDetails)
            MyBase.ReadAttributes(Attributes)
        End Sub
#End Region

    End Class

End Namespace
