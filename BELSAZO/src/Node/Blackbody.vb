' Node with no inputs that outputs a colour sampled from the BlackbodySpectrum held in
' m_blackbody. The constructor registers the single Color output and then calls Initialize, which
' builds the default spectrum; Clear resets the base node and repeats Initialize, so a cleared
' node returns to that default. GetElaboration samples the spectrum at the render session's
' wavelengths, or at the fixed fallback set, and wraps the samples in a ColorF. The spectrum is
' stored in the XML attribute "blackbody" as text formatted with FileManager.EngCultureInfo.
Imports BELSAZO.Color

Imports BELSAZO.XML
Imports BELSAZO.File
Imports BELSAZO.Exception
Imports BELSAZO.Node.Connection

Namespace Node

Public NotInheritable Class Blackbody

    Inherits BaseNode(Of Color.ColorF)

#Region "Inputs"

#End Region

#Region "Outputs"

    Public ReadOnly Out_Color As Connection.Color

#End Region

#Region "Variables"

    ' blackbody spectrum
    Protected m_blackbody As BlackbodySpectrum

#End Region

#Region "Initialize/Dispose"

    Public Sub New()

        MyBase.New()

        ' output connections
        Out_Color = New Connection.Color(Me)
        m_colOutConnection.Add(Out_Color, "Color", False)

        ' initialize
        Initialize()

    End Sub

    Private Sub Initialize()


        ' A failure while building the default spectrum is rethrown wrapped in the project's
        ' Exception.Exception, the same pattern Clear uses.
        Try

            ' create blackbody spectrum
            m_blackbody = New BlackbodySpectrum(6500.0F)

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub

    Public Overrides Sub Clear()

        Try

            ' The base reset runs first and the spectrum is rebuilt after it, so a spectrum set
            ' through iy is replaced by the default on Clear.
            MyBase.Clear()

            ' initialize
            Initialize()

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' m_Disposed guards the release of Out_Color, so a second Dispose call does not dispose it
        ' again, while the base Dispose is still called every time.
        If m_Disposed = False Then

            If disposing Then

                Out_Color.Dispose()

            End If

        End If

        MyBase.Dispose(disposing)

        m_Disposed = True

    End Sub

#End Region

#Region "Accessors"

    ''' <summary>
    ''' Setting iy replaces the spectrum that GetElaboration samples and WriteAttributes saves,
    ''' until the next Clear.
    ''' </summary>
    Public Property iy As BlackbodySpectrum

        Get
            Return m_blackbody
        End Get
        Set(ByVal value As BlackbodySpectrum)
            m_blackbody = value
        End Set

    End Property

#End Region

#Region "Elaborations"

    Public Overrides Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Color.ColorF

        ' DirectCast turns Nothing into Nothing, which takes the fallback branch; a parameter that
        ' is not a RenderSession throws InvalidCastException here.
        Dim renderSession As RenderSession = DirectCast(parameter, RenderSession)
        Dim l As SampledWavelengths

        ' Get default or actual WL package
        If renderSession IsNot Nothing AndAlso renderSession.lambda IsNot Nothing Then

            l = renderSession.lambda

        Else

            ' The fallback is four fixed wavelengths, those of R, G and B first, then 700. A colour
            ' made outside a render, such as a preview, is sampled at these and read as RGB.
            l = New SampledWavelengths(New Single() {616.0F, 533.0F, 450.0F, 700.0F})

        End If

        ' Sample Blackbody
        Dim sample As SampledSpectrum = m_blackbody.Sample(l)

        ' Convert sampled spectrum to color
        Return New Color.ColorF(sample)

    End Function

#End Region

#Region "Schemas"

    Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

        Dim Schema As New SchemaType("BELSAZO.Node.Blackbody", "Schemas/BELSAZO.Node.Blackbody.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")

        Schema.InnerSchemas = New Collections.Generic.List(Of SchemaType)
        Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))

        Schemas.Add(Schema)

    End Sub

#End Region

#Region "Serialization"

    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)

        MyBase.WriteAttributes(Attributes)

        ' The text is formatted with the same culture that ReadAttributes hands to Parse, so a
        ' saved value reads back with matching decimal separators on any machine.
        Attributes.Add(New XML.Attribute("blackbody", m_blackbody.ToString(FileManager.EngCultureInfo)))

    End Sub

    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)

        If Attributes.Contains("blackbody") = False Then

            Dim l_value As String = Attributes.Read("blackbody", False)

            If l_value IsNot Nothing Then

                Dim l_blackbody As BlackbodySpectrum

                m_blackbody = l_blackbody.Parse(l_value, FileManager.EngCultureInfo)

            End If

        End If

        MyBase.ReadAttributes(Attributes)

    End Sub

#End Region

End Class

End Namespace
