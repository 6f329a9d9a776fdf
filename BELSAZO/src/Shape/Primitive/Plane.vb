' Builds a flat rectangular grid mesh in the horizontal XZ plane at Y = 0, centred on the origin,
' with its extent in m_Size and its subdivisions taken from the base class's UV details. Every
' constructor chains into the two-argument one, which stores the size and calls Refresh(True).
' BuildShape passes the U and V details to BuildPlane, which emits the vertex coordinates and then
' the quad topology. The Size setter wraps each change in PushActionStart/PushActionEnd, so
' PushUndo can capture the size as text and PopUndo can restore it through the same setter. Size
' is also persisted as the XML attribute "size", with schemas registered for both the 1.1 and 1.0
' layouts.
Imports BELSAZO.Shape.Primitive
Imports BELSAZO.Undo


Namespace Shape.Primitive


#Region " Public Class Plane "

    Public Class Plane : Inherits BaseUVTessellation : Implements Undo.IUndo(Of UndoAction)

        'crea un piano orizzontale

#Region " Private Class Declarations "

        'Size(in Horizontal Plane X, Z)
        Private m_Size As PointF2D
        ''' <summary>
        ''' Used by every constructor that takes no size; 4000 by 4000 gives a plane spanning -2000
        ''' to 2000 on both X and Z.
        ''' </summary>
        Public Shared ReadOnly DefaultSize As New PointF2D(4000, 4000)

#End Region

#Region " Costructors "

        'costruttore di default
        Public Sub New()
            ' Defaults to 16 by 16 cells and DefaultSize.
            MyClass.New(New UVTessellation(16, 16), Plane.DefaultSize)

        End Sub

        'costruttore di default con passaggio dei detail che verranno  uguali tra di loro
        Public Sub New(ByVal v_Details As Integer)
            ' One count is used for both directions, so 8 gives an 8 by 8 grid of quads.
            MyClass.New(New UVTessellation(v_Details, v_Details), Plane.DefaultSize)
        End Sub

        'costruttore di default con passaggio dei detail
        Public Sub New(ByVal v_Details As UVTessellation)
            MyClass.New(v_Details, Plane.DefaultSize)
        End Sub

        'costruttore di default con passaggio delle size
        Public Sub New(ByVal v_Size As PointF2D)
            MyClass.New(New UVTessellation(16, 16), v_Size)
        End Sub

        'costruttore
        Public Sub New(ByVal v_Details As UVTessellation, ByVal v_Size As PointF2D)
            ' The size is stored in m_Size, where X is the extent along X and Y is the extent
            ' along Z, as BuildPlane reads it.
            MyBase.New(v_Details)

            ' m_Size must be set before Refresh(True), because BuildPlane reads it; assigning the
            ' field directly records no undo action.
            Me.m_Size = v_Size

            Me.Refresh(True)
        End Sub


#End Region

#Region " Public Properties Section "

        '***************************************************
        'size
        '***************************************************
        Public Property Size() As PointF2D
            Get
                Return Me.m_Size
            End Get

            Set(ByVal Value As PointF2D)
                Dim actionIndex As Integer

                ' The returned index is handed to PushActionEnd, so the start and end of this one
                ' size change are paired.
                actionIndex = Me.PushActionStart(UndoAction.size)

                Me.m_Size = Value

                Me.PushActionEnd(actionIndex)

                ' When auto-refresh is off, the mesh keeps its old geometry even though m_Size has
                ' changed.
                If Me.m_bAutoRefresh Then Me.Refresh(True)
            End Set
        End Property

#End Region

#Region " MustOverride Section "

#Region " Must Override from Shape.BaseTessellation "

        '*****************************************************
        'Restituisce altra shape che presenta lo stesso volume
        'della shape istanziante con un numero minore di 
        'poligoni
        '*****************************************************
        Public Overrides Function getSemplifyShape() As Mesh
            ' Returns a fresh default plane (16 by 16 cells, 4000 by 4000), not one sized like
            ' this instance.
            Return New Plane()
        End Function

        '*****************************************************
        Public Overrides Function getSemplifyPolygonCount() As Integer
            ' This is a fixed number, independent of this plane's current details.
            Return 512
        End Function

        '*****************************************************
        'BuildSHape
        '*****************************************************
        Public Overrides Sub BuildShape()
            ' The detail values count cells; BuildPlane turns them into vertex counts by adding
            ' one.
            Me.BuildPlane(Me.m_UVDetails.DetailsU, Me.m_UVDetails.DetailsV)
        End Sub

