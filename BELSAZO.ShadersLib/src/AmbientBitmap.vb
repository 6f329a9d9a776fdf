' Produces an ambient colour by feeding each ray's direction, converted to world space, into an
' internal probe-to-irradiance node and returning that node's colour. The constructor builds the
' chain RayDirection, then P3DToWorldSpace, then ProbeToIrradiance, then a private colour
' connection that GetElaboration reads. Exposure, gamma, file name, filtering, image and size all
' live on the probe node and are only forwarded from here. Change events from the probe node are
' raised again as this node's own, and its attributes are written and read through this node's
' serialization.
Imports BELSAZO.Color
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.XML
Imports BELSAZO.Drawing
Imports BELSAZO.AttributeEditors
Imports System.Drawing.Design
Imports System.ComponentModel

''' <summary>
''' The constructor registers one output connection, "Color", and no input connections of its own.
''' </summary>
Public Class AmbientBitmap
    Inherits NColorF
    Implements iBitmap

#Region "Public Members (Them, no By Ref, no By Val)"
    Public ReadOnly Out_Color As Connection.Color
#End Region
#Region "Scripted Connections"
#End Region
#Region "Scripted Elements"
    ''' <summary>
    ''' These inner nodes are created in the constructor with CanSave set to False; the probe node's
    ''' settings reach the script only through WriteAttributes below.
    ''' </summary>
    Public ReadOnly NodeProbeToIrradiance As Node.ProbeToIrradiance
    Public ReadOnly NodeP3DToWorldSpace As P3DToWorldSpace
    Public ReadOnly NodeRayDirection As RayDirection
#End Region
#Region "Scripted Resources"
#End Region
#Region "Private Members"
    ''' <summary>
    ''' Linked to the probe node's Out_Color, so GetElaboration returns exactly the colour the probe
    ''' chain computes.
    ''' </summary>
    Private m_AppoColor As Connection.Color
#End Region
#Region "Constructors"
    'Costruttore che si aspetta il nome del Sample da accreditare e lo archivia
    Public Sub New()
        MyBase.New()
        Me.m_FileInfo = My.Resources.Messages.FileInfo
        Me.NodeP3DToWorldSpace = New P3DToWorldSpace
        Me.NodeP3DToWorldSpace.CanSave = False
        Me.NodeRayDirection = New RayDirection
        Me.NodeRayDirection.CanSave = False
        ' The direction of the current ray is the point converted to world space before it is
        ' looked up in the probe.
        Me.NodeP3DToWorldSpace.In_P.LinkedConnection = Me.NodeRayDirection.Out_P
        Me.NodeProbeToIrradiance = New Node.ProbeToIrradiance
        Me.NodeProbeToIrradiance.CanSave = False
        Me.NodeProbeToIrradiance.In_Point.LinkedConnection = Me.NodeP3DToWorldSpace.Out_P
        ' Without this handler, edits to the forwarded properties would change the result without
        ' this node reporting a change.
        AddHandler Me.NodeProbeToIrradiance.onChanged, AddressOf Delegate_OnChanged
        Me.m_AppoColor = New Connection.Color(Me)
        Me.m_AppoColor.LinkedConnection = Me.NodeProbeToIrradiance.Out_Color
        Me.Out_Color = New Connection.Color(Me)
        Me.m_colOutConnection.Add(Me.Out_Color, "Color", False)
        ' Initialize runs last and only sets the name; Clear calls it again after the base reset
        ' so the name survives.
        Me.Initialize()
    End Sub

#End Region

#Region "Initialization"
    Private Sub Initialize()
        Try
            Me.m_Name = "AmbientBitmap"
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Resets the base state, then restores the name; any failure is rethrown wrapped in the
    ''' library's Exception type.
    ''' </summary>
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            Me.Initialize()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Dispose"
    ' Modify by Gcreate dispose code (Developer Toolkit)
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Inner nodes are disposed only on the first managed dispose; the base Dispose is called
        ' every time.
        If Not Me.m_Disposed Then
            If disposing Then
                ' dispose managed objects
                Me.NodeProbeToIrradiance.Dispose()
                Me.NodeP3DToWorldSpace.Dispose()
                Me.NodeRayDirection.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' This property and those below keep no storage here, so a value read back is whatever the
    ''' probe node currently holds.
    ''' </summary>
    Public Property Exposure As Single Implements iBitmap.Exposure
        Get
            Return Me.NodeProbeToIrradiance.Exposure
        End Get
        Set(value As Single)
            Me.NodeProbeToIrradiance.Exposure = value
        End Set
    End Property
    Public Property Gamma As Single Implements iBitmap.Gamma
        Get
            Return Me.NodeProbeToIrradiance.Gamma
        End Get
        Set(value As Single)
            Me.NodeProbeToIrradiance.Gamma = value
        End Set
    End Property
    <Editor(GetType(FileNameEditorBMP), GetType(UITypeEditor)), Description("Probe FileName")> Public Property FileName As String Implements iBitmap.FileName
        Get
            Return Me.NodeProbeToIrradiance.FileName
        End Get
        Set(value As String)
            Me.NodeProbeToIrradiance.FileName = value
        End Set
    End Property
    Public ReadOnly Property Image As ImageBase Implements iBitmap.Image
        Get
            Return Me.NodeProbeToIrradiance.Image
        End Get
    End Property
    <Browsable(False)> Public Property Bifilter As Boolean Implements iBitmap.Bifilter
        Get
            Return Me.NodeProbeToIrradiance.Bifilter
        End Get
        Set(value As Boolean)
            Me.NodeProbeToIrradiance.Bifilter = value
        End Set
    End Property
    Public ReadOnly Property Size As System.Drawing.Size Implements iBitmap.Size
        Get
            Return Me.NodeProbeToIrradiance.Size
        End Get
    End Property

#End Region

#Region "Elaboration"
    ' Modify by <Versione 1.1>
    Public Overrides Overloads Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Color.ColorF
        ' Pulls the value through m_AppoColor, which evaluates the whole internal chain for this
        ' parameter.
        Return Me.m_AppoColor.GetValue(parameter)
    End Function
#End Region

#Region "Script Serialization"
    ''' <summary>
    ''' Registers schema version 1.0 for this node, with the element, base node and connection
    ''' schemas as inner schemas.
    ''' </summary>
    Public Overrides Overloads Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        ' Schema for current version
        Dim S As New XML.SchemaType("BELSAZO.ShadersLib.AmbientBitmap", "PlugIns/Schemas/BELSAZO.ShadersLib.AmbientBitmap.v1.0.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.0, "")
        S.InnerSchemas = New List(Of XML.SchemaType)
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(S)
    End Sub
    Public Overrides Overloads Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        ' Probe settings go into the same attribute set before the base ones; ReadAttributes uses
        ' the same order.
        Me.NodeProbeToIrradiance.WriteAttributes(Attributes)
        MyBase.WriteAttributes(Attributes)
    End Sub
    Public Overrides Overloads Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Me.NodeProbeToIrradiance.ReadAttributes(Attributes)
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

    ''' <summary>
    ''' Relays a change of the probe node as a change of this node.
    ''' </summary>
    Private Sub Delegate_OnChanged()
        MyBase.RaiseEvent_onChanged()
    End Sub
End Class
