''' <summary>
''' Builds a fixed private chain of nodes (ray direction, world-space conversion, 3D-to-2D mapping,
''' then the test environment) and reports the environment's color as its own "Color" output. Each
''' inner node is created with CanSave set to False, and they are wired from the sampler back to the
''' ray source. GetElaboration reads the result through the private m_AppoColor connection, which is
''' linked to the environment's color output. Initialize sets the name and the mapping pattern, and
''' Clear runs it again after the base reset.
''' </summary>
Public Class EnvironmentTest
    Inherits Global.BELSAZO.Node.NColorF

#Region " DECLARATIONS "
    ''' <summary>
    ''' Public output registered in m_colOutConnection under the name "Color", so other nodes link
    ''' to this connection rather than to the inner chain.
    ''' </summary>
    Public ReadOnly Out_Color As Global.BELSAZO.Node.Connection.Color
    Private NodeTestEnvironment As Node.TestEnvironment
    Private NodeXYZ2UV As Global.BELSAZO.Node.XYZ2UV
    Private NodeP3DToWorldSpace As Global.BELSAZO.Node.P3DToWorldSpace
    Private NodeRayDirection As Global.BELSAZO.Node.RayDirection

    ''' <summary>
    ''' Private connection owned by this node and linked to NodeTestEnvironment.Out_Color; it is the
    ''' single point through which GetElaboration pulls the chain's result.
    ''' </summary>
    Private m_AppoColor As Global.BELSAZO.Node.Connection.Color
#End Region

#Region " CONSTRUCTOR "
    Public Sub New()
        MyBase.New()

        m_FileInfo = My.Resources.Messages.FileInfo   ' Set the version

        NodeTestEnvironment = New Node.TestEnvironment
        NodeTestEnvironment.CanSave = False


        NodeXYZ2UV = New Global.BELSAZO.Node.XYZ2UV()
        NodeXYZ2UV.CanSave = False
        ' Set only here in the constructor; Initialize, and so Clear, does not assign the mapping
        ' type again.
        NodeXYZ2UV.MappingType = CType(0, Global.BELSAZO.Node.XYZ2UV.MappingEnum)
        ' The environment samples at the 2D point that XYZ2UV produces from the 3D input linked to
        ' it below.
        NodeTestEnvironment.In_PointF2D.LinkedConnection = NodeXYZ2UV.Out_PointF2D

        NodeP3DToWorldSpace = New Global.BELSAZO.Node.P3DToWorldSpace()
        NodeP3DToWorldSpace.CanSave = False

        NodeXYZ2UV.In_Point3D.LinkedConnection = NodeP3DToWorldSpace.Out_P
        NodeRayDirection = New Global.BELSAZO.Node.RayDirection()
        NodeRayDirection.CanSave = False

        ' Closes the chain at its source: ray direction feeds the world-space conversion, which
        ' feeds XYZ2UV.
        NodeP3DToWorldSpace.In_P.LinkedConnection = NodeRayDirection.Out_P
        m_AppoColor = New Global.BELSAZO.Node.Connection.Color(Me)
        m_AppoColor.LinkedConnection = NodeTestEnvironment.Out_Color
        Out_Color = New Global.BELSAZO.Node.Connection.Color(Me)
        m_colOutConnection.Add(Out_Color, "Color", False)
        ' Must run after the inner nodes exist, because it writes NodeXYZ2UV.Pattern.
        Initialize()
    End Sub
#End Region

#Region " INITIALIZE "
    Private Sub Initialize()
        Try
            m_Name = "EnvironmentTestShader"
            ' Pattern of 5 by 5 is applied on construction and again on every Clear.
            NodeXYZ2UV.Pattern = New PointF2D(5, 5)

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region " CLEAR "
    ''' <summary>
    ''' Declared Shadows, so this version runs only when called through an EnvironmentTest
    ''' reference; a call through a base-typed reference runs only the base Clear and skips
    ''' Initialize.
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

#Region " DISPOSE "
    ''' <summary>
    ''' Rilascia le risorse occupate da un oggetto
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not (m_Disposed) Then
            ' Inner nodes and both connections are released only on an explicit dispose, and only
            ' the first time thanks to the m_Disposed check.
            If (disposing) Then
                Out_Color.Dispose()
                NodeP3DToWorldSpace.Dispose()
                NodeRayDirection.Dispose()
                NodeXYZ2UV.Dispose()
                NodeTestEnvironment.Dispose()
                m_AppoColor.Dispose()
            End If
        End If

        ' Now call dispose of the base class.
        MyBase.Dispose(disposing)

        ' Set after the base call, so a second Dispose skips the inner nodes but still calls
        ' MyBase.Dispose again.
        m_Disposed = True
    End Sub
#End Region


#Region " PUBLIC METHODS "
    Public Overrides Function GetElaboration(ByVal parameter As Global.BELSAZO.Node.Connection.ConnectionParameter) As Color.ColorF
        Return m_AppoColor.getValue(parameter)
    End Function
#End Region

#Region " METHODS: XML "
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        Dim aType As XML.SchemaType

        ' Registers one schema, version 1.0, with three inner schemas from the shared BELSAZO
        ' resources.
        aType = New XML.SchemaType("BELSAZO.ShadersLib.EnvironmentTest", "PlugIns/Schemas/BELSAZO.ShadersLib.EnvironmentTest.v1.0.xsd", ShadersLib.Resources.Schemas.ResourceManager, 1.0, "")
        aType.InnerSchemas = New List(Of XML.SchemaType)
        aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        aType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Global.BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(aType)
    End Sub


#End Region

End Class
