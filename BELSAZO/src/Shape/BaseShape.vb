Option Compare Text

Imports System.Drawing
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing.Design
Imports BELSAZO.Element
Imports BELSAZO.Instance
Imports BELSAZO.Material
Imports BELSAZO.Map
Imports BELSAZO.Scene
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BaseInstance = BELSAZO.Instance.BaseInstance
Imports BaseCamera = BELSAZO.Instance.BaseCamera
Imports BaseMaterial = BELSAZO.Material.BaseMaterial
Imports BELSAZO.Progress
Imports BELSAZO.XML
Imports BELSAZO.Resources

Namespace Shape
    ''' <summary>
    ''' The Editor attribute lets a property grid pick a shape from the scene, and the converter
    ''' shows the shape's name.
    ''' </summary>
    <Editor(GetType(ShapeEditor), GetType(System.Drawing.Design.UITypeEditor)), TypeConverter(GetType(ShapeConverter)),
     FileSchema("BELSAZO.XML.Shape")>
    Public MustInherit Class BaseShape
        Inherits BaseNode

        ''' <summary> List of the instances that point to this shape. </summary>
        Protected m_Instances As List(Of IHasShape)

        ''' <summary> Number of instances that point to this shape. </summary>
        Protected m_InstanceCount As Integer = 0
        Protected m_BoundNative As BoundingBox
        Protected m_Bound2D As BoundingBox
        Protected m_bFinishComputed As Boolean
        Protected m_objInstance As BaseInstance
        Protected m_objMaterial As BaseMaterial
        Protected m_CameraRender As Instance.Camera
        Protected m_bAutoRefresh As Boolean
        Protected m_bRefreshProgress As Boolean
        ''' <summary> List of maps </summary>
        Protected m_colMap As Maps

        ''' <summary> Grayscale value for alpha blending: the final alpha value is the product of this value with the shape's instance overriding. </summary>
        Protected WithEvents m_AlphaMap As Map.[Single]

        Protected m_ElabAlphaMap As Boolean = False

        Private m_NoRefreshAlpha As Boolean

        Protected Const cstStartDimension As Integer = 2000
        Protected Const cstResPrimitives As Integer = 100

        Public Event ShapeUpdated(ByVal sender As Object)

        Public Sub New()
            MyBase.New(True)

            m_NoRefreshAlpha = False

            '/// Aggiungo lo shape out connection
            m_colOutConnection.Remove("Shape")
            ' Replaces the base node's "Shape" output with one whose value is this shape. The old
            ' entry is removed first so the key is not added twice.
            Dim objConShape As New BELSAZO.Node.Connection.BaseShape(Me)
            objConShape.SetValue(Me)
            m_colOutConnection.Add(CType(objConShape, BaseConnection), "Shape", False)

            ' Runs after the output connection exists. Because m_NoRefreshAlpha is False, the maps
            ' and alpha map are built here.
            Initialize()

        End Sub

