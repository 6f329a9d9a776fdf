' Builds and maintains a cylinder mesh whose top and bottom radii can differ, so the sides may
' taper like a cone. Its top radius, bottom radius and height are editable, undoable and saved as
' XML attributes. The full constructor calls Refresh(True), and so does each dimension setter when
' m_bAutoRefresh is True. BuildShape passes the tessellation counts and radii to BuildCylinder,
' which fills a flat vertex array and a flat count-prefixed polygon array. Each setter wraps its
' field write in PushActionStart/PushActionEnd; PushUndo records values as English-culture
' strings, and PopUndo parses them back through the same properties.
Imports System.ComponentModel
Imports BELSAZO.Convert.Singles
Imports BELSAZO.File
Imports BELSAZO.Map
Imports BELSAZO.Node
Imports BELSAZO.Render
Imports BELSAZO.Shape
Imports BELSAZO.XML
Imports Geom = BELSAZO.MathGeom

Namespace Shape.Primitive
    Public Class Cylinder
        Inherits BaseUVTessellation
        Implements Undo.IUndo(Of Cylinder.UndoAction)
#Region "Enum"
        ''' <summary>
        ''' Undo keys for this shape. Any value not matched in PushUndo or PopUndo is passed to the
        ''' base class.
        ''' </summary>
        Public Enum UndoAction
            <Description("Name")> name
            <Description("Details")> details
            <Description("UV Details")> uvdetails
            ''' <summary>
            ''' The explicit values 10 to 12 keep the cylinder keys apart from the first three
            ''' members, which take 0, 1 and 2.
            ''' </summary>
            <Description("Base Down Radius")> basedown = 10
            <Description("Base Up Radius")> baseup = 11
            <Description("Height")> height = 12
        End Enum
#End Region 'Enum
#Region "Variables"
        ''' <summary>
        ''' m_BaseUp is the radius of the end built at y = -2 * m_Height, and m_BaseDown is the
        ''' radius of the end built at y = 0, both before Center runs.
        ''' </summary>
        Private m_BaseUp As Single
        Private m_BaseDown As Single
        ''' <summary>
        ''' Half the span along y: BuildCylinder places the two ends 2 * m_Height apart.
        ''' </summary>
        Private m_Height As Single
#End Region 'Variables
#Region "Constructors"
        ''' <summary>
        ''' Default shape: 32 steps around, 1 ring, and 2000 for both radii and the height.
        ''' </summary>
        Public Sub New()
            Me.New(New UVTessellation(32, 1), 2000, 2000, 2000)
        End Sub

        ''' <summary>
        ''' Uses the same count for the around and along directions, for example 8 gives an 8 x 8
        ''' tessellation.
        ''' </summary>
        Public Sub New(v_Details As Integer)
            Me.New(New UVTessellation(v_Details, v_Details), 2000, 2000, 2000)
        End Sub

        Public Sub New(v_Details As UVTessellation)
            Me.New(v_Details, 2000, 2000, 2000)
        End Sub

        Public Sub New(v_Details As UVTessellation, v_BaseUp As Single, v_BaseDown As Single)
            Me.New(v_Details, v_BaseUp, v_BaseDown, 2000)
        End Sub

        ''' <summary>
        ''' The fields must be set before Refresh(True), because the build reads m_BaseUp,
        ''' m_BaseDown and m_Height directly.
        ''' </summary>
        Public Sub New(v_Details As UVTessellation, v_BaseUp As Single, v_BaseDown As Single, v_Height As Single)
            MyBase.New(v_Details)
            m_BaseUp = v_BaseUp
            m_BaseDown = v_BaseDown
            m_Height = v_Height
            Refresh(True)
        End Sub
