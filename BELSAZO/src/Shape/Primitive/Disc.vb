' Builds a flat disc mesh on the y = 0 plane, centred on the origin, from a radius and UV
' tessellation counts, and ties the radius into the base class's undo and XML persistence. Every
' constructor calls Refresh, and so does each radius change when auto-refresh is on. BuildShape
' raises the around-count to at least 3 and hands it to BuildDisc, which emits a centre vertex,
' one ring of vertices per V step, a triangle fan and bands of quads. Radius edits open an undo
' action before the field changes, so PushUndo records the old value, and PopUndo restores it
' through the Radius property. Persistence adds one "radius" attribute to the base attributes and
' registers two schema versions.
Imports System.Drawing
Imports System.Math
Imports TargaImage

Imports BELSAZO.Types
Imports BELSAZO.Commons
Imports BELSAZO.XML
Imports BELSAZO.Constants
Imports BELSAZO.File
Imports BELSAZO.Maps
Imports Config = BELSAZO.My.MySettings
Imports BELSAZO.Undo

Namespace Shape.Primitive

    Public Class Disc
        Inherits BaseUVTessellation
        Implements IUndo(Of Disc.UndoAction)
        ''' <summary>
        ''' Only radius is handled in this class; name, details and uvdetails fall through to the
        ''' base PushUndo and PopUndo. Recorded entries are cast back from their stored enum value,
        ''' so these numbers must stay fixed.
        ''' </summary>
        Public Enum UndoAction As Integer
            name = 0
            details = 1
            uvdetails = 2
            radius = 10
        End Enum
#Region "Variables & constants"
        Private m_Radius As Single
        ''' <summary>
        ''' These counters are shared by every Disc instance. They are reset at the start of each
        ''' BuildDisc and hold the ring count, the vertices per ring and an angle multiplier for the
        ''' build in progress.
        ''' </summary>
        Private Shared m_NumFascia As Integer
        Private Shared m_NumParal As Integer
        Private Shared m_lAngResPrimitives As Integer

#End Region
#Region "Constructor"
        Public Sub New()
            ' The default is 32 segments around and one ring, so it builds as a 32-triangle fan
            ' with no quads.
            Me.New(New UVTessellation(32, 1), 2000.0F)
        End Sub

        Public Sub New(ByVal v_Details As Integer)
            ' The same count is used around and outward; for example, 8 gives 8 rings of 8
            ' vertices.
            Me.New(New UVTessellation(v_Details, v_Details), 2000.0F)
        End Sub

        Public Sub New(ByVal v_Radius As Single)
            Me.New(New UVTessellation(32, 1), v_Radius)
        End Sub

        Public Sub New(ByVal v_Details As UVTessellation)
            Me.New(v_Details, 2000.0F)
        End Sub

        Public Sub New(ByVal v_Details As UVTessellation, ByVal v_Radius As Single)
            MyBase.New(v_Details)

            ' The field is set directly, so the constructor radius is neither clamped nor recorded
            ' for undo, unlike the Radius setter.
            m_Radius = v_Radius

            Me.Refresh(True)
        End Sub
#End Region
#Region "Properties"
        ''' <summary>
        ''' It returns or set the disc maximum radius
        ''' </summary>
        ''' <value>New radius</value>
        ''' <returns>Current radius</returns>
        ''' <remarks>Its default value is 2000</remarks>
        Public Property Radius As Single
            Get
                Return m_Radius
            End Get
            Set(ByVal Value As Single)
                ' The action is opened before the field changes, so PushUndo captures the old
                ' radius as the value to restore.
                Dim lUndoActionID As Integer = PushActionStart(UndoAction.radius)
                ' Zero and negative inputs become 1e-9, so the radius stays positive.
                m_Radius = Clamp(Value, 0.000000001F, 2000000000.0F)
                PushActionEnd(lUndoActionID)

                If m_bAutoRefresh Then Me.Refresh(True)
            End Set
        End Property