#Region "Properties"

        ''' <summary> 
        ''' Returns the list of maps defined in the shape. 
        ''' </summary>
        <Browsable(False)> Public ReadOnly Property Maps() As Maps
            Get
                Return m_colMap
            End Get
        End Property

        ''' <summary>
        ''' Returns the grayscale map which controls the alpha blending. 
        ''' </summary>
        ''' <remarks>
        ''' This value can be overridden by scalar or grayscale map in the shape's instance. 
        ''' The opacity is computed as the product of everything. 
        ''' </remarks>
        <Category("Maps")>
        Public Overridable ReadOnly Property AlphaMap() As Map.[Single]
            Get
                Return m_AlphaMap
            End Get
        End Property

        Friend WriteOnly Property AlphaMap_WriteOnly() As Map.[Single]
            Set(ByVal value As Map.[Single])
                Me.m_AlphaMap = value
                If value IsNot Nothing Then
                    ' True only while the alpha map's input is linked to another connection. The
                    ' handler on m_AlphaMap's link update keeps this in step.
                    Me.m_ElabAlphaMap = Me.m_AlphaMap.InConnection.LinkedConnection IsNot Nothing
                Else
                    Me.m_ElabAlphaMap = False
                End If
            End Set
        End Property

        ''' <summary> 
        ''' Returns the bounding box of the shape. 
        ''' </summary>
        <Browsable(False)> Public ReadOnly Property BoundNative() As BoundingBox
            Get
                Return m_BoundNative
            End Get
        End Property

        ''' <summary> 
        ''' If True updates the shape each changed parameter. 
        ''' </summary>
        ''' <value>True=update the shape each changed parameter</value>
        <Browsable(False)> Public Property AutoRefresh() As Boolean
            Get
                Return m_bAutoRefresh
            End Get
            Set(ByVal value As Boolean)
                m_bAutoRefresh = value
            End Set
        End Property

        ''' <summary> Returns True if the object can sample the area in a 2D plane. </summary>
        Public Overridable ReadOnly Property CanSample() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary> 
        ''' Returns the list of the instances that point to this shape. 
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property Instances() As List(Of IHasShape)
            Get
                Return Me.m_Instances
            End Get
        End Property

        Friend ReadOnly Property ElabAlphaMap() As Boolean
            Get
                Return Me.m_ElabAlphaMap
            End Get
        End Property

        <Browsable(False)>
        Public Overridable ReadOnly Property Bound2D() As BoundingBox
            Get
                Return Me.m_Bound2D
            End Get
        End Property

        Friend ReadOnly Property FinishComputed() As Boolean
            Get
                Return Me.m_bFinishComputed
            End Get
        End Property

        Friend ReadOnly Property InstanceCount() As Integer
            Get
                Return Me.m_InstanceCount
            End Get
        End Property

#End Region

#Region "Transformation"

        ''' <summary>
        ''' A funzione che ritorna la scatola simmetrica intorno allo shape 0,0,0 
        ''' </summary>
        Public Sub Center()
            ' Shifts the shape by minus the midpoint of its bounds. For example, X from 2 to 6 has
            ' midpoint 4, so the shift is -4 and X becomes -2 to 2. This relies on m_BoundNative
            ' describing the current geometry.
            Me.Translate(New Point3D(-(Me.m_BoundNative.XMin + (Me.m_BoundNative.XMax - Me.m_BoundNative.XMin) / 2),
                                     -(Me.m_BoundNative.YMin + (Me.m_BoundNative.YMax - Me.m_BoundNative.YMin) / 2),
                                     -(Me.m_BoundNative.ZMin + (Me.m_BoundNative.ZMax - Me.m_BoundNative.ZMin) / 2)))
        End Sub

        ''' <summary>
        ''' Abstract function to translate.
        ''' </summary>
        Public MustOverride Sub Translate(ByVal ShiftValue As Point3D)

#End Region

#Region "Precalculated Shape Functions"

        ''' <summary> Calculate U and V in Sub Index with surface properties: V is perpendicular to N U is useful to calculate V thus : U x (N x V ) =0 logic extension U vector is called "tangent vector" V vector is called "bitangent vector" </summary>
        ''' <param name="SubIndex">Sub object index (0=only one object )</param>
        ''' <param name="P">Point to calculate tangent vector (u is tangent to surface)</param>
        ''' <param name="U">Tangent Vector</param>
        ''' <param name="V">Bitangent Vector</param>
        ''' <param name="N">Normal vector</param>
        Public Overridable Sub GetUV(ByVal SubIndex As Integer, ByVal P As Point3D, ByVal N As Point3D, ByRef U As Point3D, ByRef V As Point3D)
            '/////////////////////////////////////////
            'Va trovato tangente al baricentro
            Dim Ref As Point3D

            'Trova il punto perpendicolare al normal
            Ref = N * New Point3D(0, 1, 0)
            ' U is perpendicular to both N and the Y axis. V then completes the frame
            ' perpendicular to both N and U.
            U = Ref
            U.Normalize()

            'Trova V normalizzanto il prodotto vettoriale tra il normal e l'U
            V = N * U
            V.Normalize()
            '/////////////////////////////////////////
        End Sub

#End Region

#Region "Initialize"

        ''' <summary>
        ''' Initialize the shape object.
        ''' </summary>
        Private Sub Initialize()
            Try

                Me.m_bFinishComputed = False

                ' Bounds reset to the default box, so a shape that is never built still has
                ' bounds.
                Me.m_BoundNative = BoundingBox.Default
                Me.m_Bound2D = BoundingBox.Default
                Me.m_objInstance = Nothing
                Me.m_objMaterial = Nothing

                Me.m_bAutoRefresh = True
                Me.m_bRefreshProgress = False

                ' The list is created only once and is never emptied by Clear. Instance
                ' registrations therefore survive Clear and Refresh.
                If m_Instances Is Nothing Then m_Instances = New List(Of IHasShape)

                If Me.m_NoRefreshAlpha = False Then
                    'Crea l'alpha map
                    If Me.m_colMap Is Nothing Then
                        ' Without m_NoRefreshAlpha, every Clear empties the collection and adds
                        ' only a fresh alpha map.
                        Me.m_colMap = New Maps
                    Else
                        'Setto lo stato base
                        Me.m_colMap.Clear()
                    End If

                    ' The alpha map is registered in the map collection under "Alpha" with the
                    ' "sh" prefix. The v1.1 schema in SetSchemas uses this same prefix. Being in
                    ' the collection means it is saved with the other maps.
                    Me.m_AlphaMap = CType(Me.m_colMap.Add(New Map.[Single], New BELSAZO.XML.[Namespace]("sh", "BELSAZO.Shape.BaseShape"), "Alpha", Nothing), Map.[Single])

                End If
            Catch ex As System.Exception
                ' Every failure is rethrown wrapped in the program's own exception type.
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary> Clear the shape. </summary>
        Public Overrides Sub Clear()
            Try

                MyBase.Clear()

                'Inizializza lo shape
                Me.Initialize()

            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

