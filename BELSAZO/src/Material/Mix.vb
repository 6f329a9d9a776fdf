' Renders each shaded point with one of two linked sub-materials and hands it all of that point's
' work. The materials arrive through two input connections. Their onLinked handlers keep
' m_Material1 and m_Material2, and the instance registrations on those materials, in step with the
' links, so the Material1 and Material2 setters only change links. ChooseMaterial picks a slot on
' each call from the Amount map and a hash of the point, the view and both materials, and every
' render entry point calls it anew. Initialize builds the map and connections and is run again by
' Clear, which first tears down any earlier ones.
Imports System.ComponentModel
Imports BELSAZO.Map
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Exception
Imports BELSAZO.Instance

Namespace Material

  <Browsable(True)> _
  Public Class Mix
    Inherits NewMaterial
    Implements IHasMaterial

#Region " Members "

    ''' <summary>
    ''' Input connections for the two slots; WithEvents lets their onLinked events refresh the
    ''' matching material field below.
    ''' </summary>
    Private WithEvents m_ConnMaterial1 As Node.Connection.BaseMaterial
    Private WithEvents m_ConnMaterial2 As Node.Connection.BaseMaterial

    ''' <summary>
    ''' Resolved materials behind the connections, set through SetMaterialNoConnection from the link
    ''' handlers and reset to Nothing by Initialize and Dispose.
    ''' </summary>
    Protected m_Material1 As NewMaterial
    Protected m_Material2 As NewMaterial

    ''' <summary>
    ''' Mixing weight that ChooseMaterial reads per point to decide between the two slots.
    ''' </summary>
    Protected m_AmountMap As Map.Single

#End Region

#Region " Constructor & Finalizer "

    Sub New()
      Initialize()
    End Sub

    Private Sub Initialize()
      Try

        ' Skipped on first construction, when the map is still Nothing; on Clear the old map is
        ' removed from m_colMap by its key and disposed, so the fresh map added next is not left
        ' beside it.
        If m_AmountMap IsNot Nothing Then
          m_colMap.Remove("Amount")
          m_AmountMap.Dispose()
          m_AmountMap = Nothing
        End If
        ' The "mi" namespace matches the prefix the Mix schemas register in SetSchemas.
        m_AmountMap = m_colMap.Add(New Map.Single, New XML.NameSpace("mi", "BELSAZO.Material.Mix"), "Amount", Nothing)
        m_AmountMap.Intensity = 0.5

        ' The old material is released while its old connection still exists, because
        ' ReleaseMaterial unlinks through that connection before the connection is replaced.
        If m_Material1 IsNot Nothing Then
          ReleaseMaterial(m_Material1, m_ConnMaterial1)
          m_Material1 = Nothing
        End If
        m_colInConnection.Remove("Material1")
        m_ConnMaterial1 = New Node.Connection.BaseMaterial(Me)
        m_ConnMaterial1.CanFlow = False
        ' Registered under the key "Material1", the same key removed above when Initialize runs
        ' again from Clear.
        m_colInConnection.Add(m_ConnMaterial1, "Material1", False)

        If m_Material2 IsNot Nothing Then
          ReleaseMaterial(m_Material2, m_ConnMaterial2)
          m_Material2 = Nothing
        End If
        m_colInConnection.Remove("Material2")
        m_ConnMaterial2 = New Node.Connection.BaseMaterial(Me)
        m_ConnMaterial2.CanFlow = False
        m_colInConnection.Add(m_ConnMaterial2, "Material2", False)

      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Unlinks one of the two materials. The argument holds the material while its link is cleared,
    ''' so the ClientCount and Parent checks still reach it even if the link change resets the field.
    ''' It is disposed only when nothing else uses it and it has no parent.
    ''' </summary>
    Private Shared Sub ReleaseMaterial(ByVal v_Material As NewMaterial, ByVal v_Conn As Node.Connection.BaseMaterial)
      v_Conn.LinkedConnection = Nothing
      If v_Material.ClientCount = 0 And v_Material.Parent Is Nothing Then
        v_Material.Dispose()
      End If
    End Sub

    Public Overrides Sub Clear()
      Try
        ' pulisce gli oggetti della classe base
        MyBase.Clear()
        ' inizializza gli oggetti della classe
        Initialize()
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Linked materials are released only when disposing is True, but the fields are cleared in
    ''' every case; m_Disposed keeps a second call from releasing them again.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      If Not m_Disposed Then
        If disposing Then
          ' N.B.: non chiamare Dispose() sui membri della classe che possono essere Nothing
          ' da altre parti della classe (Ad esempio Parent), ma solo su quelli appena
          ' utilizzati, altrimenti si perde il riferimento all'oggetto senza
          ' effettuarne la liberazione.

          If m_AmountMap IsNot Nothing Then
            m_AmountMap.Dispose()
          End If

          ' Each material is disposed here only if ReleaseMaterial finds it unused and without a
          ' parent; otherwise only the link is cleared.
          If m_Material1 IsNot Nothing Then

            ReleaseMaterial(m_Material1, m_ConnMaterial1)
          End If

          If m_Material2 IsNot Nothing Then

            ReleaseMaterial(m_Material2, m_ConnMaterial2)
          End If

        End If
        ' Release shared resources
        m_AmountMap = Nothing
        m_Material1 = Nothing
        m_Material2 = Nothing
      End If

      ' Release unshared resources
      MyBase.Dispose(disposing)

      ' Rimanda la chiamata al Dispose della classe base
      m_Disposed = True
    End Sub

#End Region

#Region " Properties "

    <Browsable(False)> _
    Public Overrides ReadOnly Property Trasparent() As Boolean
      Get
        ' Always reports opaque, whatever the two linked materials report.
        Return False
      End Get
    End Property

    <Category("Maps")> _
    Public ReadOnly Property AmountMap() As Map.Single
      Get
        Return m_AmountMap
      End Get
    End Property


#Region "Material"

    <Category("Materials"), Browsable(True), DefaultValue(CType(Nothing, Object))> _
    Public Overridable Property Material1() As NewMaterial
      Get
        Return m_Material1
      End Get
      Set(ByVal Value As NewMaterial)
        ' Only the link changes here; m_Material1 itself is updated in m_ConnMaterial1_onLinked. A
        ' non-null Value must expose an output connection named "Material".
        If Value Is Nothing Then
          m_ConnMaterial1.LinkedConnection = Nothing
        Else
          m_ConnMaterial1.LinkedConnection = Value.OutConnections("Material")
        End If
      End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Material1Link() As Node.Connection.BaseMaterial
      Get
        Return m_ConnMaterial1
      End Get
    End Property

    <Category("Materials"), Browsable(True), DefaultValue(CType(Nothing, Object))> _
    Public Overridable Property Material2() As NewMaterial
      Get
        Return m_Material2
      End Get
      Set(ByVal Value As NewMaterial)
        ' Same link-only behaviour as Material1, driving m_Material2 through
        ' m_ConnMaterial2_onLinked.
        If Value Is Nothing Then
          m_ConnMaterial2.LinkedConnection = Nothing
        Else
          m_ConnMaterial2.LinkedConnection = Value.OutConnections("Material")
        End If
      End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Material2Link() As Node.Connection.BaseMaterial
      Get
        Return m_ConnMaterial2
      End Get
    End Property

    ''' <summary>
    ''' Mix does not use the single-material slot of IHasMaterial: the getter returns Nothing and
    ''' the setter discards its value.
    ''' </summary>
    <Browsable(False)> _
    Public Property Material() As BaseMaterial Implements IHasMaterial.Material
      Get
        Return Nothing
      End Get
      Set(ByVal value As BaseMaterial)
      End Set
    End Property

#End Region

#End Region

#Region "Render"
    ''' <summary>
    ''' When both slots are empty, DColor and SColor are left as the caller passed them.
    ''' </summary>
    Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As Color.ColorF)

      Dim chosenMaterial As NewMaterial

      chosenMaterial = ChooseMaterial(r_RenderSession)

      If chosenMaterial IsNot Nothing Then
        chosenMaterial.Get_SurfaceLights(r_RenderSession, arLights, DColor, SColor)
      End If

    End Sub

    ''' <summary>
    ''' With no material in either slot the point renders as zero colour.
    ''' </summary>
    Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light) As Color.ColorF
      Dim chosenMaterial As NewMaterial

      chosenMaterial = ChooseMaterial(r_RenderSession)

      If chosenMaterial Is Nothing Then
        Return Color.ColorF.Zero
      Else
        Return chosenMaterial.Get_SurfaceScanLine(r_RenderSession, arLights)
      End If
    End Function

    ''' <summary>
    ''' Returns Nothing when both slots are empty, so callers must handle a missing BxDF.
    ''' </summary>
    Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
      Dim chosenMaterial As NewMaterial

      chosenMaterial = ChooseMaterial(r_RenderSession)

      If chosenMaterial Is Nothing Then
        Return Nothing
      Else
        Return chosenMaterial.GetBxDF(r_RenderSession)
      End If
    End Function

