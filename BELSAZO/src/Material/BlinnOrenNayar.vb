' Sets up a surface material whose three components are fixed to BRDF.Blinn for BRDFS,
' BRDF.OrenNayar for BRDFD and BRDF.TBlinn for BTDF, gives it a default specular intensity and
' base color, and lists the XML schema versions it can be described by. The constructor and Clear
' both go through the private Initialize, so a freshly built instance and a cleared one end up
' with the same components and defaults. Clear runs the base reset before Initialize, so these
' defaults are applied last. SetSchemas only appends to the caller's list, adding one entry per
' supported version of this material, newest first. Each entry carries its own list of inner
' schemas for the types that version refers to.
Imports System.ComponentModel

Namespace Material

    ''' <summary>
    ''' BlinnOrenNayar material
    ''' </summary>
    <Browsable(True)> Public Class BlinnOrenNayar
        Inherits Surface

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()
            ' Initialize reads the inherited fields m_SpecularMap and m_ColorMap, so they must
            ' already exist here. The base class constructor, which Visual Basic runs implicitly
            ' before this line, has finished by the time it is called.
            Initialize()
        End Sub

        '''<summary>Initialization of the class</summary>
        Private Sub Initialize()
            ' Any failure while building the components or setting the defaults is wrapped in the
            ' project's Exception.Exception and rethrown. Callers therefore see that type rather
            ' than the raw system exception, and the original is kept inside it.
            Try

                ' Each of the three components gets its own new XML.NameSpace instance, not a
                ' shared one. All three carry the same "mt" prefix and the full name of this
                ' material type.
                BRDFS = New BRDF.Blinn(New XML.NameSpace("mt", "BELSAZO.Material.BlinnOrenNayar"))

                ' BRDFD is always an Oren–Nayar component here; nothing in this class lets a
                ' caller choose a different one.
                BRDFD = New BRDF.OrenNayar(New XML.NameSpace("mt", "BELSAZO.Material.BlinnOrenNayar"))

                ' BTDF is filled from the BRDF namespace as well, with the TBlinn type, alongside
                ' the two reflection components.
                BTDF = New BRDF.TBlinn(New XML.NameSpace("mt", "BELSAZO.Material.BlinnOrenNayar"))

                ' This is re-applied on every Initialize call, so Clear also puts the specular
                ' intensity back to 0.5, whatever value it had before.
                m_SpecularMap.Intensity = 0.5

                ' The default color reaches the color map through its input connection's SetValue,
                ' not through direct assignment. FromArgb with three arguments gives an opaque
                ' color (alpha 255), with red 150, green 175 and blue 200, which is then converted
                ' by ColorF.BuildByColor.
                m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(150, 175, 200)))

            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clear resets the base state and then rebuilds this class's own defaults. If the two
        ''' calls were swapped, anything the base reset touches would be left in its base state
        ''' instead of the values set by Initialize.
        ''' </summary>
        Public Overrides Sub Clear()
            Try
                MyBase.Clear()

                ' New BRDFS, BRDFD and BTDF objects are created here, replacing the previous ones
                ' rather than resetting them in place. Any outside reference to the old component
                ' objects will no longer match what the material holds.
                Initialize()
            Catch ex As System.Exception
                ' Failures from either the base Clear or Initialize come out wrapped the same way
                ' as in Initialize. An exception already wrapped by Initialize is wrapped a second
                ' time.
                Throw New Exception.Exception(ex)
            End Try
        End Sub

#Region "IDisposable Support"

        ''' <summary>Perform the Dispose method</summary>
        ''' <param name="disposing">Disposing ?</param>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The disposing branch is empty, so this class releases nothing of its own. The flag
            ' check guards only that empty branch, not the call to the base.
            If Not Me.m_Disposed Then
                If disposing Then
                End If
            End If
            ' The base Dispose is called on every call, even when m_Disposed is already True.
            ' Repeated Dispose calls therefore still reach the base implementation, which has to
            ' tolerate that.
            MyBase.Dispose(disposing)
            ' The flag is set only after the base call returns. If MyBase.Dispose throws,
            ' m_Disposed stays False.
            m_Disposed = True
        End Sub

#End Region

        ''' <summary>
        ''' Set all schemas of the class
        ''' </summary>
        ''' <param name="Schemas">List of schema types</param>
        Public Overrides Sub SetSchemas(Schemas As List(Of XML.SchemaType))

            ' Nine entries are added, in the order 2.6, 2.5, 2.4, 2.3, 2.2, 2.1, 2.0, 1.1, 1.0.
            ' Each SchemaType is built from a type name, an .xsd path, a resource manager or
            ' Nothing, a version number and a prefix string. The outer entries of this material
            ' use an empty prefix. Inner entries for Surface use "su", for BaseMaterial "mat", and
            ' for BaseNode "bn" from version 2.0 onward.
            Dim Sc As XML.SchemaType
            ' Only the 2.6 and 2.5 entries, outer and inner alike, pass
            ' BELSAZO.Resources.Schemas.ResourceManager. Every entry from 2.4 down passes Nothing
            ' in that position.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.6.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.6, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            ' Compared with 2.5, the 2.6 entry differs only in two inner versions: Surface 2.5
            ' instead of 2.4, and BaseMaterial 2.1 instead of 2.0. Every other inner schema is the
            ' same file.
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.5, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            ' The Displacement map schema appears only in the 2.6 and 2.5 entries. Versions 2.4
            ' and older have no inner entry for it.
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(Sc)

            ' The inner list here matches 2.6 in content and order, apart from the Surface and
            ' BaseMaterial versions noted above.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.5, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.4.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.4, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
            Schemas.Add(Sc)

            ' From here the resource manager argument is Nothing. The inner list is the 2.5 list
            ' minus Displacement, with Surface at 2.3.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.4.xsd", Nothing, 2.4, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(Sc)

            ' The 2.3 entry has exactly the same inner list as 2.4, Surface 2.3 included. Only the
            ' outer .xsd file and version number differ between the two.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.3.xsd", Nothing, 2.3, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(Sc)

            ' For 2.2, and for 2.1 below, Surface tracks the material version: Surface 2.2 here
            ' and 2.1 in the next entry. The remaining inner schemas are unchanged from 2.3.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.2.xsd", Nothing, 2.2, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.2.xsd", Nothing, 2.2, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(Sc)

            ' The 2.1 entry has the same inner list as 2.2, apart from Surface 2.1. This is the
            ' oldest entry that still uses Connection.BRDF and the Point3D, Single and Color map
            ' schemas.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.1.xsd", Nothing, 2.1, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.1.xsd", Nothing, 2.1, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(Sc)

            ' Version 2.0 uses a different set of inner schemas. Instead of Connection.BRDF and
            ' the Point3D, Single and Color map schemas, it lists BaseBRDF, BaseBRDFD, BaseBRDFS,
            ' Blinn and OrenNayar. The BaseMaterial and Surface entries are placed before
            ' BaseNode.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v2.0.xsd", Nothing, 2.0, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.0.xsd", Nothing, 2.0, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            ' The BRDF-related schemas for 2.0 are all at version 1.1, the same files the 1.1
            ' material entry uses.
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Blinn", "Schemas/BELSAZO.BRDF.Blinn.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.OrenNayar", "Schemas/BELSAZO.BRDF.OrenNayar.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Schemas.Add(Sc)

            ' Version 1.1 drops Node.Connection.Material. It uses BaseMaterial 1.1 and Surface
            ' 1.1, and its BaseNode entry has an empty prefix instead of "bn".
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v1.1.xsd", Nothing, 1.1, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.1.xsd", Nothing, 1.1, "su"))
            ' From this entry down, BaseNode is registered with an empty prefix, unlike the "bn"
            ' prefix used in every entry from 2.0 up.
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Blinn", "Schemas/BELSAZO.BRDF.Blinn.v1.1.xsd", Nothing, 1.1, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.OrenNayar", "Schemas/BELSAZO.BRDF.OrenNayar.v1.1.xsd", Nothing, 1.1, ""))
            Schemas.Add(Sc)

            ' The oldest entry puts every inner schema at version 1.0. That includes Map.Maps 1.0,
            ' whereas all later entries use Map.Maps 2.0.
            Sc = New XML.SchemaType("BELSAZO.Material.BlinnOrenNayar", "Schemas/BELSAZO.Material.BlinnOrenNayar.v1.0.xsd", Nothing, 1.0, "")
            Sc.InnerSchemas = New List(Of XML.SchemaType)
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.0.xsd", Nothing, 1.0, "mat"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.0.xsd", Nothing, 1.0, "su"))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Blinn", "Schemas/BELSAZO.BRDF.Blinn.v1.0.xsd", Nothing, 1.0, ""))
            Sc.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.OrenNayar", "Schemas/BELSAZO.BRDF.OrenNayar.v1.0.xsd", Nothing, 1.0, ""))
            ' After this call the list holds this material's nine entries after whatever the
            ' caller had already added. Nothing here checks for entries added by earlier calls, so
            ' calling SetSchemas twice on the same list adds all nine a second time.
            Schemas.Add(Sc)

        End Sub

    End Class

End Namespace
