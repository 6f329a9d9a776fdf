Imports System.Xml
Imports System.ComponentModel
Imports System.Drawing.Design
Imports BELSAZO.XML
Imports System.Windows.Forms.Design
Imports BELSAZO.Node.Connection
Imports BELSAZO.Map

Namespace Material
    ''' <summary>
    ''' Browsable(True) keeps the class visible in a property grid.
    ''' </summary>
    <Browsable(True)>
    Public Class Ashikhmin
        Inherits Material.Surface

        ''' <summary>
        ''' The base constructor runs first, then Initialize applies the Ashikhmin defaults.
        ''' </summary>
        Sub New()
            ' Initialize is Private and not Overridable, so a subclass cannot swap these defaults
            ' by overriding it. A subclass's own constructor body runs after this call, so it can
            ' still change them afterwards.
            Call Me.Initialize()
        End Sub

        ''' <summary>
        ''' Both the constructor and Clear call this. Each call builds three new BRDF objects and
        ''' replaces the ones held before, so any settings on the previous BRDFs are lost. It only
        ''' sets values on m_SpecularMap and m_ColorMap and never creates them, so both must already
        ''' exist when it runs.
        ''' </summary>
        Private Sub Initialize()

            ' The BRDF assignments come before the map settings. A failure on the specular or
            ' colour map therefore leaves the three new BRDFs in place, with nothing restoring the
            ' previous ones.
            Try
                ' All three BRDFs get the same "mt" namespace. Its name matches the schema name
                ' "BELSAZO.Material.Ashikhmin" registered in SetSchemas, so changing one string
                ' without the other breaks that match.
                Me.BRDFS = New BRDF.Ashikhmin(New XML.NameSpace("mt", "BELSAZO.Material.Ashikhmin"))
                ' Each BRDF gets its own NameSpace object, built from the same prefix and name,
                ' rather than one shared instance.
                Me.BRDFD = New BRDF.Lambert(New XML.NameSpace("mt", "BELSAZO.Material.Ashikhmin"))
                Me.BTDF = New BRDF.TBlinn(New XML.NameSpace("mt", "BELSAZO.Material.Ashikhmin"))

                ' 0.5 gives half specular strength.
                Me.m_SpecularMap.Intensity = 0.5

                ' FromArgb with three arguments gives an opaque colour with alpha 255. The values
                ' 200, 175, 150 on the 0 to 255 scale make the warm beige base, set as the colour
                ' map's input value.
                Me.m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(200, 175, 150)))

            Catch ex As System.Exception

                ' Any failure while building the defaults is rethrown as the BELSAZO Exception type,
                ' with the caught exception passed to it.
                Throw New Exception.Exception(ex)

            End Try

        End Sub

        ''' <summary>
        ''' Resets the material to the Ashikhmin defaults rather than leaving a plain base surface.
        ''' </summary>
        Public Overrides Sub Clear()

            ' If MyBase.Clear throws, Initialize is skipped and the material stays wherever the
            ' base reset stopped.
            Try
                MyBase.Clear()
                ' Initialize runs after MyBase.Clear so the Ashikhmin defaults are put back on top
                ' of whatever the base reset leaves. Swapping the two calls would let the base
                ' reset overwrite them.
                Call Me.Initialize()

            Catch ex As System.Exception

                ' Failures inside Initialize are already wrapped by its own Catch. They reach here
                ' as the BELSAZO Exception type and are wrapped once more, so the original ends up
                ' two layers deep.
                Throw New Exception.Exception(ex)

            End Try

        End Sub
        ''' <summary>
        ''' Appends entries to the given list without clearing it, newest version first: 2.6, 2.5,
        ''' 2.4, 2.3, 2.2, 2.1, 2.0, 1.1, 1.0. Each entry pairs one Ashikhmin schema file with the
        ''' inner schemas it depends on. The version number passed matches the one in the file name.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of SchemaType))

            'Version 2.6
            Dim st As SchemaType
            ' Only 2.6 and 2.5 pass BELSAZO.Resources.Schemas.ResourceManager. Every older version
            ' passes Nothing in that place.
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.6.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.6)
            ' Each version gets a fresh inner list, so no two entries share or alter one another's
            ' inner schemas.
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            ' 2.6 differs from 2.5 only in the inner Surface schema (v2.5 here against v2.4) and
            ' BaseMaterial (v2.1 here against v2.0).
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.5, "su"))
            ' Element.xsd has no version in its file name and is registered as 1.0 in every
            ' version.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            ' Connection.Material v1.0 is the same in every version that lists it, from 2.0
            ' upward.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            ' BaseNode v1.0 with prefix "bn" matches the entry that BaseMap.SetSchemas places
            ' inside both of its Maps schemas.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            ' 2.6 is the only version that uses BaseMaterial v2.1. Versions 2.0 through 2.5 use
            ' v2.0, and 1.1 and 1.0 use their own files.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, "mat"))
            ' Connection.BRDF v1.0 appears in every version from 2.1 upward.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            ' Maps v2.0 is the file that BaseMap.SetSchemas registers as its newest
            ' "BELSAZO.Map.Maps" entry. That is the namespace BaseMap(Of T) gives its input
            ' connections under the "map" prefix.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            ' The Point3D, Single and Color map schemas first appear in 2.1 and stay at v2.0 in
            ' every later version.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            ' The Displacement map schema appears only in 2.6 and 2.5.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            ' Across all versions, the fifth prefix argument goes only to Surface ("su"),
            ' BaseMaterial ("mat") and, from 2.0 on, BaseNode ("bn"). Every other entry uses the
            ' four-argument form.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            ' The list keeps a reference to this st object. Reassigning st to a new SchemaType for
            ' the next version leaves this entry unchanged.
            Schemas.Add(st)

            'Version 2.5
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.5)
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            ' 2.5 takes Surface v2.4, one step behind the v2.5 that 2.6 uses.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.4.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.4, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "bn"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            Schemas.Add(st)

            'Version 2.4
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.4.xsd", Nothing, 2.4)
            ' 2.4 has the same inner schemas as 2.3, including Surface v2.3. Only the outer
            ' Ashikhmin file differs.
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0))
            ' The same Maps v2.0 file is registered with the resource manager in 2.6 and 2.5, but
            ' with Nothing here and in every older version, as in BaseMap.SetSchemas's v1.0 entry.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            Schemas.Add(st)

            'Version 2.3
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.3.xsd", Nothing, 2.3)
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            Schemas.Add(st)

            'Version 2.2
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.2.xsd", Nothing, 2.2)
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            ' The 2.2 list matches 2.3 except that it takes Surface v2.2.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.2.xsd", Nothing, 2.2, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            Schemas.Add(st)

            'Version 2.1
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.1.xsd", Nothing, 2.1)
            ' From 2.1 onward the separate BRDF schemas are replaced by the single
            ' BELSAZO.Node.Connection.BRDF schema.
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            ' The 2.1 list matches 2.2 except that it takes Surface v2.1.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.1.xsd", Nothing, 2.1, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0))
            ' Point3D, Single and Color are absent from 2.0 and earlier, so a 2.0 file is
            ' validated without those map schemas.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            Schemas.Add(st)

            'Version 2.0
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v2.0.xsd", Nothing, 2.0)
            ' 2.0 still lists the BRDF base, Ashikhmin and Lambert schemas directly. It is the
            ' first version with BELSAZO.Node.Connection.Material and BaseMaterial v2.0.
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            ' From 2.0 downward the entries come in a different order, with Element first and
            ' Surface listed after BaseMaterial.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.0.xsd", Nothing, 2.0, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0, "bn"))
            ' 2.0 and 1.1 use the same v1.1 files for BaseBRDF, BaseBRDFD, BaseBRDFS, Ashikhmin
            ' and Lambert.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            Schemas.Add(st)

            'Version 1.1
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v1.1.xsd", Nothing, 1.1)
            ' In 1.1 and 1.0 the BaseNode entry has no "bn" fifth argument, unlike every later
            ' version.
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            ' 1.1 has no Node.Connection.Material entry and takes BaseMaterial and Surface v1.1.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.1.xsd", Nothing, 1.1, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v1.1.xsd", Nothing, 1.1))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1))
            Schemas.Add(st)

            'Version 1.0
            st = New SchemaType("BELSAZO.Material.Ashikhmin", "Schemas/BELSAZO.Material.Ashikhmin.v1.0.xsd", Nothing, 1.0)
            ' 1.0 is the only version that uses Maps v1.0 and the v1.0 BRDF schemas. 1.1 already
            ' moves to Maps v2.0 and BRDF v1.1.
            st.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.0.xsd", Nothing, 1.0, "mat"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.0.xsd", Nothing, 1.0, "su"))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1.0))
            ' Maps v1.0 is the older "BELSAZO.Map.Maps" entry that BaseMap.SetSchemas also
            ' registers, again with Nothing in place of the resource manager.
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Ashikhmin", "Schemas/BELSAZO.BRDF.Ashikhmin.v1.0.xsd", Nothing, 1.0))
            st.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.0.xsd", Nothing, 1.0))
            ' After this call the caller's list has gained nine Ashikhmin entries, one per
            ' version. They are appended after whatever the list already held.
            Schemas.Add(st)

        End Sub

    End Class
End Namespace