#End Region

#End Region

#Region " Public Methods Section "

        '*****************************************************
        'Costruisce il piano con diverse suddivisioni
        '*****************************************************
        Private Sub BuildPlane(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer)
            Dim i As Integer
            Dim j As Integer
            Dim VxArray() As Single
            Dim VxCounter As Integer
            Dim PolyArray() As Integer
            Dim StartPointIndex As Integer
            Dim StartPoligonIndex As Integer
            Dim CurrentPointIndex As Integer
            Dim CurrentPoligonIndex As Integer
            Dim xStep As Single
            Dim ZStep As Single
            Dim HalfSizeX As Single
            Dim HalfSizeZ As Single
            Dim fZ As Single

            'passo degli step
            xStep = Me.m_Size.X / v_DetailsU
            ' The step is the cell size: with X = 4000 and 16 U details, xStep = 4000 / 16 = 250.
            ZStep = Me.m_Size.Y / v_DetailsV

            'incremento le suddivisioni perche per disegnare ne serve una in piú di quante se ne sceglie
            v_DetailsU = v_DetailsU + 1
            ' From here on, v_DetailsU and v_DetailsV count vertices per row and per column,
            ' because 16 cells need 17 vertices.
            v_DetailsV = v_DetailsV + 1

            ' This centres the grid: with 17 vertices and a step of 250, HalfSizeX = 18 * 250 / 2
            ' = 2250, so i = 1..17 gives x = 250 - 2250 = -2000 up to 4250 - 2250 = 2000, and
            ' vertex 9 sits at 0.
            HalfSizeX = (v_DetailsU + 1) * xStep / 2
            HalfSizeZ = (v_DetailsV + 1) * ZStep / 2

            '****************************
            '    VERTICES 3D COORDINATES
            '****************************
            'vertici
            VxCounter = 0
            ' The array starts empty (UBound -1). It grows to (VxCounter + 2) * 2 whenever the
            ' next xyz triple would not fit, so it is not resized once per vertex.
            ReDim VxArray(-1)
            ' Vertices are laid out row by row, so row j, column i lands at vertex index (j-1)*U +
            ' (i-1), where U is the incremented per-row count; the topology loop relies on this
            ' layout.
            For j = 1 To v_DetailsV
                fZ = j * ZStep - HalfSizeZ
                For i = 1 To v_DetailsU
                    If VxCounter + 2 > UBound(VxArray) Then ReDim Preserve VxArray((VxCounter + 2) * 2)

                    VxArray(VxCounter) = i * xStep - HalfSizeX
                    ' Y is 0 for every vertex, which keeps the mesh in the horizontal plane.
                    VxArray(VxCounter + 1) = 0
                    VxArray(VxCounter + 2) = fZ

                    VxCounter = VxCounter + 3
                Next
            Next j

            'riporta al vero esatto valore
            ReDim Preserve VxArray(VxCounter - 1)
            ' After the trim, Add_Vertices receives exactly three Singles per vertex, which is 17
            ' * 17 * 3 = 867 values for the default grid.
            Me.Add_Vertices(VxArray)

            '******************************
            '    OBJECT TOPOLOGY
            '******************************

            'creo l'array della topologia geometrica della mesh
            VxCounter = 0
            ' VxCounter is reused here as the write position in PolyArray. Each quad takes five
            ' Integers: the count 4 followed by four vertex indices.
            ReDim PolyArray(-1)
            ' StartPointIndex counts quads from 0 across all rows.
            StartPointIndex = -1
            For j = 1 To v_DetailsV - 1
                ' This is the index j*U of the first vertex of the next row.
                CurrentPoligonIndex = j * v_DetailsU
                For i = 1 To v_DetailsU - 1
                    StartPointIndex = StartPointIndex + 1
                    ' quadrilateri
                    CurrentPointIndex = CurrentPoligonIndex + i
                    ' A row of U vertices has only U - 1 quads, so adding (j - 1) skips the last
                    ' vertex of each earlier row. That makes StartPoligonIndex equal to (j-1)*U +
                    ' (i-1), the quad's corner on row j.
                    StartPoligonIndex = StartPointIndex + (j - 1)

                    ' Growth follows the same doubling scheme as the vertex array, keeping room
                    ' for the five entries of the next quad.
                    If VxCounter + 4 > UBound(PolyArray) Then ReDim Preserve PolyArray((VxCounter + 4) * 2)

                    'Quadrilatero
                    PolyArray(VxCounter) = 4
                    ' The corner order is (row j, col i), (row j+1, col i), (row j+1, col i+1),
                    ' (row j, col i+1). For the default U = 17 with j = i = 1: StartPoligonIndex =
                    ' 0 and CurrentPointIndex = 18, giving 4, 0, 17, 18, 1.
                    PolyArray(VxCounter + 1) = StartPoligonIndex
                    PolyArray(VxCounter + 2) = CurrentPointIndex - 1
                    PolyArray(VxCounter + 3) = CurrentPointIndex
                    PolyArray(VxCounter + 4) = StartPoligonIndex + 1

                    VxCounter = VxCounter + 5
                Next i
            Next j
            ' The default grid yields 16 * 16 = 256 quads, so the array is trimmed to 1280
            ' Integers.
            ReDim Preserve PolyArray(VxCounter - 1)

            Add_Poligons(PolyArray, 0)

            VxArray = Nothing
            PolyArray = Nothing
        End Sub

