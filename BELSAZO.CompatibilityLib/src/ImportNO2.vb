' Wraps a shape loaded from a file as a scene primitive and resizes it on load so that its native
' bounding-box diagonal maps to 4000 units. Both constructors go through Initialize, which builds
' the shape with undo pushes locked. After that, file changes go through the FileName property,
' which reloads the shape and rescales it inside one undo step. PushUndo captures the current file
' name and PopUndo restores it by assigning FileName again. SetSchemas lists the XML schema
' versions this type accepts, and WriteAttributes and ReadAttributes store the file path relative
' to the document's directory.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel

Public Class ImportNO2
    Inherits BELSAZO.Instance.Object.BasePrimitive
    Implements BELSAZO.Undo.IUndo(Of ImportNO2.UndoAction)

    ''' <summary>
    ''' name through removeshape take 0 to 9 implicitly, while addchild, removechild and filename
    ''' are pinned at 20, 21 and 40. Only filename is handled in this class, and every other value
    ''' falls to the base in PushUndo and PopUndo.
    ''' </summary>
    Enum UndoAction
        name
        rotation
        traslation
        quaternion
        scale
        visible
        color
        material
        shape
        removeshape
        addchild = 20
        removechild = 21

        filename = 40
    End Enum

    ''' <summary>
    ''' m_FileInfo is set before Initialize runs, and the empty file name means the shape is created
    ''' with no source file.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_FileInfo = My.Resources.messages.FileInfo
        Initialize("")
    End Sub

    ''' <summary>
    ''' Same order as the default constructor, but the shape is built from the given file. Load
    ''' errors surface from Initialize wrapped in BELSAZO.Exception.Exception.
    ''' </summary>
    Public Sub New(ByVal v_strFileName As String)
        MyBase.new()
        m_FileInfo = My.Resources.messages.FileInfo
        Initialize(v_strFileName)
    End Sub

    ''' <summary>
    ''' The property grid shows this under "Shape" and edits it with FileNameEditorNO2. Both getter
    ''' and setter reach the file name through a CType cast of Shape, so they throw
    ''' InvalidCastException if Shape is not a Shape.ImportNO2.
    ''' </summary>
    <Category("Shape"), Editor(GetType(BELSAZO.AttributeEditors.FileNameEditorNO2), GetType(System.Drawing.Design.UITypeEditor))> Property FileName() As String
        Get
            Return CType(Shape, Shape.ImportNO2).FileName
        End Get
        Set(ByVal Value As String)
            Dim undoIndex As Integer
            ' The undo step is opened before anything changes, and PushActionEnd in Finally closes
            ' it on every path, including a failed load.
            undoIndex = PushActionStart(UndoAction.filename)
            ' Pushes stay locked while the shape and scale change, and the returned index is
            ' handed back to UnLockPush in Finally. The unlock runs before PushActionEnd, so that
            ' order holds on success and on failure.
            Dim lockIndex As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
            Try
                CType(Shape, Shape.ImportNO2).FileName = Value

                ' A loaded model is rescaled so its diagonal becomes 4000: a diagonal of 2000
                ' gives a scale of 2.0 on every axis, and 8000 gives 0.5. A box equal to
                ' BoundingBox.Default skips the division and resets the scale to 1.
                If Shape.BoundNative <> BoundingBox.Default Then
                    Dim v_scale As Single = 4000.0F / Shape.BoundNative.Diagonal
                    Scale = New Point3D(v_scale, v_scale, v_scale)
                Else
                    Scale = New Point3D(1.0F, 1.0F, 1.0F)
                End If
            Catch eFS As System.IO.FileNotFoundException
                Throw New BELSAZO.Exception.FileNotFoundException(Value, eFS)
            Catch e As System.Exception
                Throw New BELSAZO.Exception.Exception(e)
            Finally
                BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(lockIndex)
                PushActionEnd(undoIndex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Shared by both constructors. Unlike the FileName setter, it opens no undo step, and only
    ''' holds the push lock while the shape, scale, name and colour are set. Any failure, including
    ''' a missing file, is rethrown as BELSAZO.Exception.Exception.
    ''' </summary>
    Private Sub Initialize(ByVal v_FileName As String)
        Dim lockIndex As Integer = BELSAZO.Undo.UndoModule.g_UndoManager.LockPush()
        Try
            SetShapeNoConnection(New Shape.ImportNO2(v_FileName), False)

            ' Same normalisation as in the FileName setter, so a freshly built object and a
            ' reloaded one end up with the same size for the same file.
            If Shape.BoundNative <> BoundingBox.Default Then
                Dim v_scale As Single = 4000.0F / Shape.BoundNative.Diagonal
                Scale = New Point3D(v_scale, v_scale, v_scale)
            Else
                Scale = New Point3D(1.0F, 1.0F, 1.0F)
            End If

            ' The name and the orange colour (255, 128, 64) are fixed defaults that do not depend
            ' on the loaded file.
            Name = "ImportCompatibility"

            Color = BELSAZO.Color.ColorF.BuildByColor(System.Drawing.Color.FromArgb(255, 128, 64))
        Catch e As System.Exception
            Throw New BELSAZO.Exception.Exception(e)
        Finally
            BELSAZO.Undo.UndoModule.g_UndoManager.UnLockPush(lockIndex)
        End Try
    End Sub

    ''' <summary>
    ''' Narrows the base PushActionStart to this enum, which is what the IUndo interface requires.
    ''' It forwards the value unchanged.
    ''' </summary>
    Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements Undo.IUndo(Of ImportNO2.UndoAction).PushActionStart
        Return MyBase.PushActionStart(v_UndoAction)
    End Function

    ''' <summary>
    ''' A filename entry is undone by assigning the stored path back to FileName, so the old file is
    ''' reloaded and the scale recomputed by the setter. Every other action is left to the base.
    ''' </summary>
    Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
        Select Case CType(r_UndoValue.ActionEnum, UndoAction)
            Case UndoAction.filename
                FileName = r_UndoValue.Value
            Case Else
                MyBase.PopUndo(r_UndoValue)
        End Select
    End Sub

    ''' <summary>
    ''' The UndoValue is tagged with this enum's type. For filename, it records the current path and
    ''' a description built from m_Name. For any other action, the value built here is dropped and
    ''' the base's result is returned instead.
    ''' </summary>
    Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As BELSAZO.Undo.UndoValue
        Dim UndoValue As New BELSAZO.Undo.UndoValue(GetType(UndoAction), v_UndoAction)

        Select Case CType(v_UndoAction, UndoAction)
            Case UndoAction.filename
                UndoValue.Value = FileName
                UndoValue.Description = "Filename '" & m_Name & "'"
            Case Else
                Return MyBase.PushUndo(v_UndoAction)
        End Select
        Return UndoValue
    End Function

    ''' <summary>
    ''' Appends four descriptions of this type's XML format, newest first: 1.3, 1.2, 1.1 and 1.0.
    ''' Each one lists the inner schemas at the versions that format used. The last argument is
    ''' "ins" on BaseInstance in all four, "obj" on Object only in 1.3 and 1.2, and empty elsewhere.
    ''' </summary>
    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
        Dim aSchemaLocation As String
        aSchemaLocation = "PlugIns/Schemas/BELSAZO.CompatibilityLib.ImportNO2.v1.3.xsd"

        ' Version 1.3 pairs BaseInstance 3.1, Object 2.3 and Primitive 1.3, and adds Maps 2.0.
        ' Maps is loaded from the CompatibilityLib resources, while the other inner schemas come
        ' from BELSAZO.Resources.
        Dim v_SchemaType As XML.SchemaType = New XML.SchemaType("BELSAZO.CompatibilityLib.ImportNO2", aSchemaLocation, BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 1.3F, "")
        v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.1F, "ins"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.3F, "obj"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.3.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.3F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 2.0F, ""))
        Schemas.Add(v_SchemaType)

        aSchemaLocation = "PlugIns/Schemas/BELSAZO.CompatibilityLib.ImportNO2.v1.2.xsd"

        ' Version 1.2 differs from 1.3 only in BaseInstance 3.0, Object 2.2 and Primitive 1.2. It
        ' keeps Maps 2.0 from the CompatibilityLib resources.
        v_SchemaType = New XML.SchemaType("BELSAZO.CompatibilityLib.ImportNO2", aSchemaLocation, BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 1.2F, "")
        v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0F, "ins"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.2F, "obj"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.2.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.2F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 2.0F, ""))
        Schemas.Add(v_SchemaType)

        aSchemaLocation = "PlugIns/Schemas/BELSAZO.CompatibilityLib.ImportNO2.v1.1.xsd"

        ' Version 1.1 has no Maps entry, and it uses Object 2.1 with an empty last argument and
        ' Primitive 1.1.
        v_SchemaType = New XML.SchemaType("BELSAZO.CompatibilityLib.ImportNO2", aSchemaLocation, BELSAZO.CompatibilityLib.Resources.Schemas.ResourceManager, 1.1F, "")
        v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v3.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 3.0F, "ins"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.1F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1F, ""))
        Schemas.Add(v_SchemaType)

        aSchemaLocation = "PlugIns/Schemas/BELSAZO.CompatibilityLib.ImportNO2.v1.0.xsd"

        ' Version 1.0 passes Nothing as the resource manager for the outer schema and every inner
        ' one, and uses BaseInstance 2.0 and Object 2.0.
        v_SchemaType = New XML.SchemaType("BELSAZO.CompatibilityLib.ImportNO2", aSchemaLocation, Nothing, 1.0F, "")
        v_SchemaType.InnerSchemas = New System.Collections.Generic.List(Of XML.SchemaType)
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Nothing, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.BaseInstance", "Schemas/BELSAZO.Instance.BaseInstance.v2.0.xsd", Nothing, 2.0F, "ins"))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Nothing, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Nothing, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Nothing, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", Nothing, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Material", "Schemas/BELSAZO.Node.Connection.Material.v1.0.xsd", Nothing, 1.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object", "Schemas/BELSAZO.Instance.Object.v2.0.xsd", Nothing, 2.0F, ""))
        v_SchemaType.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Instance.Object.Primitive", "Schemas/BELSAZO.Instance.Object.Primitive.v1.0.xsd", Nothing, 2.0F, ""))
        Schemas.Add(v_SchemaType)
    End Sub

    ''' <summary>
    ''' The base attributes are written first. The path is stored relative to the directory of
    ''' XML.FilePath, so a saved document still finds the model after both are moved together.
    ''' </summary>
    Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)

        Attributes.Add(New XML.Attribute("filename", BELSAZO.File.FileManager.GetRelativePath(FileName, IO.Path.GetDirectoryName(XML.FilePath))))
    End Sub

    Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' The stored path is resolved against the directory of the document being read, which
        ' mirrors WriteAttributes. ChooseFile receives the editor's filter and a prepared
        ' FileNotFoundException for that path.
        Dim aFileName As String = BELSAZO.File.FileManager.GetAbsolutePath(Attributes.Read("filename", True), IO.Path.GetDirectoryName(XML.FilePath))
        ' The assignment goes through the FileName setter, so the shape is reloaded and rescaled
        ' here. Because MyBase.ReadAttributes runs afterwards, anything the base reads is applied
        ' over the scale just computed.
        FileName = BELSAZO.AttributeEditors.ChooseAlternativeFile.ChooseFile(aFileName, BELSAZO.AttributeEditors.FileNameEditorNO2.Filter, New BELSAZO.Exception.FileNotFoundException(aFileName, Nothing))
        MyBase.ReadAttributes(Attributes)
    End Sub

End Class