#End Region

#Region "Methods"
    ''' <summary>
    ''' Matches by GetHashCode; if the same material fills both slots, both are cleared. Clearing
    ''' goes through the properties, so the connections are unlinked and the fields follow through
    ''' the link handlers.
    ''' </summary>
    Friend Sub RemoveMaterial(ByVal MaterialToRemove As BaseMaterial) Implements IHasMaterial.RemoveMaterial
      If MaterialToRemove IsNot Nothing Then
        If m_Material1 IsNot Nothing AndAlso MaterialToRemove.GetHashCode = m_Material1.GetHashCode Then
          Material1 = Nothing
        End If
        If m_Material2 IsNot Nothing AndAlso MaterialToRemove.GetHashCode = m_Material2.GetHashCode Then
          Material2 = Nothing
        End If
      End If
    End Sub

    ''' <summary>
    ''' A single filled slot is returned without reading the map; only when both are filled does
    ''' Amount decide.
    ''' </summary>
    Public Function ChooseMaterial(ByRef r_RenderSession As RenderSession) As NewMaterial
      Dim Amount As Single

      If Material1 Is Nothing Then
        If Material2 IsNot Nothing Then
          Return Material2
        Else
          Return Nothing
        End If
      Else
        If Material2 Is Nothing Then
          Return Material1
        Else
          Amount = AmountMap.Get_Value(r_RenderSession)
          ' Amount at or below 0 always gives Material1 and at or above 1 always Material2, so the
          ' hash is consulted only strictly between them.
          If Amount <= 0 Then
            Return Material1
          ElseIf Amount >= 1 Then
            Return Material2
          Else
            ' Example: Amount 0.5 and Hash 0.3 gives 0.5 < 0.3 false, so Material2; Hash 0.7 gives
            ' Material1. Raising Amount narrows the Material1 branch, so more points take
            ' Material2.
            Dim Hash As Single = modCommons.HashFloat(r_RenderSession.P, r_RenderSession.V, Material1, Material2)
            If Amount < Hash Then
              Return Material1
            Else
              Return Material2
            End If
          End If
        End If
      End If
    End Function
#End Region

#Region "Connections"
    ''' <summary>
    ''' _material is ByRef, so the caller's field is updated in place. A different old material
    ''' drops this instance first; the new one, if any, then registers it, and Nothing leaves the
    ''' slot empty.
    ''' </summary>
    Private Sub SetMaterialNoConnection(ByRef _material As NewMaterial, ByVal value As BaseMaterial)
      If _material IsNot Nothing AndAlso Not _material.Equals(value) Then
        _material.RemoveInstance(Me)
        _material = Nothing
      End If
      If value IsNot Nothing Then
        _material = value
        _material.AddInstance(Me)
      Else
        _material = Nothing
      End If
    End Sub
    Private Sub m_ConnMaterial1_onLinked(ByVal Source As BaseConnection) Handles m_ConnMaterial1.onLinked
      ConnMaterial_onLinked(m_Material1, Source)
    End Sub
    Private Sub m_ConnMaterial2_onLinked(ByVal Source As BaseConnection) Handles m_ConnMaterial2.onLinked
      ConnMaterial_onLinked(m_Material2, Source)
    End Sub
    ''' <summary>
    ''' Only a linked node of type NewMaterial fills the slot; an unlink, or a link to any other
    ''' node type, empties it.
    ''' </summary>
    Private Sub ConnMaterial_onLinked(ByRef _material As NewMaterial, ByVal Source As BaseConnection)
      Dim mat As BaseMaterial = Nothing
      If Source.LinkedConnection IsNot Nothing AndAlso TypeOf Source.LinkedConnection.Node Is NewMaterial Then
        mat = Source.LinkedConnection.Node
      End If
      SetMaterialNoConnection(_material, mat)
    End Sub


#End Region

#Region "XML"

    ''' <summary>
    ''' Version 1.1 is added before 1.0; the two lists differ only in the Mix file and in the
    ''' BaseMaterial (2.1 against 2.0) and NewMaterial (1.1 against 1.0) schema versions.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

      ' 1.1
      Dim baseSchema As New XML.SchemaType("BELSAZO.Material.Mix", "Schemas/BELSAZO.Material.Mix.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "mi")
      baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1, "mat"))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "su"))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

      Schemas.Add(baseSchema)

      ' 1.0
      baseSchema = New XML.SchemaType("BELSAZO.Material.Mix", "Schemas/BELSAZO.Material.Mix.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "mi")
      baseSchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1, ""))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2, "mat"))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.NewMaterial", "Schemas/BELSAZO.Material.NewMaterial.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "su"))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2, ""))
      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

      baseSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1, ""))

      Schemas.Add(baseSchema)
    End Sub

#End Region


  End Class

End Namespace
