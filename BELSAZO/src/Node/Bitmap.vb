' Samples an image at a 2D point taken from the point input and outputs that pixel as the node's
' color. The node owns one ImageBase, whose kind is picked from the file extension when FileName
' is set: ".HDR" gets an HDR image, any other extension a Drawing.Bitmap, and switching kind
' disposes the old image. Bifilter, exposure and gamma are kept in fields and copied onto the
' image whenever it exists and again on every FileName assignment, so values set before a file is
' chosen still reach it. The XML methods store these four values as attributes, and change events
' from the image are passed on as the node's own change event.
Option Compare Text

Imports System.IO
Imports System.ComponentModel
Imports System.Drawing.Design
Imports BELSAZO.Node.Connection
Imports BELSAZO.Color
Imports BELSAZO.Resources
Imports BELSAZO.XML
Imports BELSAZO.Drawing
Imports BELSAZO.Exception

Namespace Node
Public NotInheritable Class Bitmap
  Inherits BaseNode(Of ColorF)
  Implements iBitmap

#Region " Connections "

  ' Out
  Public ReadOnly Out_Color As New Connection.Color(Me)

  ' In
  Public ReadOnly In_Point As New Connection.PointF2D(Me)

#End Region

    ''' <summary>
    ''' Both connections are added to the node's collections before Initialize runs, so the default
    ''' point is set on an input that is already registered.
    ''' </summary>
    Public Sub New()
    MyBase.New()

    ' Connessioni
    m_colOutConnection.Add(Out_Color, "Color")

    m_colInConnection.Add(In_Point, "Point")

    Initialize()
  End Sub