#End Region

#Region "Remove"

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            ' Cleanup runs once. MyBase.Dispose is still called on every call.
            If Not Me.m_Disposed Then

                'Disposes driled down objects
                If disposing Then

                    '/////////////////////////////////////////////////////////////////////////////////
                    'Disabilito protected memory
                    Dim UndoIndex As Integer = Undo.UndoModule.g_UndoManager.LockPush

                    Try
                        If Not Me.m_colMap Is Nothing Then
                            Me.m_colMap.Dispose()
                            Me.m_colMap = Nothing
                        End If
                    Catch ex As System.Exception
                        Throw ex
                    Finally
                        'Riabilito protected memory
                        Undo.UndoModule.g_UndoManager.UnLockPush(UndoIndex)
                    End Try
                    '/////////////////////////////////////////////////////////////////////////////////

                    Me.m_Instances.RemoveRange(0, Me.m_Instances.Count)
                End If

                ' These references are dropped on both the disposing and the finalizer path.
                Me.m_colMap = Nothing
                Me.m_objInstance = Nothing
                Me.m_objMaterial = Nothing

            End If

            MyBase.Dispose(disposing)
            Me.m_Disposed = True
        End Sub

#End Region

        ''' <summary>
        ''' Hit testing is delegated to a shared tester. Subclasses may override it.
        ''' </summary>
        Public Overridable Function HitTest(ByVal X As Integer, ByVal Y As Integer, ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera) As Single
            'Shape Hit test
            Return g_ShapeHitTest.HitTest(X, Y, objInstance, objCamera)
        End Function

#Region "Abstract Shape Functions"

        ''' <summary> 
        ''' Draw a wireframe picture (only draw point cloud and solid renderind line using instance color and 100% opacity).
        ''' </summary>
        Public MustOverride Sub WireFrame(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewPort As Viewport, Optional ByRef GP As Drawing2D.GraphicsPath = Nothing)

        ''' <summary>
        ''' Render the given object using Gouraud shading method.
        ''' </summary>
        Public MustOverride Sub Gouraud(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewport As Viewport, ByRef colLights() As Instance.Light)

        ''' <summary> Render the given object using Phong shading method. 
        ''' </summary>
        ''' <param name="objInstance">Instance to Render</param>
        Public MustOverride Sub Phong(ByRef objInstance As BaseInstance, ByRef objCamera As BaseCamera, ByRef objViewport As Viewport, ByRef colLights() As Instance.Light)