#End Region 'Constructors
#Region "Properties"
        ''' <summary>
        ''' DefaultValue is only designer and serializer metadata; it matches the constructor
        ''' default of 2000 but assigns nothing.
        ''' </summary>
        <DefaultValue(2000.0F)>
        Public Property BaseUp As Single
            Get
                Return m_BaseUp
            End Get

            Set(value As Single)
                ' The undo start is pushed before the field changes, so the entry pairs with the
                ' value held at that moment; the rebuild happens last, and only when auto refresh
                ' is on.
                Dim undoIndex As Integer = PushActionStart(UndoAction.baseup)
                m_BaseUp = value
                PushActionEnd(undoIndex)
                If Me.m_bAutoRefresh = True Then Refresh(True)
            End Set
        End Property

        <DefaultValue(2000.0F)>
        Public Property BaseDown As Single
            Get
                Return m_BaseDown
            End Get

            Set(value As Single)
                Dim undoIndex As Integer = PushActionStart(UndoAction.basedown)
                m_BaseDown = value
                PushActionEnd(undoIndex)
                If Me.m_bAutoRefresh = True Then Refresh(True)
            End Set
        End Property
        <DefaultValue(2000.0F)>
        Public Property Height As Single
            Get
                Return m_Height
            End Get
            Set(value As Single)
                Dim undoIndex As Integer = PushActionStart(UndoAction.height)
                m_Height = value
                PushActionEnd(undoIndex)
                If Me.m_bAutoRefresh = True Then Refresh(True)
            End Set
        End Property
#End Region
#Region "Public"
#Region "Render"
        ''' <summary>
        ''' Always returns a new default cylinder (32 x 1, all dimensions 2000), whatever this
        ''' instance's dimensions are.
        ''' </summary>
        Public Overrides Function getSemplifyShape() As Mesh
            Return New Primitive.Cylinder()
        End Function
        Public Overrides Function getSemplifyPolygonCount() As Integer
            Return 256
        End Function
#End Region 'Render
        Public Overrides Sub BuildShape()
            ' DetailsU goes through QuickMax with 3 before use. DetailsV is passed as is and is
            ' used as a divisor for the radius and height steps.
            BuildCylinder(CInt(QuickMax(Me.m_UVDetails.DetailsU, 3)), Me.m_UVDetails.DetailsV, m_BaseUp, m_BaseDown)
        End Sub
