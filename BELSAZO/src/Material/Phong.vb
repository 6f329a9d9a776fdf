Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel

Imports BELSAZO.XML

Namespace Material
   ''' <summary>
   ''' Hidden from property grids by Browsable(False). A surface material whose defaults pair a
   ''' Phong specular BRDF, a Lambert diffuse BRDF and a TBlinn transmission model.
   ''' </summary>
   <Browsable(False)>
   Public Class Phong
      Inherits BELSAZO.Material.Surface
#Region "Constructors & Initializers"
      ''' <summary>
      ''' The base reset runs first and Initialize second, so the Phong defaults are the last values
      ''' written. Any failure is rethrown wrapped in BELSAZO.Exception.Exception.
      ''' </summary>
      Public Overrides Sub Clear()
         Try
            ' MyBase.Clear runs before Initialize, so any value the base reset writes to BRDFS,
            ' BRDFD, BTDF, the specular intensity or the color map is overwritten by the Phong
            ' defaults. Swapping these two calls would let the base values win.
            MyBase.Clear()
            Initialize()
         Catch ex As System.Exception
            ' Initialize already throws a BELSAZO.Exception.Exception, and that type derives from
            ' System.Exception because it is thrown here. This Catch therefore also catches it, so
            ' a failure inside Initialize reaches the caller of Clear wrapped twice.
            Throw New BELSAZO.Exception.Exception(ex)
         End Try
      End Sub
      ''' <summary>
      ''' The base constructor has already run when Initialize is called, so the values written
      ''' there are the ones a new instance starts with.
      ''' </summary>
      Public Sub New()
         ' The constructor has no Try of its own, so a failure in Initialize reaches the caller of
         ' New wrapped once, by Initialize's own Catch. Unlike Clear, it does not call
         ' MyBase.Clear first.
         Call Initialize()
      End Sub

      ''' <summary>
      ''' Shared by the constructor and Clear, so a cleared material and a new one start from the
      ''' same defaults.
      ''' </summary>
      Private Sub Initialize()
         ' The steps run in order with no rollback. If one throws, the assignments before it stay
         ' in place. For example, a failing m_ColorMap.Clear leaves the three new models and the
         ' 0.5 intensity already set.
         Try
            ' Each model gets its own NameSpace object with the "mt" prefix and the Phong material
            ' name, not one shared instance.
            BRDFS = New BELSAZO.BRDF.Phong(New XML.NameSpace("mt", "BELSAZO.Material.Phong"))
            ' BRDFD receives the Lambert diffuse model. Like BRDFS, it replaces whatever model the
            ' property held before, so Clear discards any model assigned since construction.
            BRDFD = New BELSAZO.BRDF.Lambert(New XML.NameSpace("mt", "BELSAZO.Material.Phong"))
            ' The transmission slot BTDF takes a TBlinn model from the BELSAZO.BRDF namespace. It
            ' is built with the same prefix and material name as the other two.
            BTDF = New BELSAZO.BRDF.TBlinn(New XML.NameSpace("mt", "BELSAZO.Material.Phong"))
            ' m_SpecularMap is not created here, so it must already be non-null when Initialize
            ' runs. Only its Intensity changes, to the Single 0.5 given by the F suffix; its other
            ' settings keep their current values.
            m_SpecularMap.Intensity = 0.5F
            ' Only the color map is reset through its own Clear. The specular map is left as it is
            ' apart from the intensity set on the line above.
            m_ColorMap.Clear()
         Catch ex As System.Exception
            ' When Clear called Initialize, this wrapped exception passes through Clear's Catch
            ' and is wrapped again there.
            Throw New BELSAZO.Exception.Exception(ex)
         End Try
      End Sub