#End Region

#Region " Undo/Redo methods "

#Region " Undo Declares "

        ''' <summary>
        ''' name, details and uvdetails take the values 0, 1 and 2, while size is set to 10. Only
        ''' size is handled in this class; PushUndo and PopUndo pass every other value to the base
        ''' class.
        ''' </summary>
        Public Enum UndoAction

            name
            details
            uvdetails

            size = 10
        End Enum

#End Region

        '*****************************************************
        'Add undo
        '*****************************************************
        Public Shadows Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of UndoAction).PushActionStart
            ' Shadows the base method so it takes this class's UndoAction, satisfying IUndo(Of
            ' UndoAction), and forwards the value unchanged to the base.
            Return MyBase.PushActionStart(v_UndoAction)
        End Function

        '*****************************************************
        'Pop undo
        '*****************************************************
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.size
                    Dim ptnew As New PointF2D

                    ' The restore goes through the Size property rather than m_Size. It is
                    ' therefore bracketed by PushActionStart/PushActionEnd itself and rebuilds the
                    ' mesh when m_bAutoRefresh is set.
                    Me.Size = ptnew.Parse(r_UndoValue.Value, File.FileManager.EngCultureInfo)

                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        '*****************************************************
        Protected Overrides Function PushUndo(ByVal v_UndoAction As [Enum]) As Undo.UndoValue
            Dim baseUndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)

            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.size
                    ' The size is formatted with EngCultureInfo, the same culture PopUndo parses
                    ' with, so the stored text and the parse agree on number format.
                    baseUndoValue.Value = Me.m_Size.ToString(File.FileManager.EngCultureInfo)
                    baseUndoValue.Description = "Size Box '" & MyBase.m_Name & "'"

                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

            Return baseUndoValue
        End Function

#End Region

#Region " IXML members "

        '*****************************************************
        'SetSchemas()
        '*****************************************************
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

            ' Two entries are registered under the same type name. Version 1.1 adds the Maps v2.0
            ' inner schema and gives BaseShape the "sh" prefix; version 1.0 lists only 1.0 inner
            ' schemas.
            Dim Schema As New XML.SchemaType("BELSAZO.Shape.Primitive.Plane", "Schemas/BELSAZO.Shape.Primitive.Plane.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "sh"))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))

            Schemas.Add(Schema)

            'Added to read old file
            Schema = New XML.SchemaType("BELSAZO.Shape.Primitive.Plane", "Schemas/BELSAZO.Shape.Primitive.Plane.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "")
            Schema.InnerSchemas = New List(Of XML.SchemaType)

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))

            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))

            Schemas.Add(Schema)
        End Sub

        '*****************************************************
        'Scrive gli attributi nello schema xml
        '*****************************************************
        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            ' The size is written after the base attributes, with the same EngCultureInfo
            ' formatting that ReadAttributes and the undo code use.
            Attributes.Add(New XML.Attribute("size", Me.m_Size.ToString(File.FileManager.EngCultureInfo)))
        End Sub

        '*****************************************************
        'Legge gli attributi dallo schema xml
        '*****************************************************
        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim strValue As String

            MyBase.ReadAttributes(Attributes)

            strValue = Attributes.Read("size", False)
            ' A missing size attribute leaves m_Size at whatever value it already held.
            If strValue IsNot Nothing Then
                ' The field is assigned directly, so reading records no undo action and calls no
                ' Refresh here.
                Me.m_Size = New PointF2D().Parse(strValue, File.FileManager.EngCultureInfo)
            End If
        End Sub
#End Region

    End Class

#End Region

End Namespace
