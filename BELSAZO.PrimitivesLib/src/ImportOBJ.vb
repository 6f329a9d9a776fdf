' Imports Wavefront OBJ geometry and its MTL materials into a scene as a scene plug-in.
' ExecutePlugIn asks for a file, remembers its folder in the registry and passes the path to Load.
' Load keeps every v, vn and vt value of the file, copies into instance buffers only the vertices
' the current object's faces use, fan-splits each face into triangles, and files triangle numbers
' under their usemtl material through SetPolyMeshGroups. AddObject turns those buffers into a Mesh
' and BaseObject when an o or g line or the end of the file closes an object, then empties them.
' LoadMaterials, run for each mtllib line, adds one material per newmtl under a per-import GUID
' prefix that AddObject uses to look it up again.
Imports System
Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports System.Windows.Forms

Imports BELSAZO.Instance
Imports BELSAZO.Shape.Mesh
Imports BELSAZO.Color
Imports BELSAZO.Shape
Imports BELSAZO.ShadersLib
Imports BELSAZO.Material
Imports BELSAZO.File
Imports BELSAZO.Map
Imports BELSAZO.Node
Partial Public Class ImportOBJ
    Implements iPlugInScene
    ''' <summary>
    ''' Shows an OBJ file picker and imports the chosen file into the scene's objects and materials;
    ''' returns RefreshScene only when a file was picked, otherwise None with the scene untouched.
    ''' </summary>
    Public Function ExecutePlugIn(ByRef v_objScene As Scene) As iPlugInScene.PlugInActionResult Implements iPlugInScene.ExecutePlugIn
        Dim OFDImport As OpenFileDialog

        OFDImport = New OpenFileDialog
        OFDImport.Filter = "Wavefront (*.OBJ)|*.OBJ"
        OFDImport.Title = "Select a OBJ File"


        Dim objSubKey As RegistryKey
        ' CreateSubKey opens the key when it exists and creates it otherwise, so the first run
        ' starts in Application.StartupPath and later runs start in the folder last imported from.
        objSubKey = Registry.LocalMachine.CreateSubKey("SOFTWARE").CreateSubKey("Now3D2").CreateSubKey("Plugins").CreateSubKey("ImportOBJ")
        OFDImport.InitialDirectory = objSubKey.GetValue("Path", Application.StartupPath)

        Dim sFileName As String = ""

        If OFDImport.ShowDialog() = DialogResult.OK Then
            ' The folder is stored before loading, so it is remembered even if Load then throws.
            objSubKey.SetValue("Path", System.IO.Path.GetDirectoryName(OFDImport.FileName))
            sFileName = OFDImport.FileName
            Load(sFileName, v_objScene.Objects, v_objScene.Materials)
            Return iPlugInScene.PlugInActionResult.RefreshScene
        End If
        Return iPlugInScene.PlugInActionResult.None

    End Function
    Public ReadOnly Property Name As String Implements iPlugInScene.Name
        Get
            Return "Import OBJ"
        End Get
    End Property

    ''' <summary>
    ''' Reads the OBJ file: one object for each "o" or "g" name that has faces, its faces split into
    ''' mesh groups by their usemtl material. The materials come from the mtllib file through
    ''' LoadMaterials, keyed by a prefix of this import.
    ''' </summary>
    Public Sub Load(ByVal p_FileName As String, ByRef p_colObjects As BaseInstances, ByRef p_colMaterials As Materials)
        Dim fsFile As StreamReader = Nothing
        ' Removing the file name leaves the folder with its trailing separator, ready to prefix
        ' the mtllib name.
        Dim strPath As String = p_FileName.Replace(System.IO.Path.GetFileName(p_FileName), "")
        ' A fresh GUID per call gives this import's material keys their own prefix, so a material
        ' name that repeats across imports still gets a distinct key.
        Dim sUUID As String = Guid.NewGuid.ToString & "_"
        ' Faces read before the first named o or g line belong to an object named after the file.
        Dim sObjectName As String = System.IO.Path.GetFileNameWithoutExtension(p_FileName)
        Dim sMaterialName As String = ""
        ' Keyed by material name; SetPolyMeshGroups merges repeated uses of a material into one
        ' entry.
        Dim lstMeshGroups As New Dictionary(Of String, MeshGroupType)
        ' Triangle numbers since the last usemtl; the array grows by doubling, so its length can
        ' exceed the count, and PoligonIndicesIndex is the last used slot, -1 when empty.
        Dim arPoligonIndices As Integer() = New Integer() {}
        Dim PoligonIndicesCount As Integer = 0
        Dim PoligonIndicesIndex As Integer = -1
        ' All v and vn values of the file; each object copies the vertices its faces use.
        Dim lstVertices As New List(Of Single)
        Dim lstNormals As New List(Of Single)
        ' Maps a 1-based file vertex number to its 0-based index in the current object; cleared
        ' per object, so a vertex shared by two objects is copied into each.
        Dim dicVertexMap As New Dictionary(Of Long, Integer)
        Dim sLine As String
        Dim lIDV, lIDVt, lIDVn As Long
        ' Vertex and texture counts run over the whole file; the per-object buffers are reset by
        ' AddObject instead.
        m_VertexCount = 0
        m_TextureCount = 0
        m_Textures = New PointF2D() {}
        Try
            fsFile = New StreamReader(p_FileName)
            Do While Not fsFile.EndOfStream
                ' GetWaveFrontValue splits on spaces only, so tabs become spaces first.
                sLine = fsFile.ReadLine().Replace(vbTab, " ")
                ' GetWaveFrontValue strips the keyword off sLine, leaving the arguments; keywords
                ' match case-sensitively, and lines like # comments or s fall through unmatched.
                Select Case GetWaveFrontValue(sLine)
                    Case "mtllib"
                        ' The rest of the line is the material file name, taken relative to the
                        ' OBJ's folder.
                        LoadMaterials(strPath & sLine.Trim, sUUID, p_colMaterials)
                    Case "v"
                        For i As Integer = 0 To 2
                            ' Only three values are read; a fourth w value is left unparsed.
                            lstVertices.Add(Single.Parse(GetWaveFrontValue(sLine), FileManager.EngCultureInfo))
                        Next
                        m_VertexCount += 1
                    Case "vt"
                        ' Grows by doubling: an empty array becomes length 1, then 3, 5, 9, so the
                        ' slot at m_TextureCount always exists.
                        If m_TextureCount > m_Textures.Length - 1 Then ReDim Preserve m_Textures(m_TextureCount * 2)
                        ' Reads u then v; a third w value is ignored.
                        m_Textures(m_TextureCount) = New PointF2D(Single.Parse(GetWaveFrontValue(sLine), FileManager.EngCultureInfo), Single.Parse(GetWaveFrontValue(sLine), FileManager.EngCultureInfo))
                        m_TextureCount += 1
                    Case "vn"
                        ' Stored negated, as ImportPLY does, because the mesh's own normals point the
                        ' other way for the same winding.
                        For i As Integer = 0 To 2
                            lstNormals.Add(-Single.Parse(GetWaveFrontValue(sLine), FileManager.EngCultureInfo))
                        Next
                    Case "o", "g"
                        ' Closes the object built so far under its old name before the new name is
                        ' taken.
                        AddObject(sObjectName, sMaterialName, sUUID, lstMeshGroups, arPoligonIndices, PoligonIndicesCount, PoligonIndicesIndex, p_colObjects, p_colMaterials)
                        dicVertexMap.Clear()
                        ' A bare o or g line keeps the previous name.
                        If sLine.Trim <> "" Then sObjectName = sLine.Trim
                    Case "usemtl"
                        ' Files the triangles gathered so far under the material that was current
                        ' until now.
                        SetPolyMeshGroups(sMaterialName, lstMeshGroups, arPoligonIndices, PoligonIndicesCount, PoligonIndicesIndex)
                        sMaterialName = sLine.Trim
                    Case "f"
                        ' Corners as object vertex, texture and normal indices, 0-based, -1 if absent.
                        Dim lstV As New List(Of Integer), lstVt As New List(Of Long), lstVn As New List(Of Long)
                        Do While sLine.Trim <> ""
                            ' Each token is one corner, such as 7, 7/2 or 7/2/3; a missing vertex
                            ' part makes the conversion throw.
                            OBJ_Get_PoligonInformation2(GetWaveFrontValue(sLine), lIDV, lIDVt, lIDVn)
                            ' Negative indices count back from the last one read; -1 for vt and vn
                            ' means absent.
                            If lIDV < 0 Then lIDV += m_VertexCount + 1
                            ' With 5 vt lines read, -2 becomes 4; relative indices count only
                            ' lines read before this face.
                            If lIDVt < -1 Then lIDVt += m_TextureCount + 1
                            If lIDVn < -1 Then lIDVn += lstNormals.Count \ 3 + 1
                            Dim iLocal As Integer
                            ' A file vertex already used by this object reuses its local index, so
                            ' shared corners stay shared in the mesh.
                            If Not dicVertexMap.TryGetValue(lIDV, iLocal) Then
                                ' m_lVertIndex counts floats, so dividing by 3 gives the next
                                ' vertex index; at 12 floats the new vertex is number 4.
                                iLocal = CInt(m_lVertIndex \ 3)
                                dicVertexMap.Add(lIDV, iLocal)
                                ' Grows so three more floats fit: from an empty array it becomes
                                ' length 3, then 9, 21.
                                If m_lVertIndex + 2 > m_Vertices.Length - 1 Then ReDim Preserve m_Vertices(CInt(m_lVertIndex * 2 + 2))
                                ' File vertex n sits at float (n - 1) * 3 of lstVertices.
                                lstVertices.CopyTo(CInt((lIDV - 1) * 3), m_Vertices, CInt(m_lVertIndex), 3)
                                m_lVertIndex += 3
                            End If
                            lstV.Add(iLocal)
                            ' Converted to 0-based, with -1 kept for a missing index.
                            lstVt.Add(If(lIDVt > 0, lIDVt - 1, -1))
                            lstVn.Add(If(lIDVn > 0, lIDVn - 1, -1))
                        Loop
                        ' A face with fewer than three corners adds no polygon or triangle.
                        If lstV.Count < 3 Then Continue Do
                        ' Polygons are stored flat as a count followed by the corner indices, so a
                        ' quad on local vertices 0 to 3 adds 4, 0, 1, 2, 3 and moves the index on
                        ' by 5.
                        If m_lPolyIndex + lstV.Count > m_Poligons.Length - 1 Then ReDim Preserve m_Poligons(CInt((m_lPolyIndex + lstV.Count) * 2))
                        m_Poligons(CInt(m_lPolyIndex)) = lstV.Count
                        lstV.CopyTo(m_Poligons, CInt(m_lPolyIndex + 1))
                        m_lPolyIndex += lstV.Count + 1
                        ' Mesh.Add_Poligons splits the face into the triangles 0,1,2 then M,M+1,0.
                        For M As Integer = 1 To lstV.Count - 2
                            ' A pentagon gives the triangles 0-1-2, 2-3-0 and 3-4-0; building them
                            ' the same way keeps each texture and normal entry on the matching
                            ' mesh triangle.
                            Dim arCorner As Integer() = If(M = 1, New Integer() {0, 1, 2}, New Integer() {M, M + 1, 0})
                            PoligonIndicesIndex += 1
                            PoligonIndicesCount += 1
                            If PoligonIndicesIndex > arPoligonIndices.Length - 1 Then ReDim Preserve arPoligonIndices(PoligonIndicesIndex * 2)
                            ' The group lists the triangle's number within the object, not a
                            ' polygon number.
                            arPoligonIndices(PoligonIndicesIndex) = CInt(m_PoligonCount)
                            If m_PoligonCount > m_PolyTextCoords.Length - 1 Then ReDim Preserve m_PolyTextCoords(CInt(m_PoligonCount * 2))
                            ' Texture indices stay file-wide because each mesh receives all
                            ' texture coordinates read so far; a missing index falls back to 0.
                            m_PolyTextCoords(CInt(m_PoligonCount)) = New PolyTextCoord(CInt(Math.Max(lstVt(arCorner(0)), 0)), CInt(Math.Max(lstVt(arCorner(1)), 0)), CInt(Math.Max(lstVt(arCorner(2)), 0)))
                            ' Normals are stored per triangle corner, nine floats per triangle,
                            ' and only when all three corners have one.
                            If lstVn(arCorner(0)) >= 0 And lstVn(arCorner(1)) >= 0 And lstVn(arCorner(2)) >= 0 Then
                                ' Leaves room for the nine floats this triangle adds.
                                If m_lNormIndex + 8 > m_Normals.Length - 1 Then ReDim Preserve m_Normals(CInt(m_lNormIndex * 2 + 8))
                                For Each iCorner As Integer In arCorner
                                    lstNormals.CopyTo(CInt(lstVn(iCorner) * 3), m_Normals, CInt(m_lNormIndex), 3)
                                    m_lNormIndex += 3
                                Next
                            End If
                            ' Counts triangles of the current object, which also sizes
                            ' m_PolyTextCoords and the normal check.
                            m_PoligonCount += 1
                        Next
                End Select
            Loop
            ' The last object has no closing o or g line, so it is closed here.
            AddObject(sObjectName, sMaterialName, sUUID, lstMeshGroups, arPoligonIndices, PoligonIndicesCount, PoligonIndicesIndex, p_colObjects, p_colMaterials)
        Finally
            ' The reader is closed even when a parse error ends the import.
            If Not fsFile Is Nothing Then fsFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Makes an object from the buffers when they hold faces, with one mesh group per material,
    ''' and empties the buffers for the next object. The material name stays current.
    ''' </summary>
    Private Sub AddObject(ByVal sObjectName As String, ByVal sMaterialName As String, ByVal sUUID As String,
                          ByRef lstMeshGroups As Dictionary(Of String, MeshGroupType),
                          ByRef arPoligonIndices As Integer(),
                          ByRef PoligonIndicesCount As Integer,
                          ByRef PoligonIndicesIndex As Integer,
                          ByRef p_colObjects As BaseInstances, ByRef p_colMaterials As Materials)
        ' Flushes the current material's triangles first; triangles read before any usemtl are in
        ' no group because an empty material name is skipped.
        SetPolyMeshGroups(sMaterialName, lstMeshGroups, arPoligonIndices, PoligonIndicesCount, PoligonIndicesIndex)
        If m_PoligonCount > 0 Then
            Dim objMesh As New Mesh
            ' The buffers grew by doubling, so each is cut to its used length before being handed
            ' to the mesh.
            ReDim Preserve m_Vertices(CInt(m_lVertIndex - 1))
            objMesh.Add_Vertices(m_Vertices)
            ReDim Preserve m_Poligons(CInt(m_lPolyIndex - 1))
            objMesh.Add_Poligons(m_Poligons, 0)
            ' Texture coordinates are set only if the file had vt lines so far; the file-wide
            ' array goes to every object.
            If m_TextureCount > 0 Then
                ReDim Preserve m_Textures(CInt(m_TextureCount - 1))
                objMesh.Add_TextureCoords(m_Textures)
                ReDim Preserve m_PolyTextCoords(CInt(m_PoligonCount - 1))
                objMesh.PolyTextCoords = m_PolyTextCoords
            End If
            For Each objGroupType As MeshGroupType In lstMeshGroups.Values
                Dim objGroup As New MeshGroup
                objGroup.set_PoligonIndices(objGroupType.PolyIndices)
                objGroup.Name = objGroupType.GroupName
                ' The key must match the one LoadMaterials used: the import's GUID prefix plus the
                ' usemtl name.
                objGroup.Material = p_colMaterials.Item(sUUID & objGroupType.MaterialName)
                objMesh.MeshGroups.Add(objGroup)
            Next
            ' Normals are used only when every face has them.
            If m_lNormIndex = m_PoligonCount * 9 Then
                ' Each triangle with normals adds nine floats, so four triangles need exactly 36
                ' for this branch.
                ReDim Preserve m_Normals(CInt(m_lNormIndex - 1))
                objMesh.Add_VertexNormals2(m_Normals)
            Else
                objMesh.Get_Surface(0, -1)
            End If
            Dim objObject As New BaseObject
            objObject.Shape = objMesh
            objObject.Name = sObjectName
            ' Cycles through slots 1 to 10; with 12 objects already present the new one gets slot
            ' 3.
            objObject.Color = m_GroupColors(p_colObjects.Count Mod 10 + 1)
            p_colObjects.Add((objObject), sObjectName)
        End If
        ' Clears the object buffers even when no object was made, so the next object starts empty.
        m_Vertices = New Single() {}
        m_lVertIndex = 0
        m_Poligons = New Integer() {}
        m_lPolyIndex = 0
        m_PolyTextCoords = New PolyTextCoord() {}
        m_Normals = New Single() {}
        m_lNormIndex = 0
        m_PoligonCount = 0
        lstMeshGroups.Clear()
        arPoligonIndices = New Integer() {}
        PoligonIndicesCount = 0
        PoligonIndicesIndex = -1
    End Sub
    ' /* Referentiewaarden */
    Private m_GroupColors As ColorF() = New ColorF(10) {}


    ''' <summary>
    ''' Three floats per local vertex; capacity can exceed the used part.
    ''' </summary>
    Private m_Vertices As Single() = New Single() {}                       ' Object vertices
    ''' <summary>
    ''' Number of floats used in m_Vertices, three per vertex, not a vertex count.
    ''' </summary>
    Private m_lVertIndex As Long                     ' CountVertices
    ''' <summary>
    ''' Flat polygon list: corner count followed by the local vertex indices.
    ''' </summary>
    Private m_Poligons As Integer() = New Integer() {}                     ' Object poligons
    ''' <summary>
    ''' Next free slot in m_Poligons.
    ''' </summary>
    Private m_lPolyIndex As Long                     ' Count Poligons
    ''' <summary>
    ''' All vt values of the current file, not reset between objects.
    ''' </summary>
    Private m_Textures As PointF2D() = New PointF2D() {}
    ''' <summary>
    ''' One entry per triangle, indexed by m_PoligonCount.
    ''' </summary>
    Private m_PolyTextCoords As PolyTextCoord() = New PolyTextCoord() {}  ' poly's textcoord
    ''' <summary>
    ''' Nine floats per triangle, three per corner.
    ''' </summary>
    Private m_Normals As Single() = New Single() {}    ' normals
    ''' <summary>
    ''' Floats used in m_Normals.
    ''' </summary>
    Private m_lNormIndex As Long
    ''' <summary>
    ''' Number of v lines read so far in the file, used to resolve negative vertex indices.
    ''' </summary>
    Private m_VertexCount As Long
    ''' <summary>
    ''' Number of vt lines read so far in the file.
    ''' </summary>
    Private m_TextureCount As Long
    ''' <summary>
    ''' Triangles in the current object.
    ''' </summary>
    Private m_PoligonCount As Long

    ''' <summary>
    ''' Fills slots 1 to 10 of the object color table; slot 0 stays unset, matching the Mod 10 + 1
    ''' lookup.
    ''' </summary>
    Public Sub New()
        ' Scales 0 to 255 channels to 0 to 1, so 128 becomes about 0.502.
        Dim Conv As Single = 1 / 255
        m_GroupColors(1) = New ColorF(0.0F * Conv, 128.0F * Conv, 192.0F * Conv)
        m_GroupColors(2) = New ColorF(255.0F * Conv, 0.0F * Conv, 0.0F * Conv)
        m_GroupColors(3) = New ColorF(255.0F * Conv, 128.0F * Conv, 64.0F * Conv)
        m_GroupColors(4) = New ColorF(0.0F * Conv, 255.0F * Conv, 0.0F * Conv)
        m_GroupColors(5) = New ColorF(128.0F * Conv, 128.0F * Conv, 192.0F * Conv)

        m_GroupColors(6) = New ColorF(255.0F * Conv, 128.0F * Conv, 64.0F * Conv)
        m_GroupColors(7) = New ColorF(0.0F * Conv, 128.0F * Conv, 192.0F * Conv)
        m_GroupColors(8) = New ColorF(255.0F * Conv, 128.0F * Conv, 192.0F * Conv)
        m_GroupColors(9) = New ColorF(64.0F * Conv, 128.0F * Conv, 128.0F * Conv)
        m_GroupColors(10) = New ColorF(128.0F * Conv, 128.0F * Conv, 128.0F * Conv)
    End Sub
    
    ''' <summary>
    ''' Files the pending triangle numbers under sMaterialName, merges them with any earlier group
    ''' of that material, and empties the pending buffer.
    ''' </summary>
    Private Sub SetPolyMeshGroups(ByVal sMaterialName As String,
                                  ByRef lstMeshGroups As Dictionary(Of String, MeshGroupType),
                                  ByRef arPoligonIndices As Integer(),
                                  ByRef PoligonIndicesCount As Integer,
                                  ByRef PoligonIndicesIndex As Integer)

        ' With no material named, the pending triangles stay in the buffer, and AddObject's reset
        ' later drops them.
        If sMaterialName <> "" Then
            ' new group begin gevonden
            If arPoligonIndices.Count > 0 Then
                ' Cuts the doubled buffer to its used slots before storing it.
                ReDim Preserve arPoligonIndices(PoligonIndicesIndex)
                ' Ofdat de nieuwe (huidig ingelezen) matname al voor is ingesteld ?
                Dim lOldMeshGridIndex As Integer
                ' A material met again in the same object appends to its earlier group instead of
                ' making a second one.
                If lstMeshGroups.Keys.Contains(sMaterialName) Then
                    '...Zo ja,
                    Dim lMeshGroupType As MeshGroupType
                    lMeshGroupType = lstMeshGroups.Item(sMaterialName)

                    '...dan samenvoegen de oude groups met matname = nieuwe matname 
                    lstMeshGroups.Remove(sMaterialName)
                    lOldMeshGridIndex = lMeshGroupType.PolyIndices.Count - 1
                    Dim lNewMeshGridIndex As Integer
                    lNewMeshGridIndex = arPoligonIndices.Count - 1

                    ' Sized to old plus new length: an old group of 2 and 2 new triangles gives
                    ' length 4, with the new ones copied from index 2, so 0,1 and 5,6 become
                    ' 0,1,5,6.
                    ReDim Preserve lMeshGroupType.PolyIndices(lOldMeshGridIndex + lNewMeshGridIndex + 1)
                    arPoligonIndices.CopyTo(lMeshGroupType.PolyIndices, lOldMeshGridIndex + 1)
                    ' The merged array replaces the pending one, so the Add below stores the
                    ' combined list.
                    arPoligonIndices = lMeshGroupType.PolyIndices
                    lMeshGroupType = Nothing
                End If
                '...en zonodig daar later bijwerken
                lstMeshGroups.Add(sMaterialName, New MeshGroupType(arPoligonIndices, sMaterialName, sMaterialName))
                ' reset building
                PoligonIndicesCount = 0
                PoligonIndicesIndex = -1
                ' ReDim to -1 leaves an empty array, matching the index of -1.
                ReDim arPoligonIndices(-1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' One mesh group: its triangle numbers and the material name, which is also its group name.
    ''' </summary>
    Private Structure MeshGroupType

        Sub New(ByVal _PolyIndices As Integer(),
                ByVal _GroupName As String,
                ByVal _MaterialName As String)
            PolyIndices = _PolyIndices
            GroupName = _GroupName
            MaterialName = _MaterialName
        End Sub
        Public PolyIndices As Integer()
        Public GroupName As String
        Public MaterialName As String
    End Structure


    Private Structure NormGrouptype
        Public ID As Long
        Public Use As Boolean
    End Structure

    Private Enum impNormalType
        NORM_NOTHING = 0
        NORM_GROUP = 1
        NORM_SPECIFIC = 2
        NORM_GROUPOBJ = 3
    End Enum

    ''' <summary>
    ''' Reads an MTL file and adds a BlinnOrenNayar material per newmtl, keyed by sUUID plus the
    ''' name; each later line sets properties of the material last created.
    ''' </summary>
    Public Sub LoadMaterials(ByVal p_FileName As String, sUUID As String, ByRef p_colMaterials As Materials)
        Dim arMatFileLine As String()
        Dim arMatLineItem As String
        Dim sLine As String

        Dim arMeshGroupType(-1) As NormGrouptype  '// Object Groups
        Dim sMapFileName As String
        Dim objMap As SurfaceBitmap
        Dim objBumpMap As BumpNormalMap
        Dim fsMaterialFile As StreamReader = Nothing
        Try
            Dim lValueIndex = 0
            Dim lGroupIndex As Long = 0
            Dim bPolyIndexInUse As Boolean
            Dim lMeshGroupIndex As Integer
            ' A missing material file adds no materials and raises no error.
            If Not System.IO.File.Exists(p_FileName) Then
                Exit Sub
            End If
            fsMaterialFile = New StreamReader(p_FileName)
            Dim strPath As String = p_FileName.Replace(System.IO.Path.GetFileName(p_FileName), "")
            Dim sMaterialName As String
            Dim BlinnOrenNayar As BlinnOrenNayar
            BlinnOrenNayar = New Material.BlinnOrenNayar
            Do While Not fsMaterialFile.EndOfStream
                sLine = fsMaterialFile.ReadLine()
                ' Splits on spaces only; tabs are removed from the keyword below.
                arMatFileLine = sLine.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                ' Pads to five entries so indexes 1 to 4 exist, holding Nothing when the line has
                ' fewer values.
                ReDim Preserve arMatFileLine(4)
                arMatLineItem = arMatFileLine(0)
                ' A blank line has no first entry and is skipped.
                If Not (arMatLineItem Is Nothing) Then
                    arMatLineItem = arMatLineItem.Replace(vbTab, "").ToLower
                Else
                    Continue Do
                End If
                Select Case arMatLineItem
                    Case "newmtl"
                        ' Takes everything after the keyword, so names with spaces stay whole.
                        sMaterialName = sLine.Substring(arMatFileLine(0).Count).Trim()
                        ' Lines before the first newmtl change this unregistered material only.
                        BlinnOrenNayar = New BlinnOrenNayar()
                        BlinnOrenNayar.Name = sMaterialName
                        BlinnOrenNayar.SpecularMap.Intensity = 1
                        BlinnOrenNayar.BRDFS.GlossyMap.NodeValue = 0
                        BlinnOrenNayar.EnergyPreserving = Surface.EnergyPreservingEnum.None
                        ' Registered at once, so the properties set by later lines belong to the
                        ' material under this key.
                        p_colMaterials.Add((BlinnOrenNayar), sUUID & sMaterialName)

                    Case "kd"
                        BlinnOrenNayar.ColorMap.NodeValue = get_color(arMatFileLine)
                    Case "ks"
                        ' The specular value is one number, so the three Ks channels are averaged.
                        BlinnOrenNayar.SpecularMap.NodeValue = get_color(arMatFileLine).Average
                    Case "d"
                        BlinnOrenNayar.OpacityMap.Intensity = Single.Parse(arMatFileLine(1), FileManager.EngCultureInfo)
                    Case "ni"
                        BlinnOrenNayar.IORMap.NodeValue = Single.Parse(arMatFileLine(1), FileManager.EngCultureInfo)
                    Case "ns"
                        BlinnOrenNayar.BRDFS.GlossyMap.Intensity = 1.0F
                        Dim fshine As Single = Single.Parse(arMatFileLine(1), FileManager.EngCultureInfo)
                        ' Specular th min 30-naar "zo-veel mogelijk max
                        fshine = Math.Sqrt(fshine) / 30
                        If fshine > 1 Then fshine = 1
                        BlinnOrenNayar.BRDFS.GlossyMap.NodeValue = fshine

                    Case "ke"
                        BlinnOrenNayar.LightMap.Intensity = 1.0F
                        BlinnOrenNayar.LightMap.NodeValue = get_color(arMatFileLine)
                        ' A black Ke turns emission off instead of lighting with zero color.
                        If BlinnOrenNayar.LightMap.NodeValue = ColorF.Zero Then BlinnOrenNayar.LightMap.Intensity = 0.0F
                    Case "illum"
                        ' // belsazo-try - geen standaard material meer, geen materialShader meer
                        ' //            dus wel weer een vraag-order: alle standaards aitomatisch
                        ' //            voor aanwezig.
                        ' // engine is belsazo-render
                        Select Case arMatFileLine(1)
                            ' Illumination model 0 is lit by neither ambient nor specular; model 1
                            ' drops specular; the other models keep the defaults.
                            Case "0"
                                BlinnOrenNayar.AmbientMap.Intensity = 0.0F
                                BlinnOrenNayar.SpecularMap.Intensity = 0.0F
                            Case "1"
                                BlinnOrenNayar.SpecularMap.Intensity = 0.0F
                            Case "2"

                            Case "3"

                            Case "4"

                            Case "5"

                            Case "6"

                            Case "7"

                            Case "8"

                            Case "9"

                            Case "10"

                        End Select
                    Case "bump", "map_bump"
                        ' The file name is the rest of the line, taken relative to the MTL file's
                        ' folder.
                        sMapFileName = sLine.Substring(arMatFileLine(0).Count).Trim()
                        If sMapFileName = "" Then Continue Do
                        sMapFileName = strPath + sMapFileName
                        objBumpMap = New BumpNormalMap()
                        Try
                            ' A failing file assignment is ignored, and the bump node is still
                            ' connected.
                            objBumpMap.FileName = sMapFileName
                        Catch ex As System.Exception

                        End Try

                        objBumpMap.MappingType = BELSAZO.Node.XYZ2UV.MappingEnum.UV
                        ' Links the bump map output into the material's bump input.
                        BlinnOrenNayar.BumpMap.InConnection.LinkedConnection = objBumpMap.Out_Point3D

                    Case Else
                        ' Any other map_ keyword loads a bitmap with UV mapping, then the Select
                        ' below chooses the material input to link it to.
                        If arMatLineItem.StartsWith("map_") Then
                            sMapFileName = sLine.Substring(arMatFileLine(0).Count).Trim()
                            If sMapFileName = "" Then Continue Do
                            sMapFileName = strPath + sMapFileName

                            objMap = New SurfaceBitmap()
                            Try
                                ' A bitmap that fails to load keeps an empty file name, so the
                                ' import goes on.
                                objMap.FileName = sMapFileName
                            Catch ex As System.Exception
                                objMap.FileName = ""
                            End Try
                            objMap.MappingType = Node.XYZ2UV.MappingEnum.UV

                            Select Case arMatLineItem
                                Case "map_kd"
                                    BlinnOrenNayar.ColorMap.InConnection.LinkedConnection = objMap.Out_Color
                                   
                                Case "map_ks"
                                    ' connect color to Specular
                                    Dim ColorToSingle As New ColorToSingle
                                    ColorToSingle.In_Color.LinkedConnection = objMap.Out_Color
                                    BlinnOrenNayar.SpecularMap.InConnection.LinkedConnection = ColorToSingle.Out_Single
                                  

                                Case "map_d"
                                    BlinnOrenNayar.OpacityMap.InConnection.LinkedConnection = objMap.Out_Color
                                   

                                Case "map_ns"
                                    ' Gloss from a map works like Ns: intensity 1, value from the
                                    ' map converted to one channel.
                                    BlinnOrenNayar.BRDFS.GlossyMap.Intensity = 1.0F
                                    Dim ColorToSingle As New ColorToSingle
                                    ColorToSingle.In_Color.LinkedConnection = objMap.Out_Color
                                    BlinnOrenNayar.BRDFS.GlossyMap.InConnection.LinkedConnection = ColorToSingle.Out_Single

                                Case "map_ke"
                                    ' Emission from a map turns the light map on at full
                                    ' intensity.
                                    BlinnOrenNayar.LightMap.Intensity = 1.0F
                                    BlinnOrenNayar.LightMap.InConnection.LinkedConnection = objMap.Out_Color
                            End Select
                        End If
                End Select
            Loop
        Catch ex As System.Exception
            Throw ex
        Finally
            ' Closes the material file whether parsing ended normally or by an exception.
            If Not fsMaterialFile Is Nothing Then
                fsMaterialFile.Close()
                fsMaterialFile.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Parses values 1 to 3 of a split line as red, green and blue; a missing value is Nothing, so
    ''' the parse throws.
    ''' </summary>
    Private Function get_color(ByVal arValues As String()) As ColorF
        Dim r As Single = Single.Parse(arValues(1), FileManager.EngCultureInfo)
        Dim g As Single = Single.Parse(arValues(2), FileManager.EngCultureInfo)
        Dim b As Single = Single.Parse(arValues(3), FileManager.EngCultureInfo)
        Return New ColorF(r, g, b)
    End Function

    ''' <summary>
    ''' Removes and returns the first space-separated word of strValue; with no space left, returns
    ''' the rest and empties strValue, so callers loop until it is empty.
    ''' </summary>
    Public Function GetWaveFrontValue(ByRef strValue As String) As String
        Dim lPos As Long
        Dim strResult As String = ""
        Dim strSub As String

        strValue = Trim(strValue)                                                              ' get rid of leading/trailing spaces.

        ' InStr is 1-based and returns 0 when no space is found.
        lPos = InStr(1, strValue, " ")                                                        ' search for next space

        If lPos = 0 Then                                                                      ' if no space, we are at the end of the line.
            strResult = strValue
            strValue = ""
        Else                                                                                ' if space, get word between start and space, trimming any additional spaces between
            ' words
            strResult = Trim(Left(strValue, lPos))
            ' For v 1 2 3 this returns v and leaves 1 2 3 in strValue; extra spaces are trimmed on
            ' the next call.
            strSub = Right(strValue, Len(strValue) - lPos)                                     ' get part of string after current word.
            strValue = strSub                                                                  ' update input string.
        End If

        GetWaveFrontValue = strResult

    End Function

    '/***************************************************************************
    '** OBJ_Get_PoligonInformation2
    '**
    '** Purpose : Lees de poly informatie 
    '** Input : * strPolyValue = string
    '          * lIDV           = long, verwijst naar de vertex info in die dan gelezen kan worden
    '          * lIDVt          = long, verwijst naar de texture info in die dan gelezen kan worden
    '          * lIDVn          = long, verwijst naar de normal info in die dan gelezen kan worden
    '** Output : -
    '**
    '***************************************************************************
    '*/
    Public Sub OBJ_Get_PoligonInformation2(ByVal strPolyValue As String, ByRef lIDV As Long, ByRef lIDVt As Long, ByRef lIDVn As Long)
        Dim arParts As String()
        ' Splitting 7//3 gives 7, an empty string and 3.
        arParts = strPolyValue.Split("/")
        ' Pads to three parts, so a plain 7 leaves the texture and normal parts as Nothing, which
        ' compare equal to an empty string and yield -1.
        ReDim Preserve arParts(2)
        ' CInt parses the text; relative negative values pass through, and the caller resolves
        ' them.
        lIDV = CInt(arParts(0))
        If arParts(1) <> "" Then
            lIDVt = CInt(arParts(1))
        Else
            lIDVt = -1
        End If

        If arParts(2) <> "" Then
            lIDVn = CInt(arParts(2))
        Else
            lIDVn = -1
        End If

    End Sub

   
End Class