#End Region
#Region "Functions"

        Public Overrides Function getSemplifyShape() As Mesh
            Return New Disc
        End Function
        Public Overrides Function getSemplifyPolygonCount() As Integer
            ' This is a fixed value that does not depend on this disc's details.
            Return 80
        End Function
        ' <summary>
        '  It build the disc FaceGL shape
        ' </summary>
        Public Overrides Sub BuildShape()
            ' U is raised to at least 3 so the fan has three or more triangles. V is passed as is.
            BuildDisc(QuickMax(m_UVDetails.DetailsU, 3.0F), m_UVDetails.DetailsV)
        End Sub

        Private Sub BuildDisc(v_DetailsU As Integer, v_DetailsV As Integer)
            Dim fStepU As Single
            Dim fV As Single
            Dim fU As Single
            Dim fRadV As Single
            Dim fRadU As Single
            Dim it As Integer
            Dim NumVerts As Integer
            Dim Verts() As Single
            Dim NumPolig As Integer
            Dim VertIndex() As Integer
            m_lAngResPrimitives = 1
            m_NumFascia = 0
            m_NumParal = 0

            ' Angles run from 0 up to, but not including, 36000 in steps of 36000 / U. For
            ' example, U = 32 gives a step of 1125 and angles 0 to 34875, which is 32 per ring.
            ' Stopping at 35999 leaves out 36000, so each ring has U vertices rather than U + 1.
            Dim max_v_DetailsY As Integer = 35999
            ' The radius is split evenly, so ring fV sits at m_Radius * fV / V and the outermost
            ' ring lies exactly at m_Radius.
            fRadV = m_Radius / v_DetailsV
            fStepU = 36000.0F / v_DetailsU

            ' This uses the same loop as the vertex pass, so m_NumParal matches the number of
            ' vertices actually emitted per ring.
            For fU = 0 To max_v_DetailsY Step fStepU
                m_NumParal = m_NumParal + 1
            Next fU

            it = 0
            ' Vertex 0 is the centre, and every fan triangle below references it.
            ReDim Preserve Verts(it + 2)
            Verts(it) = 0.0F
            Verts(it + 1) = 0.0F
            Verts(it + 2) = 0.0F
            it = it + 3
            For fV = 1 To v_DetailsV
                m_NumFascia = m_NumFascia + 1
                fRadU = fRadV * fV

                For fU = 0 To max_v_DetailsY Step fStepU
                    ' The buffer doubles when full to limit reallocations. It is trimmed later to
                    ' exactly 3 * (1 + V * m_NumParal) values.
                    If (it + 2) > Verts.Length - 1 Then
                        ReDim Preserve Verts((it + 2) * 2)
                    End If
                    ' Ring fV, position k (both counted from 1) lands at vertex index (fV - 1) *
                    ' ringCount + k, because the centre takes index 0.
                    Verts(it) = -fRadU * N3DSin(fU * m_lAngResPrimitives)
                    Verts(it + 1) = 0.0F
                    Verts(it + 2) = fRadU * N3DCos(fU * m_lAngResPrimitives)
                    it = it + 3
                Next fU
            Next fV
            ReDim Preserve Verts(it - 1)
            Me.Add_Vertices(Verts)


            ' This starts as an empty array. Each polygon is written as its vertex count followed
            ' by that many vertex indices.
            ReDim VertIndex(-1)
            it = 0
            ' This is the fan between the centre and ring 1. With 4 vertices per ring it writes
            ' 0-2-1, 0-3-2 and 0-4-3.
            For fU = 1 To m_NumParal - 1
                If (it + 3) > VertIndex.Length - 1 Then
                    ReDim Preserve VertIndex((it + 3) * 2)
                End If
                VertIndex(it) = 3
                VertIndex(it + 1) = 0
                VertIndex(it + 2) = fU + 1
                VertIndex(it + 3) = fU
                it = it + 4
            Next fU
            ' After the loop fU equals m_NumParal, so this triangle joins the last vertex of ring
            ' 1 back to the first, e.g. 0-1-4. The ReDim sizes the array exactly for it.
            ReDim Preserve VertIndex(it + 3)
            VertIndex(it) = 3
            VertIndex(it + 1) = 0
            VertIndex(it + 2) = 1
            VertIndex(it + 3) = fU
            it = it + 4

            ' Quads join inner ring fV to outer ring fV + 1, so none are written when there is
            ' only one ring. With U = 4 and fV = 1, fU = 1 gives 5-1-2-6.
            For fV = 1 To m_NumFascia - 1
                For fU = 1 To v_DetailsU - 1
                    If (it + 4) > VertIndex.Length - 1 Then
                        ReDim Preserve VertIndex((it + 4) * 2)
                    End If
                    VertIndex(it) = 4
                    VertIndex(it + 1) = v_DetailsU * fV + fU
                    VertIndex(it + 2) = v_DetailsU * (fV - 1) + fU
                    VertIndex(it + 3) = v_DetailsU * (fV - 1) + fU + 1
                    VertIndex(it + 4) = v_DetailsU * fV + fU + 1
                    it = it + 5
                Next fU
                ' After the inner loop fU equals v_DetailsU, so this quad wraps back to position
                ' 1; with U = 4 and fV = 1 it is 8-4-1-5.
                If (it + 4) > VertIndex.Length - 1 Then
                    ReDim Preserve VertIndex((it + 4) * 2)
                End If
                VertIndex(it) = 4
                VertIndex(it + 1) = v_DetailsU * fV + fU
                VertIndex(it + 2) = v_DetailsU * (fV - 1) + fU
                VertIndex(it + 3) = v_DetailsU * (fV - 1) + 1
                VertIndex(it + 4) = v_DetailsU * fV + 1
                it = it + 5
            Next fV

            ' This trims the doubled buffer to the indices actually written before handing them
            ' over.
            ReDim Preserve VertIndex(it - 1)
            Me.Add_Poligons(VertIndex, 0)
            Me.Get_Surface(0, -1)

            Verts = Nothing
            VertIndex = Nothing
        End Sub
