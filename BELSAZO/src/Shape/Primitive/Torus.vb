' Builds a torus mesh from a UV tessellation and two radii, and keeps those radii under undo and
' XML persistence. BuildShape raises the detail counts to their minimums and runs BuildTorus.
' BuildTorus first fills a vertex grid in TorusCompute, then stitches that grid into quads in
' TorusPointToPoly. These two steps pass their ring counts through Shared fields, so
' TorusPointToPoly must follow the TorusCompute call of the same build. Radius changes are
' bracketed by PushActionStart and PushActionEnd, and PopUndo reapplies stored values through the
' property setters.
Imports System.Math
Imports BELSAZO.Classes
Imports BELSAZO.Exception
Imports BELSAZO.Undo
Imports BELSAZO.XML

Imports BELSAZO.File


Namespace Shape.Primitive
Public Class Torus
  Inherits BaseUVTessellation
  Implements IUndo(Of UndoAction)


#Region " Private Members "

  ''' <summary>
  ''' TorusCompute places the ring centre line at two thirds of this value; 2000 gives 1333.33.
  ''' </summary>
  Private m_InnerRadius As Single
  ''' <summary>
  ''' TorusCompute uses a third of this as the tube radius; 2000 gives 666.67.
  ''' </summary>
  Private m_SectionRadius As Single
  ''' <summary>
  ''' Counts from the latest build: m_NumParal is the number of rings around the Y axis and
  ''' m_NumParal2 the vertices on each ring. Because they are Shared, they hold the counts of
  ''' whichever instance built last.
  ''' </summary>
  Private Shared m_NumFascia, m_NumParal, m_NumParal2 As Integer
  ''' <summary>
  ''' Factor applied to every angle before N3DSin and N3DCos; BuildTorus sets it to 1.
  ''' </summary>
  Private Shared m_lAngResPrimitives As Integer

#End Region

