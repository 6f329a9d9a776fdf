' Builds an environment-lookup bitmap node on top of SurfaceBitmap. The constructor feeds
' NodeXYZ2UV with the ray direction converted to world space, so texture coordinates come from the
' direction of the ray. MappingVector is hidden and inert, and MappingType refuses the Box,
' Cylindrical and Planar modes. Flip defaults to mirroring X. Schemas, Clear and Dispose extend
' the base versions with this node's name, its schema versions and its two extra inner nodes.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports BELSAZO.AttributeEditors
Imports BELSAZO.Drawing
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.XML

Public Class EnvironmentBitmap
    Inherits SurfaceBitmap

#Region "   Public properties"

#Region "   Nodes Object"

    ''' <summary>
    ''' Created and disposed by this node; together they replace the base input of NodeXYZ2UV with
    ''' the world-space ray direction.
    ''' </summary>
    Public ReadOnly NodeP3DToWorldSpace As P3DToWorldSpace
    Public ReadOnly NodeRayDirection As RayDirection

#End Region

    <EditorBrowsable(EditorBrowsableState.Never)>
    <Browsable(False)>
    Public Overrides Property MappingVector As MappingVectorEnum
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As MappingVectorEnum)

        End Set
    End Property

    ''' <summary>
    ''' Box, Cylindrical and Planar are ignored silently, so setting any of them leaves the previous
    ''' mapping type in place; any other value is stored in the base.
    ''' </summary>
    Public Overrides Property MappingType As XYZ2UV.MappingEnum
        Get
            Return MyBase.MappingType
        End Get
        Set(ByVal value As XYZ2UV.MappingEnum)
            If value <> XYZ2UV.MappingEnum.Box And
           value <> XYZ2UV.MappingEnum.Cylindrical And
           value <> XYZ2UV.MappingEnum.Planar Then
                MyBase.MappingType = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Registers versions 2.3, 2.2 and 2.1 in that order, paired with SurfaceBitmap inner schemas
    ''' 1.3, 1.2 and 1.1 respectively.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As List(Of SchemaType))
        Dim oSchema As SchemaType
        oSchema = New SchemaType("BELSAZO.ShadersLib.EnvironmentBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.EnvironmentBitmap.v2.3.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 2.3, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.3.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.3, "sb"))
        Schemas.Add(oSchema)
        oSchema = New SchemaType("BELSAZO.ShadersLib.EnvironmentBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.EnvironmentBitmap.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2, "sb"))
        Schemas.Add(oSchema)
        oSchema = New SchemaType("BELSAZO.ShadersLib.EnvironmentBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.EnvironmentBitmap.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, "")
        oSchema.InnerSchemas = New List(Of SchemaType)
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
        oSchema.InnerSchemas.Add(New SchemaType("BELSAZO.ShadersLib.SurfaceBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.SurfaceBitmap.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1, "sb"))
        Schemas.Add(oSchema)
    End Sub

#End Region

#Region "	Constructors"

    ''' <summary>
    ''' Runs after the base constructor, so linking NodeXYZ2UV.In_Point3D here replaces whatever
    ''' input the base set. Flip is then set to mirror X only.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        m_FileInfo = My.Resources.Messages.FileInfo

        NodeP3DToWorldSpace = New P3DToWorldSpace
        NodeP3DToWorldSpace.CanSave = False
        NodeRayDirection = New RayDirection
        NodeRayDirection.CanSave = False
        NodeP3DToWorldSpace.In_P.LinkedConnection = NodeRayDirection.Out_P
        NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToWorldSpace.Out_P
        AddHandler NodeXYZ2UV.onChanged, AddressOf Delegate_OnChanged

        NodeXYZ2UV.Flip = New Flag3D(True, False, False)

        ' Initialize sets the name last, so it overrides any name the base constructor gave.
        Initialize()
    End Sub

    Private Sub Initialize()
        Try
            m_Name = "EnvironmentBitmap"

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shadows the base Clear, so a call made through a SurfaceBitmap reference runs only the base
    ''' version and does not restore this node's name.
    ''' </summary>
    Public Overridable Shadows Sub Clear()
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
    ''' Disposes the two extra nodes only once, then lets the base dispose the rest.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If m_Disposed = False Then
            If disposing Then
                NodeP3DToWorldSpace.Dispose()
                NodeRayDirection.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

#End Region

#Region "	Delegate"

    ''' <summary>
    ''' Relays NodeXYZ2UV changes as this node's onChanged.
    ''' </summary>
    Private Sub Delegate_OnChanged()
        RaiseEvent_onChanged()
    End Sub

#End Region

End Class