#Region " Initialization "

  ''' <summary>
  ''' Defaults are the point (0,0), filtering on, exposure 0 and gamma 1. The fields are written
  ''' directly rather than through the properties, so an image that already exists only receives
  ''' these values on the next FileName assignment.
  ''' </summary>
  Private Sub Initialize()
    Try
      In_Point.SetValue(New PointF2D(0, 0))
      m_bBifilter = True
      m_Exposure = 0
      m_Gamma = 1.0F
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try
  End Sub

  ''' <summary>
  ''' The base state is cleared first and the defaults reapplied afterwards. m_Image is neither
  ''' disposed nor replaced here, so the loaded file name survives a Clear.
  ''' </summary>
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

  ''' <summary>
  ''' The connections and the image are released only when disposing is True, but m_Image is set to
  ''' Nothing on either path. Once m_Disposed is set, later calls skip both steps and go straight to
  ''' the base Dispose.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not Me.m_Disposed Then
      If disposing Then
        ' Dispose delle connessioni
        Out_Color.Dispose()
        In_Point.Dispose()
        If m_Image IsNot Nothing Then m_Image.Dispose()
      End If
      m_Image = Nothing
    End If
    MyBase.Dispose(disposing)
    Me.m_Disposed = True
  End Sub

#End Region

  ''' <summary>
  ''' Backing value for Bifilter. The FileName setter copies it onto every image it creates or
  ''' reuses.
  ''' </summary>
  Protected m_bBifilter As Boolean
  Public Property Bifilter() As Boolean Implements iBitmap.Bifilter
    Get
      Return m_bBifilter
    End Get
    Set(ByVal value As Boolean)
      m_bBifilter = value
      If m_Image IsNot Nothing Then
        Me.m_Image.Bifilter = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Backing value for Exposure, copied onto the image the same way as m_bBifilter.
  ''' </summary>
  Protected m_Exposure As Single
  Public Property Exposure() As Single Implements iBitmap.Exposure
    Get
      Return m_Exposure
    End Get
    Set(ByVal value As Single)
      m_Exposure = value
      If m_Image IsNot Nothing Then
        Me.m_Image.Exposure = value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Backing value for Gamma, 1.0 after Initialize, copied onto the image the same way as
  ''' m_bBifilter.
  ''' </summary>
  Protected m_Gamma As Single
  Public Property Gamma() As Single Implements iBitmap.Gamma
    Get
      Return m_Gamma
    End Get
    Set(ByVal value As Single)
      m_Gamma = value
      If m_Image IsNot Nothing Then
        Me.m_Image.Gamma = value
      End If
    End Set
  End Property


  <Editor(GetType(AttributeEditors.FileNameEditorBMP), GetType(UITypeEditor))> _
  Public Property FileName() As String Implements iBitmap.FileName
    Get
      If m_Image Is Nothing Then
        Return ""
      Else
        Return m_Image.FileName
      End If
    End Get
    Set(ByVal value As String)
      ' The extension is upper-cased before the test, so "sky.hdr" and "SKY.HDR" both choose HDR,
      ' while "wall.png" or a name with no extension takes the bitmap branch.
      If Path.GetExtension(value).ToUpper = ".HDR" Then
        'carica un hdr
        If TypeOf Me.m_Image Is HDR = False Then
          If m_Image IsNot Nothing Then
            m_Image.Dispose()
          End If

          m_Image = New HDR()
        End If
      Else
        'carica sempre come bitmap
        If TypeOf Me.m_Image Is Drawing.Bitmap = False Then
          If m_Image IsNot Nothing Then m_Image.Dispose()
          m_Image = New Drawing.Bitmap()
        End If
      End If
      ' The cached settings go onto the image, new or reused, before the file name is passed to
      ' it.
      m_Image.Bifilter = m_bBifilter
      m_Image.Exposure = m_Exposure
      m_Image.Gamma = m_Gamma
      m_Image.FileName = value
    End Set
  End Property

  ''' <summary>
  ''' With no image this returns the default Size, which is 0 by 0.
  ''' </summary>
  Public ReadOnly Property Size() As System.Drawing.Size Implements iBitmap.Size
    Get
      If m_Image IsNot Nothing Then
        Return m_Image.Size
      Else
        Return Nothing
      End If
    End Get
  End Property

  ''' <summary>
  ''' Because of WithEvents, m_Image_onChanged is attached to whichever image is currently assigned,
  ''' including ones created by the FileName setter.
  ''' </summary>
  Private WithEvents m_Image As ImageBase
  <Browsable(False)> Public ReadOnly Property Image() As ImageBase Implements iBitmap.Image
    Get
      Return m_Image
    End Get
  End Property


  ''' <summary>
  ''' The point is read from the input first. A missing image or an empty file name gives
  ''' ColorF.Zero, and otherwise the image's pixel at that point is returned.
  ''' </summary>
  Public Overrides Function GetElaboration(ByVal parameter As Node.Connection.ConnectionParameter) As ColorF

    Dim p As PointF2D
    p = In_Point.GetValue(parameter)
    If m_Image Is Nothing Then
      Return ColorF.Zero
    End If
    If m_Image.FileName = "" Then
      Return ColorF.Zero
    End If

    Return m_Image.GetPixel(p)
  End Function


#Region " XML "

  ''' <summary>
  ''' Two entries are registered: the v1.1 schema from the embedded resources, then the v1.0 layout
  ''' with no resource manager. Each entry carries the same three inner schemas.
  ''' </summary>
  Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

    Dim mySchema As New XML.SchemaType("BELSAZO.Node.Bitmap", "Schemas/BELSAZO.Node.Bitmap.v1.1.xsd", Resources.Schemas.ResourceManager, 1.1, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
    Schemas.Add(mySchema)

    ' <v1.1>
    mySchema = New XML.SchemaType("BELSAZO.Node.Bitmap", "Schemas/BELSAZO.Node.Bitmap.v1.0.xsd", Nothing, 1.0, "")
    mySchema.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
    mySchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
    Schemas.Add(mySchema)
    ' </v1.1>

  End Sub

  Public Overrides Sub WriteAttributes(ByRef Attributes As Attributes)
    MyBase.WriteAttributes(Attributes)

    ' Written with the English culture and lower-cased, for example "true". ReadAttributes reads
    ' it back with Boolean.Parse, which ignores case.
    Attributes.Add(New XML.Attribute("bifilter", Me.Bifilter.ToString(BELSAZO.File.FileManager.EngCultureInfo).ToLower))
    ' The path is stored relative to the directory of XML.FilePath. ReadAttributes turns it back
    ' into an absolute path against that same directory.
    Attributes.Add(New XML.Attribute("filename", BELSAZO.File.FileManager.GetRelativePath(Me.FileName, Path.GetDirectoryName(XML.FilePath))))
    ' Exposure and gamma use the English culture, so 2.2 is written as "2.2" and not "2,2"
    ' whatever the machine's locale is, and ReadAttributes parses them with the same culture.
    Attributes.Add(New XML.Attribute("exposure", Me.Exposure.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
    Attributes.Add(New XML.Attribute("gamma", Me.Gamma.ToString(BELSAZO.File.FileManager.EngCultureInfo)))
  End Sub

  Public Overrides Sub ReadAttributes(ByRef Attributes As Attributes)
    ' Bifilter and filename are read with True, while exposure and gamma are read with False and
    ' checked for Nothing. A file without exposure or gamma therefore keeps the current values.
    Me.Bifilter = Boolean.Parse(Attributes.Read("bifilter", True))

    Dim FileName As String = BELSAZO.File.FileManager.GetAbsolutePath(Attributes.Read("filename", True), Path.GetDirectoryName(XML.FilePath))

    ' The absolute path goes through ChooseAlternativeFile, together with the BMP editor's filter
    ' and a FileNotFoundException for that path. The result is assigned through the FileName
    ' property, which picks the image kind and applies the cached settings.
    Me.FileName = AttributeEditors.ChooseAlternativeFile.ChooseFile(FileName, AttributeEditors.FileNameEditorBMP.Filter, New BELSAZO.Exception.FileNotFoundException(FileName, Nothing))

    Dim val As String
    val = Attributes.Read("exposure", False)
    If val IsNot Nothing Then Me.Exposure = Single.Parse(val, BELSAZO.File.FileManager.EngCultureInfo)

    val = Attributes.Read("gamma", False)
    If val IsNot Nothing Then Me.Gamma = Single.Parse(val, BELSAZO.File.FileManager.EngCultureInfo)

    ' The node's own attributes are read before the base ones, the reverse of WriteAttributes,
    ' which writes the base attributes first.
    MyBase.ReadAttributes(Attributes)
  End Sub

#End Region


    ''' <summary>
    ''' Any change reported by the image, such as a new file or new settings, is raised again as a
    ''' change of the node.
    ''' </summary>
    Private Sub m_Image_onChanged() Handles m_Image.onChanged
        RaiseEvent_onChanged()
    End Sub

End Class

End Namespace