#End Region

        ''' <summary> Finish the shape computation. </summary>
        Public MustOverride Sub FinishCompute()

        Public MustOverride Function Get_IntersectRay(ByVal objInstance As BaseInstance, ByVal v_RTRay As Ray, ByVal RTParameters As RT_Parameters) As IntersectionPoint

        ''' <summary> Returns the precalculated object extracted from a vector provided in input. </summary>
        ''' <param name="v_Shape">Shape.</param>
        Public MustOverride Function GetPrecalcInstance(ByVal v_Instance As BaseInstance, ByVal v_Shape As BaseShape) As Shape.Precalc.BasePrecalc

#Region "Refresh"

        ''' <summary> 
        ''' Refresh the shape. 
        ''' </summary>
        ''' <remarks>
        ''' Refreshed shape contributes should be filled in this procedure. 
        ''' More specifically, the method must contain a call to the function <see cref="BuildShape"> BuildShape </see> or <see cref="FinishCompute"> FinishCompute </see>. 
        ''' </remarks>
        Public Sub Refresh(Optional ByVal v_Clear As Boolean = True)
            'Imposto lo stato non proteggibile
            Dim UndoIndex As Integer = Undo.UndoModule.g_UndoManager.LockPush

            'Facess progress doppio --
            If Me.m_bRefreshProgress = True Then ProgressDialog.StartProgress()

            ' Everything up to End Try runs with undo recording locked. The Finally block always
            ' unlocks with the same index, even when the build throws.
            Try

                ' Name and key are saved before Clear and put back afterwards, so the refreshed
                ' shape keeps its identity.
                Dim strName As String = Me.m_Name
                Dim strKey As String = Me.m_strKey

                ' Set before Clear so that Initialize keeps the existing map collection and alpha
                ' map. A refresh therefore rebuilds the geometry without losing the user's maps.
                ' The Finally block resets it, so a later plain Clear starts the maps over.
                m_NoRefreshAlpha = True

                Me.Clear()
                ' The old key is released before a new one is requested from it, so the shape does
                ' not collide with its own previous registration.
                Enumerator.RemoveKey(Me.m_strKey)
                Me.m_Name = strName
                Me.m_strKey = Enumerator.GetNewKey(strKey, Me)

                ' Order matters here. BuildShape fills the geometry, FinishCompute finishes it,
                ' and only then are listeners told through ShapeUpdated.
                Me.BuildShape()

                Me.FinishCompute()

                Me.Fire_UpdateEvent()

            Catch ex As System.Exception
                Throw ex
            Finally

                m_NoRefreshAlpha = False

                'Facess progress doppio --
                If Me.m_bRefreshProgress = True Then ProgressDialog.EndProgress()

                'Riabilito protected memory
                Undo.UndoModule.g_UndoManager.UnLockPush(UndoIndex)

            End Try

        End Sub

        ''' <summary>
        ''' Update the progress percentage of the shape refresh.
        ''' </summary>
        Public Sub RefreshStatus(ByVal v_Percentage As Single)

            If Me.m_bRefreshProgress = True Then
                ' The percentage is scaled by ten, so 42.5 gives a progress value of 425. Nothing
                ' happens unless refresh progress is enabled.
                ProgressDialog.ProgressValue = CInt(v_Percentage * 10)
            End If

        End Sub

        ''' <summary> Build the shape. This method must be overridded in all inherited classes. </summary>
        Public Overridable Sub BuildShape()

        End Sub

#End Region

        ''' <summary>
        ''' The geometry is rebuilt from the loaded parameters before the base class finishes
        ''' reading.
        ''' </summary>
        Protected Overrides Sub AfterReadXml()
            'Aggiorna i riferimenti agli Shape
            'Aggiorna la geometria
            Me.Refresh()

            MyBase.AfterReadXml()

        End Sub

        ''' <summary>
        ''' Generate the sample
        ''' </summary>
        ''' <param name="UV">UV point</param>
        ''' <param name="N">Normal</param>
        ''' <param name="P">Point</param>
        Public Overridable Sub Sample(ByVal UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D, ByVal objInstance As BaseInstance,
                                      Optional ByVal ctx As SampleType = Nothing)

        End Sub

        Public Overridable Sub Sample(ByVal point As Point3D, ByVal UV As PointF2D, ByRef N As Point3D, ByRef P As Point3D,
                                      ByRef PDF As Single, ByVal objInstance As BaseInstance, Optional ByVal SampleContext As SampleType = Nothing)

        End Sub

        Public Overridable Sub Sample(ByVal UV As PointF2D, ByVal ObjInstance As BaseInstance, ByRef N As Point3D, ByRef P As Point3D, ByRef pdf As Single)

        End Sub

        Public Overridable Sub SampleByDirection(ByVal V As Point3D, ByVal objInstance As BaseInstance, ByRef N As Point3D, ByRef P As Point3D, ByRef UV As PointF2D)

        End Sub

