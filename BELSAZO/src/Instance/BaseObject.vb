' An instance that owns a collection of maps, seeded with an alpha map, and uses that alpha map to
' let rays pass through transparent points of its shape. New and Clear both run Initialize, which
' picks a random colour and refills the map collection with a fresh alpha entry, so m_AlphaMap
' points into m_colMap after either call. SetShapeNoConnection hands the alpha map to the shape
' and makes it savable. Intersect then asks the shape whether each hit is opaque. The map
' collection is also walked by GetClasses, GetNodes and the XML read and write overrides, and
' SetSchemas lists the schema versions the saved form may follow, from 2.3 down to 1.0.
Option Compare Text
Option Explicit On
Option Strict On

Imports BELSAZO.Map

Namespace Instance

    ' Instance base object class
    <BELSAZO.XML.FileSchema("BELSAZO.XML.Object")> _
    Public Class BaseObject
        Inherits BaseInstance

#Region "Protected Declaration"
        Protected Const cstStartDimension As Integer = 2000

        ' Mappe
        Protected m_colMap As BELSAZO.Map.Maps

        ' Alpha Map
        Protected WithEvents m_AlphaMap As BELSAZO.Map.Single
#End Region

#Region "New"
        ''' <summary>
        ''' All field setup lives in Initialize, so Clear can rerun exactly the same steps on an
        ''' existing object.
        ''' </summary>
        Public Sub New()
            Initialize()
        End Sub

        ''' <summary>
        ''' An existing map collection is emptied rather than replaced, so a reference taken earlier
        ''' through Maps still sees the live collection; a new one is made only when the field is
        ''' Nothing. Any failure is rethrown wrapped in the project's exception type.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' Each channel comes from Rnd, so each new or cleared object gets an arbitrary
                ' colour with components from 0 up to but not including 1.
                m_Color = New Color.ColorF(Rnd(), Rnd(), Rnd())
                If m_colMap Is Nothing Then
                    m_colMap = New Map.Maps
                Else
                    m_colMap.Clear()
                End If

                ' The alpha map is keyed "Alpha" under the obj namespace, the same prefix
                ' SetSchemas gives the 2.3 and 2.2 object formats. The cast needs Add to return a
                ' Map.Single.
                m_AlphaMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("obj", "BELSAZO.Instance.Object"), "Alpha"), Map.Single)
                ' The alpha map stays out of saved output until SetShapeNoConnection attaches it
                ' to a shape.
                m_AlphaMap.CanSave = False

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
#End Region

