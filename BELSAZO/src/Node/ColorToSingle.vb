' Turns a color input into a single number, using one of four conversions selected by ConvertType.
' The color input is set to ColorF.Zero on construction and again on every Clear. The conversion
' type raises a change event only when it actually changes, and it is saved to XML by its enum
' name. On reading it is assigned to the field directly, so no event is raised.
Imports BELSAZO.XML
Imports BELSAZO.Node.Connection
Imports BELSAZO.Color

Namespace Node

Public NotInheritable Class ColorToSingle
  Inherits BaseNode(Of Single)

#Region " Connections "

  ' Out
  Public ReadOnly Out_Single As New Connection.Single(Me)

  ' In
  Public ReadOnly In_Color As New Connection.Color(Me)


#End Region


  Public Sub New()
    MyBase.New()

    ' Connessioni
    m_colOutConnection.Add(Out_Single, "Single")

    m_colInConnection.Add(In_Color, "Color")

    Initialize()
  End Sub

#Region " Initialization "

  Private Sub Initialize()
    Try
      In_Color.SetValue(ColorF.Zero)
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try
  End Sub

  Public Overrides Sub Clear()
    Try
      MyBase.Clear()
      Initialize()
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try
  End Sub

#End Region

#Region " Dispose "

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_Disposed Then
      If disposing Then
        ' Dispose delle connessioni
        Out_Single.Dispose()
        In_Color.Dispose()
      End If

    End If
    MyBase.Dispose(disposing)
    Me.m_Disposed = True
  End Sub


#End Region

  ''' <summary>
  ''' Selects the formula used by GetElaboration. The two normal-map modes turn the red and blue
  ''' channels into a direction in the XZ plane.
  ''' </summary>
  Public Enum ConvertEnum
    Saturation
    Grayscale
    NormalMap
    NormalMapOneQuadrant
  End Enum


  ''' <summary>
  ''' A new node starts in Saturation mode. ReadAttributes keeps the current value when the
  ''' attribute is absent.
  ''' </summary>
  Private m_ConvertType As ConvertEnum = ConvertEnum.Saturation
  Public Property ConvertType() As ConvertEnum
    Get
      Return m_ConvertType
    End Get
    Set(ByVal value As ConvertEnum)
      ' Assigning the value the property already holds raises no change event.
      If m_ConvertType <> value Then
        m_ConvertType = value
        RaiseEvent_onChanged()
      End If
    End Set
  End Property


  Public Overrides Function GetElaboration(ByVal parameter As Node.Connection.ConnectionParameter) As Single

    Dim val As ColorF = In_Color.GetValue(parameter)
    Select Case m_ConvertType
      Case ConvertEnum.Saturation
        ' In Saturation mode the result is the color's Average(), not a separate saturation
        ' formula.
        Return val.Average()
      Case ConvertEnum.Grayscale
        Return val.Luminance()
      ' R and B are remapped from [0,1] to [-1,1] as x and z, with y fixed at 0. The angle divided
      ' by π is shifted up by 2 when negative and then halved. For example, a yaw2 of -π/2 gives
      ' -0.5, then 1.5, then 0.75.
      Case ConvertEnum.NormalMap
        ' Color became normal
        Dim n As New Point3D(val.R * 2 - 1, 0, val.B * 2 - 1)
        Dim result As Single = n.yaw2()
        result /= Math.PI

        ' Convert range to [0, 2]
        If result < 0 Then result += 2.0F

        ' Convert range to [0, 1]
        result /= 2.0F

        Return result
      Case ConvertEnum.NormalMapOneQuadrant
        ' Color became normal
        Dim n As New Point3D(val.R, 0, val.B)
        Dim result As Single = n.yaw2()
        result /= Math.PI

        ' Convert range to [0, 1]
        result *= 2

        Return result
      ' Reached only for a value outside the four named members, which Enum.Parse can produce from
      ' a numeric string such as "7".
      Case Else
        Return 0
    End Select
  End Function

#Region " XML "

  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
    Dim mySchema As New XML.SchemaType("BELSAZO.Node.ColorToSingle", "Schemas/BELSAZO.Node.ColorToSingle.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    Schemas.Add(mySchema)

    ' <v1.1>
    mySchema = New XML.SchemaType("BELSAZO.Node.ColorToSingle", "Schemas/BELSAZO.Node.ColorToSingle.v1.0.xsd", Nothing, 1.0, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
    Schemas.Add(mySchema)
    ' </v1.1>
  End Sub

  Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
    MyBase.WriteAttributes(Attributes)

    ' Stored by member name, for example "NormalMapOneQuadrant".
    Attributes.Add(New XML.Attribute("converttype", m_ConvertType.ToString))
  End Sub

  Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
    Dim val As String
    val = Attributes.Read("converttype", False)
    If val IsNot Nothing Then
      ' Enum.Parse is case-sensitive here and throws on an unknown name. The field is set
      ' directly, so reading a file raises no change event.
      m_ConvertType = System.Enum.Parse(m_ConvertType.GetType, val)
    End If

    ' The node's own attribute is read before the base attributes.
    MyBase.ReadAttributes(Attributes)
  End Sub

#End Region

End Class
End Namespace