#End Region
#Region "Functions"

      ''' <summary>
      ''' Appends to the caller's list without clearing it, one entry per saved Phong format, newest
      ''' (2.6) first down to 1.0. Each entry lists the schemas of the types it builds on, each at
      ''' its own version, and gives the "su", "bn" or "mat" prefix to some of them. A new format
      ''' needs a new block that names its own version and the matching inner schema versions.
      ''' </summary>
      Public Overrides Sub SetSchemas(Schemas As List(Of SchemaType))
         ' One variable is reused for every entry. Each block assigns it a fresh SchemaType and a
         ' fresh InnerSchemas list before adding it, so a later block never changes an entry
         ' already in Schemas.
         Dim currentSchema As XML.SchemaType

         ' 2.6 is the only format built on Surface 2.5 and BaseMaterial 2.1. Every other inner
         ' schema matches the 2.5 entry.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.6.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.6, "")
         ' InnerSchemas gets a new list for each entry. Reusing one list would make every entry
         ' share, and keep appending to, the same inner schemas.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         ' The arguments are, in order, the schema name, the .xsd resource path, the
         ' ResourceManager, the numeric version and the prefix. An empty string is passed where no
         ' prefix is given.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.5, "su"))
         ' Element's path has no version suffix, yet version 1 is still passed. Every entry, from
         ' 2.6 down to 1.0, lists the same Element schema.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         ' BaseNode carries the "bn" prefix in the entries from 2.0 up to 2.6. The 1.1 and 1.0
         ' entries list it without a prefix.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
         ' The "mat" prefix on BaseMaterial and the "su" prefix on Surface appear in all nine
         ' entries.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         ' Versions are passed as numbers, so the file suffix v2.0 becomes 2 and v1.0 becomes 1.
         ' Point3D, Single and Color first appear in the 2.1 entry.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         ' Displacement appears only in the 2.6 and 2.5 entries. Older entries do not list it.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))

         ' This completes twelve inner schemas for 2.6. The 2.5 entry has the same twelve with
         ' older Surface and BaseMaterial versions.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))

         ' Adding 2.6 before the others is what keeps the list ordered from newest to oldest.
         Schemas.Add(currentSchema)

         ' 2.6 and 2.5 are the only entries that pass the schema ResourceManager. 2.4 and older
         ' pass Nothing in its place.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.5.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.5, "")
         ' 2.5 gets its own list. It lists the same twelve schema names in the same order as 2.6.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         ' In the 2.6, 2.5 and 2.4 entries, Surface is one step below Phong: 2.5, 2.4 and 2.3
         ' respectively.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.4.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.4, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
         ' BaseMaterial 2.0 serves every entry from 2.5 down to 2.0. Only 2.6 uses 2.1.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2, ""))
         ' Of the inner schemas in 2.5, only Displacement and Connections are passed version 1,
         ' not 2.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
         ' After this Add, the caller's list holds the two entries built with the schema
         ' ResourceManager.
         Schemas.Add(currentSchema)

         ' Differs from 2.5 in three ways: it uses Surface 2.3, has no Displacement schema and
         ' passes Nothing as the resource source.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.4.xsd", Nothing, 2.4, "")
         ' The inner list for 2.4 has eleven schemas. Every one of them also passes Nothing as its
         ' resource source, matching the outer entry.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         ' Surface 2.3 is shared by the 2.4 and 2.3 entries, so those two differ only in the Phong
         ' schema path and version.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         ' Third entry added; it is the first that passes Nothing for the resource source.
         Schemas.Add(currentSchema)

         ' Same inner schemas as 2.4. Only the Phong schema version changes.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.3.xsd", Nothing, 2.3, "")
         ' The inner list is rebuilt rather than shared with 2.4, even though its contents are
         ' identical.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         ' From here the blocks differ mainly in the Surface version until the layout changes at
         ' 2.0.
         Schemas.Add(currentSchema)

         ' From here down to 2.1 the Surface version equals the Phong version.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.2.xsd", Nothing, 2.2, "")
         ' Surface 2.2 here and 2.1 in the next block are the only inner schema changes between
         ' 2.3, 2.2 and 2.1.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.2.xsd", Nothing, 2.2, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         ' Fifth entry added.
         Schemas.Add(currentSchema)

         ' 2.1 repeats 2.2 apart from the Phong and Surface versions. It is the oldest entry with
         ' Connection.BRDF and the Point3D, Single and Color map schemas.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.1.xsd", Nothing, 2.1, "")
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.1.xsd", Nothing, 2.1, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         ' Sixth entry added; after it the inner schema layout changes.
         Schemas.Add(currentSchema)

         ' From 2.0 back, the BRDF base schemas and the Phong and Lambert BRDF schemas are listed
         ' directly. These entries have no Connection.BRDF schema and no Point3D, Single or Color
         ' map schemas.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v2.0.xsd", Nothing, 2, "")
         ' The 2.0 inner list has a different order from the newer entries: Element,
         ' Connection.Material, BaseMaterial, Surface, then BaseNode.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1, ""))
         ' BaseMaterial 2.0 and Maps 2.0 carry over unchanged from the newer entries.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.0.xsd", Nothing, 2, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
         ' The three BRDF base schemas are at 1.1 here and in the 1.1 entry, and at 1.0 only in
         ' the 1.0 entry.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         ' The Phong and Lambert BRDF schemas at 1.1 are shared with the 1.1 entry. None of the
         ' nine entries lists a separate BTDF schema.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Phong", "Schemas/BELSAZO.BRDF.Phong.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         ' Seventh entry added.
         Schemas.Add(currentSchema)

         ' 1.1 has no Connection.Material schema, and BaseNode here carries no "bn" prefix.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v1.1.xsd", Nothing, 1.1, "")
         ' The 1.1 inner list has eleven schemas, with Element first and BaseMaterial before
         ' Surface.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         ' BaseMaterial and Surface are both at 1.1, the same as the Phong version of this entry.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.1.xsd", Nothing, 1.1, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1, ""))
         ' Maps stays at 2.0 here even though most other inner schemas are at 1.1.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Phong", "Schemas/BELSAZO.BRDF.Phong.v1.1.xsd", Nothing, 1.1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1, ""))
         ' Eighth entry added.
         Schemas.Add(currentSchema)

         ' 1.0 uses v1.0 for every inner schema, including Maps. 1.1 and later use Maps 2.0.
         currentSchema = New XML.SchemaType("BELSAZO.Material.Phong", "Schemas/BELSAZO.Material.Phong.v1.0.xsd", Nothing, 1, "")
         ' 1.0 keeps the same eleven schema names and order as 1.1.
         currentSchema.InnerSchemas = New List(Of XML.SchemaType)
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1, ""))
         ' BaseMaterial and Surface drop to 1.0, the lowest versions passed anywhere in this
         ' method.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.0.xsd", Nothing, 1, "mat"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.0.xsd", Nothing, 1, "su"))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing, 1, ""))
         ' Maps 1.0 is listed only in this entry.
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Phong", "Schemas/BELSAZO.BRDF.Phong.v1.0.xsd", Nothing, 1, ""))
         currentSchema.InnerSchemas.Add(New XML.SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.0.xsd", Nothing, 1, ""))
         ' Each call appends nine entries, from 2.6 down to 1.0. Because Schemas is never cleared,
         ' calling this twice on the same list leaves eighteen entries with each version present
         ' twice.
         Schemas.Add(currentSchema)
      End Sub
#End Region

   End Class
End Namespace
