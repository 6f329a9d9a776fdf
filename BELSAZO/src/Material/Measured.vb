Option Compare Text

Imports System.ComponentModel
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection

Namespace Material

  ''' <summary>
  ''' A material define surface properties of the object in the scene. (Depoliant surface)
  ''' </summary>
  <Browsable(True)> _
  Public Class Measured
    Inherits NewMaterial

    Private m_Filename As String
    ''' <summary>
    ''' Reflectance data loaded from m_Filename. It is Nothing while the name is empty and is passed
    ''' as is to the BxDF built in GetBxDF.
    ''' </summary>
    Private m_brdf As BRDF.MeasuredBxDFData

    Sub New()
      Initialize()
    End Sub

    Private Sub Initialize()
      Try
        m_Filename = ""
        m_brdf = Nothing
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub

    Public Overrides Sub Clear()
      Try
        ' Inizialize
        MyBase.Clear()
        Initialize()
      Catch ex As System.Exception
        Throw New BELSAZO.Exception.Exception(ex)
      End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

      If Not m_Disposed Then
        If disposing Then
          ' N.B.: non chiamare Dispose() sui membri della classe che possono essere Nothing
          ' da altre parti della classe (Ad esempio Parent), ma solo su quelli appena
          ' utilizzati, altrimenti si perde il riferimento all'oggetto senza
          ' effettuarne la liberazione.
        End If
        ' Release shared resources
      End If

      ' Release unshared resources
      MyBase.Dispose(disposing)

      ' Rimanda la chiamata al Dispose della classe base
      m_Disposed = True
    End Sub


    <Editor(GetType(BELSAZO.AttributeEditors.FileNameEditorBSDF), _
            GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property Filename() As String
      Get
        Return m_Filename
      End Get
      Set(ByVal value As String)
        ' With Option Compare Text this comparison ignores case, so a name that differs only in
        ' letter case neither reloads the data nor replaces the stored name.
        If value <> m_Filename Then
          ' An empty name drops the loaded data, leaving m_brdf Nothing.
          If value = "" Then
            m_brdf = Nothing
          Else
            ' Assigning a new name loads the reflectance data right away, so any failure from
            ' Create surfaces at assignment time, including during XML load.
            m_brdf = BRDF.MeasuredBxDFData.Create(value)
          End If
          m_Filename = value
        End If
      End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property ColorMap() As Map.Color
      Get
        Return m_ColorMap
      End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property OpacityMap() As Map.Color
      Get
        Return m_OpacityMap
      End Get
    End Property

    ''' <summary>
    ''' Sums the diffuse term over all lights. Each light's color scales the BRDF value for the
    ''' point. SColor is reset to zero and not added to here.
    ''' </summary>
    Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As BELSAZO.Instance.Light, ByRef DColor As Color.ColorF, ByRef SColor As Color.ColorF)
      Dim LightColor As Color.ColorF
      Dim DiffColor As Color.ColorF = Color.ColorF.Zero, SpecColor As Color.ColorF = Color.ColorF.Zero

      DColor = Color.ColorF.Zero
      SColor = Color.ColorF.Zero


      ' Esegue i calcoli per ogni luce
      If arLights IsNot Nothing Then

        ' Lights whose color fails CheckPositiveNoZero are skipped without querying the BRDF.
        For i As Integer = 0 To arLights.Length - 1

          ' Ottiene l'intensità della luce e ne calcola il colore del punto
          LightColor = arLights(i).Get_SurfaceLight(r_RenderSession)

          ' Controlla se l'intensità della luce è positiva
          If LightColor.CheckPositiveNoZero Then

            ' Ottiene il filtro diffuso
            Get_SurfaceBRDF(r_RenderSession, DiffColor)

            ' DiffColor is reloaded for each light before scaling, so one light's product does not
            ' carry into the next.
            DiffColor *= LightColor
            DColor += DiffColor
          End If

        Next    ' Prossima luce
      End If

    End Sub

    Public Overrides Function Get_SurfaceScanLine(ByRef r_RenderSession As RenderSession, _
                           ByRef arLights() As BELSAZO.Instance.Light) As Color.ColorF
      Dim DiffuseColor As Color.ColorF = Color.ColorF.Zero
      Dim SpecularColor As Color.ColorF = Color.ColorF.Zero
      Dim AmbientColor As Color.ColorF


      'a sufficiently small variation of the material 
      'is represented by a BSDF that is in general a combination of a BRDF and a BTDF.


      ' Aggiunte le seguenti righe per evitare incongruenze con BxDF
      r_RenderSession.BxDF = Nothing

      ' Normalizza il vettore Normale di renderizzazione.
      r_RenderSession.N.Normalize()
      ' The normal is kept before the bump map changes it, so later steps can still reach the
      ' unperturbed surface normal.
      r_RenderSession.NOld = r_RenderSession.N


      ' Calcola la "Perturbazione" della normale dovuta già dalla mappa di Bump
      If m_BumpMap.Intensity > 0 AndAlso m_BumpMap.InConnectionLinked IsNot Nothing Then
        ' The bump offset is added only when the map has a positive intensity and a linked input;
        ' otherwise N stays the plain normalized normal.
        Dim DeltaBumpPoint As Point3D = m_BumpMap.Get_Value(r_RenderSession)

        ' Add the Perturbation
        r_RenderSession.N += DeltaBumpPoint

        ' Normalizes the Bump Point (dovrebbe essere sempre un vettore normalizzato comunque)
        r_RenderSession.N.Normalize()

      End If

      ' Se il Materiale possiede dei Filtri Luce di Renderizzazione, si effettua il rendering del colore per ogni Luce.
      If arLights.Length > 0 Then

        ' Controlla se il punto è in ombra.
        Get_ShadowScanLine(r_RenderSession, arLights)

        ' Get the color of materail depending to lights
        Get_SurfaceLights(r_RenderSession, arLights, DiffuseColor, SpecularColor)

      Else

        DiffuseColor = Color.ColorF.Zero
        SpecularColor = Color.ColorF.Zero

      End If

      ' Gestione dell'ambiente
      AmbientColor = Color.ColorF.Zero
      If r_RenderSession.Scene.EnvironmentMap.InConnection.LinkedConnection IsNot Nothing Then
        ' The reflection is traced on a clone, so changing Ray and V does not disturb the caller's
        ' session for later shading steps.
        Dim reflectionRS As RenderSession = r_RenderSession.Clone
        ' The reflection is built from a dummy ray whose direction is the view vector V. Its
        ' result then becomes both the ray and the new V of the cloned session.
        reflectionRS.Ray = New Ray(Point3D.Zero, r_RenderSession.V, Ray.RayType.Dummy)
        Dim Rf As Ray = Ray.Reflection(reflectionRS)
        reflectionRS.Ray = Rf
        reflectionRS.V = Rf.D
        AmbientColor = r_RenderSession.Scene.EnvironmentMap.Get_Value(reflectionRS)
      End If
      ' The specular result from the lights is replaced here, so specular comes only from the
      ' environment reflection. With no environment map linked, it is zero.
      SpecularColor = AmbientColor

      ' Sets Up the Color of the point
      Return DiffuseColor + SpecularColor

    End Function

    ''' <summary>
    ''' Only D and kD are set, both to 1. The other outputs keep whatever the caller passed in.
    ''' </summary>
    Public Overrides Sub UseEnergyPreserving(ByVal r_RenderSession As RenderSession, ByRef D As Single, ByRef S As Single, ByRef T As Color.ColorF, ByRef kD As Single, ByRef kS As Single, ByRef kT As Single, ByRef mD As Single, ByRef mS As Single, ByRef mT As BELSAZO.Color.ColorF)
      ' Nessuna conservazione di energia
      D = 1
      kD = 1
    End Sub

    Friend Overrides Function GetBxDF(ByRef r_RenderSession As RenderSession) As BRDF.BxDF_Type
      Return New BELSAZO.BRDF.Measured(r_RenderSession, m_brdf, r_RenderSession.lambda)
    End Function

#Region "XML"

    ''' <summary>
    ''' The newest schema version is added first. Version 1.1 pairs with BaseMaterial 2.1 and
    ''' NewMaterial 1.1, while 1.0 pairs with BaseMaterial 2.0 and NewMaterial 1.0.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

      ' 1.1
      Dim baseSchema As New XML.SchemaType("BELSAZO.Material.Measured", "Schemas/BELSAZO.Material.Measured.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "me")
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
      baseSchema = New XML.SchemaType("BELSAZO.Material.Measured", "Schemas/BELSAZO.Material.Measured.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "me")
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

    ''' <summary>
    ''' Base attributes are written first; the file name follows as a plain attribute and is stored
    ''' even when empty.
    ''' </summary>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)

      MyBase.WriteAttributes(Attributes)

      ' filename
      Attributes.Add(New XML.Attribute("filename", m_Filename))

    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
      Dim tmpString As String

      If Not Attributes.Contains("filename") Then
        tmpString = Attributes.Read("filename", False)
        If tmpString IsNot Nothing Then
          ' Setting through the property rather than the field also loads the reflectance data for
          ' the name read.
          Me.Filename = tmpString
        End If
      End If

      MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

  End Class
End Namespace
