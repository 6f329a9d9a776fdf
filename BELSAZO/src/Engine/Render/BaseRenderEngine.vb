' BaseRenderEngine is the abstract base for render engines, which are graph nodes with one output
' connection, "RenderEngine", carrying the engine itself, and one input connection, "AAEngine",
' for the anti-aliasing engine. m_AAEngine starts as a Pixel engine and is replaced when the input
' connection raises onLinked. The AAEngine property setter relinks that connection rather than
' assigning the field, except when it is given Nothing. Derived classes supply the sampling and
' rendering steps, while SampleIndex and SampleNumber read through to the AA engine. Option
' Compare Text makes string comparisons in this file ignore case.
Option Compare Text

Imports System.ComponentModel
Imports BELSAZO.Engine.AA
Imports BELSAZO.Color

Namespace Engine.Render

  ''' <summary>
  ''' Base RenderEngine
  ''' </summary>
  ''' <remarks>A Material is the conjuncture of ReflectionModels, TransparencyModels and LightModels.
  ''' So a RenderEngine is the main model material.</remarks>
  <TypeConverter(GetType(RenderEngineConverter)), _
  Editor(GetType(RenderEngineEditor), GetType(System.Drawing.Design.UITypeEditor))> _
  Public MustInherit Class BaseRenderEngine
    Inherits Node.BaseNode

    ''' <summary>
    ''' This field is the AA engine in use. It is set to Pixel in Initialize and changed by the
    ''' AAEngine setter and the onLinked handler, and it can become Nothing after disposal or an
    ''' unlink. SampleIndex and SampleNumber read through it directly, so they need it set.
    ''' </summary>
    Protected m_AAEngine As AA.BaseAAEngine