#Region " Constructor "

  ''' <summary>
  ''' Defaults are 32 by 32 detail and 2000 for both radii.
  ''' </summary>
  Public Sub New()
    Me.New(New UVTessellation(32, 32), 2000, 2000)
  End Sub

  Public Sub New(ByVal v_Details As Integer)
    Me.New(New UVTessellation(v_Details, v_Details), 2000, 2000)
  End Sub

  Public Sub New(ByVal v_Details As UVTessellation)
    Me.New(v_Details, 2000, 2000)
  End Sub

  Public Sub New(ByVal v_Details As UVTessellation, ByVal v_InnerRadius As Single, ByVal v_RadiusSection As Single)
    MyBase.New(v_Details)

    m_InnerRadius = v_InnerRadius
    m_SectionRadius = v_RadiusSection
    ' The radii are stored before Refresh, so any rebuild it starts sees them.
    Me.Refresh(True)
  End Sub
#End Region

#Region " Public Properties "

  ''' <summary>
  ''' PushUndo and PopUndo pass the values 0 to 2 on to the base class; 10 and 11 are the radii
  ''' handled in this class.
  ''' </summary>
  Public Enum UndoAction
    name = 0
    details = 1
    uvdetails = 2

    innerradius = 10
    sectionradius = 11
  End Enum

  Public Property InnerRadius() As Single
    Get
      Return m_InnerRadius
    End Get
    Set(ByVal Value As Single)
      ' The undo group opens before the assignment, so PushUndo, which reads m_InnerRadius, can
      ' see the value before the change.
      Dim l_UndoGroup As Integer = PushActionStart(UndoAction.innerradius)
      m_InnerRadius = Value
      PushActionEnd(l_UndoGroup)

      ' Without auto refresh the mesh keeps its old geometry until a later refresh.
      If m_bAutoRefresh Then Refresh(True)
    End Set
  End Property

  Public Property SectionRadius() As Single
    Get
      Return m_SectionRadius
    End Get
    Set(ByVal Value As Single)
      Dim l_UndoGroup As Integer = PushActionStart(UndoAction.sectionradius)
      m_SectionRadius = Value
      PushActionEnd(l_UndoGroup)

      If m_bAutoRefresh Then Refresh(True)
    End Set
  End Property

#End Region

#Region " Public Method "

  ''' <summary>
  ''' U is the product of N with +Y, or with -Y when that result points against the first vector
  ''' GetUVPolygon returns for this sub-polygon. V is the product of N with U, and both are
  ''' normalized.
  ''' </summary>
  Public Overrides Sub GetUV(ByVal SubIndex As Integer, ByVal P As Point3D, ByVal N As Point3D, ByRef U As Point3D, ByRef V As Point3D)
    Dim l_V As Point3D = N * New Point3D(0, 1, 0)
    Dim l_B As Point3D
    Dim l_C As Point3D
    GetUVPolygon(SubIndex, l_C, l_B)
    If l_V.DOT(l_C) < 0 Then l_V = N * New Point3D(0, -1, 0)

    U = l_V
    U.Normalize()

    V = N * U
    V.Normalize()
  End Sub

  Public Overrides Function getSemplifyShape() As BELSAZO.Shape.Mesh
    Return New BELSAZO.Shape.Primitive.Torus
  End Function

  ''' <summary>
  ''' A fixed count that does not depend on the current detail settings.
  ''' </summary>
  Public Overrides Function getSemplifyPolygonCount() As Integer

    Return 512
  End Function

  Public Overrides Sub BuildShape()
    ' Raises the detail to at least 3 steps around the main axis and 2 around the section before
    ' building.
    BuildTorus(CInt(QuickMax(m_UVDetails.DetailsU, 3)), CInt(QuickMax(m_UVDetails.DetailsV, 2)), m_InnerRadius, m_SectionRadius)
  End Sub


#End Region

#Region " Private Method "

  Private Sub BuildTorus(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_InnerRadius As Single, ByVal v_RadiusSection As Single)

    ' The counters are reset here because TorusCompute only increments them.
    m_lAngResPrimitives = 1
    m_NumFascia = 0
    m_NumParal = 0
    m_NumParal2 = 0

    TorusCompute(v_DetailsH, v_DetailsV, v_InnerRadius, v_RadiusSection)

    TorusPointToPoly()
  End Sub

  Private Sub TorusCompute(ByVal v_DetailsH As Integer, ByVal v_DetailsV As Integer, ByVal v_InnerRadius As Single, ByVal v_RadiusSection As Single)
    Dim j, i As Single
    Dim z, y, x, xTemp, yTemp, zTemp As Single
    Dim lIndV() As Single
    Dim TotVertex As Integer
    Dim cBaseLen As Integer = 35999

    ' Both radii must be at least 1e-9; zero or negative values throw before any vertex is added.
    If v_InnerRadius < 0.000000001F Or v_RadiusSection < 0.000000001F Then Throw New Exception.Exception(New System.Exception("Parameter Error!"))

    ' The range 0 to 35999 is split into equal steps. With 32 details the step is 1125, giving 0,
    ' 1125, ..., 34875, which is 32 values.
    i = 36000.0F / v_DetailsH
    j = 36000.0F / v_DetailsV

    'passo i parallelo
    For y = 0 To cBaseLen Step i
      m_NumParal += 1
    Next y

    'passo j parallelo
    For y = 0 To cBaseLen Step j
      m_NumParal2 += 1
    Next y

    ' The counts come from loops with the same bounds and steps as the vertex loops, so the grid
    ' and the index arithmetic in TorusPointToPoly agree. For example, DetailsH = 7 gives a step
    ' of about 5142.86 and 7 rings in both places.
    TotVertex = 0
    ReDim lIndV(-1)

    For y = 0 To cBaseLen Step i

      ' Vertices are stored ring by ring, so ring r at section step s has index r * m_NumParal2 +
      ' s.
      For z = 0 To cBaseLen Step j
        ' This forms a circle of radius RadiusSection/3 in the XY plane, shifted by two thirds of
        ' InnerRadius along X. It is then swept around the Y axis by angle y.
        xTemp = -(v_RadiusSection / 3) * N3DCos(CInt(z * m_lAngResPrimitives))
        yTemp = v_RadiusSection / 3 * N3DSin(CInt(z * m_lAngResPrimitives))
        xTemp += (v_InnerRadius / 3) * 2
        x = -xTemp * N3DCos(CInt(y * m_lAngResPrimitives))
        zTemp = xTemp * N3DSin(CInt(y * m_lAngResPrimitives))

        ' Grows the flat buffer to about twice the needed size. From an empty array (UBound -1)
        ' the first growth gives 5 slots.
        If TotVertex + 2 > UBound(lIndV) Then ReDim Preserve lIndV((TotVertex + 2) * 2)

        lIndV(TotVertex) = x
        lIndV(TotVertex + 1) = yTemp
        lIndV(TotVertex + 2) = zTemp
        TotVertex += 3
      Next z
    Next y

    ' Trims the spare capacity so Add_Vertices receives exactly 3 values per vertex.
    ReDim Preserve lIndV(TotVertex - 1)
    Me.Add_Vertices(lIndV)
    ReDim lIndV(-1)
  End Sub

  ''' <summary>
  ''' Writes each quad as the count 4 followed by four vertex indices. The total is m_NumParal *
  ''' m_NumParal2 quads, so 32 by 32 gives 1024 quads and 5120 integers.
  ''' </summary>
  Private Sub TorusPointToPoly()
    Dim i, j As Integer
    Dim k As Integer
    Dim lIndPoly() As Integer

    k = 0
    ReDim lIndPoly(-1)

    For j = 1 To m_NumParal - 1
      'lato sinistro del rettangolo
      For i = 1 To m_NumParal2 - 1
        If k + 4 > UBound(lIndPoly) Then ReDim Preserve lIndPoly(CInt((k + 4)) * 2)

        lIndPoly(k) = 4
        ' Corners run ring j and ring j-1 at step i-1, then ring j-1 and ring j at step i. The
        ' seam quads below keep this order, reading step m_NumParal2 as 0 and ring m_NumParal as
        ' 0, so the winding is the same all round.
        lIndPoly(k + 1) = m_NumParal2 * j + i - 1
        lIndPoly(k + 2) = m_NumParal2 * (j - 1) + i - 1
        lIndPoly(k + 3) = m_NumParal2 * (j - 1) + i
        lIndPoly(k + 4) = m_NumParal2 * j + i
        k += 5
      Next i

      'lato destro del rettangolo
      If k + 4 > UBound(lIndPoly) Then ReDim Preserve lIndPoly(CInt((k + 4)) * 2)
      ' Closes each section circle by joining its last step back to step 0.
      lIndPoly(k) = 4
      lIndPoly(k + 3) = m_NumParal2 * (j - 1)
      lIndPoly(k + 4) = m_NumParal2 * j
      lIndPoly(k + 1) = m_NumParal2 * j + m_NumParal2 - 1
      lIndPoly(k + 2) = m_NumParal2 * (j - 1) + m_NumParal2 - 1
      k += 5
    Next j

    'rimane da elaborare il paralello di chiusura 
    For i = 1 To m_NumParal2 - 1
      ' Joins the last ring back to ring 0.
      If k + 4 > UBound(lIndPoly) Then ReDim Preserve lIndPoly(CInt((k + 4)) * 2)
      lIndPoly(k) = 4
      lIndPoly(k + 3) = m_NumParal2 * (m_NumParal - 1) + i
      lIndPoly(k + 4) = m_NumParal2 * 0 + i
      lIndPoly(k + 1) = m_NumParal2 * 0 + i - 1
      lIndPoly(k + 2) = m_NumParal2 * (m_NumParal - 1) + i - 1
      k += 5
    Next i

    ' Trims the buffer to exactly k + 5 entries, which leaves room for the final quad. That quad
    ' closes both the last ring to ring 0 and the last step to step 0.
    ReDim Preserve lIndPoly(CInt((k + 4)))
    lIndPoly(k) = 4
    lIndPoly(k + 1) = m_NumParal2 - 1
    lIndPoly(k + 2) = m_NumParal2 * (m_NumParal - 1) + m_NumParal2 - 1
    lIndPoly(k + 3) = m_NumParal2 * (m_NumParal - 1)
    lIndPoly(k + 4) = 0

    k += 5

    Me.Add_Poligons(lIndPoly, 0)

    Me.Get_Surface(0, -1)

    ReDim lIndPoly(-1)

  End Sub

#End Region

#Region " IUndo "

  Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
    ' Forwards to the System.Enum overload of PushActionStart.
    Return PushActionStart(CType(v_UndoAction, System.Enum))
  End Function

  Protected Overrides Sub PopUndo(ByRef r_UndoValue As BELSAZO.Undo.UndoValue)
    Select Case CType(r_UndoValue.ActionEnum, UndoAction)
      ' Restores through the property setters, so the restore itself opens an undo group and
      ' refreshes when auto refresh is on. Values use FileManager.EngCultureInfo, so the decimal
      ' separator round-trips.
      Case UndoAction.innerradius : Me.InnerRadius = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)
      Case UndoAction.sectionradius : Me.SectionRadius = Single.Parse(r_UndoValue.Value, FileManager.EngCultureInfo)

      Case Else
        MyBase.PopUndo(r_UndoValue)
    End Select
  End Sub

  Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
    ' Records the current field value as text; any action other than the two radii is delegated to
    ' the base class.
    Dim l_UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)

    Select Case CType(v_UndoAction, UndoAction)
      Case UndoAction.innerradius
        l_UndoValue.Value = m_InnerRadius.ToString(FileManager.EngCultureInfo)
        l_UndoValue.Description = "Inner Radius '" & m_Name & "'"

      Case UndoAction.sectionradius
        l_UndoValue.Value = m_SectionRadius.ToString(FileManager.EngCultureInfo)
        l_UndoValue.Description = "Section Radius '" & m_Name & "'"

      Case Else
        Return MyBase.PushUndo(v_UndoAction)
    End Select

    Return l_UndoValue
  End Function

#End Region

#Region " IXml "

  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
    Dim Schema As SchemaType

    'Return the Schema of this class
    Schema = New SchemaType("BELSAZO.Shape.Primitive.Torus", "Schemas/BELSAZO.Shape.Primitive.Torus.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "")

    ' The current v1.1 format includes the Maps v2.0 schema and uses the prefix sh for BaseShape.
    Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)()
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, "sh"))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0F, ""))

    Schemas.Add(Schema)


    'Vecchia Versione
    Schema = New SchemaType("BELSAZO.Shape.Primitive.Torus", "Schemas/BELSAZO.Shape.Primitive.Torus.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, "")

    ' The older v1.0 format is also registered, with v1.0 inner schemas and no Maps schema.
    Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)()
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))
    Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0F, ""))

    Schemas.Add(Schema)
  End Sub


  Public Overrides Sub WriteAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
    ' The radii are written after the base attributes and formatted with
    ' FileManager.EngCultureInfo, as in the undo values.
    MyBase.WriteAttributes(Attributes)

    'MAIN
    Attributes.Add(New XML.Attribute("innerradius", m_InnerRadius.ToString(FileManager.EngCultureInfo)))
    Attributes.Add(New XML.Attribute("sectionradius", m_SectionRadius.ToString(FileManager.EngCultureInfo)))
  End Sub

  Public Overrides Sub ReadAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
    Dim Attribute As String

    MyBase.ReadAttributes(Attributes)

    'MAIN
    Attribute = Attributes.Read("innerradius", False)
    ' Sets the fields directly, bypassing undo and refresh. A missing attribute keeps the value
    ' already held, such as 2000 for a torus made with the default constructor.
    If Not Attribute Is Nothing Then Me.m_InnerRadius = Single.Parse(Attribute, FileManager.EngCultureInfo)

    Attribute = Attributes.Read("sectionradius", False)
    If Not Attribute Is Nothing Then Me.m_SectionRadius = Single.Parse(Attribute, FileManager.EngCultureInfo)
  End Sub

#End Region

End Class
End Namespace
