' Wraps a falloff node so it works as a single-value shader unit. The constructor builds private
' ray-normal, ray-direction and falloff nodes and wires the first two into the falloff inputs. It
' then links an internal Single connection to the falloff output, so every evaluation of this unit
' returns the inner falloff's value for the same parameter. The inner nodes are not saved on their
' own; their settings are written inside this node's XML attributes. Change events from the inner
' falloff are raised again as this node's change event.
Imports BELSAZO.Commons
Imports BELSAZO.Node.Connection
Imports XML
Imports BELSAZO.Element

Public Class Falloff
    Inherits BELSAZO.Node.SingleUnit

    Public ReadOnly NodeFalloff As Node.Falloff

    Public ReadOnly NodeRayNormal As BELSAZO.Node.RayNormal

    Public ReadOnly NodeRayDirection As BELSAZO.Node.RayDirection

    Private m_AppoSingle As BELSAZO.Node.Connection.Single

    Public Sub New()

        m_FileInfo = My.Resources.Messages.FileInfo

        NodeRayNormal = New BELSAZO.Node.RayNormal
        ' The inner nodes are kept out of saving on their own, and the falloff settings are stored
        ' through WriteAttributes instead.
        NodeRayNormal.CanSave = False

        NodeRayDirection = New BELSAZO.Node.RayDirection
        NodeRayDirection.CanSave = False

        NodeFalloff = New Node.Falloff
        NodeFalloff.CanSave = False

        ' The normal feeds In_N and the ray direction node's Out_P feeds In_V, so the falloff
        ' reads both on every evaluation without any outside wiring.
        NodeFalloff.In_N.LinkedConnection = NodeRayNormal.Out_N
        NodeFalloff.In_V.LinkedConnection = NodeRayDirection.Out_P

        ' Without this handler, changing the preset on the inner node would not notify listeners
        ' of this node.
        AddHandler Me.NodeFalloff.onChanged, AddressOf Me.Delegate_OnChanged

        ' This connection belongs to this node (it is created with Me) and only forwards the inner
        ' falloff output, and GetElaborationUnit reads through it.
        m_AppoSingle = New BELSAZO.Node.Connection.Single(Me)
        m_AppoSingle.LinkedConnection = NodeFalloff.Out_Single

        Initialize()

    End Sub

    ''' <summary>
    ''' Called by both the constructor and Clear, so the name is restored after the base reset.
    ''' </summary>
    Private Sub Initialize()
        Try
            m_Name = "Falloff"
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clear
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            ' The base Clear runs first and the name is set afterwards, so the base cannot
            ' overwrite it.
            Initialize()

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The four inner objects are disposed only on explicit disposal and only the first time,
        ' while the base call and the flag update happen on every call.
        If Not m_Disposed Then
            If disposing Then
                NodeFalloff.Dispose()
                NodeRayNormal.Dispose()
                NodeRayDirection.Dispose()
                m_AppoSingle.Dispose()
            End If
        End If

        ' Note that this is not thread safe.
        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    <System.ComponentModel.TypeConverter(GetType(BELSAZO.Properties.Presets.PresetsConverter)), _
    System.ComponentModel.Editor(GetType(BELSAZO.Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property FalloffPresets As Node.Falloff.FalloffPresetsType
        Get
            Return NodeFalloff.FalloffType
        End Get
        Set(value As Node.Falloff.FalloffPresetsType)
            NodeFalloff.FalloffType = value
        End Set
    End Property

    Protected Overloads Overrides Function GetElaborationUnit(ByVal parameter As BELSAZO.Node.Connection.ConnectionParameter) As Single
        ' The value arriving here is the inner falloff output, evaluated with the caller's
        ' parameter.
        Return m_AppoSingle.GetValue(parameter)
    End Function

    ''' <summary>
    ''' Registers two descriptors under the same name, both with the same four inner schemas: v2.0
    ''' is loaded from this library's resources and added first, and v1.0 is loaded from the core
    ''' resources.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        Dim mySchema As XML.SchemaType

        mySchema = New XML.SchemaType("BELSAZO.ShadersLib.Falloff", "PlugIns/Schemas/BELSAZO.ShadersLib.Falloff.v2.0.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 2.0, "")
        mySchema.InnerSchemas = New List(Of XML.SchemaType)
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(mySchema)

        mySchema = New XML.SchemaType("BELSAZO.ShadersLib.Falloff", "PlugIns/Schemas/BELSAZO.ShadersLib.Falloff.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "")
        mySchema.InnerSchemas = New List(Of XML.SchemaType)
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(mySchema)
    End Sub

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' The falloff attributes go into the collection before the base attributes.
        NodeFalloff.WriteAttributes(Attributes)

        MyBase.WriteAttributes(Attributes)
    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' Unlike the base call, the inner node also receives m_FileVersion along with the
        ' attributes.
        NodeFalloff.ReadAttributes(Attributes, m_FileVersion)

        MyBase.ReadAttributes(Attributes)
    End Sub

    Private Sub Delegate_OnChanged()
        MyBase.RaiseEvent_onChanged()
    End Sub

End Class