#Region "ProbabilityDensityFunctions"

        Public Overridable Sub Pdf_Le(ByVal objInstance As BaseInstance, ByVal RTRay As Ray, ByRef pdfPos As Single, ByRef pdfDir As Single)
            pdfPos = Pdf(objInstance)
            ' The absolute cosine gives rays leaving either side of the surface the same direction
            ' density.
            pdfDir = Point3D.CosineHemispherePdf(Math.Abs(RTRay.N.DOT(RTRay.D)))
        End Sub

        Public Overridable Function Pdf(ByVal objInstance As BaseInstance) As Single
            ' This is a uniform density over the surface, so an area of 4 gives 0.25. The base
            ' Area returns 0, so shapes that are sampled must override Area.
            Return 1 / Area(objInstance)
        End Function

        Public Overridable Function Area(ByVal objInstance As BaseInstance) As Single
            ' In a Single function, Nothing returns 0.
            Return Nothing
        End Function

        Public Overridable Function MaxWidth(ByVal objInstance As BaseInstance) As Single
            Return Nothing
        End Function

#End Region

        ''' <summary>
        ''' The material comes from the hit instance, not from the shape's own material field.
        ''' </summary>
        Public Overridable ReadOnly Property Material(ByVal intersect As IntersectionPoint) As BaseMaterial
            Get
                Return intersect.Instance.Material
            End Get
        End Property

#Region "Aux Fucntion"

        Friend Function CheckAlpha(ByVal objRendersession As RenderSession) As Boolean
            ' The alpha value is rounded to three decimals before the test, so very small alphas
            ' count as zero. For example, 0.0004 becomes CInt(0.4) = 0 and returns False, while
            ' 0.0006 becomes 1, then 0.001, and returns True. m_AlphaMap must not be Nothing here.
            If CInt(Me.m_AlphaMap.Get_Value(objRendersession) * 1000) / 1000 > 0 Then
                Return True
            End If
            Return False
        End Function

#End Region

        ''' <summary>
        ''' Aggiunge l'instanza passata alla lista delle instanze che usano lo shape.
        ''' </summary>
        ''' <param name="v_Instance">Instanza</param>
        Public Overridable Sub AddInstance(ByVal v_Instance As IHasShape)
            'Aggiungo l'instanza alla lista
            If Me.m_Instances.Contains(v_Instance) = False Then
                m_Instances.Add(v_Instance)
            End If
            'Incremento il contatore di instanze
            Me.m_InstanceCount += 1
        End Sub

        ''' <summary>
        ''' Remove an instance from the list of instance that use the shape.
        ''' </summary>
        Public Sub RemoveInstance(ByVal v_Instance As IHasShape)
            'Rimuove dalla lista l'instanza passata come parametro
            If Me.m_Instances.Contains(v_Instance) Then
                m_Instances.Remove(v_Instance)
            End If
            'Decrementa il numero di instanze che usano lo shape
            Me.m_InstanceCount -= 1
        End Sub

        Friend Sub RaiseEvent_ShapeUpdated()
            RaiseEvent ShapeUpdated(Me)
        End Sub

