' Computes a specular highlight from the angle between the light direction mirrored about the
' normal and the view direction, reading the result from precomputed tables. Initialize sets the
' default glossiness, and Clear reruns it after the base reset. Sampling is switched off through
' CanSample, and the sampling and tangent members return fixed values. SetSchemas lists the three
' XML schema versions the class reads.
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
''' Phong BRDF
''' </summary>
''' <remarks></remarks>
Public Class Phong
    Inherits BaseBRDFS

#Region "Declarations"

#End Region

#Region "New/Dispose"

    Public Sub New()

        MyBase.New()

        Initialize()

    End Sub

    Public Sub New(ByVal v_ParentNameSpace As XML.NameSpace)

        MyBase.New(v_ParentNameSpace)

        Initialize()

    End Sub

    Private Sub Initialize()

        Try
            ' Default glossiness is 0.45; BRDFS clamps it to [0,1] and turns it into table row 45.
            m_GlossyMap.Intensity = 0.45!
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try

    End Sub

    Public Overrides Sub Clear()

        Try
            ' Base state is reset first, so Initialize can restore the default glossiness
            ' afterwards.
            MyBase.Clear()

            Initialize()

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try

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

    <Browsable(False)> _
    Public Overrides ReadOnly Property CanSample() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides Function GetXDir(ByRef r_RenderSession As RenderSession) As Point3D

        ' No tangent direction is produced; Nothing is returned.
        Return Nothing

    End Function

    Public Overrides Function BRDFS(ByRef r_RenderSession As RenderSession) As Color.ColorF

        '*****************************************************
        'Übergabe von Render Session-spezifischen Daten
        '*****************************************************
        Dim Spec As Single = 0

        ' N·L is taken first, and only a light on the normal's side proceeds to the reflection
        ' test.
        With r_RenderSession
            'Calculate Ideal Reflection Ray
            Dim temp As Single = .N.X * .L.X + .N.Y * .L.Y + .N.Z * .L.Z

            'Get the angular distance between the reflection ray and the view ray
            If temp > 0 Then
                ' The reflection of L about N is N·2(N·L) - L, expanded per component and dotted
                ' with V; for example, N = (0,0,1) and L = (0,0.6,0.8) give ideal 1.6 and R =
                ' (0,-0.6,0.8), and V equal to R gives cosDelta = 1.
                Dim ideal As Single = temp * 2.0!
                Dim cosDelta As Single = (.N.X * ideal - .L.X) * .V.X + _
                   (.N.Y * ideal - .L.Y) * .V.Y + _
                   (.N.Z * ideal - .L.Z) * .V.Z

                ' Only views on the reflected side contribute; the clamp at 1 keeps the first
                ' table index at most 100000 when rounding pushes the dot product above 1.
                If cosDelta > 0 Then
                    If cosDelta > 1 Then cosDelta = 1

                    ' Calculate Exponent for reflection model
                    Dim Glossy As Single = Clamp(m_GlossyMap.Get_Value(r_RenderSession), 0, 1)
                    ' cosDelta times 100000, rounded by CInt, indexes N3DConvertCosSin; that
                    ' result times 10000 is the second index of N3DGlossyTable, and glossiness
                    ' times 100 is the first, so 0.45 gives 45.
                    Dim SinN As Single = N3DConvertCosSin(CInt(cosDelta * 100000))
                    Spec = CSng(N3DGlossyTable(CInt(Glossy * 100), CInt(SinN * 10000)))
                End If
            End If
        End With

        Return New ColorF(Spec)

    End Function

    Public Overrides Function BRDFSSample(ByRef r_RenderSession As RenderSession, ByVal UV As PointF2D) As SampleType

        ' Returns a zero direction with PDF 1; CanSample is False for this class.
        Return New SampleType(New Point3D(0, 0, 0), 1)

    End Function

    Public Overrides Function BRDFSF(ByRef r_RenderSession As RenderSession) As Color.ColorF

        Return BRDFS(r_RenderSession)

    End Function

    Public Overrides Function BRDFSPdf(ByRef r_RenderSession As RenderSession) As Single

        ' A constant 1 is returned, independent of the directions in the session.
        Return 1

    End Function

    ''' <summary>
    ''' Three versions are added newest first, and only 2.0 passes the resource manager; 1.1 and 1.0
    ''' omit Node.Connection.BRDF and Node.BaseNode.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))

        'aktuelle Version
        Dim st As New SchemaType("BELSAZO.BRDF.Phong", "Schemas/BELSAZO.BRDF.Phong.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0!, "bn"))
        Schemas.Add(st)

        '1.1
        st = New SchemaType("BELSAZO.BRDF.Phong", "Schemas/BELSAZO.BRDF.Phong.v1.1.xsd", Nothing, 1.1!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0!, ""))
        Schemas.Add(st)

        '1.0
        st = New SchemaType("BELSAZO.BRDF.Phong", "Schemas/BELSAZO.BRDF.Phong.v1.0.xsd", Nothing, 1.0!, "")
        st.InnerSchemas = New List(Of SchemaType)
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0!, ""))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0!, "bb"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0!, "bbs"))
        st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0!, ""))
        Schemas.Add(st)

    End Sub

#End Region

End Class

End Namespace
