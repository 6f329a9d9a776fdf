Namespace Engine.AA
    ''' <summary>
    ''' Derives from BaseAAEngine and overrides its sample hooks and its schema registration.
    ''' SetSchemas adds two entries under the same type name and XSD path: first a BaseNode entry
    ''' backed by the Schemas resource manager, then a Typesheet entry that passes Nothing in its
    ''' place. Each entry gets its own newly built list of the same five inner schemas. Each entry
    ''' is added to the caller's list only after its inner list is filled.
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Friend Class Metropolis

        Inherits BELSAZO.Engine.AA.BaseAAEngine

#Region "Constructor & Terminator"
        Sub New()
        End Sub
#End Region ' "Constructor & Terminator"

        Public Overrides Function GetAASamples(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Pixel As Sample, ByRef Samples As Sample(), ByVal NumGeneratedSamples As Integer) As Integer
        End Function

        Friend Overrides Function GetMaxSamples() As Integer
        End Function


        ''' <summary>
        ''' Registers this engine's XML schema together with the inner schemas it builds on. Each
        ''' entry pairs a type name with an XSD path made from m_XSDPath and m_FileExt, plus a
        ''' version and a prefix.
        ''' </summary>
        Public Overloads Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
            'BaseNode
            Dim Schema As XML.SchemaType = New XML.SchemaType(
                                            "BELSAZO.Engine.AA.Metropolis",
                                            m_XSDPath & "BELSAZO.Engine.AA.Metropolis.v1.1" & m_FileExt,
                                            BELSAZO.Resources.Schemas.ResourceManager,
                                            1.1F, "")
            ' InnerSchemas is set to a fresh list here, so only the entries added below belong to
            ' this schema.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of BELSAZO.XML.SchemaType)
            ' Element's path has no version suffix, unlike every other path built in this method.
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Element",
                                    m_XSDPath & "BELSAZO.Element" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connection.Engine",
                                    m_XSDPath & "BELSAZO.Node.Connection.Engine.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            ' BaseNode is the only inner schema given a prefix, "bn"; every other entry passes an
            ' empty one.
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.BaseNode",
                                    m_XSDPath & "BELSAZO.Node.BaseNode.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connections",
                                    m_XSDPath & "BELSAZO.Node.Connections.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            ' Inner entries use version 1, while the outer entry uses 1.1F.
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Engine.AA.BaseAAEngine",
                                    m_XSDPath & "BELSAZO.Engine.AA.BaseAAEngine.v1.0" & m_FileExt,
                                    BELSAZO.Resources.Schemas.ResourceManager, 1, ""))
            ' The outer schema goes into Schemas only after its inner list is complete.
            Schemas.Add(Schema)

            'Typesheet
            Schema = New XML.SchemaType(
                                    "BELSAZO.Engine.AA.Metropolis",
                                    m_XSDPath & "BELSAZO.Engine.AA.Metropolis.v1.1" & m_FileExt,
                                    Nothing, 1.1F, "")
            ' This is a new list, not the first one reused, so the two entries share no inner
            ' schema objects. Its entries repeat the first list's names, paths, versions and
            ' prefixes, but pass Nothing for the resource manager.
            Schema.InnerSchemas = New System.Collections.Generic.List(Of BELSAZO.XML.SchemaType)
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                "BELSAZO.Element",
                                m_XSDPath & "BELSAZO.Element" & m_FileExt,
                                Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connection.Engine",
                                    m_XSDPath & "BELSAZO.Node.Connection.Engine.v1.0" & m_FileExt,
                                    Nothing, 1, ""))
            ' Prefix "bn" again, matching the BaseNode entry in the first list.
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.BaseNode",
                                    m_XSDPath & "BELSAZO.Node.BaseNode.v1.0" & m_FileExt,
                                    Nothing, 1, "bn"))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Node.Connections",
                                    m_XSDPath & "BELSAZO.Node.Connections.v1.0" & m_FileExt,
                                    Nothing, 1, ""))
            Schema.InnerSchemas.Add(New XML.SchemaType(
                                    "BELSAZO.Engine.AA.BaseAAEngine",
                                    m_XSDPath & "BELSAZO.Engine.AA.BaseAAEngine.v1.0" & m_FileExt,
                                    Nothing, 1, ""))
            ' Added after the first entry. The caller's list therefore gains two entries with the
            ' same type name and path, and the resource-backed one comes first.
            Schemas.Add(Schema)
        End Sub
    End Class
End Namespace