#Region "Structures"

    ''' <summary>
    ''' The Sample structure pairs a color with a 2D position.
    ''' </summary>
    Public Structure Sample
      Dim Color As RTColor
      Dim Position As PointF2D

      Public Sub New(ByVal v_Color As RTColor, ByVal v_Position As PointF2D)
        Color = v_Color
        Position = v_Position
      End Sub
    End Structure

#End Region

#Region "Abstract Method"

    Public MustOverride Function GetSampleColor(PreviousRay As Ray, ByVal v_RTParameters As Scene.RT_Parameters, _
                                                ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, v_Material As Material.BaseMaterial) As RTColor

    Public MustOverride Sub RenderSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters, ByRef Samples() As AA.Sample, ByRef Results() As AA.Sample)
    Public MustOverride Sub Precalc(ByVal v_RTParameters As Scene.RT_Parameters)
    Public MustOverride Function getNextSamples(ByVal TaskIndex As Integer, ByVal v_RTParameters As Scene.RT_Parameters) As AA.Sample()
    Public MustOverride Sub DrawSamples(ByVal v_RTParameters As Scene.RT_Parameters, ByRef arSamplesIn() As AA.Sample, ByRef arSamplesOut() As AA.Sample)

#End Region

#Region "Virtual Method"

    Public MustOverride Function ScanRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, _
                                                ByVal X As Single, ByVal Y As Single, _
                                                Optional ByRef Sampler As Sampler = Nothing, _
                                                Optional ByRef Sampler2 As Sampler = Nothing) As RTColor

#End Region

#Region "Constructor Method"

    Public Sub New()
      MyBase.New()
      Initialize()
    End Sub
    ''' <summary>
    ''' Any connection already stored under each key is removed first, so the one created here is
    ''' the one kept under that key.
    ''' </summary>
    Private Sub Initialize()
      Try
        ' Remove all predefined output connections:
        Me.m_colOutConnection.Remove("RenderEngine")

        ' Create the unique output connection:
        Dim conn As New Node.Connection.BaseRenderEngine(Me)
        ' The output connection carries this engine as its value, so nodes linked to it receive
        ' the render engine itself.
        conn.SetValue(Me)
        Me.m_colOutConnection.Add(conn, "RenderEngine", False)

        ' Remove all predefined input connections:
        Me.m_colInConnection.Remove("AAEngine")

        ' Create the unique input connection:
        Me.m_ConnAAEngine = New Node.Connection.BaseAAEngine(Me)
        Me.m_colInConnection.Add(Me.m_ConnAAEngine, "AAEngine", False)

        ' The default Pixel engine is assigned to the field directly, so the input connection
        ' stays unlinked while it is in use.
        m_AAEngine = New AA.Pixel()

      Catch ex As System.Exception
        Throw New Exception.Exception(ex)
      End Try
    End Sub
    ''' <summary>
    ''' The engine is copied to a local before the input is unlinked. This keeps it reachable for
    ''' the disposal check even if unlinking changes m_AAEngine.
    ''' </summary>
    Private Sub BeforeDisposeRender(ByVal source As Element.BaseElement, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose
      If m_AAEngine IsNot Nothing Then
        Dim aaEngine As AA.BaseAAEngine
        aaEngine = m_AAEngine

        m_ConnAAEngine.LinkedConnection = Nothing
        If aaEngine IsNot Nothing Then
          ' The AA engine is disposed only when it has no clients and no parent. Otherwise it is
          ' left alive for whatever still holds it.
          If aaEngine.ClientCount = 0 And aaEngine.Parent Is Nothing Then
            aaEngine.Dispose()
          End If
          aaEngine = Nothing
        End If
        m_AAEngine = Nothing
      End If
    End Sub
#End Region

#Region "Event Method"

    Public Delegate Sub onRenderingEventHandler(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Percentage As Single, ByRef Cancel As Boolean)
    Public Event onRendering As onRenderingEventHandler
    ''' <summary>
    ''' Cancel is passed ByRef, so a handler can set it to True and the calling renderer can read it
    ''' after RaiseEvent returns.
    ''' </summary>
    Protected Sub RiseOnRendering(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Percentage As Single, Optional ByRef Cancel As Boolean = False)
      RaiseEvent onRendering(v_RTParameters, Percentage, Cancel)
    End Sub

#End Region

#Region "Properties"

    <Browsable(False)> _
    Public Overridable ReadOnly Property SampleIndex() As ULong
      Get
        Return m_AAEngine.SampleIndex
      End Get
    End Property
    <Browsable(False)> _
    Public Overridable ReadOnly Property SampleNumber() As ULong
      Get
        Return m_AAEngine.SampleNumber
      End Get
    End Property

    ''' <summary>
    ''' The override only forwards to the base, but it adds Browsable(False), which hides Name from
    ''' the property grid.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides Property Name() As String
      Get
        Return MyBase.Name
      End Get
      Set(ByVal Value As String)
        MyBase.Name = Value
      End Set
    End Property

    ''' <summary>
    ''' Alghoritm to minimize aliasing, generate the RaySamples for Camera
    ''' </summary>
    <Category("Scene")> _
    <DisplayName("Sampler")> _
    <Browsable(True)> _
    <DefaultValue(CType(Nothing, Object))> _
    Public Overridable Property AAEngine() As AA.BaseAAEngine
      Get
        Return m_AAEngine
      End Get
      Set(ByVal Value As AA.BaseAAEngine)
        ' The connection is unlinked before the fresh Pixel is assigned. If unlinking leads the
        ' handler to clear the field, the Pixel assignment that follows still wins.
        If Value Is Nothing Then
          m_ConnAAEngine.LinkedConnection = Nothing
          m_AAEngine = New AA.Pixel
        Else
          ' This branch does not assign m_AAEngine; it leaves that to m_ConnAAEngine_onLinked. The
          ' value must expose an "AAEngine" output connection.
          m_ConnAAEngine.LinkedConnection = Value.OutConnections("AAEngine")
        End If
      End Set
    End Property

#End Region

#Region "Connections Management"

    Private WithEvents m_ConnAAEngine As Node.Connection.BaseAAEngine

    ''' <summary>
    ''' If the linked node is not an AA engine, the handler returns and the current engine stays.
    ''' Otherwise m_AAEngine ends up as the linked engine, or Nothing when the connection was
    ''' unlinked.
    ''' </summary>
    Private Sub m_ConnAAEngine_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnAAEngine.onLinked
      Dim aaEngine As AA.BaseAAEngine = Nothing

      If Source.LinkedConnection IsNot Nothing Then
        If TypeOf Source.LinkedConnection.Node Is AA.BaseAAEngine Then
          aaEngine = Source.LinkedConnection.Node
        Else
          Return
        End If
      End If

      If (m_AAEngine IsNot Nothing) AndAlso Not m_AAEngine.Equals(aaEngine) Then
        m_AAEngine = Nothing
      End If

      If aaEngine IsNot Nothing Then
        m_AAEngine = aaEngine
      Else
        m_AAEngine = Nothing
      End If
    End Sub

#End Region

#Region "XML"

    ''' <summary>
    ''' Two entries for the same type are appended, version 2.0 first and then 1.0. Only the 2.0
    ''' entries are given the schemas ResourceManager.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
      ' xsd 2.0
      Dim myXSDType As New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "")

      myXSDType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      ' xsd 1.0
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "bn"))
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      Schemas.Add(myXSDType)

      ' xsd 1.0
      myXSDType = New XML.SchemaType("BELSAZO.Engine.Render.BaseRenderEngine", "Schemas/BELSAZO.Engine.Render.BaseRenderEngine.v1.0.xsd", Nothing, 1.0F, "")

      myXSDType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Nothing, 1.0F, ""))
      ' xsd 1.0
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, "bn"))
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
      Schemas.Add(myXSDType)
    End Sub

    ''' <summary>
    ''' When no namespace is given, the engine is written as a generic "node" element with prefix
    ''' "bn" in the BaseNode namespace and xsi type "nt:renderengine", with the class written.
    ''' Otherwise the given tag settings pass through unchanged.
    ''' </summary>
    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
      If v_MainElementNS <> "" Then
        MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
      Else
        MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:renderengine", "nt", True)
      End If
    End Sub
    ''' <summary>
    ''' The base writes its attributes first, and then any "key" and "name" entries are removed, so
    ''' render engines are serialized without them.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As BELSAZO.XML.Attributes)
      MyBase.WriteAttributes(Attributes)

      Attributes.Remove("key")
      Attributes.Remove("name")
    End Sub

#End Region

  End Class

End Namespace
