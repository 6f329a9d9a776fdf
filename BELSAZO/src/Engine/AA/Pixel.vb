' The Pixel anti-aliasing engine produces one sample per pixel and does no anti-aliasing.
' GetMaxSamples reports 1. GetAASamples hands out that single sample, built from the incoming
' pixel's Position with 1.0 as its second argument, on the first call and returns 0 on every later
' call. SetSchemas appends the XSD description used to serialize this engine.
Namespace Engine.AA
  ''' <summary>
  ''' Generate some sample start from a specific one. And calculate the Color of this sample. 
  ''' </summary>
  <System.ComponentModel.Browsable(False)> _
  Public Class Pixel
    Inherits BaseAAEngine

#Region "Constructor Method"

    ''' <summary>
    ''' Initialize is empty, but both the constructor and Clear call it, so reset logic added there
    ''' runs in both paths.
    ''' </summary>
    Public Sub New()
      Initialize()
    End Sub
    Private Sub Initialize()
    End Sub

    ''' <summary>
    ''' The base state is cleared first and then Initialize runs. Any failure is wrapped in the
    ''' project's Exception.Exception.
    ''' </summary>
    Public Overrides Sub Clear()
      Try
        MyBase.Clear()
        Me.Initialize()
      Catch ex As System.Exception
        Throw New Exception.Exception(ex)
      End Try
    End Sub

#End Region

#Region "Private Method"

    Friend Overrides Function GetMaxSamples() As Integer
      Return 1
    End Function

#End Region

#Region "Public Method"

    ''' <summary>
    ''' Generate the samples for take away the aliasing, this GenSamples depend from the specific implementation of the Sampler
    ''' </summary>
    ''' <returns>NumGeneratedSamples or 0 (no more samples)</returns>
    Public Overrides Function GetAASamples(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Pixel As Sample, ByRef Samples() As Sample, ByVal NumGeneratedSamples As Integer) As Integer
      ' NumGeneratedSamples counts the samples already produced for this pixel. For example, the
      ' first call with 0 fills Samples(0) and returns 1, and the next call with 1 returns 0,
      ' which ends the sampling.
      If NumGeneratedSamples > 0 Then Return 0

      ' Samples must already hold at least one element. This matches the 1 returned by
      ' GetMaxSamples.
      Samples(0) = New Sample(Pixel.Position, 1.0F)
      Return 1
    End Function

#End Region

#Region "XML"

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
      ' xsd 1.0
      Dim myXSDType As New XML.SchemaType("BELSAZO.Engine.AA.Pixel", "Schemas/BELSAZO.Engine.AA.Pixel.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")

      ' Each inner schema carries its own type name, resource path, version and prefix. Only the
      ' BaseNode schema uses a prefix, "bn".
      myXSDType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      ' xsd 1.0
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "bn"))
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
      ' xsd 1.0
      myXSDType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Engine.AA.BaseAAEngine", "Schemas/BELSAZO.Engine.AA.BaseAAEngine.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))

      ' The entry is appended, not replacing anything, so the list collects entries from every
      ' class that adds to it.
      Schemas.Add(myXSDType)
    End Sub

#End Region

  End Class

End Namespace