#End Region
#Region "Undo_Redo"

        Public Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
            ' This forwards to the base so the interface is met with the typed enum.
            Return MyBase.PushActionStart(v_UndoAction)
        End Function

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.radius
                    ' The value is parsed with the same culture PushUndo used to format it. Going
                    ' through the property clamps the value again, opens another undo action and
                    ' rebuilds when auto-refresh is on.
                    Me.Radius = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
            Dim Undo As New UndoValue(GetType(UndoAction), v_UndoAction)

            ' For other actions the base builds the value, and the UndoValue created above is
            ' discarded.
            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.radius
                    Undo.Value = m_Radius.ToString(FileManager.EngCultureInfo)
                    Undo.Description = "Radius Disc '" & m_Name & "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select

            Return Undo
        End Function
#End Region
#Region "Persistency Schema"
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of SchemaType))
            Dim [Schema] As SchemaType

            ' Two Disc schema entries are registered, v1.1 first and then v1.0. Only v1.1 includes
            ' the maps schema, newer base schemas and the "sh" prefix.
            [Schema] = New SchemaType("BELSAZO.Shape.Primitive.Disc", "Schemas/BELSAZO.Shape.Primitive.Disc.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "")
            [Schema].InnerSchemas = New List(Of SchemaType)
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, "sh"))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, ""))
            Schemas.Add([Schema])

            [Schema] = New SchemaType("BELSAZO.Shape.Primitive.Disc", "Schemas/BELSAZO.Shape.Primitive.Disc.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")
            [Schema].InnerSchemas = New List(Of SchemaType)
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            [Schema].InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
            Schemas.Add([Schema])
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As Attributes)
            MyBase.WriteAttributes(Attributes)

            ' The radius is written after the base attributes, in English culture format, so
            ' ReadAttributes parses it the same way on any locale.
            Attributes.Add(New Attribute("radius", m_Radius.ToString(FileManager.EngCultureInfo)))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As Attributes)
            Dim strValue As String

            ' Base attributes are read first, so whatever they set is already in place before the
            ' Refresh below rebuilds the mesh.
            MyBase.ReadAttributes(Attributes)

            strValue = Attributes.Read("radius", False)
            ' With no radius attribute, the radius keeps its current value. The field is set
            ' directly, which bypasses clamping and undo. A malformed value makes Single.Parse
            ' throw. The disc is built at once, as its instance links it before AfterReadXml.
            If strValue IsNot Nothing Then m_Radius = Single.Parse(strValue, FileManager.EngCultureInfo)
            Refresh()
        End Sub
#End Region

    End Class

End Namespace
