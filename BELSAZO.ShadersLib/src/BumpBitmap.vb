' Builds a bump-mapping node that turns a bitmap's brightness into a perturbation vector. The
' constructor wires a private node graph: the ray normal or ray point, converted to object or
' texture-object space, feeds XYZ2UV. Its UV output is read through m_AppoPointF2D, and the bitmap
' is sampled by pushing coordinates into its unlinked input and reading the colour back as a
' single value through ColorToSingle. GetElaboration samples four neighbouring texels, takes the
' horizontal and vertical differences and combines them with tangent vectors taken from the
' RenderSession. MappingVector and MappingType together choose which chain feeds XYZ2UV, and the
' persistence methods write the inner nodes' attributes alongside this node's own.
Imports System.Drawing.Design
Imports System.ComponentModel
Imports BELSAZO.AttributeEditors
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Drawing
Imports BELSAZO.XML

Public Class BumpBitmap

    Inherits NPoint3D

#Region "   Interface for iBitmap Copy"
    Implements iBitmap
#End Region

#Region "   Private properties"

    ''' <summary>
    ''' Negates the vector returned by GetElaboration when True; persisted as the "invert"
    ''' attribute.
    ''' </summary>
    Protected m_bInvert As Boolean

#End Region

#Region "   Public properties"

#Region "	Output Connections"
    ''' <summary>
    ''' Only output of the node; the constructor registers it under the key "Point3D" after dropping
    ''' the "Color" key.
    ''' </summary>
    Public ReadOnly Out_Point3D As BELSAZO.Node.Connection.Point3D
#End Region

#Region "   Nodes Object"

    ''' <summary>
    ''' Inner nodes are created and disposed by this node; the settings of NodeBitmap and NodeXYZ2UV
    ''' are persisted through this node's own attributes.
    ''' </summary>
    Public ReadOnly NodeBitmap As BELSAZO.Node.Bitmap
    Public ReadOnly NodeXYZ2UV As BELSAZO.Node.XYZ2UV
    Public ReadOnly NodeP3DToTextureObjSpace As P3DToTextureObjSpace
    Public ReadOnly NodeP3DToObjSpace As P3DToObjSpace
    Public ReadOnly NodeRayPoint As RayPoint
    Public ReadOnly NodeNormalToObjSpace As NormalToObjSpace
    Public ReadOnly NodeRayNormal As RayNormal

