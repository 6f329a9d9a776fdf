' Reads a .pbrt scene description and turns it into a new Scene. ExecutePlugIn asks for a file and
' calls Load. Load reads the whole text, with the top file's Include lines spliced in, and walks
' it one directive per line. Every directive first calls close_current_element, which finishes the
' element opened by the previous directive. Until then, parameter lines that start with a quote
' keep being added to that open element by get_attributes. The close_* methods turn a finished
' element into a camera, texture, material, shape or render setting. Shapes receive the current
' material and the queued transforms of every open AttributeBegin/TransformBegin level through
' ApplyTransformation, and ObjectBegin blocks can be recorded and placed again by ObjectInstance.
' Once parsing is done, Load replaces the caller's scene with one that holds the collected camera,
' materials and objects.
Imports BELSAZO.Engine.Render
Imports BELSAZO.File
Imports BELSAZO.Instance
Imports BELSAZO.Map
Imports BELSAZO.Material
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Shape
Imports BELSAZO.ShadersLib
Imports BELSAZO.ShadersLib.Node
Imports BELSAZO.Color
Imports System.Windows.Forms
Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Implements iPlugInScene, so the host can list the importer by Name and run ExecutePlugIn. One
''' instance keeps all parsing state in the fields below, and the private methods share that state
''' instead of passing it as arguments.
''' </summary>
Public Class ImportPBRT4
    Implements iPlugInScene

    ''' <summary>
    ''' Folder of the scene file being loaded. Relative paths in Include lines, image textures, PLY
    ''' meshes, measured materials, normal maps and spectrum files are all resolved against it.
    ''' </summary>
    Private absolute_path As String

    ''' <summary>
    ''' The type words that may appear in a quoted "type name" parameter pair. texture means the
    ''' value names an entry of textures, and none is kept when get_attributes meets a type word it
    ''' does not know.
    ''' </summary>
    Private Enum AttributeType
        none
        spectrum
        point3
        [integer]
        bool
        normal
        point2
        [string]
        [float]
        texture
        rgb
        blackbody
    End Enum

    ''' <summary>
    ''' One parsed parameter: its name, its type, and its value as raw text with brackets and outer
    ''' quotes removed, such as "45" or "0 0 1 1 0 1". The close_* methods parse that text only when
    ''' they need it.
    ''' </summary>
    Private Structure Attribute
        Public attribute_name As String
        Public attribute_type As AttributeType
        Public attribute_value As String

        Public Sub New(_attribute_name As String, _attribute_type As AttributeType, _attribute_value As String)
            attribute_name = _attribute_name
            attribute_type = _attribute_type
            attribute_value = _attribute_value
        End Sub
    End Structure

    ''' <summary>
    ''' The kind of directive held in current_element. AreaLightSource is stored as material with
    ''' the subtype light. close_current_element turns namedmaterial into material before it
    ''' dispatches.
    ''' </summary>
    Private Enum ElementType
        none
        camera
        material
        shape
        namedmaterial
        texture
        integrator
        light
        film
    End Enum

    ''' <summary>
    ''' A directive that is still being built. It holds the parameters gathered over one or more
    ''' lines, the quoted word after the directive (subtype), the texture class, and an optional
    ''' name. It stays open until the next directive closes it.
    ''' </summary>
    Private Structure Element
        Public element_type As ElementType
        Public attributes As Dictionary(Of String, Attribute)
        Public element_subtype As String
        Public element_class As String
        Public name As String

        ''' <summary>
        ''' The argument only selects this constructor, which creates the attribute dictionary; the
        ''' parameterless default leaves attributes Nothing. name stays Nothing, and VB compares
        ''' Nothing equal to "", so the name checks below treat it as unnamed.
        ''' </summary>
        Public Sub New(ByVal [default] As Boolean)
            attributes = New Dictionary(Of String, Attribute)
            element_type = ElementType.none
            element_subtype = ""
        End Sub
    End Structure

    ''' <summary>
    ''' The directive whose parameters are still being gathered. Load replaces this default with New
    ''' Element(True) before get_attributes can write to its dictionary.
    ''' </summary>
    Private current_element As Element = New Element
    ''' <summary>
    ''' Material that each shape gets as it closes. It is set by close_material (for Material,
    ''' MakeNamedMaterial and AreaLightSource) and by NamedMaterial. AttributeBegin saves it and
    ''' AttributeEnd puts it back.
    ''' </summary>
    Private current_material As Material.BaseMaterial

    Private Enum TextureType
        none
        image_map
        fbm
    End Enum

    ''' <summary>
    ''' A named texture in the form set_map_value needs: the shader node whose output is linked into
    ''' a material map, and a scale that becomes the map's Intensity. The constructor sets scale to
    ''' 1, so an unscaled texture drives the map at full strength.
    ''' </summary>
    Private Structure Texture
        Public texture_subtype As AttributeType
        Public texture_name As String

        Public shader As BaseNode
        Public scale As Single

        Public Sub New(ByVal [default] As Boolean)
            texture_subtype = AttributeType.none
            scale = 1
        End Sub
    End Structure

    Private Enum TransformationType
        none
        rotate
        translate
        scale
        look_at
        transform
        concat_transform
    End Enum

    ''' <summary>
    ''' A transform directive kept as its raw number text. ApplyTransformation parses it each time
    ''' an object or camera closes in its scope.
    ''' </summary>
    Private Structure Transformation
        Public transformation_type As TransformationType
        Public transformation_value As String
    End Structure

    ''' <summary>
    ''' Current nesting depth of AttributeBegin/TransformBegin blocks. Level 0 is the top level,
    ''' used by the camera before WorldBegin and by the world after it.
    ''' </summary>
    Private transformation_scope As Integer = 0
    ''' <summary>
    ''' One transform list per nesting level, indices 0 to 99. ApplyTransformation applies level 0
    ''' first and then each deeper level, so a shape receives the transforms of every block around
    ''' it, in file order.
    ''' </summary>
    Private current_transformations(99) As List(Of Transformation)

    ''' <summary>
    ''' The material and the ReverseOrientation flag in force when each level opened, restored
    ''' when an AttributeEnd closes it.
    ''' </summary>
    Private scope_materials(99) As Material.BaseMaterial
    Private scope_invert_normals(99) As Boolean

    ''' <summary>
    ''' Textures by name. A later Texture directive with the same name replaces the entry.
    ''' </summary>
    Private textures As Dictionary(Of String, Texture)
    ''' <summary>
    ''' Created materials by name: the MakeNamedMaterial name, AreaLight_N, or material_N. Load adds
    ''' them all to the scene after parsing.
    ''' </summary>
    Private materials As Dictionary(Of String, Material.BaseMaterial)
    ''' <summary>
    ''' Placed objects under their final unique names, filled by create_object and copied into the
    ''' scene by Load.
    ''' </summary>
    Private objects As Dictionary(Of String, BaseObject)

    ''' <summary>
    ''' One shape of an ObjectBegin definition, together with the material that was current when the
    ''' shape closed. ObjectInstance turns each entry into a new placed object.
    ''' </summary>
    Private Structure ObjectInstance
        Public shape As BELSAZO.Shape.BaseShape
        Public material As Material.BaseMaterial
        Public name As String
    End Structure

    ''' <summary>
    ''' Shape built by the latest close_shape. It is kept so close_current_element can record it for
    ''' an object definition, and it is cleared once recorded.
    ''' </summary>
    Private current_shape As BELSAZO.Shape.BaseShape
    ''' <summary>
    ''' Camera built by the most recent Camera directive; a later Camera directive replaces it.
    ''' </summary>
    Private scene_camera As Instance.BaseCamera

    ''' <summary>
    ''' StringReader that reads and writes its private _pos field by reflection. get_attributes uses
    ''' this to note where a continuation line began and to move the reader back there.
    ''' </summary>
    Private Class ExtraStringReader
        Inherits StringReader

        Public Sub New(ByVal s As String)
            MyBase.New(s)
        End Sub

        ''' <summary>
        ''' Offset of the next character that ReadLine or ReadBlock will return.
        ''' </summary>
        Public Function Index() As Integer
            Return CInt(GetType(StringReader).GetField("_pos", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Me))
        End Function

        ''' <summary>
        ''' Sets the read position, so the next read starts at index.
        ''' </summary>
        Public Sub Seek(ByVal index As Integer)
            GetType(StringReader).GetField("_pos", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Me, index)
        End Sub
    End Class

    ''' <summary>
    ''' Characters counted so far, line ends included, measured against iFileSize.
    ''' </summary>
    Private iFileReads As Long = 0
    ''' <summary>
    ''' Last progress value sent to the dialog, in tenths of a percent (0 to 1000).
    ''' </summary>
    Private iOldPerc As Integer = 0
    ''' <summary>
    ''' Length of the combined text after Include lines are spliced in, which is the basis for the
    ''' progress bar.
    ''' </summary>
    Private iFileSize As Long

    ''' <summary>
    ''' Numbers the default material_N names. It grows by one for each material that is created.
    ''' </summary>
    Private num_materials As Integer

    ''' <summary>
    ''' Numbers the default object_N names and the suffix create_object adds to a duplicate name. It
    ''' grows by one for each object that is placed.
    ''' </summary>
    Private num_objects As Integer

    ''' <summary>
    ''' Numbers the AreaLight_N names given to area-light materials.
    ''' </summary>
    Private num_arealights As Integer

    ''' <summary>
    ''' True once an area-light material has closed. While it is set, close_material drops any other
    ''' material. The first object that takes the light material clears it, and so does the end of
    ''' any block.
    ''' </summary>
    Private m_AreaLight As Boolean

    ''' <summary>
    ''' Set by ReverseOrientation and restored by AttributeEnd. Triangle meshes, spheres and PLY
    ''' meshes that close while it is set get inverted normals.
    ''' </summary>
    Private m_invertNormals As Boolean
    ''' <summary>
    ''' Path depth taken from the integrator's maxdepth and passed to the render engine; it stays 5
    ''' when the file gives none.
    ''' </summary>
    Private m_MaxDepth As Integer = 5
    ''' <summary>
    ''' Set by an infinite light. Load then does not link the default SingleToColor node to the
    ''' environment map.
    ''' </summary>
    Private m_InfiniteLight As Boolean = False

    ''' <summary>
    ''' Film resolution. Load applies it only when both components are non-zero.
    ''' </summary>
    Private m_screen_size As Point2D
    ''' <summary>
    ''' Set when a perspective camera has a lensradius. Load copies it into the render engine's
    ''' DepthOfField.
    ''' </summary>
    Private m_dof As Boolean = False

    ''' <summary>
    ''' Maps an object definition name to its recorded shapes. It is filled only while instancing is
    ''' enabled.
    ''' </summary>
    Private instances As Dictionary(Of String, List(Of ObjectInstance))
    ''' <summary>
    ''' Name of the ObjectBegin block being read, or empty outside any definition. close_shape
    ''' checks it to decide between placing a shape and leaving it for recording.
    ''' </summary>
    Private m_start_instance_name As String = ""

    ''' <summary>
    ''' Lets the user pick a file, remembers its folder and loads the file into v_objScene. Returns
    ''' RefreshScene after a load and None when the dialog is cancelled.
    ''' </summary>
    Public Function ExecutePlugIn(ByRef v_objScene As BELSAZO.Scene) As iPlugInScene.PlugInActionResult Implements iPlugInScene.ExecutePlugIn

        Dim openFileDialog1 As New OpenFileDialog()

        openFileDialog1.Filter = "PBRT4 (*.pbrt)|*.pbrt"
        openFileDialog1.Title = "Select a pbrt File"

        ' The folder is only read here, so the key is opened read-only; before a file was
        ' picked it does not exist and the startup folder is used.
        Using regValues_plugins As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Now3D2\Plugins\ImportPBRT4")
            openFileDialog1.InitialDirectory = If(regValues_plugins Is Nothing, Application.StartupPath, CStr(regValues_plugins.GetValue("Path", Application.StartupPath)))
        End Using

        Dim strFile As String = ""

        'Wenn "Öffnen" geklickt wird
        If openFileDialog1.ShowDialog() = DialogResult.OK Then
            ' Stores the chosen folder, creating the key the first time, so the next dialog opens
            ' in the same place.
            Using regValues_plugins As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2\Plugins\ImportPBRT4")
                regValues_plugins.SetValue("Path", System.IO.Path.GetDirectoryName(openFileDialog1.FileName))
            End Using
            strFile = openFileDialog1.FileName

            ' Load disposes the scene it is given and assigns a new one, which is why the scene is
            ' passed on ByRef.
            Load(strFile, v_objScene)

            Return iPlugInScene.PlugInActionResult.RefreshScene

        Else
            Return iPlugInScene.PlugInActionResult.None
        End If
    End Function

    Public ReadOnly Property Name As String Implements iPlugInScene.Name
        Get
            Return "Import PBRT4"
        End Get
    End Property

    ''' <summary>
    ''' Parses the file into the fields of this class, then builds a fresh Scene from them. If
    ''' reading or closing an element throws, the reader and the progress dialog are closed and the
    ''' exception propagates before the caller's scene is touched.
    ''' </summary>
    Public Sub Load(p_FileName As String, ByRef v_objScene As Scene)
        Dim strFileBasename As String = System.IO.Path.GetFileNameWithoutExtension(p_FileName)

        ' Starts every Load with no open element, no pending shape, empty dictionaries and level
        ' 0. Levels 0 and 1 get empty lists here; deeper levels get theirs when an AttributeBegin
        ' reaches them.
        current_element = New Element(True)
        current_shape = Nothing

        transformation_scope = 0
        current_transformations(0) = New List(Of Transformation)
        current_transformations(1) = New List(Of Transformation)

        materials = New Dictionary(Of String, Material.BaseMaterial)
        objects = New Dictionary(Of String, BaseObject)
        textures = New Dictionary(Of String, Texture)

        instances = New Dictionary(Of String, List(Of ObjectInstance))

        ProgressDialog.StartProgress()

        Dim MyFile As ExtraStringReader = Nothing

        Try
            ' absolute_path has to be set before get_file_content runs, because that method
            ' resolves Include paths against it.
            absolute_path = System.IO.Path.GetFullPath(p_FileName)
            absolute_path = System.IO.Path.GetDirectoryName(absolute_path)

            ' True expands the Include lines of this file only; text pulled in by an Include is
            ' taken as it is.
            Dim file_content As String = get_file_content(p_FileName, True)
            MyFile = New ExtraStringReader(file_content)

            ' Progress is measured against the combined text. Only the local string is dropped;
            ' the reader keeps its own reference to the text.
            iFileSize = file_content.Length
            file_content = ""

            iOldPerc = 0
            iFileReads = 0

            Dim strLine As String
            Dim arValues() As String

            ' Handles one directive per pass. Parameters that continue on later lines are read
            ' either inside get_attributes and the LookAt case, or arrive here as lines starting
            ' with a quote and go to Case Else.
            While True
                strLine = MyFile.ReadLine()
                If IsNothing(strLine) Then
                    Exit While
                End If

                set_progressbar(strLine)

                ' Tabs become spaces so the split below separates tokens on either. Example:
                ' Shape, a tab, then "sphere" gives the two tokens Shape and "sphere".
                strLine = strLine.Replace(ControlChars.Tab, " ")

                arValues = strLine.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                If arValues.Length = 0 Then Continue While

                Dim element_name As String = arValues(0)

                ' With instancing switched off, every line inside an ObjectBegin block except its
                ' ObjectEnd is skipped, so the definition leaves no shapes, materials or
                ' transforms behind.
                If modPBRT4.g_pbrt4_instances = False Then
                    If m_start_instance_name <> "" Then
                        If element_name <> "ObjectEnd" Then
                            Continue While
                        End If
                    End If
                End If

                Select Case element_name
                    ' The quoted word after Camera, such as perspective, becomes the subtype, with
                    ' its quotes cut off by Substring. Parameters start at the third token.
                    ' Example: Camera "perspective" "float fov" [ 45 ] gives subtype perspective
                    ' and fov = 45.
                    Case "Camera"
                        close_current_element()

                        current_element.element_type = ElementType.camera

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_subtype = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                        If arValues.Length >= 3 Then
                            If arValues(2).StartsWith("""") Then
                                get_attributes(arValues, 2, MyFile)
                            End If
                        End If

                    ' Same token layout as Camera. close_film reads only the two resolution
                    ' parameters.
                    Case "Film"
                        close_current_element()

                        current_element.element_type = ElementType.film

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_subtype = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                        If arValues.Length >= 3 Then
                            If arValues(2).StartsWith("""") Then
                                get_attributes(arValues, 2, MyFile)
                            End If
                        End If

                    ' The sampler itself is not kept; the directive only closes the pending
                    ' element. Its parameter lines then reach Case Else with no open element,
                    ' where get_attributes reads them but stores nothing.
                    Case "Sampler"
                        close_current_element()


                    ' Same layout as Camera. close_integrator takes only maxdepth.
                    Case "Integrator"
                        close_current_element()

                        current_element.element_type = ElementType.integrator

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_subtype = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                        If arValues.Length >= 3 Then
                            If arValues(2).StartsWith("""") Then
                                get_attributes(arValues, 2, MyFile)
                            End If
                        End If

                    Case "Accelerator"

                    ' The camera element is closed before level 0 is cleared, so even a Camera
                    ' directly before WorldBegin still sees the LookAt or Transform written before
                    ' it. Clearing the level keeps those transforms off the world's objects.
                    Case "WorldBegin"
                        close_current_element()

                        transformation_scope = 0
                        current_transformations(0) = New List(Of Transformation)

                    Case "WorldEnd"
                        close_current_element()

                    ' Opens a level with a fresh transform list. The material and orientation in
                    ' force are saved at the new level for AttributeEnd to restore. The level is
                    ' raised before the pending element closes, but its new list is empty, so that
                    ' element's transforms are unchanged.
                    Case "AttributeBegin", "TransformBegin"
                        transformation_scope += 1
                        current_transformations(transformation_scope) = New List(Of Transformation)

                        close_current_element()
                        current_element = New Element(True)
                        scope_materials(transformation_scope) = current_material
                        scope_invert_normals(transformation_scope) = m_invertNormals


                    Case "AttributeEnd", "TransformEnd"
                        ' Closed with True, as ObjectEnd is. A shape inside an object
                        ' definition is captured as an instance part when it closes.
                        close_current_element(True)
                        ' The material and orientation set inside the block end with it.
                        If element_name = "AttributeEnd" Then
                            current_material = scope_materials(transformation_scope)
                            m_invertNormals = scope_invert_normals(transformation_scope)
                        End If
                        ' The level's transforms are dropped, so they cannot reach shapes after
                        ' the block.
                        current_transformations(transformation_scope) = New List(Of Transformation)
                        transformation_scope -= 1

                        ' Ending any block also ends the area-light hold, so Material directives
                        ' after it are built again.
                        m_AreaLight = False

                    ' Stored as a material of subtype light, so close_material builds the light
                    ' material under an AreaLight_N name. The quoted type word after the directive
                    ' is not read; parameters start at the third token, e.g. AreaLightSource
                    ' "diffuse" "rgb L" [ 1 1 1 ].
                    Case "AreaLightSource"
                        close_current_element()

                        current_element.element_type = ElementType.material
                        current_element.name = "AreaLight_" & CStr(num_arealights)
                        current_element.element_subtype = "light"

                        num_arealights += 1

                        If arValues.Length >= 3 Then
                            If arValues(2).StartsWith("""") Then
                                get_attributes(arValues, 2, MyFile)
                            End If
                        End If

                    ' Only the subtype matters to close_light; the other parameters are gathered
                    ' but not used.
                    Case "LightSource"
                        close_current_element()

                        current_element.element_type = ElementType.light

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_subtype = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                        If arValues.Length >= 3 Then
                            If arValues(2).StartsWith("""") Then
                                get_attributes(arValues, 2, MyFile)
                            End If
                        End If

                    Case "ReverseOrientation"
                        ' Read by close_shape for every shape up to the AttributeEnd of
                        ' the block.
                        m_invertNormals = True

                    Case "ObjectBegin"
                        close_current_element()

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                ' While this name is set, close_shape does not place shapes.
                                ' They are collected under this name as each one closes.
                                m_start_instance_name = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                    ' Closing with True records a shape that is still pending from the definition
                    ' before the name is cleared. The order matters, because close_current_element
                    ' records nothing once the name is empty.
                    Case "ObjectEnd"
                        close_current_element(True)

                        If m_start_instance_name <> "" Then
                            m_start_instance_name = ""
                        End If

                    ' Each recorded shape becomes a new object. It is placed by the transforms in
                    ' force at this line and given the material it had inside the definition. An
                    ' unknown name adds nothing. The pending element closes even when instancing
                    ' is off.
                    Case "ObjectInstance"
                        close_current_element()

                        If modPBRT4.g_pbrt4_instances = False Then
                            Continue While
                        End If

                        Dim object_name As String = ""

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                object_name = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                        If instances.ContainsKey(object_name) Then
                            Dim mesh_instances As List(Of ObjectInstance) = instances(object_name)

                            For Each object_instance As ObjectInstance In mesh_instances

                                create_object(object_instance.name, object_instance.shape, object_instance.material)

                            Next
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    ' get_text_and_attributes returns the quoted shape type and removes it,
                    ' together with the tokens before it, from arValues. It then reads the
                    ' parameters on the same line starting at the new first token. Example: Shape
                    ' "sphere" "float radius" 2 gives subtype sphere and radius = 2.
                    Case "Shape"
                        close_current_element()

                        current_element.element_type = ElementType.shape

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_subtype = get_text_and_attributes(arValues, 1, MyFile)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                    ' Closes into an unnamed material_N, which becomes current_material for the
                    ' shapes that follow.
                    Case "Material"
                        close_current_element()

                        current_element.element_type = ElementType.material

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_subtype = get_text_and_attributes(arValues, 1, MyFile)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                    ' The quoted name becomes the element's name. The material type comes from the
                    ' "string type" parameter, which close_current_element moves into the subtype.
                    ' Closing it also makes it current_material, just as Material does.
                    Case "MakeNamedMaterial"
                        close_current_element()

                        current_element.element_type = ElementType.namedmaterial

                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.name = get_text_and_attributes(arValues, 1, MyFile)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                    ' While an area-light material is still open, this line is skipped entirely.
                    ' The light then stays pending and is not replaced by the named material.
                    Case "NamedMaterial"
                        If current_element.element_type = ElementType.material And current_element.element_subtype = "light" Then
                            Continue While
                        End If

                        'apply
                        close_current_element()

                        ' Switches current_material to a material defined earlier. An unknown name
                        ' leaves the current one as it was.
                        If arValues.Length > 1 Then
                            If arValues(1).StartsWith("""") Then
                                Dim material_name As String = get_text_and_attributes(arValues, 1, MyFile)
                                If materials.ContainsKey(material_name) Then
                                    current_material = materials(material_name)
                                Else
                                    Diagnostics.Debugger.Break()
                                End If
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                    ' get_text removes the texture name and the tokens before it, so the value
                    ' type and the class then sit at indices 0 and 1. Example: Texture "wood"
                    ' "spectrum" "imagemap" "string filename" "w.png" gives name wood, subtype
                    ' spectrum, class imagemap and filename = w.png.
                    Case "Texture"
                        close_current_element()

                        current_element.element_type = ElementType.texture

                        '"spectrum", "Texturename" or "float", "Texturename"
                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.name = get_text(arValues, 1)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                        '"spectrum"
                        If arValues.Length >= 2 Then
                            If arValues(0).StartsWith("""") Then
                                current_element.element_subtype = arValues(0).Substring(1, arValues(0).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                        '"imagemap"
                        If arValues.Length >= 2 Then
                            If arValues(1).StartsWith("""") Then
                                current_element.element_class = arValues(1).Substring(1, arValues(1).Length - 2)
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If

                        If arValues.Length >= 3 Then
                            If arValues(2).StartsWith("""") Then
                                get_attributes(arValues, 2, MyFile)
                            End If
                        End If


                    ' Transforms are only queued on the current level and parsed when an object or
                    ' camera closes. The pending element closes first, so a transform never
                    ' reaches the element written before it. The numbers are joined with a space
                    ' after each.
                    Case "Translate"
                        close_current_element()

                        'apply
                        Dim translate_transformation As New Transformation
                        translate_transformation.transformation_type = TransformationType.translate
                        Dim params As String = ""
                        For i As Integer = 1 To arValues.Length - 1
                            params &= arValues(i) & " "
                        Next
                        translate_transformation.transformation_value = params
                        current_transformations(transformation_scope).Add(translate_transformation)

                    Case "Rotate"
                        close_current_element()

                        Dim rotate_transformation As New Transformation
                        rotate_transformation.transformation_type = TransformationType.rotate
                        Dim params As String = ""
                        For i As Integer = 1 To arValues.Length - 1
                            params &= arValues(i) & " "
                        Next
                        rotate_transformation.transformation_value = params
                        current_transformations(transformation_scope).Add(rotate_transformation)

                    Case "Scale"
                        close_current_element()

                        Dim scale_transformation As New Transformation
                        scale_transformation.transformation_type = TransformationType.scale
                        Dim params As String = ""
                        For i As Integer = 1 To arValues.Length - 1
                            params &= arValues(i) & " "
                        Next
                        scale_transformation.transformation_value = params
                        current_transformations(transformation_scope).Add(scale_transformation)

                    ' Needs nine numbers (eye, target and up), which may be spread over several
                    ' lines. The count goes down by one for each token read.
                    Case "LookAt"
                        close_current_element()

                        Dim look_at_transformation As New Transformation
                        look_at_transformation.transformation_type = TransformationType.look_at

                        Dim look_at_parameter_count As Integer = 9
                        Dim params As String = ""
                        For i As Integer = 1 To arValues.Length - 1
                            look_at_parameter_count -= 1
                            params &= arValues(i) & " "
                        Next

                        'Look At has some params in the next lines
                        While look_at_parameter_count > 0
                            strLine = MyFile.ReadLine()
                            If IsNothing(strLine) Then
                                Exit While
                            End If

                            strLine = strLine.Replace(ControlChars.Tab, " ")

                            strLine = Trim(strLine)

                            arValues = strLine.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                            If strLine.StartsWith("#") = False And strLine.StartsWith("""") = False Then
                                'Attribut
                                Dim count As Integer = arValues.Length - 1
                                For i As Integer = 0 To count
                                    look_at_parameter_count -= 1
                                    params &= arValues(i) & " "
                                Next
                            End If
                        End While

                        If look_at_parameter_count <> 0 Then
                            Diagnostics.Debugger.Break()
                        End If
                        look_at_transformation.transformation_value = params
                        current_transformations(transformation_scope).Add(look_at_transformation)

                    ' The bracketed matrix has to be on this line. ApplyTransformation cuts off
                    ' the first and last character, the brackets, before it parses the 16 numbers.
                    Case "Transform"
                        close_current_element()

                        Dim transform_transform As New Transformation
                        transform_transform.transformation_type = TransformationType.transform
                        Dim params As String = ""
                        For i As Integer = 1 To arValues.Length - 1
                            params &= arValues(i) & " "
                        Next
                        transform_transform.transformation_value = Trim(params)
                        current_transformations(transformation_scope).Add(transform_transform)

                    ' Same text form as Transform, but ApplyTransformation multiplies it onto the
                    ' instance matrix instead of replacing that matrix.
                    Case "ConcatTransform"
                        close_current_element()

                        Dim concat_transform As New Transformation
                        concat_transform.transformation_type = TransformationType.concat_transform
                        Dim params As String = ""
                        For i As Integer = 1 To arValues.Length - 1
                            params &= arValues(i) & " "
                        Next
                        concat_transform.transformation_value = Trim(params)
                        current_transformations(transformation_scope).Add(concat_transform)

                    ' Unknown directives and comment lines fall through to here. A line that
                    ' starts with a quote continues the parameters of the element that is still
                    ' open, e.g. a mesh's "point3 P" [ written on its own line.
                    Case Else
                        If IsNothing(element_name) Then Continue While

                        If element_name.StartsWith("""") Then
                            get_attributes(arValues, 0, MyFile)
                        ElseIf element_name.StartsWith("#") Then
                        End If
                End Select
            End While

            ' The last element in the file has no following directive to close it, so it is closed
            ' here.
            close_current_element()

        Catch ex As System.Exception
            Throw ex
        Finally
            If (Not MyFile Is Nothing) Then
                MyFile.Close()
                MyFile.Dispose()
            End If
            ProgressDialog.EndProgress()
        End Try

        'clear
        If v_objScene IsNot Nothing Then
            ' The caller's scene is disposed and replaced by a new one; nothing from it is carried
            ' over.
            v_objScene.Dispose()
            v_objScene = Nothing
        End If


        'create
        v_objScene = New Scene
        v_objScene.Name = strFileBasename
        ' The integrator's maxdepth, or 5 when none was given, goes to the new render engine.
        v_objScene.RenderEngine = New MultiplexedMLT
        CType(v_objScene.RenderEngine, MultiplexedMLT).MaxDepth = m_MaxDepth
        v_objScene.RTParameters.Kdtree = True

        ' A Film that gives only one resolution leaves the scene's render size as it is.
        If m_screen_size.X <> 0 And m_screen_size.Y <> 0 Then
            v_objScene.RTParameters.RenderSize = m_screen_size
        End If

        CType(v_objScene.RenderEngine, MultiplexedMLT).DepthOfField = m_dof

        'Move camera to scene
        If Not scene_camera Is Nothing Then
            v_objScene.Cameras.Add((scene_camera), "")
        End If

        For Each newMaterial In materials
            v_objScene.Materials.Add(newMaterial.Value, newMaterial.Key)
        Next

        For Each newObject In objects
            v_objScene.Objects.Add(newObject.Value, newObject.Key)
        Next

        ' Without an infinite light, an environment map that has no input yet is linked to a new
        ' SingleToColor node.
        If v_objScene.EnvironmentMap.InConnectionLinked Is Nothing Then
            If m_InfiniteLight = False Then
                Dim single_to_color As New SingleToColor

                v_objScene.EnvironmentMap.InConnectionLinked = single_to_color.Out_Color
            End If
        End If

        Dim world_radius As Single = v_objScene.WorldRadius

        ' A world smaller than radius 10000 is scaled up to that radius. Example: radius 25 gives
        ' scale 400. A radius of 0, or of 10000 or more, is left alone.
        If world_radius > 0 And world_radius < 10000 Then
            Dim scale As Single = 10000 / world_radius

            v_objScene.ScaleWorld(scale)
        End If
    End Sub

    ''' <summary>
    ''' Adds the line's length plus two for the CR LF that get_file_content puts after every line,
    ''' and shows the share read in tenths of a percent. Example: 12,500 of 50,000 characters gives
    ''' 250. An empty text never reaches here, because the first ReadLine returns Nothing, so
    ''' iFileSize is never zero at this point.
    ''' </summary>
    Private Sub set_progressbar(strLine As String)
        iFileReads += strLine.Length() + 2

        Dim iPerc As Integer = CInt(iFileReads / iFileSize * 1000)
        iPerc = If(iPerc > 1000, 1000, iPerc)

        ' The dialog is updated and DoEvents runs only when the value grows, which is at most 1000
        ' times per file.
        If iPerc > iOldPerc Then
            ProgressDialog.ProgressValue = iPerc

            System.Windows.Forms.Application.DoEvents()

            iOldPerc = iPerc
        End If
    End Sub

    ''' <summary>
    ''' Parses one "type name" value parameter starting at arValues(Offset) and adds it to
    ''' current_element, then calls itself for the next parameter on the same line. The value is a
    ''' bracketed list, possibly spanning many lines, a quoted string, or one bare token. Any
    ''' exception is caught here, so a malformed parameter and the rest of its line are dropped and
    ''' parsing goes on.
    ''' </summary>
    Private Sub get_attributes(arValues() As String, Offset As Integer, MyFile As ExtraStringReader)
        Try
            ' Drops the opening quote: the token "float becomes float. A type word not listed
            ' below leaves attribute_type at none, so later checks for a specific type fail.
            Dim strAttribute As String = arValues(Offset).Substring(1)
            Dim newAttribute As Attribute
            Dim strValue As String

            Select Case strAttribute
                Case "spectrum"
                    newAttribute.attribute_type = AttributeType.spectrum
                Case "point3"
                    newAttribute.attribute_type = AttributeType.point3
                Case "point"
                    newAttribute.attribute_type = AttributeType.point3
                Case "integer"
                    newAttribute.attribute_type = AttributeType.integer
                Case "normal"
                    newAttribute.attribute_type = AttributeType.normal
                Case "point2"
                    newAttribute.attribute_type = AttributeType.point2
                Case "string"
                    newAttribute.attribute_type = AttributeType.string
                Case "float"
                    newAttribute.attribute_type = AttributeType.float
                Case "bool"
                    newAttribute.attribute_type = AttributeType.bool
                Case "rgb"
                    newAttribute.attribute_type = AttributeType.rgb
                Case "texture"
                    newAttribute.attribute_type = AttributeType.texture
                Case "blackbody"
                    newAttribute.attribute_type = AttributeType.blackbody
                Case Else
                    'Unknown type
            End Select

            ' The name token carries the closing quote: fov" becomes fov.
            If arValues(Offset + 1).EndsWith("""") Then
                newAttribute.attribute_name = arValues(Offset + 1).Substring(0, arValues(Offset + 1).Length - 1)
            Else
                Diagnostics.Debugger.Break()
            End If

            strValue = ""

            ' After the value has been read, this points at the value's last token, so the check
            ' at the end can find a parameter that follows.
            Dim iPositionOfKeyword As Integer = Offset + 2

            ' Bracket form: tokens are gathered up to one that ends in ]. Example: [ 1 2 3 ] on
            ' one line gives "[ 1 2 3 ] ", and the multi-line loop below is not entered.
            If arValues(Offset + 2).StartsWith("[") = True Then
                iPositionOfKeyword -= 1

                While iPositionOfKeyword < arValues.Length - 1
                    iPositionOfKeyword += 1

                    strValue = strValue & arValues(iPositionOfKeyword) & " "

                    If RTrim(arValues(iPositionOfKeyword)).EndsWith("]") = True Then
                        Exit While
                    End If
                End While

                Dim strLine As String

                ' Offset of the first continuation line, taken when that line is read. Besides the
                ' line's length, 2 is subtracted for its CR LF, which puts the offset at the start
                ' of the line.
                Dim attribute_start As Integer = -1
                Dim attribute_start_defined As Boolean = True
                While RTrim(strValue).EndsWith("]") = False
                    strLine = MyFile.ReadLine()
                    If IsNothing(strLine) Then Exit While

                    If attribute_start_defined = True Then
                        attribute_start = MyFile.Index - (strLine.Length + 2)
                        attribute_start_defined = False
                    End If

                    set_progressbar(strLine)

                    ' Once the closing line is found, the reader is moved back to the first
                    ' continuation line and the whole span is read as one block, so a list
                    ' over thousands of lines costs one concatenation instead of one per line.
                    ' The block stops before the last line feed. Its line breaks become
                    ' spaces, so numbers on either side of one stay apart, and the leftover
                    ' line feed reads back as an empty line, which the main loop skips.
                    If strLine.Contains("]") Then
                        Dim attribute_end As Integer = MyFile.Index - 1

                        MyFile.Seek(attribute_start)
                        Dim vec As Char() = New Char(attribute_end - attribute_start - 1) {}
                        MyFile.ReadBlock(vec, 0, attribute_end - attribute_start)
                        Dim block_text As String = New String(vec)
                        block_text = block_text.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")

                        strValue = strValue & block_text
                    End If
                End While

                ' Removes the outer brackets and spaces: "[ 1 2 3 ]" becomes "1 2 3". A one-string
                ' list such as [ "a.png" ] also loses its quotes and gives a.png.
                strValue = Trim(strValue)
                strValue = strValue.Substring(1, strValue.Length - 2)
                strValue = Trim(strValue)

                If strValue.StartsWith("""") Then
                    strValue = strValue.Substring(1, strValue.Length - 2)
                End If

                strValue = strValue.Replace(vbTab, " ")
                strValue = Trim(strValue)
            ElseIf arValues(Offset + 2).StartsWith("""") Then
                iPositionOfKeyword -= 1

                While iPositionOfKeyword < arValues.Length - 1
                    iPositionOfKeyword += 1

                    strValue = strValue & arValues(iPositionOfKeyword) & " "

                    If RTrim(arValues(iPositionOfKeyword)).EndsWith("""") = True Then
                        Exit While
                    End If
                End While
                strValue = Trim(strValue)
                strValue = strValue.Substring(1, strValue.Length - 2)
            Else
                ' Bare form: the value is the single next token, e.g. "integer maxdepth" 8 gives
                ' 8.
                strValue = arValues(iPositionOfKeyword)
            End If

            newAttribute.attribute_value = strValue

            'Einfügen
            If current_element.element_type <> ElementType.none Then
                If current_element.attributes.ContainsKey(newAttribute.attribute_name) = False Then
                    current_element.attributes.Add(newAttribute.attribute_name, newAttribute)
                Else
                    Diagnostics.Debugger.Break()
                End If
            End If

            ' A token after the value starts either the next parameter on this line, or a comment
            ' that ends the line.
            If iPositionOfKeyword < arValues.Length - 1 Then
                iPositionOfKeyword += 1

                If arValues(iPositionOfKeyword).StartsWith("""") Then
                    get_attributes(arValues, iPositionOfKeyword, MyFile)
                ElseIf arValues(iPositionOfKeyword).StartsWith("#") Then
                Else
                    Diagnostics.Debugger.Break()
                End If
            End If
        Catch ex As System.Exception
            Diagnostics.Debugger.Break()
        End Try
    End Sub

    ''' <summary>
    ''' Returns a file's text, resolving a relative path against absolute_path. With v_CheckInclude,
    ''' each line is copied with a CR LF after it, and an Include line is replaced by the whole text
    ''' of the named file. An included file is read as it is, so Include lines inside it are not
    ''' expanded.
    ''' </summary>
    Private Function get_file_content(p_FileName As String, v_CheckInclude As Boolean) As String
        Dim strRes = ""

        Dim strmFile As StreamReader = Nothing
        Dim strLine As String
        Dim arValues() As String

        Try
            If Not System.IO.Path.IsPathRooted(p_FileName) Then
                p_FileName = System.IO.Path.Combine(absolute_path, p_FileName)
            End If

            strmFile = New StreamReader(p_FileName)

            If v_CheckInclude = True Then
                While strmFile.EndOfStream = False
                    strLine = strmFile.ReadLine()

                    ' Example: Include "geometry.pbrt" is replaced by the text of geometry.pbrt
                    ' followed by CR LF.
                    If LTrim(strLine).StartsWith("Include ") Then
                        arValues = strLine.Split(" ".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                        If arValues.Length = 0 Then Continue While

                        If arValues(1).StartsWith("""") Then
                            Dim strFile As String = get_text(arValues, 1)

                            strRes = strRes & get_file_content(strFile, False) & vbCrLf
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        ' Each line copied here ends in CR LF whatever the file used, which the +2
                        ' in set_progressbar and get_attributes relies on.
                        strRes = strRes & strLine & vbCrLf
                    End If
                End While
            Else
                strRes = strmFile.ReadToEnd
            End If
        Catch ex As System.Exception
            Throw ex
        Finally
            If (Not strmFile Is Nothing) Then
                strmFile.Close()
                strmFile.Dispose()
            End If
        End Try

        Return strRes
    End Function

    ''' <summary>
    ''' Finishes the element opened by the last directive by handing it to its close_* method, then
    ''' starts a new, empty element. With no element open it returns at once, which lets every
    ''' directive call it first without a check.
    ''' </summary>
    Private Sub close_current_element(Optional end_attribute As Boolean = False)
        Try
            If current_element.element_type = ElementType.none Then Return

            ' A named material becomes a plain material whose subtype is its "string type" value.
            ' It keeps the given name, which is the key in materials that NamedMaterial looks up.
            If current_element.element_type = ElementType.namedmaterial Then
                If current_element.attributes.ContainsKey("type") = True Then
                    current_element.element_subtype = current_element.attributes("type").attribute_value
                    current_element.element_type = ElementType.material
                Else
                    Diagnostics.Debugger.Break()
                End If
            End If

            Select Case current_element.element_type
                Case ElementType.camera
                    close_camera()
                Case ElementType.texture
                    close_texture()
                Case ElementType.material
                    close_material()
                Case ElementType.shape
                    close_shape()
                Case ElementType.integrator
                    close_integrator()
                Case ElementType.light
                    close_light()
                Case ElementType.film
                    close_film()
            End Select

            ' Only AttributeEnd/TransformEnd and ObjectEnd pass True. Inside an object
            ' definition close_shape does not place the shape. Here current_shape is recorded
            ' under the object name together with the material current at that point, as soon
            ' as the shape closes, so each shape of the definition is kept. It is then cleared
            ' so a later end does not record it twice.
            If end_attribute = True Or current_element.element_type = ElementType.shape Then
                If m_start_instance_name <> "" And Not current_shape Is Nothing Then
                    Dim oInstanceToAdd As New ObjectInstance

                    oInstanceToAdd.material = current_material
                    oInstanceToAdd.shape = current_shape
                    oInstanceToAdd.name = m_start_instance_name

                    Dim instance_list As List(Of ObjectInstance)

                    If instances.ContainsKey(m_start_instance_name) Then
                        instance_list = instances(m_start_instance_name)
                    Else
                        instance_list = New List(Of ObjectInstance)
                        instances.Add(m_start_instance_name, instance_list)
                    End If

                    instance_list.Add(oInstanceToAdd)

                    current_shape = Nothing
                End If
            End If

            current_element = New Element(True)
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Only an infinite light has any effect, through m_InfiniteLight in Load.
    ''' </summary>
    Private Sub close_light()
        Select Case current_element.element_subtype
            Case "infinite"
                m_InfiniteLight = True
            Case Else
                ' Other lights, such as point and distant, are not imported.
        End Select

    End Sub

    ''' <summary>
    ''' Reads the integer resolution parameters into m_screen_size. A parameter that is missing
    ''' keeps the earlier value.
    ''' </summary>
    Private Sub close_film()
        If current_element.attributes.ContainsKey("yresolution") Then
            If current_element.attributes("yresolution").attribute_type = AttributeType.integer Then
                m_screen_size.Y = Integer.Parse(current_element.attributes("yresolution").attribute_value, File.FileManager.EngCultureInfo)
            Else
                Diagnostics.Debugger.Break()
            End If
        End If

        If current_element.attributes.ContainsKey("xresolution") Then
            If current_element.attributes("xresolution").attribute_type = AttributeType.integer Then
                m_screen_size.X = Integer.Parse(current_element.attributes("xresolution").attribute_value, File.FileManager.EngCultureInfo)
            Else
                Diagnostics.Debugger.Break()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Builds the scene camera from the perspective parameters fov, focaldistance and lensradius,
    ''' then places it with the transforms of the open levels. Any other camera type gets a default
    ''' Camera with the same placement.
    ''' </summary>
    Private Sub close_camera()
        Select Case current_element.element_subtype
            Case "perspective"
                scene_camera = New Camera

                If current_element.attributes.ContainsKey("fov") Then
                    If current_element.attributes("fov").attribute_type = AttributeType.float Then
                        scene_camera.FOV = Single.Parse(current_element.attributes("fov").attribute_value, File.FileManager.EngCultureInfo)
                    Else
                        Diagnostics.Debugger.Break()
                    End If
                End If

                If current_element.attributes.ContainsKey("focaldistance") Then
                    If current_element.attributes("focaldistance").attribute_type = AttributeType.float Then
                        scene_camera.FocalDistance = Single.Parse(current_element.attributes("focaldistance").attribute_value, File.FileManager.EngCultureInfo)
                    Else
                        Diagnostics.Debugger.Break()
                    End If
                End If

                If current_element.attributes.ContainsKey("lensradius") Then
                    If current_element.attributes("lensradius").attribute_type = AttributeType.float Then
                        scene_camera.LensRadius = Single.Parse(current_element.attributes("lensradius").attribute_value, File.FileManager.EngCultureInfo)

                        ' Any lensradius, zero included, turns on depth of field.
                        m_dof = True
                    Else
                        Diagnostics.Debugger.Break()
                    End If
                End If
            Case Else
                scene_camera = New Camera
        End Select

        ' A camera closed before WorldBegin sees the level-0 transforms written before it, which
        ' is how LookAt aims the camera.
        ApplyTransformation(scene_camera)
    End Sub

    ''' <summary>
    ''' Takes only maxdepth; other integrator parameters are ignored.
    ''' </summary>
    Private Sub close_integrator()
        If current_element.attributes.ContainsKey("maxdepth") Then
            If current_element.attributes("maxdepth").attribute_type = AttributeType.integer Then
                m_MaxDepth = Integer.Parse(current_element.attributes("maxdepth").attribute_value, File.FileManager.EngCultureInfo)
            Else
                Diagnostics.Debugger.Break()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the shader node for a texture according to its class and files it under its name,
    ''' replacing an earlier texture with that name. scale reuses another texture's shader with a
    ''' factor, imagemap loads a bitmap with box mapping, and fbm makes a Perlin noise node. Any
    ''' other class gets no shader, which set_map_value then cannot link.
    ''' </summary>
    Private Sub close_texture()
        Dim texture_name As String = current_element.name

        If textures.ContainsKey(texture_name) Then
            textures.Remove(texture_name)
        End If

        Dim new_texture As New Texture(True)
        new_texture.texture_name = texture_name

        Select Case current_element.element_class
            Case "scale"
                ' tex1 and tex2 are accepted in place of tex and scale. Example: "texture tex1"
                ' "wood" "float tex2" 0.5 reuses the shader of wood with scale 0.5.
                If current_element.attributes.ContainsKey("tex") = False And current_element.attributes.ContainsKey("tex1") = True Then
                    current_element.attributes.Add("tex", current_element.attributes("tex1"))
                End If

                If current_element.attributes.ContainsKey("scale") = False And current_element.attributes.ContainsKey("tex2") = True Then
                    current_element.attributes.Add("scale", current_element.attributes("tex2"))
                End If

                If current_element.attributes.ContainsKey("tex") Then
                    If current_element.attributes("tex").attribute_type = AttributeType.texture Then
                        If textures.ContainsKey(current_element.attributes("tex").attribute_value) Then
                            Dim texture_special As Texture = textures(current_element.attributes("tex").attribute_value)

                            If current_element.attributes.ContainsKey("scale") Then
                                Select Case current_element.attributes("scale").attribute_type
                                    Case AttributeType.float
                                        new_texture.scale = Single.Parse(current_element.attributes("scale").attribute_value, File.FileManager.EngCultureInfo)
                                    Case Else
                                        Diagnostics.Debugger.Break()
                                End Select

                                ' The shader node is the same object as the referenced texture's;
                                ' only the scale differs.
                                new_texture.shader = texture_special.shader
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        Diagnostics.Debugger.Break()
                    End If
                Else
                    Diagnostics.Debugger.Break()
                End If

            Case "imagemap"
                Dim map_bitmap As New ShadersLib.SurfaceBitmap
                map_bitmap.Name = new_texture.texture_name

                If current_element.attributes.ContainsKey("filename") Then
                    Dim map_bitmap_attribute As Attribute = current_element.attributes("filename")
                    Dim filename As String = map_bitmap_attribute.attribute_value

                    ' Relative file names are taken from the scene file's folder.
                    If System.IO.Path.IsPathRooted(filename) = False Then
                        filename = System.IO.Path.Combine(absolute_path, filename)
                    End If

                    Try
                        ' An exception while setting the file is caught, and the bitmap is still
                        ' used as the shader.
                        map_bitmap.FileName = filename
                    Catch ex As System.Exception
                        Diagnostics.Debugger.Break()
                    End Try
                End If

                map_bitmap.MappingType = XYZ2UV.MappingEnum.Box

                new_texture.shader = map_bitmap

            Case "fbm"
                ' A texture named exactly bump gets a Bump3D node; any other fbm texture gets a
                ' SurfaceNoise3D.
                If new_texture.texture_name = "bump" Then
                    Dim map_perlin As New Bump3D()
                    map_perlin.Type = Noise3D.NoiseType.Perlin

                    new_texture.shader = map_perlin
                Else
                    Dim map_perlin As New SurfaceNoise3D()
                    map_perlin.Type = Noise3D.NoiseType.Perlin

                    new_texture.shader = map_perlin
                End If
            Case Else
                'Simple Texture
        End Select

        ' Records the value type word; point is read as point3, as in get_attributes.
        Select Case current_element.element_subtype
            Case "spectrum"
                new_texture.texture_subtype = AttributeType.spectrum
            Case "point3"
                new_texture.texture_subtype = AttributeType.point3
            Case "point"
                new_texture.texture_subtype = AttributeType.point3
            Case "integer"
                new_texture.texture_subtype = AttributeType.integer
            Case "point2"
                new_texture.texture_subtype = AttributeType.point2
            Case "string"
                new_texture.texture_subtype = AttributeType.string
            Case "float"
                new_texture.texture_subtype = AttributeType.float
            Case "bool"
                new_texture.texture_subtype = AttributeType.bool
            Case "rgb"
                new_texture.texture_subtype = AttributeType.rgb
            Case "blackbody"
                new_texture.texture_subtype = AttributeType.blackbody
            Case Else
                Diagnostics.Debugger.Break()
        End Select

        textures.Add(texture_name, new_texture)
    End Sub

    ''' <summary>
    ''' Builds current_shape from the element's subtype and parameters. Outside an object definition
    ''' it places the shape as a new object with the current material and transforms. Inside a
    ''' definition the shape stays in current_shape for close_current_element to record. An
    ''' unsupported type leaves current_shape Nothing, so nothing is placed.
    ''' </summary>
    Private Sub close_shape()
        ' Default name object_N. A plymesh may take its file name instead.
        Dim new_object_name As String = "object_" & CStr(num_objects)

        If current_element.name <> "" Then
            new_object_name = current_element.name
        End If

        Try
            ' Cleared first, so an unsupported type leaves Nothing rather than the previous shape.
            current_shape = Nothing
            Select Case current_element.element_subtype
                Case "trianglemesh", "loopsubdiv"
                    current_shape = New BELSAZO.Shape.Mesh

                    ' P holds x y z for each vertex, so nine numbers such as 0 0 0 1 0 0 0 1 0
                    ' give three vertices.
                    If current_element.attributes.ContainsKey("P") Then
                        If current_element.attributes("P").attribute_type = AttributeType.point3 Then
                            Dim xyz As String = current_element.attributes("P").attribute_value

                            Dim arSplit As String() = xyz.Split({" "}, StringSplitOptions.RemoveEmptyEntries)

                            Dim arResult(arSplit.Count - 1) As Single
                            For i = 0 To arSplit.Length - 1
                                arResult(i) = Single.Parse(arSplit(i), File.FileManager.EngCultureInfo)
                            Next

                            CType(current_shape, BELSAZO.Shape.Mesh).Add_Vertices(arResult)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    ' Every three indices form one triangle; e.g. 0 1 2 2 1 3 gives two triangles.
                    If current_element.attributes.ContainsKey("indices") Then
                        If current_element.attributes("indices").attribute_type = AttributeType.integer Then
                            Dim xyz As String = current_element.attributes("indices").attribute_value

                            Dim arSplit As String() = xyz.Split({" "}, StringSplitOptions.RemoveEmptyEntries)

                            Dim arResult(arSplit.Count - 1) As Integer
                            For i = 0 To arSplit.Length - 1
                                arResult(i) = Integer.Parse(arSplit(i), File.FileManager.EngCultureInfo)
                            Next

                            CType(current_shape, BELSAZO.Shape.Mesh).Add_Poligons(arResult, 3)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    If current_element.attributes.ContainsKey("N") Then
                        If current_element.attributes("N").attribute_type = AttributeType.normal Then
                            Dim normalstring As String = current_element.attributes("N").attribute_value

                            Dim arSplit As String() = normalstring.Split({" "}, StringSplitOptions.RemoveEmptyEntries)

                            Dim arResult(arSplit.Count - 1) As Single
                            For i = 0 To arSplit.Length - 1
                                arResult(i) = Single.Parse(arSplit(i), File.FileManager.EngCultureInfo)
                            Next

                            CType(current_shape, BELSAZO.Shape.Mesh).Add_VertexNormals(arResult)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        'calculate normals
                        CType(current_shape, BELSAZO.Shape.Mesh).Get_Surface(0, -1)
                    End If

                    If current_element.attributes.ContainsKey("uv") Then
                        ' Texture coordinates are accepted typed either as point2 or as float;
                        ' both pass the same flat array of numbers.
                        If current_element.attributes("uv").attribute_type = AttributeType.point2 Or
                            current_element.attributes("uv").attribute_type = AttributeType.float Then
                            Dim normalstring As String = current_element.attributes("uv").attribute_value

                            Dim arSplit As String() = normalstring.Split({" "}, StringSplitOptions.RemoveEmptyEntries)

                            Dim arResult(arSplit.Count - 1) As Single
                            For i = 0 To arSplit.Length - 1
                                arResult(i) = Single.Parse(arSplit(i), File.FileManager.EngCultureInfo)
                            Next

                            CType(current_shape, BELSAZO.Shape.Mesh).Add_TextureCoords(arResult)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    If current_element.attributes.ContainsKey("alpha") Then
                        Diagnostics.Debugger.Break()
                    End If

                    ' ReverseOrientation in the enclosing block flips the normals after they were
                    ' read or computed.
                    If m_invertNormals = True Then
                        CType(current_shape, BELSAZO.Shape.Mesh).InvertNormals()
                    End If

                ' A sphere without a radius gets radius 1.
                Case "sphere"
                    current_shape = New BELSAZO.Shape.Primitive.SpherePerfect

                    If current_element.attributes.ContainsKey("radius") Then
                        If current_element.attributes("radius").attribute_type = AttributeType.float Then
                            Dim radius As String = current_element.attributes("radius").attribute_value

                            CType(current_shape, BELSAZO.Shape.Primitive.SpherePerfect).Radius = Single.Parse(radius, File.FileManager.EngCultureInfo)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        CType(current_shape, BELSAZO.Shape.Primitive.SpherePerfect).Radius = 1
                    End If

                    If m_invertNormals = True Then
                        CType(current_shape, BELSAZO.Shape.Primitive.SpherePerfect).InvertNormal = True
                    End If

                ' A disk without a radius gets radius 1; ReverseOrientation is not applied to
                ' disks.
                Case "disk"
                    current_shape = New BELSAZO.Shape.Primitive.Disc

                    If current_element.attributes.ContainsKey("radius") Then
                        If current_element.attributes("radius").attribute_type = AttributeType.float Then
                            Dim radius As String = current_element.attributes("radius").attribute_value

                            CType(current_shape, BELSAZO.Shape.Primitive.Disc).Radius = Single.Parse(radius, File.FileManager.EngCultureInfo)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        CType(current_shape, BELSAZO.Shape.Primitive.Disc).Radius = 1
                    End If


                ' No shape is built for a cylinder, so nothing is placed for it.
                Case "cylinder"
                    Diagnostics.Debugger.Break()

                ' The mesh is read from the PLY file the parameter names. A setter failure is
                ' caught and the shape is kept.
                Case "plymesh"
                    current_shape = New Shape.ImportPLY(False)

                    CType(current_shape, Shape.ImportPLY).AutoCenter = False

                    If current_element.attributes.ContainsKey("filename") Then
                        If current_element.attributes("filename").attribute_type = AttributeType.string Then
                            Dim filename As String = current_element.attributes("filename").attribute_value

                            If System.IO.Path.IsPathRooted(filename) = False Then
                                filename = System.IO.Path.Combine(absolute_path, filename)
                            End If

                            Try
                                CType(current_shape, Shape.ImportPLY).FileName = filename
                            Catch ex As System.Exception
                                Diagnostics.Debugger.Break()
                            End Try

                            'New Object Name
                            If current_element.name = "" Then
                                Dim new_name = System.IO.Path.GetFileNameWithoutExtension(filename)
                                If objects.ContainsKey(new_name) = False Then
                                    new_object_name = new_name
                                End If
                            End If

                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        Diagnostics.Debugger.Break()
                    End If


                    If current_element.attributes.ContainsKey("alpha") Then
                        Diagnostics.Debugger.Break()
                    End If

                    If current_element.attributes.ContainsKey("displacement") Then
                        Diagnostics.Debugger.Break()
                    End If

                    If m_invertNormals = True Then
                        CType(current_shape, Shape.ImportPLY).InvertNormal = True
                    End If

                ' Each quad patch is split into two triangles below. Only P and indices are read
                ' for this type.
                Case "bilinearmesh"
                    current_shape = New BELSAZO.Shape.Mesh

                    If current_element.attributes.ContainsKey("P") Then
                        If current_element.attributes("P").attribute_type = AttributeType.point3 Then
                            Dim xyz As String = current_element.attributes("P").attribute_value

                            Dim arSplit As String() = xyz.Split({" "}, StringSplitOptions.RemoveEmptyEntries)

                            Dim arResult(arSplit.Count - 1) As Single
                            For i = 0 To arSplit.Length - 1
                                arResult(i) = Single.Parse(arSplit(i), File.FileManager.EngCultureInfo)
                            Next

                            CType(current_shape, BELSAZO.Shape.Mesh).Add_Vertices(arResult)

                            ' Each patch names its corners p00, p10, p01, p11: four entries of
                            ' the file's indices, or without them the next four vertices. It is
                            ' split into triangles (p00,p10,p11) and (p00,p11,p01), which cover
                            ' the quad. Example: 8 vertices and no indices give corners 0 to 7,
                            ' counter 4, a 12-entry index array and two patches.
                            Dim arCorners(CInt(Math.Floor(arResult.Count / 3 / 4)) * 4 - 1) As Integer
                            For i = 0 To arCorners.Length - 1
                                arCorners(i) = i
                            Next
                            If current_element.attributes.ContainsKey("indices") Then
                                arSplit = current_element.attributes("indices").attribute_value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
                                ReDim arCorners(arSplit.Length - 1)
                                For i = 0 To arSplit.Length - 1
                                    arCorners(i) = Integer.Parse(arSplit(i), File.FileManager.EngCultureInfo)
                                Next
                            End If
                            Dim counter As Integer = CInt(Math.Floor(arCorners.Length / 2))
                            Dim arIndices(counter * 3 - 1) As Integer
                            Dim index As Integer = 0
                            Dim index_base As Integer = 0
                            For i = 1 To CInt(Math.Floor(counter / 2))
                                arIndices(index) = arCorners(index_base + 0)
                                arIndices(index + 1) = arCorners(index_base + 1)
                                arIndices(index + 2) = arCorners(index_base + 3)

                                arIndices(index + 3) = arCorners(index_base + 0)
                                arIndices(index + 4) = arCorners(index_base + 3)
                                arIndices(index + 5) = arCorners(index_base + 2)

                                index += 6
                                index_base += 4
                            Next

                            CType(current_shape, BELSAZO.Shape.Mesh).Add_Poligons(arIndices, 3)

                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If
                Case Else
                    Diagnostics.Debugger.Break()
            End Select

            ' Inside an ObjectBegin block the shape is not placed here but left for recording.
            If Not current_shape Is Nothing Then
                If m_start_instance_name = "" Then
                    current_element.name = create_object(new_object_name, current_shape, current_material)
                End If
            End If
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Wraps a shape in a new object, applies the transforms of all open levels, gives it the
    ''' material if there is one, and stores it under a unique name, which it returns. A taken name
    ''' gets "_" and Str(num_objects) appended. Str puts a space before a non-negative number, so
    ''' with num_objects at 7 a second mesh becomes mesh_ 7.
    ''' </summary>
    Private Function create_object(new_name As String, v_current_shape As BELSAZO.Shape.BaseShape, v_current_material As Material.BaseMaterial) As String
        Dim newObject As New BaseObject

        newObject.Shape = v_current_shape

        ApplyTransformation(newObject)

        If Not v_current_material Is Nothing Then
            newObject.Material = v_current_material

            ' The first object that takes the area-light material ends the hold on Material
            ' directives.
            If m_AreaLight = True Then
                m_AreaLight = False
            End If
        End If

        If objects.ContainsKey(new_name) = True Then
            new_name = new_name & "_" & Str(num_objects)
        End If

        newObject.Name = new_name
        objects.Add(new_name, newObject)

        num_objects += 1
        Return new_name
    End Function

    ''' <summary>
    ''' Sets a dielectric's index of refraction from a float, a list of numbers, a named glass, or
    ''' otherwise a spectrum file. A float gives Eta with an empty spectrum; a number list or a file
    ''' gives EtaSpectrum with Eta 0.
    ''' </summary>
    Private Sub close_dielectric_eta(current_attribute As Attribute, ByRef _dielectricPresets As DielectricPresetsType)
        If current_attribute.attribute_type = AttributeType.float Then
            Dim value As String = current_attribute.attribute_value

            _dielectricPresets.Eta = Single.Parse(value, File.FileManager.EngCultureInfo)
            _dielectricPresets.EtaSpectrum = New PiecewiseLinearSpectrum(True)

        ElseIf current_attribute.attribute_type = AttributeType.spectrum Then
            Dim spectralSample As New PiecewiseLinearSpectrum(True)

            Dim arSplit As String() = current_attribute.attribute_value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
            ' A first token that is a number marks a spectrum written inline as numbers; any other
            ' value is a name.
            If IsNumeric(arSplit(0)) Then
                _dielectricPresets.EtaSpectrum = spectralSample.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                _dielectricPresets.Eta = 0
            Else
                ' The listed glass names select a preset; any other name is read as a spectrum
                ' file relative to the scene folder.
                Select Case current_attribute.attribute_value
                    Case "glass-BK7"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_BK7_Crown
                    Case "glass-BAF10"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_BAF10_Flint
                    Case "glass-FK51A"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_FK51A
                    Case "glass-LASF9"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_LASF9
                    Case "glass-F5"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_SF5

                    Case "glass-F10"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_SF10

                    Case "glass-F11"
                        _dielectricPresets.Presets = Dielectric.DielectricPresetsEnum.Glass_SF11

                    Case Else
                        'Load from spectrum
                        _dielectricPresets.EtaSpectrum = load_spd_spectrum(current_attribute.attribute_value)
                        _dielectricPresets.Eta = 0
                End Select
            End If
        Else
            Diagnostics.Debugger.Break()
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as close_dielectric_eta, for a conductor. rgb gives an Eta color, a number list
    ''' gives an EtaSpectrum with Eta zero, a listed metal name selects a preset, and any other name
    ''' is read from a spectrum file.
    ''' </summary>
    Private Sub close_conductor_eta(current_attribute As Attribute, ByRef _conductorPresets As ConductorPresetsType)
        If current_attribute.attribute_type = AttributeType.rgb Then
            Dim value As String = current_attribute.attribute_value

            Dim rgb_color As ColorF

            _conductorPresets.Eta = rgb_color.Parse(value, File.FileManager.EngCultureInfo)
            _conductorPresets.EtaSpectrum = New PiecewiseLinearSpectrum(True)
        ElseIf current_attribute.attribute_type = AttributeType.spectrum Then
            Dim spectralSample As New PiecewiseLinearSpectrum(True)

            Dim arSplit As String() = current_attribute.attribute_value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
            If IsNumeric(arSplit(0)) Then
                _conductorPresets.EtaSpectrum = spectralSample.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                _conductorPresets.Eta = ColorF.Zero
            Else
                Select Case current_attribute.attribute_value
                    Case "metal-Ag-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Silver
                    Case "metal-Al-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Aluminium
                    Case "metal-Au-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Gold
                    Case "metal-Cu-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Copper
                    Case "metal-CuZn-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Brass
                    Case "metal-MgO-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Magnesium
                    Case "metal-TiO2-eta"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Titanium
                    Case Else
                        'Load from spectrum
                        _conductorPresets.EtaSpectrum = load_spd_spectrum(current_attribute.attribute_value)
                        _conductorPresets.Eta = ColorF.Zero
                End Select
            End If
        Else
            Diagnostics.Debugger.Break()
        End If
    End Sub

    ''' <summary>
    ''' Same as close_conductor_eta, for k. The listed names select the same preset enum as eta, so
    ''' when both eta and k are called, the later call decides Presets.
    ''' </summary>
    Private Sub close_conductor_k(current_attribute As Attribute, ByRef _conductorPresets As ConductorPresetsType)
        If current_attribute.attribute_type = AttributeType.rgb Then
            Dim value As String = current_attribute.attribute_value

            Dim rgb_color As ColorF

            _conductorPresets.K = rgb_color.Parse(value, File.FileManager.EngCultureInfo)
            _conductorPresets.KSpectrum = New PiecewiseLinearSpectrum(True)
        ElseIf current_attribute.attribute_type = AttributeType.spectrum Then
            Dim spectralSample As New PiecewiseLinearSpectrum(True)

            Dim arSplit As String() = current_attribute.attribute_value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
            If IsNumeric(arSplit(0)) Then
                _conductorPresets.KSpectrum = spectralSample.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                _conductorPresets.K = ColorF.Zero
            Else
                Select Case current_attribute.attribute_value
                    Case "metal-Ag-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Silver
                    Case "metal-Al-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Aluminium
                    Case "metal-Au-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Gold
                    Case "metal-Cu-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Copper
                    Case "metal-CuZn-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Brass
                    Case "metal-MgO-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Magnesium
                    Case "metal-TiO2-k"
                        _conductorPresets.Presets = Conductor.ConductorPresetsEnum.Titanium
                    Case Else
                        'Load from spectrum
                        _conductorPresets.KSpectrum = load_spd_spectrum(current_attribute.attribute_value)
                        _conductorPresets.K = ColorF.Zero
                End Select
            End If
        Else
            Diagnostics.Debugger.Break()
        End If
    End Sub

    ''' <summary>
    ''' Builds current_material from the element's subtype after upgradeMaterial has mapped older
    ''' type names, reads each map through set_map_value, and adds the material to materials under
    ''' its name. While an area light holds, it returns at once and this material is dropped.
    ''' </summary>
    Private Sub close_material()
        If m_AreaLight Then Return

        Dim new_material_name As String = "material_" & CStr(num_materials)

        If current_element.name <> "" Then
            new_material_name = current_element.name
        End If

        Try
            ' An unknown subtype leaves current_material Nothing, so the shapes that follow get no
            ' material.
            current_material = Nothing

            upgradeMaterial()

            Select Case current_element.element_subtype
                ' Area-light material: L drives the light map and scale sets its intensity
                ' (default 1), over a white colour map with specular intensity 0.
                Case "light"
                    Dim newMaterial As New BlinnOrenNayar

                    If current_element.attributes.ContainsKey("scale") Then
                        Dim current_attribute As Attribute = current_element.attributes("scale")

                        If current_attribute.attribute_type = AttributeType.float Then
                            Dim scale As Single = Single.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)

                            newMaterial.LightMap.Intensity = scale
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        newMaterial.LightMap.Intensity = 1
                    End If

                    set_map_value("L", newMaterial.LightMap, "Out_Color")
                    If current_element.attributes.ContainsKey("filename") Then
                        Diagnostics.Debugger.Break()
                    End If

                    newMaterial.ColorMap.NodeValue = New ColorF(System.Drawing.Color.White)
                    newMaterial.SpecularMap.Intensity = 0

                    current_material = newMaterial

                    m_AreaLight = True

                Case "coatedconductor"
                    Dim newMaterial As New CoatedConductor

                    ' Each roughness map tries its own direction first, then the shared roughness.
                    ' If neither is given, the map gets Intensity 0 and NodeValue 1. A float value
                    ' sets the Intensity to the number, e.g. "float interface.roughness" 0.2 gives
                    ' Intensity 0.2 on both interface maps.
                    newMaterial.Interface_URoughnessMap.Intensity = 1
                    If set_map_value("interface.uroughness", newMaterial.Interface_URoughnessMap, "Out_Single") = False Then
                        If set_map_value("interface.roughness", newMaterial.Interface_URoughnessMap, "Out_Single") = False Then
                            newMaterial.Interface_URoughnessMap.Intensity = 0
                            newMaterial.Interface_URoughnessMap.NodeValue = 1
                        End If
                    End If

                    newMaterial.Interface_VRoughnessMap.Intensity = 1
                    If set_map_value("interface.vroughness", newMaterial.Interface_VRoughnessMap, "Out_Single") = False Then
                        If set_map_value("interface.roughness", newMaterial.Interface_VRoughnessMap, "Out_Single") = False Then
                            newMaterial.Interface_VRoughnessMap.Intensity = 0
                            newMaterial.Interface_VRoughnessMap.NodeValue = 1
                        End If
                    End If

                    ' interface.eta accepts the same float, number list, glass name or spectrum
                    ' file forms as a dielectric's eta.
                    If current_element.attributes.ContainsKey("interface.eta") Then
                        Dim current_attribute As Attribute = current_element.attributes("interface.eta")

                        close_dielectric_eta(current_attribute, newMaterial.InterfacePresets)
                    End If

                    newMaterial.Conductor_URoughnessMap.Intensity = 1
                    If set_map_value("conductor.uroughness", newMaterial.Conductor_URoughnessMap, "Out_Single") = False Then
                        If set_map_value("conductor.roughness", newMaterial.Conductor_URoughnessMap, "Out_Single") = False Then
                            newMaterial.Conductor_URoughnessMap.Intensity = 0
                            newMaterial.Conductor_URoughnessMap.NodeValue = 1
                        End If
                    End If

                    newMaterial.Conductor_VRoughnessMap.Intensity = 1
                    If set_map_value("conductor.vroughness", newMaterial.Conductor_VRoughnessMap, "Out_Single") = False Then
                        If set_map_value("conductor.roughness", newMaterial.Conductor_VRoughnessMap, "Out_Single") = False Then
                            newMaterial.Conductor_VRoughnessMap.Intensity = 0
                            newMaterial.Conductor_VRoughnessMap.NodeValue = 1
                        End If
                    End If

                    ' conductor.eta and conductor.k accept rgb, a number list, a metal name or a
                    ' spectrum file.
                    If current_element.attributes.ContainsKey("conductor.eta") Then
                        Dim current_attribute As Attribute = current_element.attributes("conductor.eta")

                        close_conductor_eta(current_attribute, newMaterial.ConductorPresets)
                    End If

                    If current_element.attributes.ContainsKey("conductor.k") Then
                        Dim current_attribute As Attribute = current_element.attributes("conductor.k")

                        close_conductor_k(current_attribute, newMaterial.ConductorPresets)
                    End If

                    set_map_value("reflectance", newMaterial.ColorMap, "Out_Color")

                    set_map_value("thickness", newMaterial.TicknessMap, "Out_Single")
                    If current_element.attributes.ContainsKey("maxdepth") Then
                        Dim current_attribute As Attribute = current_element.attributes("maxdepth")
                        If current_attribute.attribute_type = AttributeType.integer Then
                            newMaterial.MaxDepth = Integer.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    If current_element.attributes.ContainsKey("nsamples") Then
                        Dim current_attribute As Attribute = current_element.attributes("nsamples")
                        If current_attribute.attribute_type = AttributeType.integer Then
                            newMaterial.NumSamples = Integer.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    set_map_value("g", newMaterial.GMap, "Out_Single")
                    set_map_value("albedo", newMaterial.AlbedoMap, "Out_Color")

                    ' displacement wins over normalmap; normalmap is tried only when no
                    ' displacement parameter exists.
                    If set_map_value("displacement", newMaterial.BumpMap, "Out_Point3D") = False Then
                        set_map_value("normalmap", newMaterial.BumpMap, "Out_Point3D")
                    End If

                    If current_element.attributes.ContainsKey("remaproughness") Then
                        Dim current_attribute As Attribute = current_element.attributes("remaproughness")
                        If current_attribute.attribute_type = AttributeType.bool Then
                            ' The true/false text becomes 1 or 0; an absent parameter means true.
                            newMaterial.RemapRoughness = If(current_attribute.attribute_value.ToLower = "true", 1, 0)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        newMaterial.RemapRoughness = True
                    End If

                    current_material = newMaterial

                ' Same map pattern as coatedconductor but without the conductor layer, and its
                ' roughness names have no interface. prefix.
                Case "coateddiffuse"
                    Dim newMaterial As New CoatedDiffuse

                    set_map_value("reflectance", newMaterial.ColorMap, "Out_Color")

                    newMaterial.Interface_URoughnessMap.Intensity = 1
                    If set_map_value("uroughness", newMaterial.Interface_URoughnessMap, "Out_Single") = False Then
                        If set_map_value("roughness", newMaterial.Interface_URoughnessMap, "Out_Single") = False Then
                            newMaterial.Interface_URoughnessMap.Intensity = 0
                            newMaterial.Interface_URoughnessMap.NodeValue = 1
                        End If
                    End If

                    newMaterial.Interface_VRoughnessMap.Intensity = 1
                    If set_map_value("vroughness", newMaterial.Interface_VRoughnessMap, "Out_Single") = False Then
                        If set_map_value("roughness", newMaterial.Interface_VRoughnessMap, "Out_Single") = False Then
                            newMaterial.Interface_VRoughnessMap.Intensity = 0
                            newMaterial.Interface_VRoughnessMap.NodeValue = 1
                        End If
                    End If

                    If current_element.attributes.ContainsKey("eta") Then
                        Dim current_attribute As Attribute = current_element.attributes("eta")

                        close_dielectric_eta(current_attribute, newMaterial.InterfacePresets)
                    End If

                    set_map_value("thickness", newMaterial.TicknessMap, "Out_Single")

                    If current_element.attributes.ContainsKey("maxdepth") Then
                        Dim current_attribute As Attribute = current_element.attributes("maxdepth")
                        If current_attribute.attribute_type = AttributeType.integer Then
                            newMaterial.MaxDepth = Integer.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    If current_element.attributes.ContainsKey("nsamples") Then
                        Dim current_attribute As Attribute = current_element.attributes("nsamples")
                        If current_attribute.attribute_type = AttributeType.integer Then
                            newMaterial.NumSamples = Integer.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    set_map_value("g", newMaterial.GMap, "Out_Single")
                    set_map_value("albedo", newMaterial.AlbedoMap, "Out_Color")

                    If set_map_value("displacement", newMaterial.BumpMap, "Out_Point3D") = False Then
                        set_map_value("normalmap", newMaterial.BumpMap, "Out_Point3D")
                    End If

                    If current_element.attributes.ContainsKey("remaproughness") Then
                        Dim current_attribute As Attribute = current_element.attributes("remaproughness")
                        If current_attribute.attribute_type = AttributeType.bool Then
                            newMaterial.RemapRoughness = If(current_attribute.attribute_value.ToLower = "true", 1, 0)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        newMaterial.RemapRoughness = True
                    End If

                    current_material = newMaterial

                ' eta and k are read first. When both name metals, Presets ends as set by k.
                Case "conductor"
                    Dim newMaterial As New Conductor

                    If current_element.attributes.ContainsKey("eta") Then
                        Dim current_attribute As Attribute = current_element.attributes("eta")

                        close_conductor_eta(current_attribute, newMaterial.ConductorPresets)
                    End If

                    If current_element.attributes.ContainsKey("k") Then
                        Dim current_attribute As Attribute = current_element.attributes("k")

                        close_conductor_k(current_attribute, newMaterial.ConductorPresets)
                    End If

                    set_map_value("reflectance", newMaterial.ColorMap, "Out_Color")

                    newMaterial.RoughnessUMap.Intensity = 1
                    If set_map_value("uroughness", newMaterial.RoughnessUMap, "Out_Single") = False Then
                        If set_map_value("roughness", newMaterial.RoughnessUMap, "Out_Single") = False Then
                            newMaterial.RoughnessUMap.Intensity = 0
                            newMaterial.RoughnessUMap.NodeValue = 1
                        End If
                    End If

                    newMaterial.RoughnessVMap.Intensity = 1
                    If set_map_value("vroughness", newMaterial.RoughnessVMap, "Out_Single") = False Then
                        If set_map_value("roughness", newMaterial.RoughnessVMap, "Out_Single") = False Then
                            newMaterial.RoughnessVMap.Intensity = 0
                            newMaterial.RoughnessVMap.NodeValue = 1
                        End If
                    End If

                    If set_map_value("displacement", newMaterial.BumpMap, "Out_Point3D") = False Then
                        set_map_value("normalmap", newMaterial.BumpMap, "Out_Point3D")
                    End If

                    If current_element.attributes.ContainsKey("remaproughness") Then
                        Dim current_attribute As Attribute = current_element.attributes("remaproughness")
                        If current_attribute.attribute_type = AttributeType.bool Then
                            newMaterial.RemapRoughness = If(current_attribute.attribute_value.ToLower = "true", 1, 0)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        newMaterial.RemapRoughness = True
                    End If

                    current_material = newMaterial

                ' Takes only the reflectance and the bump or normal map.
                Case "diffuse"
                    Dim newMaterial As New Diffuse

                    set_map_value("reflectance", newMaterial.ColorMap, "Out_Color")
                    If set_map_value("displacement", newMaterial.BumpMap, "Out_Point3D") = False Then
                        set_map_value("normalmap", newMaterial.BumpMap, "Out_Point3D")
                    End If

                    current_material = newMaterial

                ' Roughness, eta and bump follow the same rules as the coated materials above.
                Case "dielectric"
                    Dim newMaterial As New Dielectric

                    newMaterial.RoughnessUMap.Intensity = 1
                    If set_map_value("uroughness", newMaterial.RoughnessUMap, "Out_Single") = False Then
                        If set_map_value("roughness", newMaterial.RoughnessUMap, "Out_Single") = False Then
                            newMaterial.RoughnessUMap.Intensity = 0
                            newMaterial.RoughnessUMap.NodeValue = 1
                        End If
                    End If

                    newMaterial.RoughnessVMap.Intensity = 1
                    If set_map_value("vroughness", newMaterial.RoughnessVMap, "Out_Single") = False Then
                        If set_map_value("roughness", newMaterial.RoughnessVMap, "Out_Single") = False Then
                            newMaterial.RoughnessVMap.Intensity = 0
                            newMaterial.RoughnessVMap.NodeValue = 1
                        End If
                    End If

                    If current_element.attributes.ContainsKey("eta") Then
                        Dim current_attribute As Attribute = current_element.attributes("eta")

                        close_dielectric_eta(current_attribute, newMaterial.DielectricPresets)
                    End If


                    If current_element.attributes.ContainsKey("remaproughness") Then
                        Dim current_attribute As Attribute = current_element.attributes("remaproughness")
                        If current_attribute.attribute_type = AttributeType.bool Then
                            newMaterial.RemapRoughness = If(current_attribute.attribute_value.ToLower = "true", 1, 0)
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        newMaterial.RemapRoughness = True
                    End If

                    If set_map_value("displacement", newMaterial.BumpMap, "Out_Point3D") = False Then
                        set_map_value("normalmap", newMaterial.BumpMap, "Out_Point3D")
                    End If

                    current_material = newMaterial

                ' The material loads its data from the named file. An exception while setting it
                ' is caught and the material is still kept.
                Case "measured"

                    Dim newMaterial As New Measured

                    If current_element.attributes.ContainsKey("filename") Then
                        If current_element.attributes("filename").attribute_type = AttributeType.string Then
                            Dim filename As String = current_element.attributes("filename").attribute_value

                            If System.IO.Path.IsPathRooted(filename) = False Then
                                filename = System.IO.Path.Combine(absolute_path, filename)
                            End If

                            Try
                                newMaterial.Filename = filename
                            Catch ex As System.Exception
                                Diagnostics.Debugger.Break()
                            End Try
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    If set_map_value("displacement", newMaterial.BumpMap, "Out_Point3D") = False Then
                        set_map_value("normalmap", newMaterial.BumpMap, "Out_Point3D")
                    End If

                    current_material = newMaterial

                ' get_attributes removed the list's outer quotes, so [ "a" "b" ] arrives as a" "b;
                ' adding them back gives "a" "b". get_text then returns a and removes it from the
                ' array, which is why the second call at index 0 returns b. Both materials must be
                ' defined before this line.
                Case "mix"
                    Dim newMaterial As New Mix

                    If current_element.attributes.ContainsKey("materials") Then
                        If current_element.attributes("materials").attribute_type = AttributeType.string Then
                            Dim mix_materials As String = current_element.attributes("materials").attribute_value

                            mix_materials = """" & mix_materials & """"

                            Dim mix_materials_array() As String = mix_materials.Split(" ".ToCharArray, StringSplitOptions.RemoveEmptyEntries)

                            Dim material1 = get_text(mix_materials_array, 0)

                            If material1 <> "" Then
                                If materials.ContainsKey(material1) Then
                                    newMaterial.Material1 = materials(material1)
                                Else
                                    Diagnostics.Debugger.Break()
                                End If
                            Else
                                Diagnostics.Debugger.Break()
                            End If

                            Dim material2 = get_text(mix_materials_array, 0)

                            If material2 <> "" Then
                                If materials.ContainsKey(material2) Then
                                    newMaterial.Material2 = materials(material2)
                                Else
                                    Diagnostics.Debugger.Break()
                                End If
                            Else
                                Diagnostics.Debugger.Break()
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    End If

                    ' The blend amount, read as a float, a texture, or another form set_map_value
                    ' knows.
                    set_map_value("amount", newMaterial.AmountMap, "Out_Single")

                    current_material = newMaterial

                Case "diffusetransmission"
                    Dim newMaterial As New DiffuseTransmission

                    set_map_value("reflectance", newMaterial.ColorMap, "Out_Color")
                    set_map_value("transmittance", newMaterial.TransmittanceMap, "Out_Color")

                    current_material = newMaterial

                Case Else
                    Diagnostics.Debugger.Break()

            End Select

            ' The material is filed under its final name. Dictionary.Add throws when the name is
            ' already present, and that exception propagates out of Load.
            If Not current_material Is Nothing Then
                current_element.name = new_material_name
                current_material.Name = new_material_name
                materials.Add(new_material_name, current_material)
                num_materials += 1
            End If
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Reads a spectrum file, skips lines that begin with # after trimming, joins the rest with
    ''' spaces and parses it. Any failure, including a missing file, returns the empty spectrum
    ''' created at the start.
    ''' </summary>
    Private Function load_spd_spectrum(filename As String) As PiecewiseLinearSpectrum
        Dim spectralSample As New PiecewiseLinearSpectrum(True)

        Try
            If System.IO.Path.IsPathRooted(filename) = False Then
                filename = System.IO.Path.Combine(absolute_path, filename)
            End If

            Dim file_text As String = ""
            Dim file_Line As String

            Dim reader As New StreamReader(filename)

            While reader.EndOfStream = False
                file_Line = reader.ReadLine()
                file_Line = Trim(file_Line)
                If Not file_Line.StartsWith("#") Then
                    file_text &= file_Line & " "
                End If
            End While

            spectralSample = spectralSample.Parse(file_text)
        Catch ex As System.Exception
        End Try

        Return spectralSample
    End Function

    ''' <summary>
    ''' Links a material map to the named parameter and returns True whenever that parameter exists,
    ''' even if no link could be made. Callers use False only as the cue to try a fallback name.
    ''' texture links a shader output, rgb and float set the map's own value, spectrum and blackbody
    ''' link a new node, and string is used only for normalmap.
    ''' </summary>
    Private Function set_map_value(attribute_name As String, map As BaseMap, out_field_name As String) As Boolean
        If current_element.attributes.ContainsKey(attribute_name) Then
            Dim current_attribute As Attribute = current_element.attributes(attribute_name)

            Select Case current_attribute.attribute_type
                Case AttributeType.texture
                    If textures.ContainsKey(current_attribute.attribute_value) Then
                        Dim texture_special As Texture = textures(current_attribute.attribute_value)

                        If Not texture_special.shader Is Nothing Then
                            ' The texture's scale becomes the map's strength; this is how scale
                            ' textures carry their factor.
                            map.Intensity = texture_special.scale

                            ' A colour output feeding a single-valued map goes through a
                            ' ColorToSingle node.
                            If TypeOf map.InConnection Is BELSAZO.Node.Connection.Single And TypeOf texture_special.shader.OutConnections(1) Is BELSAZO.Node.Connection.Color Then
                                Dim color_to_single As New ColorToSingle

                                color_to_single.In_Color.LinkedConnection = texture_special.shader.OutConnections(1)

                                map.InConnection.LinkedConnection = color_to_single.Out_Single
                            Else
                                ' Otherwise the shader's public field named by out_field_name,
                                ' e.g. Out_Color, is linked directly.
                                Dim propertyOut As Reflection.FieldInfo = texture_special.shader.GetType().GetField(out_field_name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)

                                If Not propertyOut Is Nothing Then
                                    map.InConnection.LinkedConnection = CType(propertyOut.GetValue(texture_special.shader), BaseConnection)
                                Else
                                    ' An image texture used as displacement has no Out_Point3D
                                    ' field, so a BumpBitmap reading the same file takes its
                                    ' place.
                                    If attribute_name = "displacement" And out_field_name = "Out_Point3D" Then
                                        If TypeOf texture_special.shader Is ShadersLib.SurfaceBitmap Then
                                            Dim filename As String = CType(texture_special.shader, ShadersLib.SurfaceBitmap).FileName

                                            Dim bumpmapBitmap As New ShadersLib.BumpBitmap()
                                            bumpmapBitmap.FileName = filename
                                            bumpmapBitmap.MappingType = XYZ2UV.MappingEnum.Box

                                            map.InConnection.LinkedConnection = bumpmapBitmap.Out_Point3D
                                        Else
                                            Diagnostics.Debugger.Break()
                                        End If
                                    Else
                                        Diagnostics.Debugger.Break()
                                    End If
                                End If
                            End If
                        Else
                            Diagnostics.Debugger.Break()
                        End If
                    Else
                        Diagnostics.Debugger.Break()
                    End If
                Case AttributeType.rgb
                    Dim rgb_color As ColorF
                    ' Set through late binding on the map object.
                    CObj(map).NodeValue = rgb_color.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)

                Case AttributeType.spectrum
                    Dim spectrum_node As New Spectrum
                    Dim spectralSample As New PiecewiseLinearSpectrum(True)

                    Dim arSplit As String() = current_attribute.attribute_value.Split({" "}, StringSplitOptions.RemoveEmptyEntries)
                    ' Only an inline number list is parsed. A named spectrum still links the node,
                    ' with no spectrum assigned to it.
                    If IsNumeric(arSplit(0)) Then
                        spectrum_node.iz = spectralSample.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                    Else
                        Diagnostics.Debugger.Break()
                    End If

                    map.InConnection.LinkedConnection = spectrum_node.Out_Color

                Case AttributeType.blackbody
                    Dim blackbody_node As New Blackbody

                    Dim blackbody_spectrum As BlackbodySpectrum
                    blackbody_node.iy = blackbody_spectrum.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)

                    map.InConnection.LinkedConnection = blackbody_node.Out_Color

                Case AttributeType.float
                    ' A constant becomes Intensity times a NodeValue of 1, so 0.3 gives Intensity
                    ' 0.3.
                    CObj(map).intensity = Single.Parse(current_attribute.attribute_value, File.FileManager.EngCultureInfo)
                    CObj(map).Nodevalue = 1

                Case AttributeType.string
                    ' A string parameter is used only as a normal-map file. For any other name
                    ' nothing is linked, though True is still returned.
                    If attribute_name = "normalmap" Then
                        Dim normalmapBitmap As New ShadersLib.BumpNormalMap

                        Dim filename As String = current_attribute.attribute_value

                        If System.IO.Path.IsPathRooted(filename) = False Then
                            filename = System.IO.Path.Combine(absolute_path, filename)
                        End If

                        Try
                            normalmapBitmap.FileName = filename
                        Catch ex As System.Exception
                            Diagnostics.Debugger.Break()
                        End Try

                        normalmapBitmap.MappingType = XYZ2UV.MappingEnum.Box

                        map.InConnection.LinkedConnection = normalmapBitmap.Out_Point3D
                    End If

            End Select

            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Rewrites older material types and parameter names, in place on current_element, into the
    ''' ones close_material handles. Example: matte with Kd becomes diffuse with reflectance.
    ''' </summary>
    Private Sub upgradeMaterial()

        If current_element.attributes.ContainsKey("bumpmap") Then
            ' bumpmap is copied, not moved, to displacement; Add throws if a displacement
            ' parameter is already there.
            current_element.attributes.Add("displacement", current_element.attributes("bumpmap"))
        End If

        If current_element.element_subtype = "substrate" Then
            current_element.element_subtype = "coateddiffuse"
            rename_attribute("Kd", "reflectance")
        ElseIf current_element.element_subtype = "glass" Then
            current_element.element_subtype = "dielectric"

        ElseIf current_element.element_subtype = "plastic" Then
            current_element.element_subtype = "coateddiffuse"
            ' plastic stays coateddiffuse unless Ks is exactly the text .0, in which case it
            ' becomes diffuse.
            If check_attribute("Ks", ".0") Then
                current_element.element_subtype = "diffuse"
            End If
            rename_attribute("Kd", "reflectance")
        ElseIf current_element.element_subtype = "matte" Then
            current_element.element_subtype = "diffuse"
            rename_attribute("Kd", "reflectance")

        ElseIf current_element.element_subtype = "metal" Then
            current_element.element_subtype = "conductor"

        ElseIf current_element.element_subtype = "translucent" Then
            current_element.element_subtype = "diffusetransmission"
            rename_attribute("Kd", "transmittance")
        ElseIf current_element.element_subtype = "mirror" Then
            current_element.element_subtype = "conductor"
            ' A mirror becomes a conductor with roughness 0 and the silver eta and k names, which
            ' close_conductor_eta and close_conductor_k turn into the Silver preset. Add throws if
            ' any of these parameters is already present.
            current_element.attributes.Add("roughness", New Attribute("roughness", AttributeType.float, "0"))
            current_element.attributes.Add("eta", New Attribute("eta", AttributeType.spectrum, "metal-Ag-eta"))
            current_element.attributes.Add("k", New Attribute("k", AttributeType.spectrum, "metal-Ag-k"))
        ElseIf current_element.element_subtype = "disney" Then
            current_element.element_subtype = "diffuse"
            rename_attribute("color", "reflectance")
        End If
    End Sub

    ''' <summary>
    ''' Moves a parameter to a new key and name. A missing old name does nothing; Add throws if the
    ''' new name already exists.
    ''' </summary>
    Private Sub rename_attribute(old_name As String, new_name As String)
        If current_element.attributes.ContainsKey(old_name) Then
            Dim current_attribute As Attribute = current_element.attributes(old_name)

            current_element.attributes.Remove(old_name)

            current_attribute.attribute_name = new_name

            current_element.attributes.Add(new_name, current_attribute)
        End If
    End Sub

    ''' <summary>
    ''' Compares the raw value text exactly. A missing key returns Nothing, which is False for a
    ''' Boolean.
    ''' </summary>
    Private Function check_attribute(key As String, value As String) As Boolean
        If current_element.attributes.ContainsKey(key) Then
            Return (current_element.attributes(key).attribute_value = value)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Applies every queued transform of levels 0 up to the current level, in file order, to an
    ''' object or a camera. Rotate and Translate accumulate, Scale replaces the scale, LookAt and
    ''' ConcatTransform multiply the extra matrix, and Transform replaces it. A parse error is
    ''' rethrown and stops Load.
    ''' </summary>
    Private Sub ApplyTransformation(v_instance As Instance.BaseInstance)
        For index = 0 To transformation_scope
            For Each current_transformation In current_transformations(index)
                Try
                    Select Case current_transformation.transformation_type
                        Case TransformationType.rotate
                            ' The queued text is split on single spaces, with a trailing empty
                            ' entry. Indices 0 to 3 are the angle and the axis. Example: Rotate 90
                            ' 0 1 0 gives 90 about the axis 0 1 0.
                            Dim params = current_transformation.transformation_value.Split(CChar(" "))
                            Dim rot_angle As Single = Single.Parse(params(0), File.FileManager.EngCultureInfo)
                            Dim rot_axis As Point3D

                            rot_axis = rot_axis.Parse(params(1) & " " & params(2) & " " & params(3))

                            v_instance.RotateMatrixByAxis(rot_angle, rot_axis)

                        Case TransformationType.translate
                            Dim params = current_transformation.transformation_value.Split(CChar(" "))
                            Dim translation As Point3D

                            translation = translation.Parse(params(0) & " " & params(1) & " " & params(2))

                            ' Translations add up, so Translate 1 0 0 at level 0 and Translate 0 2
                            ' 0 in a block place a shape at 1 2 0 plus its start position.
                            v_instance.Position += translation

                        Case TransformationType.scale
                            Dim params = current_transformation.transformation_value.Split(CChar(" "))
                            Dim scaling As Point3D

                            scaling = scaling.Parse(params(0) & " " & params(1) & " " & params(2))

                            ' Assigned rather than multiplied, so with several Scale lines in
                            ' scope the last one applied is kept.
                            v_instance.Scale = scaling
                        ' Nine numbers: eye, target and up. Example: 0 0 5 0 0 0 0 1 0 looks from
                        ' z = 5 at the origin with y up.
                        Case TransformationType.look_at
                            Dim params = current_transformation.transformation_value.Split(CChar(" "))
                            Dim lookfrom, lookat, definitive_up_direction As Point3D

                            lookfrom = lookfrom.Parse(params(0) & " " & params(1) & " " & params(2))
                            lookat = lookat.Parse(params(3) & " " & params(4) & " " & params(5))
                            definitive_up_direction = definitive_up_direction.Parse(params(6) & " " & params(7) & " " & params(8))

                            Dim lookat_matrix As Matrix4 = Matrix4.MatrixByLookAt(lookfrom, lookat, definitive_up_direction)

                            ' For a camera, the entries M4_00, M4_10, M4_20 and M4_02, M4_12,
                            ' M4_22 change sign before use; objects take the matrix unchanged.
                            If TypeOf v_instance Is Instance.BaseCamera Then
                                lookat_matrix.M4_02 = -lookat_matrix.M4_02
                                lookat_matrix.M4_12 = -lookat_matrix.M4_12
                                lookat_matrix.M4_22 = -lookat_matrix.M4_22

                                lookat_matrix.M4_00 = -lookat_matrix.M4_00
                                lookat_matrix.M4_10 = -lookat_matrix.M4_10
                                lookat_matrix.M4_20 = -lookat_matrix.M4_20
                            End If

                            ' A determinant below 1e-80, which includes every negative one, pauses
                            ' an attached debugger; the matrix is applied anyway.
                            If lookat_matrix.Determinant < 1.0E-80 Then
                                Diagnostics.Debugger.Break()
                            End If

                            v_instance.ExtraMatrix *= lookat_matrix

                        Case TransformationType.transform, TransformationType.concat_transform
                            ' Strips the brackets. Only the loop's copy of the structure changes,
                            ' so the stored text keeps its brackets and the same entry can be
                            ' applied again to the next object.
                            current_transformation.transformation_value = Trim(current_transformation.transformation_value.Substring(1, current_transformation.transformation_value.Length - 2))

                            Dim transform_matrix As Matrix4

                            transform_matrix = transform_matrix.Parse(current_transformation.transformation_value)

                            ' For a camera, M4_03 and M4_23 swap when M4_00 is below 0.9, and
                            ' M4_13, M4_02, M4_12 and M4_22 change sign.
                            If TypeOf v_instance Is Instance.BaseCamera Then
                                If transform_matrix.M4_00 < 0.9 Then
                                    Swap(transform_matrix.M4_03, transform_matrix.M4_23)
                                End If

                                transform_matrix.M4_13 = -transform_matrix.M4_13
                                transform_matrix.M4_02 = -transform_matrix.M4_02
                                transform_matrix.M4_12 = -transform_matrix.M4_12
                                transform_matrix.M4_22 = -transform_matrix.M4_22
                            End If

                            If transform_matrix.Determinant < 1.0E-80 Then
                                Diagnostics.Debugger.Break()
                            End If

                            ' ConcatTransform builds on what earlier entries set; Transform
                            ' discards that result.
                            If current_transformation.transformation_type = TransformationType.concat_transform Then
                                v_instance.ExtraMatrix *= transform_matrix
                            Else
                                v_instance.ExtraMatrix = transform_matrix
                            End If
                    End Select
                Catch ex As System.Exception
                    Throw ex
                End Try
            Next
        Next
    End Sub
    ''' <summary>
    ''' Exchanges two values through a temporary; used for the camera matrix entries.
    ''' </summary>
    Sub Swap(ByRef A As Single, ByRef B As Single)

        Dim C As Single
        C = A
        A = B
        B = C

    End Sub

    ''' <summary>
    ''' Returns the quoted text at start_index, which get_text also removes from the array along
    ''' with every token before it, then reads the parameters that now start at index 0. Example:
    ''' Material "diffuse" "rgb reflectance" [ .5 .5 .5 ] returns diffuse and adds reflectance = .5
    ''' .5 .5.
    ''' </summary>
    Private Function get_text_and_attributes(ByRef arValues As String(), start_index As Integer, MyFile As ExtraStringReader) As String
        Dim text As String = get_text(arValues, start_index)

        If arValues.Length >= 2 Then
            If arValues(0).StartsWith("""") Then
                get_attributes(arValues, 0, MyFile)
            End If
        End If

        Return text
    End Function

    ''' <summary>
    ''' Returns the quoted string starting at arValues(start_index), with its quotes and outer
    ''' spaces removed, and shrinks the caller's array so it begins with the token after the string.
    ''' A quoted string that the space split broke into several tokens is joined again. A token that
    ''' does not start with a quote gives "" and leaves the array unchanged.
    ''' </summary>
    Private Function get_text(ByRef arValues() As String, start_index As Integer) As String
        Dim text As String = ""

        Try
            If arValues(start_index).StartsWith("""") Then
                Dim current_index As Integer = start_index
                text = text & arValues(current_index) & " "

                ' A token that is just a quote both starts and ends with one, so the length test
                ' makes the search go on for the closing quote.
                If arValues(current_index).EndsWith("""") = False Or arValues(start_index).Length = 1 Then
                    For index = start_index + 1 To arValues.Length - 1
                        current_index = index
                        text = text & arValues(index) & " "

                        If arValues(index).EndsWith("""") Then
                            'ParameterEnde
                            Exit For
                        End If
                    Next
                End If

                ' Shifts the remaining tokens to the front. Example: Shape, "sphere", "float,
                ' radius", 2 with start_index 1 ends as "float, radius", 2.
                For index = current_index + 1 To arValues.Length - 1
                    arValues(index - (current_index + 1)) = arValues(index)
                Next
                ReDim Preserve arValues(arValues.Length - 1 - (current_index + 1))

                text = Trim(text)
                text = text.Substring(1, text.Length - 2)
                text = Trim(text)
            End If
        Catch ex As System.Exception
            Throw ex
        End Try

        Return text
    End Function
End Class
