' Diffuse reflection whose value is the clamped cosine between the surface normal and the light
' direction, with no color or map input of its own. F returns the same value as BRDFS, BRDFSSample
' draws a direction with a cosine-weighted density, and GetXDir derives a tangent from the normal.
' SetSchemas lists the three XML schema versions the class reads.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.ComponentModel
Imports BELSAZO.Color
Imports BELSAZO.XML
Imports BELSAZO.Node
Imports BELSAZO.Map

Namespace BRDF

''' <summary>
''' Lambert BRDF
''' </summary>
''' <remarks></remarks>
Public Class Lambert
    Inherits BaseBRDFD

#Region "Declarations"

#End Region

#Region "New/Dispose"

    Public Sub New()

        MyBase.New()

    End Sub

    Public Sub New(ByVal v_ParentNameSpace As XML.NameSpace)

        MyBase.New(v_ParentNameSpace)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        ' There are no own resources, so only the base is disposed and the flag set.
        If Not m_Disposed Then

        End If

        'alle Basisklassen disposen
        MyBase.Dispose(disposing)
        m_Disposed = True

    End Sub

#End Region

#Region "Functions"

    Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As Color.ColorF

        ' Calculate dot product between L and normal
        Dim temp As Single = 0

        With r_RenderSession
            ' Dot product of N and L, written out; for example, N = (0,0,1) and L = (0,0.6,0.8)
            ' give 0.8.
            temp = .N.X * .L.X + .N.Y * .L.Y + .N.Z * .L.Z
        End With
        ' A light direction on the far side of the normal contributes 0 rather than a negative
        ' value.
        If temp < 0 Then temp = 0

        Return New ColorF(temp)

    End Function

    <Browsable(False)> _
    Public Overrides ReadOnly Property CanSample() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType

        Dim sa As New SampleType ' return Type

        ' Cosine-sample the hemisphere
        Dim x As Single = 1 - 2 * UV.X
        Dim y As Single = 1 - 2 * UV.Y
        sa.Sample = Point3D.GetSampleDisk(x, y, True, 1000)
        sa.Sample.Normalize()

        ' Density of a cosine-weighted direction is |Z|/π; for example, Z = 0.5 gives about 0.159.
        sa.PDF = Math.Abs(CSng(Math.Abs(sa.Sample.Z) / modCommons.Pi))

        Return sa

    End Function

    Public Overrides Function F(ByRef r_RenderSession As RenderSession) As Color.ColorF

        Return BRDFS(r_RenderSession)

    End Function

    Public Overrides Function PDF(ByRef r_RenderSession As RenderSession) As Single

        ' PDF is the constant 1, whatever the directions.
        Return 1

    End Function

    Public Overrides Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D

        Dim vXDir As Point3D

        With vXDir
            .X = 0
            .Y = 0
            .Z = 1
        End With
        ' The tangent is built from the fixed Z axis and the normal with Point3D's * operator,
        ' then normalized.
        vXDir = vXDir * r_RenderSession.N
        vXDir.Normalize()

        Return vXDir

    End Function

    ''' <summary>
    ''' Three versions are added newest first, and only 2.0 passes the resource manager; 1.1 and 1.0
    ''' still use BaseBRDFD with prefix "bbd" but omit Node.Connection.BRDF and Node.BaseNode.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

        'aktuelle Version
        Dim st As New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "bbd"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, "bn"))
        Schemas.Add(st)

        '1.1
        st = New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1!, "bbd"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0!, ""))
        Schemas.Add(st)

        '1.0
        st = New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.0.xsd", Nothing, 1.0!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0!, "bbd"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0!, ""))
        Schemas.Add(st)

    End Sub

#End Region

End Class

End Namespace