#End Region

    ''' <summary>
    ''' Selects whether texture coordinates come from the surface normal or from the hit point.
    ''' </summary>
    Public Enum MappingVectorEnum As Integer
        Normal
        Point
    End Enum

    Private m_MappingVector As MappingVectorEnum
    ''' <summary>
    ''' Reads the UV output of NodeXYZ2UV, which the constructor detaches from NodeBitmap so
    ''' GetElaboration can feed the bitmap shifted coordinates.
    ''' </summary>
    Private m_AppoPointF2D As BELSAZO.Node.Connection.PointF2D
    ''' <summary>
    ''' Reads the bitmap colour reduced to one value by m_ColorToSingle, once per sample.
    ''' </summary>
    Private m_AppoSingle As BELSAZO.Node.Connection.Single
    Private m_ColorToSingle As ColorToSingle

    ''' <summary>
    ''' Setting relinks NodeXYZ2UV's input. Normal uses the object-space ray normal. Point uses the
    ''' ray point, through texture object space for Box, Cylindrical and Planar mapping and through
    ''' plain object space otherwise.
    ''' </summary>
    Public Overridable Property MappingVector As MappingVectorEnum
        Get
            Return m_MappingVector
        End Get
        Set(ByVal value As MappingVectorEnum)
            m_MappingVector = value

            Select Case m_MappingVector
                Case MappingVectorEnum.Normal
                    NodeXYZ2UV.In_Point3D.LinkedConnection = NodeNormalToObjSpace.Out_N
                Case MappingVectorEnum.Point
                    ' The same three-type test appears in the MappingType setter; both must be
                    ' kept in step when mapping types change.
                    If NodeXYZ2UV.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.Box Or NodeXYZ2UV.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.Cylindrical Or NodeXYZ2UV.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.Planar Then
                        NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
                    Else
                        NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
                    End If
            End Select


        End Set
    End Property

    ''' <summary>
    ''' The value is stored in NodeXYZ2UV. In Point mode the converter is chosen again after a
    ''' change, because the right one depends on the mapping type; Normal mode keeps its link.
    ''' Example: in Point mode, switching from Planar to a type outside Box, Cylindrical and Planar
    ''' moves the input from NodeP3DToTextureObjSpace to NodeP3DToObjSpace.
    ''' </summary>
    Public Overridable Property MappingType As XYZ2UV.MappingEnum
        Get
            Return NodeXYZ2UV.MappingType
        End Get
        Set(ByVal value As XYZ2UV.MappingEnum)
            NodeXYZ2UV.MappingType = value
            If m_MappingVector = MappingVectorEnum.Point Then
                If NodeXYZ2UV.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.Box Or NodeXYZ2UV.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.Cylindrical Or NodeXYZ2UV.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.Planar Then
                    NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToTextureObjSpace.Out_P
                Else
                    NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToObjSpace.Out_P
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Flip and Pattern pass straight through to NodeXYZ2UV, as the iBitmap members below pass
    ''' through to NodeBitmap.
    ''' </summary>
    Public Overridable Property Flip As Flag3D
        Get
            Return NodeXYZ2UV.Flip
        End Get
        Set(value As Flag3D)
            NodeXYZ2UV.Flip = value
        End Set
    End Property

    Public Overridable Property Pattern As PointF2D
        Get
            Return NodeXYZ2UV.Pattern
        End Get
        Set(value As PointF2D)
            NodeXYZ2UV.Pattern = value
        End Set
    End Property

    Public Property Bifilter As Boolean Implements iBitmap.Bifilter
        Get
            Return NodeBitmap.Bifilter
        End Get
        Set(ByVal value As Boolean)
            NodeBitmap.Bifilter = value
        End Set
    End Property
    Public Property Exposure As Single Implements iBitmap.Exposure
        Get
            Return NodeBitmap.Exposure
        End Get
        Set(ByVal value As Single)
            NodeBitmap.Exposure = value
        End Set
    End Property
    Public Property Gamma As Single Implements iBitmap.Gamma
        Get
            Return NodeBitmap.Gamma
        End Get
        Set(ByVal value As Single)
            NodeBitmap.Gamma = value
        End Set
    End Property
    <Editor(GetType(FileNameEditorBMP), GetType(UITypeEditor))>
    Public Property FileName As String Implements iBitmap.FileName
        Get
            Return NodeBitmap.FileName
        End Get
        Set(ByVal value As String)
            NodeBitmap.FileName = value
        End Set
    End Property

    ''' <summary>
    ''' Raises onChanged only when the value actually changes; Initialize writes the field directly
    ''' and so raises nothing.
    ''' </summary>
    Public Property Invert() As Boolean
        Get
            Return m_bInvert
        End Get
        Set(ByVal Value As Boolean)
            If m_bInvert <> Value Then
                m_bInvert = Value
                RaiseEvent_onChanged()
            End If
        End Set
    End Property

#End Region

    'Elaborazione della bitmap 
    Public ReadOnly Property Image() As ImageBase Implements iBitmap.Image
        Get
            Return NodeBitmap.Image
        End Get
    End Property

    Public ReadOnly Property Size As System.Drawing.Size Implements iBitmap.Size
        Get
            Return NodeBitmap.Size
        End Get
    End Property

#Region "	Constructors"

    ''' <summary>
    ''' Builds the inner graph in dependency order: ray sources, their space converters, XYZ2UV,
    ''' then the bitmap, so each LinkedConnection targets an output that already exists.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_FileInfo = My.Resources.Messages.FileInfo

        NodeRayNormal = New RayNormal
        NodeRayNormal.CanSave = False
        NodeRayNormal.Invert = True
        NodeNormalToObjSpace = New NormalToObjSpace
        NodeNormalToObjSpace.CanSave = False
        NodeNormalToObjSpace.In_N.LinkedConnection = NodeRayNormal.Out_N

        NodeRayPoint = New RayPoint
        NodeRayPoint.CanSave = False
        NodeP3DToObjSpace = New P3DToObjSpace
        NodeP3DToObjSpace.CanSave = False
        NodeP3DToObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P
        NodeP3DToTextureObjSpace = New P3DToTextureObjSpace
        NodeP3DToTextureObjSpace.CanSave = False
        NodeP3DToTextureObjSpace.In_P.LinkedConnection = NodeRayPoint.Out_P

        NodeXYZ2UV = New XYZ2UV
        NodeXYZ2UV.CanSave = False
        ' Changes in the mapping node and the bitmap node are forwarded as this node's onChanged.
        AddHandler NodeXYZ2UV.onChanged, AddressOf Delegate_OnChanged

        NodeBitmap = New BELSAZO.Node.Bitmap
        NodeBitmap.CanSave = False
        NodeBitmap.In_Point.LinkedConnection = NodeXYZ2UV.Out_PointF2D
        NodeBitmap.In_Point.m_LockEvents = True
        AddHandler NodeBitmap.onChanged, AddressOf Delegate_OnChanged

        ' m_AppoPointF2D takes over the UV link and NodeBitmap.In_Point is then unlinked, so the
        ' bitmap is sampled only at the coordinates GetElaboration sets on it.
        m_AppoPointF2D = New BELSAZO.Node.Connection.PointF2D(Me)
        m_AppoPointF2D.LinkedConnection = NodeXYZ2UV.Out_PointF2D
        NodeBitmap.In_Point.LinkedConnection = Nothing

        m_ColorToSingle = New ColorToSingle
        m_ColorToSingle.In_Color.LinkedConnection = NodeBitmap.Out_Color

        m_AppoSingle = New BELSAZO.Node.Connection.Single(Me)
        m_AppoSingle.LinkedConnection = m_ColorToSingle.Out_Single

        Out_Point3D = New BELSAZO.Node.Connection.Point3D(Me)
        ' Adds the Point3D output and removes the "Color" key from the output collection, leaving
        ' Point3D as the node's output.
        m_colOutConnection.Add(Out_Point3D, "Point3D", False)
        m_colOutConnection.Remove("Color")

        ' Initialize must run after the graph exists, because the MappingVector setter it calls
        ' relinks NodeXYZ2UV's input.
        Initialize()
    End Sub

    ''' <summary>
    ''' Resets the name, the Point mapping vector and invert; any exception is rethrown wrapped in
    ''' the library's Exception type.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "BumpBitmap"
            MappingVector = MappingVectorEnum.Point
            m_bInvert = False

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the base state first, then reapplies this node's defaults, including the Point link.
    ''' </summary>
    Public Overridable Sub Clear()
        Try
            MyBase.Clear()
            Initialize()

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