#Region "Undo"
        ''' <summary>
        ''' Converts the typed key to [Enum] and forwards it to the base overload, so callers can
        ''' pass UndoAction values directly.
        ''' </summary>
        Public Overloads Function PushActionStart(v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            Return PushActionStart(CType(v_UndoAction, [Enum]))
        End Function

        ''' <summary>
        ''' Restores a stored value by parsing it with the same culture that PushUndo used to write
        ''' it.
        ''' </summary>
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.basedown
                    ' The value is assigned through the property, not the field, so the setter's
                    ' undo bracketing and auto refresh run for the restored value as well.
                    Me.BaseDown = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case UndoAction.baseup
                    Me.BaseUp = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case UndoAction.height
                    Me.Height = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        ''' <summary>
        ''' Records the current value of the requested dimension, formatted with
        ''' FileManager.EngCultureInfo, and a description that includes the shape's name.
        ''' </summary>
        Protected Overrides Function PushUndo(v_UndoAction As [Enum]) As Undo.UndoValue

            ' The UndoValue is created for every key, but the Case Else branch discards it and
            ' returns the base class's result.
            Dim dummyImportTextures As Undo.UndoValue = New Undo.UndoValue(GetType(UndoAction), v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.basedown
                    dummyImportTextures.Value = Me.m_BaseDown.ToString(FileManager.EngCultureInfo)
                    dummyImportTextures.Description = "Base Down Radius '" & Me.m_Name & "'"
                    Return dummyImportTextures
                Case UndoAction.baseup
                    dummyImportTextures.Value = Me.m_BaseUp.ToString(FileManager.EngCultureInfo)
                    dummyImportTextures.Description = "Base Up Radius '" & Me.m_Name & "'"
                    Return dummyImportTextures
                Case UndoAction.height
                    dummyImportTextures.Value = Me.m_Height.ToString(FileManager.EngCultureInfo)
                    dummyImportTextures.Description = "Height '" & Me.m_Name & "'"
                    Return dummyImportTextures
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

        End Function

#End Region 'Undo
#Region "Xml"
        ''' <summary>
        ''' Registers two schema sets for this type, v1.1 first and then v1.0. Each set lists the
        ''' schemas of the base classes it builds on.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of SchemaType))
            Dim dummyMainSchema As SchemaType

            dummyMainSchema = New SchemaType("BELSAZO.Shape.Primitive.Cylinder", "Schemas/BELSAZO.Shape.Primitive.Cylinder.v1.1.xsd", Resources.Schemas.ResourceManager, CSng(1.1), "")
            dummyMainSchema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            ' Only the v1.1 set uses the "sh" prefix for BaseShape and includes the Maps v2.0
            ' schema.
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "sh"))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
            Schemas.Add(dummyMainSchema)

            ' The v1.0 set pairs the cylinder schema with the v1.0 base schemas and has no Maps
            ' entry.
            dummyMainSchema = New SchemaType("BELSAZO.Shape.Primitive.Cylinder", "Schemas/BELSAZO.Shape.Primitive.Cylinder.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), "")
            dummyMainSchema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            dummyMainSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, CSng(1.0), ""))
            Schemas.Add(dummyMainSchema)
        End Sub

        ''' <summary>
        ''' The base attributes are written first, then the three dimensions as invariant-style
        ''' English strings, so a file reads back the same on any system locale.
        ''' </summary>
        Public Overrides Sub WriteAttributes(ByRef Attributes As Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New XML.Attribute("baseup", m_BaseUp.ToString(FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("basedown", m_BaseDown.ToString(FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("height", m_Height.ToString(FileManager.EngCultureInfo)))
        End Sub

        ''' <summary>
        ''' An attribute that is missing leaves its field unchanged, for example at 2000 from the
        ''' default constructor. Fields are written directly, so no undo entry or refresh happens
        ''' here.
        ''' </summary>
        Public Overrides Sub ReadAttributes(ByRef Attributes As Attributes)
            MyBase.ReadAttributes(Attributes)
            Dim dummyString As String

            dummyString = Attributes.Read("baseup", False)
            If dummyString IsNot Nothing Then m_BaseUp = Single.Parse(dummyString, FileManager.EngCultureInfo)

            dummyString = Attributes.Read("basedown", False)
            If dummyString IsNot Nothing Then m_BaseDown = Single.Parse(dummyString, FileManager.EngCultureInfo)

            dummyString = Attributes.Read("height", False)
            If dummyString IsNot Nothing Then m_Height = Single.Parse(dummyString, FileManager.EngCultureInfo)

        End Sub

#End Region 'Xml

#End Region 'Public
#Region "Private"
        ''' <summary>
        ''' Builds the vertices in three blocks: top end (a centre plus DetailsV rings), bottom end
        ''' (the same), then DetailsV - 1 side rings between them. It then builds face groups for
        ''' the top end, the bottom end and the side, and hands each group's face range to
        ''' Get_Surface.
        ''' </summary>
        Private Sub BuildCylinder(v_DetailsU As Integer, v_DetailsV As Integer, v_BaseUp As Single, v_BaseDown As Single)
            Dim w_Angle As Single, w_DAngle As Single
            Dim w_Radius As Single, w_DRadius As Single, w_DRadiusUpDown As Single, w_SideRadius As Single
            Dim u As Integer, v As Single
            Dim w_h As Single
            Dim VertexT() As Single, w_NumV As Integer
            Dim side1 As Integer, side2 As Integer
            Dim w_OrdFace() As Integer
            Dim w_numf As Integer
            Dim dummDain As Integer, updVertex As Integer, numvShape As Integer, numvSide As Integer

            ' The ends sit at y = -w_h and y = 0, so the raw mesh spans twice m_Height before
            ' Center.
            w_h = m_Height * 2
            u = 1
            side2 = 0
            side1 = 0

            ' The angle runs over a 36000-unit turn. The inclusive bound of 35999 instead of 36000
            ' stops a value rounded just below 36000 in the Single sum from adding a duplicate of
            ' angle 0.
            Dim w_Angle1 As Integer = 35999

            ' side1 counts the steps around. For DetailsU 32 the step is 1125, the angles run 0 to
            ' 34875, and side1 is 32. The face code below assumes side1 equals DetailsU.
            w_DAngle = 36000.0F / v_DetailsU
            For w_Angle = 0 To w_Angle1 Step w_DAngle
                side1 += 1
            Next w_Angle

            ' Starts with an empty array; the slots are grown as vertices are appended, three
            ' Singles (x, y, z) per vertex.
            ReDim VertexT(-1)
            'up base
            w_NumV = 0
            ' Ring v of the top end has radius BaseUp * v / DetailsV, so the last ring reaches the
            ' full radius. For BaseUp 2000 and DetailsV 4 the rings are 500, 1000, 1500 and 2000.
            w_DRadius = CSng(v_BaseUp / v_DetailsV)

            ' Vertex 0 is the top centre. Ring v, step k (both 1-based) then lands at index
            ' DetailsU * (v - 1) + k.
            ReDim Preserve VertexT(w_NumV + 2)
            VertexT(w_NumV) = 0
            VertexT(w_NumV + 1) = -w_h
            VertexT(w_NumV + 2) = 0 : w_NumV = w_NumV + 3

            For v = 1 To v_DetailsV
                side2 += 1
                w_Radius = CSng(w_DRadius * v)
                For w_Angle = 0 To w_Angle1 Step w_DAngle
                    ' Doubles the capacity when the next triple would not fit, so the number of
                    ' growths stays logarithmic in the vertex count.
                    If w_NumV + 2 > VertexT.Length - 1 Then ReDim Preserve VertexT((w_NumV + 2) * 2)
                    ' x = -r·sin and z = r·cos of the integer angle, so each ring lies in the xz
                    ' plane at the end's y.
                    VertexT(w_NumV) = -w_Radius * modNow3D.N3DSin(CInt(w_Angle * u))
                    VertexT(w_NumV + 1) = -w_h
                    VertexT(w_NumV + 2) = (w_Radius * modNow3D.N3DCos(CInt(w_Angle * u)))
                    w_NumV = w_NumV + 3
                Next w_Angle
            Next v

            '-------------down base-----------------
            numvShape = CInt(w_NumV / 3)
            ' numvShape, set above, is 1 + DetailsU * DetailsV: the index the bottom centre is
            ' about to get. The bottom rings reuse the top's layout offset by numvShape.
            w_DRadius = CSng(v_BaseDown / v_DetailsV)
            ' Resizes to exactly the used length plus one triple, which drops any spare capacity
            ' left from doubling before the bottom centre is appended.
            ReDim Preserve VertexT(w_NumV + 2)
            VertexT(w_NumV) = 0
            VertexT(w_NumV + 1) = 0
            VertexT(w_NumV + 2) = 0
            w_NumV += 3

            For v = 1 To v_DetailsV
                side2 += 1
                w_Radius = CSng(w_DRadius * v)
                For w_Angle = 0 To w_Angle1 Step w_DAngle
                    If w_NumV + 2 > VertexT.Length - 1 Then ReDim Preserve VertexT((w_NumV + 2) * 2)
                    VertexT(w_NumV) = -w_Radius * modNow3D.N3DSin(CInt(w_Angle * u))
                    VertexT(w_NumV + 1) = 0
                    VertexT(w_NumV + 2) = (w_Radius * modNow3D.N3DCos(CInt(w_Angle * u)))
                    w_NumV = w_NumV + 3
                Next w_Angle
            Next v
            '--------------side---------------
            numvSide = CInt(w_NumV / 3) - 1
            ' numvSide is one less than the first side vertex, so side ring v, step k is numvSide
            ' + DetailsU * (v - 1) + k. w_DRadius is reused here as the height step.
            w_DRadius = CSng(m_Height / v_DetailsV)
            w_DRadiusUpDown = CSng((v_BaseUp - v_BaseDown) / v_DetailsV)

            ' Only the interior rings are built; the outermost rings of the two ends serve as the
            ' side's first and last rings.
            For v = 1 To v_DetailsV - 1
                w_Radius = CSng(w_DRadius * v)
                ' The radius is interpolated from BaseDown at y = 0 toward BaseUp. For BaseDown
                ' 1000, BaseUp 2000 and DetailsV 4, ring 1 has radius 1250 at y = -2 * Height / 4.
                w_SideRadius = CSng(w_DRadiusUpDown * v + v_BaseDown)

                For w_Angle = 0 To w_Angle1 Step w_DAngle
                    If w_NumV + 2 > VertexT.Length - 1 Then ReDim Preserve VertexT((w_NumV + 2) * 2)
                    VertexT(w_NumV) = -w_SideRadius * modNow3D.N3DSin(CInt(w_Angle * u))
                    VertexT(w_NumV + 1) = -w_Radius * 2
                    VertexT(w_NumV + 2) = w_SideRadius * modNow3D.N3DCos(CInt(w_Angle * u))
                    w_NumV = w_NumV + 3
                Next w_Angle
            Next v
            dummDain = CInt(w_NumV / 3)

            ' Trims the array to exactly the written triples before handing it to Add_Vertices.
            ReDim Preserve VertexT(w_NumV - 1)
            Me.Add_Vertices(VertexT)

            ReDim w_OrdFace(-1)
            ' w_OrdFace holds each polygon as its vertex count followed by its indices. dummDain
            ' is reset so it can count faces.
            w_numf = 0 : updVertex = 0 : dummDain = 0

            ' Top end fan: triangles (k, k + 1, 0) around centre 0 for each step except the last.
            For w_Angle = 1 To side1 - 1
                If w_numf + 3 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 3) * 2)
                w_OrdFace(w_numf) = 3
                w_OrdFace(w_numf + 1) = CInt(w_Angle)
                w_OrdFace(w_numf + 2) = CInt(w_Angle + 1)
                w_OrdFace(w_numf + 3) = 0
                w_numf += 4
            Next

            ' The closing triangle relies on w_Angle holding side1 after the loop exits, which
            ' links the last rim vertex back to vertex 1.
            If w_numf + 3 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 3) * 2)
            w_OrdFace(w_numf) = 3
            w_OrdFace(w_numf + 1) = CInt(w_Angle)
            w_OrdFace(w_numf + 2) = 1
            w_OrdFace(w_numf + 3) = 0
            w_numf += 4

            ' dummDain becomes the 0-based index of the last top fan face. For side1 32 that is 32
            ' - 1 = 31.
            dummDain += CInt((w_numf - updVertex) / 4) - 1
            updVertex = w_numf

            ' Quads between top ring v + 1 and ring v. The indices use DetailsU instead of side1,
            ' so both must agree.
            For v = 1 To v_DetailsV - 1
                For w_Angle = 1 To v_DetailsU - 1
                    If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                    w_OrdFace(w_numf) = 4
                    w_OrdFace(w_numf + 1) = CInt(v_DetailsU * v + w_Angle)
                    w_OrdFace(w_numf + 2) = CInt(v_DetailsU * v + w_Angle + 1)
                    w_OrdFace(w_numf + 3) = CInt(v_DetailsU * (v - 1) + w_Angle + 1)
                    w_OrdFace(w_numf + 4) = CInt(v_DetailsU * (v - 1) + w_Angle)
                    w_numf += 5
                Next w_Angle

                ' The closing quad uses w_Angle = DetailsU from the finished loop and wraps back
                ' to step 1 on both rings.
                If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                w_OrdFace(w_numf) = 4
                w_OrdFace(w_numf + 1) = CInt(v_DetailsU * v + w_Angle)
                w_OrdFace(w_numf + 2) = CInt(v_DetailsU * v + 1)
                w_OrdFace(w_numf + 3) = CInt(v_DetailsU * (v - 1) + 1)
                w_OrdFace(w_numf + 4) = CInt(v_DetailsU * (v - 1) + w_Angle)
                w_numf += 5
            Next v

            ' Each four-index polygon counts as two in this tally. For DetailsU 32 and DetailsV 2,
            ' dummDain goes from 31 to 31 + 32 * 2 = 95.
            dummDain += CInt((w_numf - updVertex) / 5) * 2
            updVertex = w_numf
            Dim numSide As Integer = dummDain
            ' Bottom fan: (k, centre, k + 1) is the reverse of the top's vertex order, so the
            ' bottom faces point the opposite way. All indices are offset by numvShape.
            For w_Angle = 1 To side1 - 1
                If w_numf + 3 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 3) * 2)
                w_OrdFace(w_numf) = 3
                w_OrdFace(w_numf + 1) = numvShape + CInt(w_Angle)
                w_OrdFace(w_numf + 2) = numvShape + 0
                w_OrdFace(w_numf + 3) = numvShape + CInt(w_Angle + 1)
                w_numf += 4
            Next

            If w_numf + 3 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 3) * 2)
            w_OrdFace(w_numf) = 3
            w_OrdFace(w_numf + 1) = numvShape + CInt(w_Angle)
            w_OrdFace(w_numf + 2) = numvShape + 0
            w_OrdFace(w_numf + 3) = numvShape + 1
            w_numf += 4

            ' numSide continues from dummDain. In the 32 x 2 example it reaches 95 + 32 = 127
            ' here, and 191 after the bottom quads.
            numSide += CInt((w_numf - updVertex) / 4)
            updVertex = w_numf

            ' Bottom ring quads list their corners in the reverse order of the top ones, matching
            ' the reversed bottom fan.
            For v = 1 To v_DetailsV - 1
                For w_Angle = 1 To v_DetailsU - 1
                    If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                    w_OrdFace(w_numf) = 4
                    w_OrdFace(w_numf + 1) = numvShape + CInt(v_DetailsU * v + w_Angle)
                    w_OrdFace(w_numf + 2) = numvShape + CInt(v_DetailsU * (v - 1) + w_Angle)
                    w_OrdFace(w_numf + 3) = numvShape + CInt(v_DetailsU * (v - 1) + w_Angle + 1)
                    w_OrdFace(w_numf + 4) = numvShape + CInt(v_DetailsU * v + w_Angle + 1)
                    w_numf += 5
                Next w_Angle


                If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                w_OrdFace(w_numf) = 4
                w_OrdFace(w_numf + 1) = numvShape + CInt(v_DetailsU * v + w_Angle)
                w_OrdFace(w_numf + 2) = numvShape + CInt(v_DetailsU * (v - 1) + w_Angle)
                w_OrdFace(w_numf + 3) = numvShape + CInt(v_DetailsU * (v - 1) + 1)
                w_OrdFace(w_numf + 4) = numvShape + CInt(v_DetailsU * v + 1)
                w_numf += 5
            Next v
            numSide += CInt((w_numf - updVertex) / 5) * 2
            updVertex = w_numf

            ' Side bands between consecutive interior rings exist only when DetailsV is at least
            ' 3, since the loop runs to DetailsV - 2.
            If v_DetailsV > 1 Then
                For v = 1 To v_DetailsV - 2
                    For w_Angle = 1 To v_DetailsU - 1
                        If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                        w_OrdFace(w_numf) = 4
                        ' Slot +4 is filled first; the polygon is still read as slots +1 to +4 in
                        ' order.
                        w_OrdFace(w_numf + 4) = numvSide + CInt(v_DetailsU * v + w_Angle)
                        w_OrdFace(w_numf + 1) = numvSide + CInt(v_DetailsU * (v - 1) + w_Angle)
                        w_OrdFace(w_numf + 2) = numvSide + CInt(v_DetailsU * (v - 1) + w_Angle + 1)
                        w_OrdFace(w_numf + 3) = numvSide + CInt(v_DetailsU * v + w_Angle + 1)
                        w_numf += 5
                    Next w_Angle

                    If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                    w_OrdFace(w_numf) = 4
                    w_OrdFace(w_numf + 4) = numvSide + CInt(v_DetailsU * v + w_Angle)
                    w_OrdFace(w_numf + 1) = numvSide + CInt(v_DetailsU * (v - 1) + w_Angle)
                    w_OrdFace(w_numf + 2) = numvSide + CInt(v_DetailsU * (v - 1) + 1)
                    w_OrdFace(w_numf + 3) = numvSide + CInt(v_DetailsU * v + 1)
                    w_numf += 5
                Next v
            End If

            ' Picks the topmost side ring for the band that meets the top rim. When DetailsV is 1,
            ' v is -1 and numvSide - DetailsU + k equals numvShape + k, the bottom rim, so the
            ' single band joins the two end rims directly.
            v = v_DetailsV - 2

            For w_Angle = 1 To v_DetailsU - 1
                If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                w_OrdFace(w_numf) = 4
                w_OrdFace(w_numf + 1) = numvSide + CInt(v_DetailsU * v + w_Angle)
                w_OrdFace(w_numf + 2) = numvSide + CInt(v_DetailsU * v + w_Angle + 1)
                ' DetailsU * (DetailsV - 1) + k is the outer ring of the top end.
                w_OrdFace(w_numf + 3) = CInt(v_DetailsU * (v_DetailsV - 1) + w_Angle + 1)
                w_OrdFace(w_numf + 4) = CInt(v_DetailsU * (v_DetailsV - 1) + w_Angle)
                w_numf += 5
            Next

            If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
            w_OrdFace(w_numf) = 4
            w_OrdFace(w_numf + 1) = numvSide + CInt(v_DetailsU * v + w_Angle)
            w_OrdFace(w_numf + 2) = numvSide + CInt(v_DetailsU * v + 1)
            w_OrdFace(w_numf + 3) = v_DetailsU * (v_DetailsV - 1) + 1
            w_OrdFace(w_numf + 4) = CInt(v_DetailsU * (v_DetailsV - 1) + w_Angle)
            w_numf += 5

            ' The band from the bottom rim up to the first side ring exists only when interior
            ' rings exist; with DetailsV 1 the band above already covers the side.
            If v_DetailsV > 1 Then
                v = 0 : For w_Angle = 1 To v_DetailsU - 1
                    If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                    w_OrdFace(w_numf) = 4
                    w_OrdFace(w_numf + 4) = numvSide + CInt(v_DetailsU * v + w_Angle)
                    w_OrdFace(w_numf + 1) = numvShape + CInt(v_DetailsU * (v_DetailsV - 1) + w_Angle)
                    w_OrdFace(w_numf + 2) = numvShape + CInt(v_DetailsU * (v_DetailsV - 1) + w_Angle + 1)
                    w_OrdFace(w_numf + 3) = numvSide + CInt(v_DetailsU * v + w_Angle + 1)
                    w_numf += 5
                Next w_Angle

                If w_numf + 4 > w_OrdFace.Length - 1 Then ReDim Preserve w_OrdFace((w_numf + 4) * 2)
                w_OrdFace(w_numf) = 4
                w_OrdFace(w_numf + 4) = numvSide + CInt(v_DetailsU * v + w_Angle)
                w_OrdFace(w_numf + 1) = numvShape + CInt(v_DetailsU * (v_DetailsV - 1) + w_Angle)
                w_OrdFace(w_numf + 2) = numvShape + (v_DetailsU * (v_DetailsV - 1) + 1)
                w_OrdFace(w_numf + 3) = numvSide + CInt(v_DetailsU * v + 1)
                w_numf += 5

            End If
            ReDim Preserve w_OrdFace(w_numf + 4)

            ' Polygons are added after the vertices because they refer to the vertex indices
            ' above.
            Me.Add_Poligons(w_OrdFace, 0)
            Me.Center()

            ' The three ranges group the faces as the top end (0 to dummDain), the bottom end (up
            ' to numSide), and the side (from numSide + 1, with -1 as the end bound).
            Call Me.Get_Surface(0, dummDain)
            Call Me.Get_Surface(dummDain + 1, numSide)
            Call Me.Get_Surface(numSide + 1, -1)

            ' Releases the work arrays once their contents have been passed to Add_Vertices and
            ' Add_Poligons.
            VertexT = Nothing
            w_OrdFace = Nothing
        End Sub

#End Region 'Private

    End Class
End Namespace
