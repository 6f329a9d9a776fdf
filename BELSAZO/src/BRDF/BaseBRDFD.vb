' Adapts BaseBRDF to the iBRDFS interface for derived classes that supply BRDFS, BRDFSSample,
' CanSample and GetXDir. BRDF and BRDFSample forward to those members, BRDFSF returns the BRDFS
' colour, and BRDFSPdf is fixed at 1. Each constructor and Clear runs the base setup first, then
' adds a second out-connection under "BRDFD" next to the base "BRDF" one. F and PDF from BaseBRDF
' are still left to subclasses. Files at version 1.1 or older are read from a brdfd element.
Option Explicit On
Option Strict On
Option Infer Off

Imports BELSAZO.Element
Imports BELSAZO.Color

Namespace BRDF
    Public MustInherit Class BaseBRDFD
        Inherits BaseBRDF
        Implements iBRDFS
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
        ''' Private, so it runs after BaseBRDF's own Initialize. Removing "BRDFD" first keeps a
        ''' repeated call from Clear from adding a duplicate. Failures are rethrown wrapped in
        ''' Exception.Exception.
        ''' </summary>
        Private Sub Initialize()
            Try
                m_colOutConnection.Remove("BRDFD")
                Dim v_new As New Node.Connection.BaseBRDFD(Me)
                v_new.SetValue(Me)
                m_colOutConnection.Add(CType(v_new, Node.Connection.BaseConnection), "BRDFD", False)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' MyBase.Clear already rebuilds the BRDF connection and empties the maps, so only the
        ''' BRDFD connection needs restoring here.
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
        ''' <summary>
        ''' Both BaseBRDF evaluation entry points go straight to the interface members, so callers
        ''' get the same result through either name.
        ''' </summary>
        Public Overrides Function BRDF(ByRef r_RenderSession As RenderSession) As Color.ColorF
            Return BRDFS(r_RenderSession)
        End Function

        Public Overrides Function BRDFSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType
            Return BRDFSSample(r_RenderSession, UV)
        End Function

        ''' <summary>
        ''' The interface's F value is the same colour as BRDFS, computed by a second call.
        ''' </summary>
        Public Function BRDFSF(ByRef r_RenderSession As RenderSession) As Color.ColorF Implements iBRDFS.BRDFSF
            Return BRDFS(r_RenderSession)
        End Function
        ''' <summary>
        ''' Returns 1 for any session without consulting the derived class.
        ''' </summary>
        Public Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single Implements iBRDFS.BRDFSPdf
            Return 1
        End Function
        ''' <summary>
        ''' Uses the same three-version layout as BaseBRDF under prefix bbd. Each entry also nests
        ''' the BaseBRDF schema of the matching version under bb. Version 2.0 carries the resource
        ''' manager and the connection schema, 1.1 keeps Maps, and 1.0 has no Maps.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            Dim nSchemaType As New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "bbd")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", Resources.Schemas.ResourceManager, 2.0, "bb"))
            Schemas.Add(nSchemaType)

            nSchemaType = New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, "bbd")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, "bb"))
            Schemas.Add(nSchemaType)

            nSchemaType = New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0, "bbd")
            nSchemaType.InnerSchemas = New List(Of XML.SchemaType)
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            nSchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0, "bb"))
            Schemas.Add(nSchemaType)
        End Sub

        ''' <summary>
        ''' All arguments are ignored. Output is always a bn:node element in BELSAZO.Node.BaseNode
        ''' with xsi:type nt:brdfd.
        ''' </summary>
        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
            MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:brdfd", "nt", True)
        End Sub


        ''' <summary>
        ''' Files at version 1.1 or below carry a brdfd main element; newer files use the tag the
        ''' caller passes.
        ''' </summary>
        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            If m_FileVersion <= 1.1F Then
                MyBase.SetReaderMainTag("brdfd")
            Else
                MyBase.SetReaderMainTag(v_MainElementTag)
            End If
        End Sub

    End Class
End Namespace
