' Builds a glass material on top of Surface. It sets up three reflectance models: a Blinn specular
' model, a Lambert diffuse model and a TBlinn transmission model. It also gives the specular,
' color and opacity maps their starting values. The constructor and Clear both run the same
' Initialize routine, so a new object and a cleared one start from the same glass settings, and
' Clear must reset the base first. Dispose releases the specular model before handing off to the
' base, and SetSchemas appends one schema entry per Glass format version to a caller's list,
' newest first, each listing the schemas it refers to.
Imports BELSAZO.Node.Attributes
Imports BELSAZO.Node.Connection.Attributes
Imports BELSAZO.Map.Attributes
Imports BELSAZO.XML
Imports BELSAZO.Material.Attributes
Imports BELSAZO.Material

Namespace Material

    ''' <summary>
    ''' verre
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    Public Class Glass
        Inherits Surface

        ''' <summary>
        ''' Base construction must finish before Initialize runs, because Initialize writes to maps
        ''' and model properties that are not declared in this class and so come from Surface or
        ''' above.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Sets the glass defaults and is shared by the constructor and Clear, so a default added
        ''' here applies to both paths. Any failure inside is caught and rethrown wrapped in the
        ''' project's Exception.Exception, so callers receive that type with the original exception
        ''' inside it.
        ''' </summary>
        Private Sub Initialize()
            Try
                ' All three models get the same namespace: prefix "mt" and name
                ' "BELSAZO.Material.Glass". This is the same name under which SetSchemas registers
                ' the Glass schemas.
                BRDFS = New BRDF.Blinn(New XML.NameSpace("mt", "BELSAZO.Material.Glass"))

                BRDFD = New BRDF.Lambert(New XML.NameSpace("mt", "BELSAZO.Material.Glass"))

                ' BTDF holds the transmission side of the surface, the part that describes light
                ' passing through rather than being reflected; it is replaced here in the same way
                ' as the two reflection models.
                BTDF = New BRDF.TBlinn(New XML.NameSpace("mt", "BELSAZO.Material.Glass"))

                ' These map values are reapplied on every Clear as well, so they are written after
                ' any reset the base class performs and take precedence over it.
                m_SpecularMap.Intensity = 0.5

                ' FromArgb with three arguments yields an opaque color with alpha 255; the
                ' channels 100, 100, 100 give an even mid-dark gray, which is passed through
                ' ColorF.BuildByColor before being set on the color map's input connection.
                m_ColorMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(100, 100, 100)))
                ' The opacity input has red at 255 and green and blue at 100, and the map's
                ' Intensity is then set to 0.3.
                m_OpacityMap.InConnection.SetValue(Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 100, 100)))
                m_OpacityMap.Intensity = 0.3
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Order matters here: the base Clear runs first and Initialize second, so the glass models
        ''' and map values are written last and are what the object holds afterwards. Swapping the
        ''' two calls would let the base reset have the final say. Failures are wrapped the same way
        ''' as in Initialize.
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
        ''' Follows the usual dispose pattern. The m_Disposed guard lets the specular model be
        ''' released at most once, while MyBase.Dispose is still called on every call. The model's
        ''' own Dispose runs only when disposing is True, meaning an explicit Dispose rather than
        ''' finalization, because the pattern avoids touching other managed objects from a
        ''' finalizer. The reference is cleared in either case.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)

            If Not m_Disposed Then


                If disposing AndAlso Not m_BRDFS Is Nothing Then
                    m_BRDFS.Dispose()
                End If
                m_BRDFS = Nothing

            End If
            MyBase.Dispose(disposing)
            ' Set after MyBase.Dispose, so the flag is still False while the base class runs its
            ' own cleanup.
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Appends to the list it receives and never clears it, so entries from several classes can
        ''' be collected into one list. Entries go in newest first: 2.6, 2.5, 2.4, 2.3, 2.2, 2.1,
        ''' 2.0, 1.1 and finally 1.0. Each SchemaType takes the type name, the xsd path, a resource
        ''' manager or Nothing, and a number matching the file's version. Some inner entries also
        ''' take a namespace prefix. Each entry's InnerSchemas then lists the schemas that version
        ''' refers to.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim Schema As SchemaType

            '2.8.6 = 16209
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.6.xsd", Resources.Schemas.ResourceManager, 2.6)
            ' Each entry gets its own new InnerSchemas list; sharing one list between entries
            ' would make every version report the same references.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.5.xsd", Resources.Schemas.ResourceManager, 2.5, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            ' In this entry only BaseNode, Surface and BaseMaterial carry prefixes (bn, su and
            ' mat), and the remaining inner schemas have none.
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.1.xsd", Resources.Schemas.ResourceManager, 2.1, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schemas.Add(Schema)

            ' Glass 2.5 lists the same inner schemas as 2.6 in the same order, except that it
            ' points at Surface 2.4 and BaseMaterial 2.0.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.5.xsd", Resources.Schemas.ResourceManager, 2.5)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.4.xsd", Resources.Schemas.ResourceManager, 2.4, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Resources.Schemas.ResourceManager, 2, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager, 1))
            Schemas.Add(Schema)

            ' Glass 2.4 pairs with Surface 2.3 and, unlike 2.5 and 2.6, has no Displacement map
            ' schema among its references.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.4.xsd", Nothing, 2.4)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schemas.Add(Schema)

            ' Glass 2.3 refers to exactly the same inner schemas as 2.4, Surface 2.3 included, so
            ' only the Glass file and version number differ.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.3.xsd", Nothing, 2.3)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.3.xsd", Nothing, 2.3, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schemas.Add(Schema)

            ' Glass 2.2 keeps the 2.3 set of references but points at Surface 2.2.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.2.xsd", Nothing, 2.2)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.2.xsd", Nothing, 2.2, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schemas.Add(Schema)

            ' Glass 2.1 points at Surface 2.1. It is the oldest entry that refers to
            ' Node.Connection.BRDF and to the Point3D, Single and Color map schemas.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.1.xsd", Nothing, 2.1)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.1.xsd", Nothing, 2.1, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.BRDF", "Schemas/BELSAZO.Node.Connection.BRDF.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schemas.Add(Schema)

            ' Glass 2.0 describes the reflectance models through the BRDF schemas instead of
            ' Node.Connection.BRDF: BaseBRDF, BaseBRDFD, BaseBRDFS, Blinn and Lambert, all at 1.1.
            ' It also lists BaseMaterial and Surface ahead of BaseNode.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v2.0.xsd", Nothing, 2)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v2.0.xsd", Nothing, 2, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v2.0.xsd", Nothing, 2, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Blinn", "Schemas/BELSAZO.BRDF.Blinn.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schemas.Add(Schema)

            ' Glass 1.1 has no Node.Connection.Material reference and uses BaseMaterial and
            ' Surface 1.1. Its BaseNode entry carries no prefix, while every newer entry gives
            ' BaseNode the bn prefix.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v1.1.xsd", Nothing, 1.1)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.1.xsd", Nothing, 1.1, "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.1.xsd", Nothing, 1.1, "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Blinn", "Schemas/BELSAZO.BRDF.Blinn.v1.1.xsd", Nothing, 1.1))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.1.xsd", Nothing, 1.1))
            Schemas.Add(Schema)

            ' Glass 1.0 omits the version argument throughout, so each SchemaType falls back to
            ' whatever default its constructor declares. The empty slot before "mat" and "su"
            ' skips that optional argument to reach the prefix. Its BRDF and Maps references are
            ' all 1.0 files.
            Schema = New SchemaType("BELSAZO.Material.Glass", "Schemas/BELSAZO.Material.Glass.v1.0.xsd", Nothing)
            Schema.InnerSchemas = New System.Collections.Generic.List(Of SchemaType)
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.BaseMaterial", "Schemas/BELSAZO.Material.BaseMaterial.v1.0.xsd", Nothing, , "mat"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Material.Surface", "Schemas/BELSAZO.Material.Surface.v1.0.xsd", Nothing, , "su"))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDF", "Schemas/BELSAZO.BRDF.BaseBRDF.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFD", "Schemas/BELSAZO.BRDF.BaseBRDFD.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.BaseBRDFS", "Schemas/BELSAZO.BRDF.BaseBRDFS.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Blinn", "Schemas/BELSAZO.BRDF.Blinn.v1.0.xsd", Nothing))
            Schema.InnerSchemas.Add(New SchemaType("BELSAZO.BRDF.Lambert", "Schemas/BELSAZO.BRDF.Lambert.v1.0.xsd", Nothing))
            ' Added last, so a caller walking the list from the start meets the newest Glass
            ' schema first and this 1.0 entry at the end.
            Schemas.Add(Schema)

        End Sub

    End Class
End Namespace
