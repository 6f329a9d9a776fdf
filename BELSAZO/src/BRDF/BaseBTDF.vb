' Base for transmission nodes that share the BRDF plumbing. BRDF and BRDFSample forward to the
' interface's BRDFS and BRDFSSample. The interface's BRDFSF and BRDFSPdf go the other way, to the
' F and PDF members that subclasses implement from BaseBRDF. Setup after BaseBRDF's adds a "BTDF"
' out-connection and a Glossy Map.Single of intensity 1 in the shared map collection under the bbt
' namespace. Writing always produces a bn:node element typed nt:btdf.
Option Explicit On
Option Strict On
Option Infer Off

Imports BELSAZO.Element
Imports BELSAZO.Color

Namespace BRDF
    ''' <summary>For glass, specular transparency</summary>
    Public MustInherit Class BaseBTDF
        Inherits BaseBRDF
        Implements iBRDFS
#Region " Member"
        ''' <summary>
        ''' The Glossy entry of the map collection; unlike in BaseBRDFS, it is not declared
        ''' WithEvents.
        ''' </summary>
        Protected m_GlossyMap As Map.Single
#End Region
#Region " MustOverride"
        MustOverride ReadOnly Property CanSample() As Boolean Implements iBRDFS.CanSample
        MustOverride Function BRDFS(ByRef r_RenderSession As RenderSession) As ColorF Implements iBRDFS.BRDFS
        'Return of SampleType has;
        'x vector of reflectance ray
        'y vector of tangent vector
        'z vector of binormal vector    ' can be calculated by UnitZ = XxY
        MustOverride Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType Implements iBRDFS.BRDFSSample

        ''' <summary>Return the X direction vector, which must be orthogonal to N, the normal direction,
        '''  and usually colinear to the projection of u(1,0,0) into the object surface</summary>
        ''' <returns>Return the uniq and orthognal to N vector of reflectance direction facing Light</returns>
        ''' <remarks></remarks>
        MustOverride Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D Implements iBRDFS.GetXDir
#End Region
#Region " Constructor"
        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

        Public Sub New(ByVal v_ParentNameSpace As XML.NameSpace)
            MyBase.New(v_ParentNameSpace)
            Initialize()
        End Sub
        ''' <summary>
        ''' Follows the same steps as BaseBRDFS. It replaces the "BTDF" connection, then disposes
        ''' and removes any previous Glossy map before adding a fresh one, relying on the m_colMap
        ''' set up by BaseBRDF's Initialize.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_colOutConnection.Remove("BTDF")
                Dim v_new As New Node.Connection.BaseBTDF(Me)
                v_new.SetValue(Me)
                m_colOutConnection.Add(CType(v_new, Node.Connection.BaseConnection), "BTDF")

                If Not m_GlossyMap Is Nothing Then
                    m_colMap.Remove("Glossy")
                    m_GlossyMap.Dispose()
                    m_GlossyMap = Nothing
                End If
                m_GlossyMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("bbt", GetType(BaseBTDF).FullName), "Glossy"), Map.Single)
                m_GlossyMap.Name = "Glossy"
                m_GlossyMap.Intensity = 1.0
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

        ''' <summary>
        ''' The field is cleared even when not disposing; the Glossy map itself is disposed only on
        ''' explicit disposal.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                If disposing Then
                    If Not m_GlossyMap Is Nothing Then m_GlossyMap.Dispose()
                End If
                m_GlossyMap = Nothing
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub
#End Region
        Public ReadOnly Property GlossyMap() As Map.Single
            Get
                Return m_GlossyMap
            End Get
        End Property

        Public Overrides Function BRDF(ByRef r_RenderSession As RenderSession) As Color.ColorF
            Return BRDFS(r_RenderSession)
        End Function

        Public Overrides Function BRDFSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
            Return BRDFSSample(r_RenderSession, UV)
        End Function
        ''' <summary>
        ''' Interface calls land on F and PDF, so a subclass that overrides those also answers
        ''' iBRDFS callers. Overriding F or PDF to call BRDFSF or BRDFSPdf would recurse without
        ''' end.
        ''' </summary>
        Public Function BRDFSF(ByRef r_RenderSession As RenderSession) As Color.ColorF Implements iBRDFS.BRDFSF
            Return Me.F(r_RenderSession)
        End Function

        Public Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single Implements iBRDFS.BRDFSPdf
            Return Me.PDF(r_RenderSession)
        End Function

        ''' <summary>
        ''' Only version 1.0 is listed, and it nests the 2.0 Maps and BaseBRDF schemas together with
        ''' the embedded resource manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            Dim nSchemaType As New XML.SchemaType("BELSAZO.BRDF.BaseBTDF", "Schemas/BELSAZO.BRDF.BaseBTDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bbt")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "bb"))
            Schemas.Add(nSchemaType)
        End Sub

        ''' <summary>
        ''' Arguments are ignored; the element is always bn:node typed nt:btdf.
        ''' </summary>
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:btdf", "nt", True)
        End Sub
    End Class
End Namespace