#End Region

#Region "	Dispose logic"

    ''' <summary>
    ''' Inner nodes and private connections are disposed only on explicit disposal and only the
    ''' first time; the base is always called, and the flag is set afterwards.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If m_Disposed = False Then
            If disposing Then
                NodeBitmap.Dispose()
                NodeXYZ2UV.Dispose()
                NodeP3DToTextureObjSpace.Dispose()
                NodeNormalToObjSpace.Dispose()
                NodeP3DToObjSpace.Dispose()
                NodeRayPoint.Dispose()
                NodeRayNormal.Dispose()
                m_AppoPointF2D.Dispose()
                m_AppoSingle.Dispose()
                m_ColorToSingle.Dispose()
                Out_Point3D.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

#End Region

#Region "	Elaboration calculation"

    ''' <summary>
    ''' Returns the bump vector. The mapped UV is shifted by one texel in each direction and held
    ''' inside 0..1, and the bitmap is sampled four times through NodeBitmap.In_Point and
    ''' m_AppoSingle. The differences left minus right and up minus down then scale tangent vectors
    ''' built from the session normal.
    ''' </summary>
    Public Overrides Function GetElaboration(parameter As ConnectionParameter) As Point3D
        Dim PointF2D As PointF2D
        Dim Appo As PointF2D

        Dim TextureDeltaPoint As PointF2D
        Dim BitmapSize As System.Drawing.Size
        Dim dS0U As Single
        Dim dS1U As Single
        Dim dS2U As Single
        Dim dS2V As Single
        Dim dUL As Single
        Dim dVL As Single

        PointF2D = m_AppoPointF2D.GetValue(parameter)
        BitmapSize = NodeBitmap.Size
        ' One texel in UV units. Example: a 257 × 129 bitmap gives 1/256 = 0.00390625 horizontally
        ' and 1/128 = 0.0078125 vertically.
        TextureDeltaPoint = New PointF2D(1 / (BitmapSize.Width - 1), 1 / (BitmapSize.Height - 1))
        ' Left sample, held at 0 at the edge; e.g. X = 0.002 with a texel of 0.0039 samples X = 0,
        ' while the right sample reads X = 0.0059.
        Appo = New PointF2D(QuickMax(PointF2D.X - TextureDeltaPoint.X, 0), PointF2D.Y)
        NodeBitmap.In_Point.SetValue(Appo, parameter)
        dS0U = m_AppoSingle.GetValue(parameter)
        Appo = New PointF2D(QuickMin(PointF2D.X + TextureDeltaPoint.X, 1), PointF2D.Y)
        NodeBitmap.In_Point.SetValue(Appo, parameter)
        dS1U = m_AppoSingle.GetValue(parameter)
        Appo = New PointF2D(PointF2D.X, QuickMin(PointF2D.Y + TextureDeltaPoint.Y, 1))
        NodeBitmap.In_Point.SetValue(Appo, parameter)
        dS2U = m_AppoSingle.GetValue(parameter)
        Appo = New PointF2D(PointF2D.X, QuickMax(PointF2D.Y - TextureDeltaPoint.Y, 0))
        NodeBitmap.In_Point.SetValue(Appo, parameter)
        dS2V = m_AppoSingle.GetValue(parameter)

        ' dUL is left minus right and dVL is up minus down; on a flat area of the bitmap both are
        ' 0.
        dUL = (dS0U - dS1U)
        dVL = (dS2U - dS2V)
        ' The four samples are taken before this check. A parameter that is Nothing yields
        ' Point3D.Zero, while an object of another type makes DirectCast throw
        ' InvalidCastException.
        Dim RS As RenderSession = DirectCast(parameter, RenderSession)
        If RS Is Nothing Then Return Point3D.Zero
        If RS.Instance Is Nothing Then Return Point3D.Zero

        ' The stored session normal is normalized and mapped by the instance to its origin normal,
        ' from which the U tangent is derived.
        Dim [oN] As Point3D
        [oN] = RS.NOld
        [oN].Normalize()
        Dim Normal As Point3D = RS.Instance.Get_OriginNormal([oN])

        ' tangente alla superficie
        Dim VectorU As Point3D

        VectorU = Point3D.Get_UVector(Normal, 0)

        ' VectorV is the product Normal * VectorU, brought back through Get_TransformNormal before
        ' it is used.
        Dim VectorV As New Point3D
        VectorV = Normal * VectorU
        VectorV = RS.Instance.Get_TransformNormal(VectorV)

        Dim V As Point3D
        ' Weights the tangent terms by the two differences; Invert then flips the whole vector.
        V = [oN] * VectorV * dUL - VectorV * dVL

        If m_bInvert Then V = -V

        Return V
    End Function

#End Region

#Region "	Schema logic"

    ''' <summary>
    ''' Registers the readable schema versions 1.4, 1.3, 1.2 and 1.1 in that order, each with
    ''' Element, BaseNode, Connections and a SurfaceBitmap inner schema.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of SchemaType))
        Dim oSchema As SchemaType
        oSchema = New SchemaType("BELSAZO.ShadersLib.BumpBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.BumpBitmap.v1.4.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.4, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.3.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.3, "sb"))
        Schemas.Add(oSchema)
        oSchema = New SchemaType("BELSAZO.ShadersLib.BumpBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.BumpBitmap.v1.3.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.3, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.3.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.3, "sb"))
        Schemas.Add(oSchema)
        oSchema = New SchemaType("BELSAZO.ShadersLib.BumpBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.BumpBitmap.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "sb"))
        Schemas.Add(oSchema)
        oSchema = New SchemaType("BELSAZO.ShadersLib.BumpBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.BumpBitmap.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "sb"))
        Schemas.Add(oSchema)
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' All arguments are ignored; the main tag is always written as bn:node with the fixed xsi
        ' type nt:surfacebmp.
        MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:surfacebmp", "nt", True)
    End Sub

    ''' <summary>
    ''' Inner node attributes go into the same collection first, then mappingvector and invert, then
    ''' the base attributes.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        NodeBitmap.WriteAttributes(Attributes)
        NodeXYZ2UV.WriteAttributes(Attributes)
        Try
            ' The NotSupportedException catch lets a MappingVector getter that throws omit the
            ' attribute instead of failing the write.
            If Not IsNothing(MappingVector) Then
                Attributes.Add(New XML.Attribute("mappingvector", m_MappingVector.ToString))
            End If
        Catch ex As NotSupportedException
        End Try

        ' Written with the file manager's English culture and lowercased, giving "true" or
        ' "false".
        Attributes.Add(New XML.Attribute("invert", m_bInvert.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))

        MyBase.WriteAttributes(Attributes)
    End Sub

    ''' <summary>
    ''' Reads in the same order WriteAttributes writes. Because NodeXYZ2UV reads first, setting
    ''' MappingVector relinks the Point chain for the mapping type just loaded. A missing
    ''' mappingvector keeps the current value, but an unknown name makes Enum.Parse throw
    ''' ArgumentException.
    ''' </summary>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        NodeBitmap.ReadAttributes(Attributes)
        NodeXYZ2UV.ReadAttributes(Attributes)

        Dim Value As String
        Value = Attributes.Read("mappingvector", False)
        If Value IsNot Nothing Then MappingVector = CType([Enum].Parse(GetType(MappingVectorEnum), Value), MappingVectorEnum)

        If Not Attributes.Contains("invert") Then
            Value = Attributes.Read("invert", False)
            If Value IsNot Nothing Then m_bInvert = Boolean.Parse(Value)
        End If

        MyBase.ReadAttributes(Attributes)
    End Sub

#End Region

#Region "	Delegate"

    ''' <summary>
    ''' Relays inner-node changes as this node's onChanged.
    ''' </summary>
    Private Sub Delegate_OnChanged()
        RaiseEvent_onChanged()
    End Sub

#End Region

End Class