#Region "FileType"

        ''' <summary>
        ''' Ritorna la definizione del tipo di file usato per la lettura del file XML.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As XML.FileType
            ' File-level schema version 1.0, with the shared XML schema nested inside it.
            Dim sTypes As New XML.SchemaType("BELSAZO.XML.Shape", "Schemas/BELSAZO.XML.Shape.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, "")
            sTypes.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))

            Return (New XML.FileType(sTypes, "BELSAZO.Shape.BaseShape"))
        End Function

        ''' <param name="Schemas">Lista degli schemas</param>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim sTypes As XML.SchemaType

            ' Two readable versions are registered. v1.1 adds the map schemas and the "sh" prefix,
            ' while v1.0 describes shapes without maps.
            sTypes = New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1!, "sh")
            sTypes.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
            Schemas.Add(sTypes)

            sTypes = New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, "")
            sTypes.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            sTypes.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
            Schemas.Add(sTypes)
        End Sub

        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)

            'Se sono qui significa che non ho BaseShape definito e quindi setto il tag principale del BaseShape come "BaseNode"
            If v_MainElementNS <> "" Then
                MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
            Else
                ' With no namespace given, the shape is written as a generic "node" element in the
                ' BaseNode namespace, with xsi type nt:shape.
                MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:shape", "nt", True)
            End If

        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
            MyBase.WriteAttributes(Attributes)

            Attributes.Add(New BELSAZO.XML.Attribute("key", Me.m_strKey))
        End Sub

        ''' <summary>
        ''' Load the shape.
        ''' </summary>
        Public Shadows Function Load(ByVal v_FileName As String) As BaseShape
            Return CType(MyBase.Load(v_FileName, True), BaseShape)
        End Function

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            Dim strValue As String

            '/// Chiave dello Shape
            strValue = Attributes.Read("key", True)
            ' A missing key attribute keeps the current key. WriteAttributes always writes it, so
            ' shapes saved here round-trip their key.
            If strValue IsNot Nothing Then Me.m_strKey = strValue

            MyBase.ReadAttributes(Attributes)
        End Sub

        Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
            ' Skips this shape when its hash code is already a key, so a shape reached more than
            ' once is visited once.
            If v_colClass.Contains(GetHashCode) = False Then
                MyBase.GetClasses(v_colClass)

                For Each objMap As Map.BaseMap In Me.m_colMap
                    objMap.GetClasses(v_colClass)
                Next
            End If
        End Sub
        Public Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
            ' Same guard as in GetClasses. Maps are then walked with bJumpItSelf set to True.
            If NodeList.Contains(GetHashCode) = False Then
                MyBase.GetNodes(NodeList, bJumpItSelf)

                For Each objMap As Map.BaseMap In Me.m_colMap
                    objMap.GetNodes(NodeList, True)
                Next
            End If
        End Sub

        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXml_NextSibling(writer)

            'Maps
            If Me.m_colMap.Count > 0 Then
                ' The maps element is written only when the collection is not empty. The reader
                ' just skips it when absent.
                writer.WriteStartElement("maps", "BELSAZO.Shape.BaseShape")
                writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "nt:maps")
                Me.m_colMap.WriteXml(writer)
                writer.WriteEndElement()
            End If
        End Sub

        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
            MyBase.ReadXml_NextSibling(LocalName, reader)

            ' With Option Compare Text, this match ignores case.
            Select Case LocalName
                Case "maps"
                    'Maps
                    Me.m_colMap.ReadXml(reader.ReadSubtree)
            End Select

        End Sub

