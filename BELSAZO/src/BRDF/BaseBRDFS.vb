' Base for BRDFs that expose the full iBRDFS interface and carry a Glossy map. All four BaseBRDF
' evaluation members forward to BRDFS, BRDFSSample, BRDFSF and BRDFSPdf, which derived classes
' implement along with CanSample and GetXDir. Setup runs after BaseBRDF's, adds a "BRDFS"
' out-connection and registers a Glossy Map.Single with intensity 1 in the shared map collection.
' Clear and Dispose keep the Glossy field and the collection entry in step. XML uses a bn:node
' element typed nt:brdfs, and files at version 1.1 or older use a brdfs element.
Option Explicit On
Option Strict On
Option Infer Off

Imports BELSAZO.Element
Imports BELSAZO.Map
Imports BELSAZO.Color

Namespace BRDF
    ''' <summary>
    ''' For All BRDF
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class BaseBRDFS
        Inherits BaseBRDF
        Implements iBRDFS
#Region " Member"
        ''' <summary>
        ''' The Glossy entry of the inherited map collection, kept as a field for direct access.
        ''' WithEvents lets this class and derived classes handle its events with Handles clauses.
        ''' </summary>
        Protected WithEvents m_GlossyMap As Map.Single
#End Region

#Region " MustOverride"
        MustOverride ReadOnly Property CanSample() As Boolean Implements iBRDFS.CanSample
        MustOverride Function BRDFS(ByRef r_RenderSession As RenderSession) As ColorF Implements iBRDFS.BRDFS
        'Return of SampleType has;
        'x vector of reflectance ray
        'y vector of tangent vector
        'z vector of binormal vector    ' can be calculated by UnitZ = XxY
        MustOverride Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType Implements iBRDFS.BRDFSSample

        MustOverride Function BRDFSF(ByRef r_RenderSession As RenderSession) As ColorF Implements iBRDFS.BRDFSF
        MustOverride Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single Implements iBRDFS.BRDFSPdf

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
        ''' Called from both constructors and from Clear, after BaseBRDF's Initialize has created or
        ''' emptied m_colMap. The Glossy map is rebuilt every time. An existing one is removed from
        ''' the collection and disposed before a new one is added under key "Glossy" in the bbs
        ''' namespace, so the field never points at a map the collection no longer holds.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_colOutConnection.Remove("BRDFS")
                Dim v_new As New Node.Connection.BaseBRDFS(Me)
                v_new.SetValue(Me)
                m_colOutConnection.Add(CType(v_new, Node.Connection.BaseConnection), "BRDFS")

                If Not m_GlossyMap Is Nothing Then
                    m_colMap.Remove("Glossy")
                    m_GlossyMap.Dispose()
                    m_GlossyMap = Nothing
                End If
                ' The Add result is cast back because the field needs the Map.Single type. The
                ' name and the starting intensity of 1.0 are set after insertion.
                m_GlossyMap = CType(m_colMap.Add(New Map.Single, New XML.NameSpace("bbs", GetType(BaseBRDFS).FullName), "Glossy"), Map.Single)
                m_GlossyMap.Name = "Glossy"
                m_GlossyMap.Intensity = 1.0
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Base Clear empties the map collection, then Initialize here recreates the Glossy map, so
        ''' a cleared node again has Glossy at intensity 1.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The Glossy map is disposed only on explicit disposal, but the field is cleared on the
        ''' first call either way. The base then handles the map collection.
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
        ''' F and PDF route to the interface members too, so a subclass supplies each value once,
        ''' through the iBRDFS names.
        ''' </summary>
        Public Overrides Function F(ByRef r_RenderSession As RenderSession) As Color.ColorF
            Return BRDFSF(r_RenderSession)
        End Function

        Public Overrides Function PDF(ByRef r_RenderSession As RenderSession) As Single
            Return BRDFSPdf(r_RenderSession)
        End Function
        ''' <summary>
        ''' Three versions under prefix bbs, newest first, each nesting the BaseBRDF schema of the
        ''' matching version under bb. Only 2.0 includes the connection schema and the resource
        ''' manager, and 1.0 has no Maps.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            Dim nSchemaType As New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "bbs")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "bb"))
            Schemas.Add(nSchemaType)

            nSchemaType = New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, "bbs")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, "bb"))
            Schemas.Add(nSchemaType)

            nSchemaType = New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0, "bbs")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0, "bb"))
            Schemas.Add(nSchemaType)
        End Sub

        ''' <summary>
        ''' All arguments are ignored; output is always a bn:node element in BELSAZO.Node.BaseNode
        ''' typed nt:brdfs.
        ''' </summary>
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:brdfs", "nt", True)
        End Sub


        ''' <summary>
        ''' Files at version 1.1 or older carry a brdfs main element; newer ones use the tag passed
        ''' in.
        ''' </summary>
        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            If m_FileVersion <= 1.1F Then
                MyBase.SetReaderMainTag("brdfs")
            Else
                MyBase.SetReaderMainTag(v_MainElementTag)
            End If
        End Sub
    End Class
End Namespace