#Region "Overrides"
        ''' <summary>
        ''' Base state is cleared first and Initialize runs second, so after Clear the object holds
        ''' only a new, unsavable alpha map and a new colour.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The map collection is disposed while the global undo manager's push lock is held, and
        ''' the lock token is handed back in Finally, so it is released even when the map disposal
        ''' throws.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not Me.m_Disposed Then
                m_Disposed = True
                If disposing Then
                    ' Add code here to release the managed resource.
                    Dim iLockPush As Integer = Undo.UndoModule.g_UndoManager.LockPush
                    Try
                        If Not m_colMap Is Nothing Then
                            With m_colMap
                                .Dispose()
                                m_colMap = Nothing
                            End With
                        End If
                    Catch ex As System.Exception
                        Throw ex
                    Finally
                        Undo.UndoModule.g_UndoManager.UnLockPush(iLockPush)
                    End Try
                End If
                ' Add code here to release the unmanaged resource.
                m_colMap = Nothing
                ' m_Disposed is inherited and shared with the base class. It is set back to False
                ' here so MyBase.Dispose sees it unset, and it is set to True again once the base
                ' returns. The base call runs on every call, including a repeated one.
                m_Disposed = False
            End If

            MyBase.Dispose(disposing)

            m_Disposed = True
        End Sub

        ''' <summary>
        ''' The base hit is kept as is unless it lies within range and the shape asks for alpha
        ''' processing. In that case a render session is built at the hit point so the shape can
        ''' test its alpha map there; an opaque hit is returned unchanged.
        ''' </summary>
        Public Overrides Function Intersect(ByVal RTRay As Ray, ByVal v_RTParameters As Scene.RT_Parameters) As IntersectionPoint
            Dim N3DI As IntersectionPoint = MyBase.Intersect(RTRay, v_RTParameters)

            ' A distance at or beyond RT_MaxLenght means no hit, so the alpha test runs only on
            ' real hits.
            If (N3DI.Distance < Scene.RT_MaxLenght AndAlso m_Shape.ElabAlphaMap) Then
                Dim SRC As New RenderSession

                ' The view vector runs from the ray origin to the hit point, normalised; NOld
                ' starts equal to N, the geometric normal from the base hit.
                SRC.V = (N3DI.P - RTRay.O).NormalizeFun
                SRC.P = N3DI.P
                SRC.N = N3DI.N
                SRC.NOld = N3DI.N
                SRC.Camera = v_RTParameters.ViewPort.Camera
                SRC.Instance = Me
                If m_Shape.CheckAlpha(SRC) = False Then
                    ' At a transparent point the ray goes on from the hit point in the same
                    ' direction, so the next opaque hit or a miss is returned. Each transparent
                    ' layer adds one level of recursion. The new ray starts 0.1 past the hit point,
                    ' so the first distance and that 0.1 are added to a further hit's distance.
                    Dim N3DINext As IntersectionPoint = Intersect(Ray.GetRayByNewDirection(N3DI.P, RTRay.D, RTRay.Type), v_RTParameters)
                    ' Example: a first hit at 5 and a further hit 3 along the new ray give 5 + 3 +
                    ' 0.1 = 8.1. A miss on the new ray keeps its own distance, so it still reads
                    ' as a miss.
                    If N3DINext.Distance < Scene.RT_MaxLenght Then N3DINext.Distance += N3DI.Distance + 0.1F
                    Intersect = N3DINext
                    Exit Function
                End If
            End If
            Intersect = N3DI
        End Function
        ''' <summary>
        ''' The base is always called with onLink False, whatever the caller passed. Only a
        ''' non-linked call with a shape present then makes the alpha map savable and hands it to
        ''' the shape through AlphaMap_WriteOnly. A linked call, or a Nothing shape, leaves the
        ''' alpha map's save flag as it was.
        ''' </summary>
        Public Overrides Sub SetShapeNoConnection(ByVal value As Shape.BaseShape, Optional ByVal onLink As Boolean = False)
            MyBase.SetShapeNoConnection(value, False)   'vietate le sole mappe in solo lettura
            If onLink = False AndAlso Not Me.m_Shape Is Nothing Then
                m_AlphaMap.CanSave = True
                m_Shape.AlphaMap_WriteOnly = m_AlphaMap
            End If
        End Sub
        ''' <summary>
        ''' File-level schema, version 1.0, whose root type is "BELSAZO.Instance.Object".
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As XML.FileType
            ' The general BELSAZO.XML schema is the only inner schema, and both schemas are read
            ' through the schema resource manager.
            Dim v_SchemaType As New XML.SchemaType("BELSAZO.XML.Object", "Schemas/BELSAZO.XML.Object.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F)

            v_SchemaType.InnerSchemas = New List(Of XML.SchemaType)
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            Return (New XML.FileType(v_SchemaType, "BELSAZO.Instance.Object"))

        End Function
        ''' <summary>
        ''' Appends one entry per supported object format, newest first, each with the inner schemas
        ''' that format needs. The formats differ in the BaseInstance schema they pull in: 3.1 for
        ''' 2.3, 3.0 for 2.2 and 2.1, and 2.0 and 1.0 for the two oldest. They also differ in their
        ''' map schemas: Maps appears for 2.3 and 2.2, Single only for 2.3, and 1.0 lists just
        ''' Element and BaseInstance.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            Dim v_SchemaType As XML.SchemaType

            ' Only this entry and the 2.2 entry pass the obj prefix, matching the namespace
            ' Initialize gives the alpha map.
            v_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3F, "obj")

            v_SchemaType.InnerSchemas = New List(Of XML.SchemaType)

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1F, "ins"))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F))
            Schemas.Add(v_SchemaType)

            v_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2F, "obj")

            v_SchemaType.InnerSchemas = New List(Of XML.SchemaType)

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0F, "ins"))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F))
            Schemas.Add(v_SchemaType)

            v_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1F)

            v_SchemaType.InnerSchemas = New List(Of XML.SchemaType)

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0F, "ins"))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager))

            Schemas.Add(v_SchemaType)

            ' From 2.0 down, the outer and inner entries pass Nothing in place of the resource
            ' manager.
            v_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0F)

            v_SchemaType.InnerSchemas = New List(Of XML.SchemaType)

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0F, "ins"))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing))

            Schemas.Add(v_SchemaType)

            v_SchemaType = New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v1.0.xsd", Nothing, 1.0F)

            v_SchemaType.InnerSchemas = New List(Of XML.SchemaType)

            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing))
            v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v1.0.xsd", Nothing, 1.0F, "ins"))

            Schemas.Add(v_SchemaType)
        End Sub

        ''' <summary>
        ''' Returns at once when v_colClass already holds a key equal to this object's hash code as
        ''' text; that key is the guard against visiting the same object twice. Otherwise the base
        ''' adds its classes first, then each map in m_colMap adds its own.
        ''' </summary>
        Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
            If v_colClass.Contains(CType(Me.GetHashCode, String)) = False Then
                MyBase.GetClasses(v_colClass)
                For Each v As Map.BaseMap In m_colMap
                    v.GetClasses(v_colClass)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Uses the same hash-code guard as GetClasses. The base is always called with bJumpItSelf
        ''' False, whatever was passed in, while every map is called with True.
        ''' </summary>
        Public Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
            If NodeList.Contains(CType(Me.GetHashCode, String)) = False Then
                MyBase.GetNodes(NodeList, False)
                For Each v As Map.BaseMap In m_colMap
                    v.GetNodes(NodeList, True)
                Next
            End If
        End Sub
#End Region

#Region "Avoid automatic code generation"
        ''' <summary>
        ''' writes properties of this instances
        ''' </summary>
        ''' <param name="writer"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
            ' Base properties are written first. The maps element is written only when the
            ' collection holds at least one map, with its type attribute set to nt:maps in the XML
            ' Schema instance namespace, and the collection writes its own content inside it.
            MyBase.WriteXml_NextSibling(writer)

            If Me.m_colMap.Count > 0 Then
                writer.WriteStartElement("maps", "BELSAZO.Instance.Object")
                writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "nt:maps")
                Me.m_colMap.WriteXml(writer)
                writer.WriteEndElement()
            End If
        End Sub

        ''' <summary>
        ''' reads properties of this instance
        ''' </summary>
        ''' <param name="LocalName"></param>
        ''' <param name="reader"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
            ' The base reads its own elements first. With Option Compare Text the "maps" test
            ' ignores case, and ReadSubtree hands the map collection a reader limited to that one
            ' element.
            MyBase.ReadXml_NextSibling(LocalName, reader)
            If LocalName = "maps" Then
                Me.m_colMap.ReadXml(reader.ReadSubtree)
            End If
        End Sub
#End Region

#Region "Maps"
        <ComponentModel.Browsable(False)> _
        Public ReadOnly Property Maps() As BELSAZO.Map.Maps
            Get
                ' Gives the live collection rather than a copy; it is Nothing once Dispose has
                ' run.
                Maps = m_colMap
            End Get
        End Property

        <ComponentModel.Browsable(False), ComponentModel.Category("Maps")> _
        Public Overridable ReadOnly Property AlphaMap() As BELSAZO.Map.Single
            Get
                AlphaMap = m_AlphaMap
            End Get
        End Property
#End Region

    End Class
End Namespace