#End Region

        ''' <summary>
        ''' Raises the same event as RaiseEvent_ShapeUpdated, but only from derived classes.
        ''' </summary>
        Protected Sub Fire_UpdateEvent()
            RaiseEvent ShapeUpdated(Me)
        End Sub

        Private Sub BaseShape_BeforeDispose(ByVal source As Object, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose

            ' Disposal is refused while more than one instance is counted. With a count of 1 or
            ' less the shape may be disposed.
            If Me.m_InstanceCount > 1 Then
                'Se utilizzato da più instanze non posso eliminarlo
                bCancel = True
            End If
        End Sub

        Private Sub m_AlphaMap_onConnectionLinkUpdated(ByVal Source As BaseConnection) Handles m_AlphaMap.onConnectionLinkUpdated
            ' Recomputed whenever the alpha map's input link changes, so it matches what the
            ' setter computes.
            Me.m_ElabAlphaMap = Me.m_AlphaMap.InConnection.LinkedConnection IsNot Nothing
        End Sub

    End Class

    Friend Class ShapeConverter
        Inherits ExpandableObjectConverter

        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If destinationType Is GetType(System.String) Then
                ' Any value that is not a shape is shown as "(none)".
                If TypeOf (value) Is BaseShape Then
                    Dim objShape As BaseShape = CType(value, BaseShape)
                    If objShape IsNot Nothing Then
                        Return objShape.Name
                    Else
                        Return "(none)"
                    End If
                Else
                    Return "(none)"
                End If
            End If

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            ' Every destination type is accepted. Types other than String are handled by the base
            ' converter.
            Return True
        End Function

    End Class

    Public Class ShapeEditor
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object

            Dim edSvc As System.Windows.Forms.Design.IWindowsFormsEditorService = provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService))

            If edSvc IsNot Nothing Then

                Dim colShapes As New BaseElements
                Dim objScene As Scene = Nothing
                Dim colElement As BaseElements = Nothing

                'Extract type from the browser instance
                Dim objInstance = context.Instance

                'Extract type from the material instance
                If TypeOf objInstance Is BaseShape AndAlso CType(objInstance, BaseShape).Instances.Count > 0 Then
                    objInstance = CType(objInstance, BaseShape).Instances(0)
                End If

                'Extract type from the instance
                If TypeOf (objInstance) Is BaseInstance Then colElement = CType(objInstance, BaseInstance).Parent

                'Extract type from the object instance 
                If colElement IsNot Nothing AndAlso colElement.Parent IsNot Nothing Then
                    objScene = colElement.Parent
                    For Each objSceneInst As BaseInstance In objScene.Objects
                        ' Only scene objects that have a shape are listed, and each shape appears
                        ' once.
                        If TypeOf (objSceneInst) Is BaseObject AndAlso objSceneInst.Shape IsNot Nothing AndAlso colShapes.Contains(objSceneInst.Shape) = False Then
                            colShapes.Add((objSceneInst.Shape), "")
                        End If
                    Next
                End If

                'value is the value of the property
                Dim colDual As New ElementDialog("Shape", GetType(BaseShape), GetType(BaseShape), colShapes, False, ElementDialog.DialogType.Full, Nothing)
                colDual.ShowDialog()
                Dim objShape As BaseShape = colDual.ReturnElement
                colDual.Dispose()
                ' If the dialog returns no shape, the property keeps its original value.
                If objShape IsNot Nothing Then Return objShape
            End If
            Return value

        End Function

    End Class

    ''' <summary>
    ''' One surface sample, holding its point, normal and probability density.
    ''' </summary>
    Public Structure SampleType
        Sub New(ByVal v_Sample As Point3D, ByVal v_N As Point3D, ByVal v_PDF As Single)
            Me.Sample = v_Sample
            Me.N = v_N
            Me.PDF = v_PDF
        End Sub

        Public Sample, N As Point3D
        Public PDF As Single
    End Structure

    Public Structure RTSamples
        Sub New(ByVal v_SampleNumber As Integer)
            Me.SampleNumber = v_SampleNumber
            ' ReDim takes the upper bound, so n samples gives indices 0 to n-1, and 0 samples
            ' gives an empty array.
            ReDim Me.Samples(v_SampleNumber - 1)
        End Sub

        Public Samples() As SampleType
        Public SampleNumber As Integer
    End Structure

    ''' <summary>
    ''' Marks a method as a user action on a shape, with a display name, an optional prompt and
    ''' argument descriptors in ActionArgument's format.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CanExecAction
        Inherits System.Attribute

        Private _Name As String ' method's name description
        Private _Request As String ' Request after action is selected
        Private _Arguments() As String 'Argument required
        Public Sub New(ByVal methodName As String, Optional ByVal requestText As String = "", Optional ByVal ActionArguments As String() = Nothing)
            Me._Name = methodName
            Me._Request = requestText
            Me._Arguments = ActionArguments
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return Me._Name
            End Get
        End Property

        Public ReadOnly Property Request As String
            Get
                Return Me._Request
            End Get
        End Property

        Public ReadOnly Property Arguments() As String()
            Get
                Return Me._Arguments
            End Get
        End Property

        ''' <summary>
        ''' By default the action is always enabled. Override this to make it depend on the shape.
        ''' </summary>
        Public Overridable Function IsEnabled(ByVal shapeInstance As BaseShape) As Boolean
            Return True
        End Function

    End Class

    Public Structure ActionArgument
        Sub New(ByVal Argument As String)
            ' The argument must have exactly three semicolon-separated parts. "Radius;Single;1"
            ' gives Name Radius, ArgType Single and DefaultValue 1. Any other count leaves all
            ' three fields Nothing, so a default value containing ';' is rejected.
            Dim ArgList As String() = Argument.Split(";"c)
            If ArgList.Count = 3 Then
                Me.Name = ArgList(0)
                Me.ArgType = ArgList(1)
                Me.DefaultValue = ArgList(2)
            End If
        End Sub 'New

        Public Name As String
        Public ArgType As String
        Public DefaultValue As String
    End Structure

End Namespace
