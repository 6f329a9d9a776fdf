' Declares nested helper types of the Mesh shape and the per-instance precalculation classes that
' run before ray tracing. CanExecAction enables a command depending on whether the mesh is
' inherited. PolyGroups writes and reads a keyed collection of maps as XML, matching elements by
' key or by alias. BasePrecalc holds an instance, its shape and a world bounding box. Mesh and
' SpherePerfect override Precalc to find the largest transformed extent, build a padded world box
' and store it on the instance. The mesh variant then runs the shape's own Precalc and, for
' area-light materials, builds a distribution over its polygon areas.
Imports BELSAZO.Instance
Imports BELSAZO.Node
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports BELSAZO.Render
Imports BELSAZO.Light
Imports System.Drawing.Drawing2D
Imports BELSAZO.Viewport
Imports BELSAZO.Map
Imports BELSAZO.Material
Imports BELSAZO.Constraint
Imports BELSAZO.Expression
Imports BELSAZO.Shape
Imports BELSAZO.Scene
Imports System.Drawing
Imports BELSAZO.File
Imports BELSAZO.Shape.Precalc
Imports System.Xml

Namespace Shape

    Partial Public Class Mesh
        Inherits BaseShape
        Implements IParentPrimitive
        Implements IMeshAttributes
        Implements Undo.IUndo(Of UndoAction)

#Region "Types"
        Partial Public Class CanExecAction
            Inherits Shape.CanExecAction

            ''' <summary>
            ''' When True the action is enabled only for inherited meshes; when False it is enabled
            ''' only for meshes that are not inherited.
            ''' </summary>
            Private m_onlySubClass As Boolean = False

            Public Sub New(ByVal methodName As String, Optional ByVal requestText As String = "", Optional ByVal onlySubClass As Boolean = False, Optional ByVal arguments() As String = Nothing)
                MyBase.New(methodName, requestText, arguments)

                m_onlySubClass = onlySubClass
            End Sub

            ''' <summary>
            ''' Converts the argument to Mesh, so it expects a Mesh instance. The result is
            ''' is_mesh_inherited itself or its negation depending on m_onlySubClass, so the two
            ''' modes enable complementary sets of meshes.
            ''' </summary>
            Public Overrides Function IsEnabled(ByVal shapeInstance As Shape.BaseShape) As Boolean
                Dim v_shapeInstance As Shape.Mesh = shapeInstance

                If m_onlySubClass = True Then
                    Return v_shapeInstance.is_mesh_inherited
                Else
                    Return Not v_shapeInstance.is_mesh_inherited
                End If
            End Function

        End Class

        ''' <summary>
        ''' Keyed collection of BaseMap elements, each written and read as an XML child element.
        ''' </summary>
        Public Class PolyGroups
            Inherits BELSAZO.Element.BaseElements

            Protected polygons() As Integer
            Protected material As BELSAZO.Material.BaseMaterial

            Sub New()
                MyBase.New()

            End Sub

            ''' <summary>
            ''' Writes each map in collection order; StandardReadXML reads them back by element name
            ''' rather than by position.
            ''' </summary>
            Public Overrides Sub StandardWriterXML(writer As XmlWriter)
                For Each v_element As Map.BaseMap In Me.m_ColElement
                    v_element.WriteXml(writer)
                Next
            End Sub

            Public Overrides Sub GetClasses(v_colClass As Collection)

                For Each v_Node As Map.BaseMap In m_colElement
                    v_Node.GetClasses(v_colClass)
                Next

            End Sub

            Public Overrides Sub StandardReadXML(ByVal reader As System.Xml.XmlReader)
                Try
                    Dim v_name As String
                    ' Consumes the wrapping start element so that the loop below only sees its
                    ' children.
                    reader.Read() 'inizio

                    While reader.Read()
                        Select Case reader.NodeType
                            Case XmlNodeType.Element
                                v_name = reader.LocalName
                                Dim v_Exist As Boolean = False
                                Dim v_key As String = ""
                                Dim v_element As Map.BaseMap = Nothing
                                ' Looks the element name up as a collection key. If that lookup
                                ' throws, the first map whose Alias list contains the name is used
                                ' instead, and v_Exist records that the match came from an alias.
                                Try
                                    v_element = m_colElement(v_name)
                                Catch ex As System.Exception
                                    For Each vbaseMap As BaseMap In m_colElement
                                        If vbaseMap.Alias.Contains(v_name) Then
                                            v_element = vbaseMap
                                            v_Exist = True
                                            Exit For
                                        End If
                                    Next
                                End Try
                                If v_element IsNot Nothing Then
                                    If v_Exist = False Then
                                        v_element.ReadXml(reader.ReadSubtree)
                                    Else
                                        ' For an alias match the map's key is switched to the
                                        ' alias for the duration of ReadXml and then restored. The
                                        ' map therefore reads the element under the name found in
                                        ' the file but keeps its collection key.
                                        v_key = v_element.Key
                                        v_element.SetKey(v_name)
                                        v_element.ReadXml(reader.ReadSubtree)
                                        v_element.SetKey(v_key)
                                    End If
                                Else
                                    ' Elements that match neither a key nor an alias are skipped
                                    ' whole by opening and closing their subtree.
                                    reader.ReadSubtree().Close()
                                End If

                            Case Else
                                'nulla
                        End Select
                    End While
                    ' Closes the reader that was passed in once all children have been consumed.
                    reader.Close()
                Catch ex As System.Exception
                    Throw ex
                End Try
            End Sub

        End Class

        ''' <summary>
        ''' Six signed directions, plus and minus along each of i, j and k.
        ''' </summary>
        Private Enum LastChange
            iplus
            jminus
            kplus
            iminus
            jplus
            kminus
        End Enum

        ''' <summary>
        ''' Pairs an instance with the index of one of its polygons.
        ''' </summary>
        Public Structure tpSortPolygons
            Public iInstance As BaseInstance
            Public iPolygon As Integer
        End Structure

        Private Structure type_ScanFlat
            Public X1 As Integer
            Public X2 As Integer
        End Structure

        ''' <summary>
        ''' Same span as type_ScanFlat plus one Single value per end, C1 at X1 and C2 at X2.
        ''' </summary>
        Private Structure type_ScanGouraud
            Public X1 As Integer
            Public X2 As Integer
            Public C1 As Single
            Public C2 As Single
        End Structure

        Private Structure tp_NodePoly
            Public PIndex As Integer
            Public VIndex As Integer
            Public Adv As Boolean
        End Structure

        Public Structure PlaneEquation
            Public A As Single
            Public B As Single
            Public C As Single
            Public D As Single
            Public ParticularCase As Short
        End Structure

        Public Structure Poly4Edge

            Public IVA As Integer
            Public IVB As Integer
            Public IVC As Integer
            Public IVD As Integer

            Public IPA As Integer
            Public IPB As Integer

        End Structure

        Public Enum UndoAction
            transform_mesh = 1
        End Enum

        ''' <summary>
        ''' Like type_ScanGouraud, but each end carries three value pairs, CR, CG and CB, instead of
        ''' one.
        ''' </summary>
        Private Structure type_ScanGouraud2
            Public X1 As Integer
            Public X2 As Integer
            Public CR1 As Single
            Public CR2 As Single
            Public CG1 As Single
            Public CG2 As Single
            Public CB1 As Single
            Public CB2 As Single
        End Structure


#End Region

        Public Delegate Sub MeshChangedEventHandler()

    End Class

End Namespace

Namespace Shape.Precalc
    ''' <summary>
    ''' Abstract per-instance precalculation; subclasses fill m_MaxSectionObject and a world bound
    ''' in Precalc.
    ''' </summary>
    Public MustInherit Class BasePrecalc
        Inherits DisposableBase

        Protected m_Instance As BaseInstance
        Protected m_Shape As BaseShape

        ''' <summary>
        ''' Reset to BoundingBox.Default by Initialize and Clear; exposed inside the assembly
        ''' through BoundAxisAlignWorld.
        ''' </summary>
        Protected m_BoundAxisAlignWorld As BoundingBox
        ''' <summary>
        ''' Largest of the instance's transformed X, Y and Z sizes; set by the subclasses' Precalc
        ''' and used to scale the bound padding.
        ''' </summary>
        Protected m_MaxSectionObject As Single

        Public MustOverride Sub Precalc(ByVal RTParameters As Scene.RT_Parameters)

        Public Sub New(ByVal v_Instance As BaseInstance, ByVal v_Shape As BaseShape)
            MyBase.New()
            Initialize(v_Instance, v_Shape)

        End Sub

        ''' <summary>
        ''' Private, so this class's constructor and Clear always run this version; the subclasses'
        ''' own Initialize methods of the same name do not replace it.
        ''' </summary>
        Private Sub Initialize(ByVal v_Instance As BaseInstance, ByVal v_Shape As BaseShape)
            Try
                m_Instance = v_Instance
                m_Shape = v_Shape

                m_BoundAxisAlignWorld = BoundingBox.Default
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Resets the cached bound while keeping the same instance and shape references.
        ''' </summary>
        Public Overridable Sub Clear()
            Try
                Initialize(m_Instance, m_Shape)
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Only the instance reference is dropped here; the shape reference is kept.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                'Risorse gestite
                m_Instance = Nothing
            End If
            'Risorse non gestite

            'Richiamo il Dispose della base
            MyBase.Dispose(disposing)
            'Setto la variabile disposed
            m_Disposed = True
        End Sub

        '************************************************************
        '******** Metodi interni nascosti agli altri assembly  ******
        '************************************************************
        Friend ReadOnly Property BoundAxisAlignWorld() As BoundingBox
            Get
                Return m_BoundAxisAlignWorld
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Precalc for Mesh shapes; it also builds an area distribution over the polygons when the
    ''' material is an area light.
    ''' </summary>
    Public Class Mesh
        Inherits BasePrecalc

        ''' <summary>
        ''' -1 until Precalc runs. Precalc then sets it to 0, or to the area total when the material
        ''' is an area light.
        ''' </summary>
        Private m_SurfaceArea As Single = -1

        Private m_areaDistr As Distribution.Distribution1D
        Public ReadOnly Property SurfaceArea As Single
            Get
                Return m_SurfaceArea
            End Get

        End Property
        Public ReadOnly Property areaDistr As Distribution.Distribution1D
            Get
                Return m_areaDistr
            End Get

        End Property

        ''' <summary>
        ''' The base constructor runs first, then this class's empty Initialize.
        ''' </summary>
        Public Sub New(ByVal v_Instance As BaseInstance, ByVal v_Shape As BELSAZO.Shape.Mesh)
            MyBase.New(v_Instance, v_Shape)
            Initialize(v_Instance, v_Shape)

        End Sub

        Private Sub Initialize(ByVal v_Instance As BaseInstance, ByVal v_Shape As BELSAZO.Shape.Mesh)
        End Sub

        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize(m_Instance, m_Shape)
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                'Risorse gestite

            End If
            'Risorse non gestite

            'Richiamo il Dispose della base
            MyBase.Dispose(disposing)
            'Setto la variabile disposed
            m_Disposed = True
        End Sub

        Public Overrides Sub Precalc(ByVal RTParameters As Scene.RT_Parameters)

            ' Picks the largest transformed size, and on ties the later axis wins. For example,
            ' sizes (2, 5, 3) give 5, and (4, 4, 1) give Y's 4.
            If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Y Then
                If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Z Then
                    m_MaxSectionObject = m_Instance.TransformedSize.X
                Else
                    m_MaxSectionObject = m_Instance.TransformedSize.Z
                End If
            Else
                If m_Instance.TransformedSize.Y > m_Instance.TransformedSize.Z Then
                    m_MaxSectionObject = m_Instance.TransformedSize.Y
                Else
                    m_MaxSectionObject = m_Instance.TransformedSize.Z
                End If
            End If


            Dim v_Shape As Shape.Mesh = CType(m_Shape, BELSAZO.Shape.Mesh)

            ' Transforms all eight corners of the native bound into a fresh box. A rotated
            ' instance therefore still gets an axis-aligned world box that encloses it.
            Dim trMatrix As Matrix4 = m_Instance.TransformMatrix
            Dim v_BoundWorld As BoundingBox = BoundingBox.Default
            With v_Shape.BoundNative
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMax, .YMax, .ZMax)))
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMax, .YMax, .ZMin)))
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMin, .YMax, .ZMin)))
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMin, .YMax, .ZMax)))

                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMax, .YMin, .ZMax)))
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMax, .YMin, .ZMin)))
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMin, .YMin, .ZMin)))
                v_BoundWorld.AddPoint(trMatrix.VertexMultiply(New Point3D(.XMin, .YMin, .ZMax)))
            End With
            ' Pads the box by a fraction of the largest size before storing it on the instance.
            v_BoundWorld.Increment(m_MaxSectionObject * BoundingBox.IncrementTollerance)
            m_Instance.Set_TransformedBoundBox(v_BoundWorld)
            ' The shape's own Precalc runs only after the instance's world box has been set.
            v_Shape.Precalc(RTParameters, m_Instance)


            ' Cleared before the area-light check so that a non-light material leaves no
            ' distribution from an earlier run.
            m_areaDistr = Nothing
            m_SurfaceArea = 0

            If m_Instance.Material IsNot Nothing Then
                If m_Instance.Material.isAreaLight = True Then

                    ' One entry per polygon, in GetArrayPoly3Edge order, computed from the native
                    ' vertices together with the instance and parameters.
                    Dim poligons As Shape.Mesh.Poly3Edge() = v_Shape.GetArrayPoly3Edge
                    Dim v3dArray As Point3D() = v_Shape.GetArrayVerticesNative

                    Dim pdfList(poligons.Count - 1) As Single

                    For i As Integer = 0 To poligons.Count - 1
                        pdfList(i) = poligons(i).surfaceArea(RTParameters, m_Instance, v3dArray)
                    Next

                    ' SurfaceArea is funcInt multiplied by the polygon count. It equals the summed
                    ' area when funcInt is the mean entry; for example, areas 1, 2 and 3 with
                    ' funcInt 2 give 6.
                    m_areaDistr = New Distribution.Distribution1D(pdfList, poligons.Count)

                    m_SurfaceArea = m_areaDistr.funcInt * poligons.Count

                End If

            End If

        End Sub

    End Class


    ''' <summary>
    ''' Precalc for perfect spheres: caches radius values and a cube bound around the transformed
    ''' position.
    ''' </summary>
    Public Class SpherePerfect
        Inherits BasePrecalc

        ''' <summary>
        ''' Set by Precalc from half the transformed X size, with the inverse and the square kept
        ''' alongside for later use.
        ''' </summary>
        Public InvRadius As Single
        Public RadiusSQR As Single
        Public Radius As Single

        Public Sub New(ByVal v_Instance As BaseInstance, ByVal v_Shape As Primitive.SpherePerfect)
            MyBase.New(v_Instance, v_Shape)
            Initialize(v_Instance, v_Shape)
        End Sub

        Private Sub Initialize(ByVal v_Instance As BaseInstance, ByVal v_Shape As Primitive.SpherePerfect)
        End Sub

        Public Overrides Sub Clear()
            Try
                MyBase.Clear()
                Initialize(m_Instance, m_Shape)
            Catch ex As System.Exception
                Throw New BELSAZO.Exception.Exception(ex)
            End Try
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
                'Risorse gestite 

            End If
            'Risorse non gestite

            'Richiamo il Dispose della base
            MyBase.Dispose(disposing)
            'Setto la variabile disposed
            m_Disposed = True
        End Sub

        Public Overrides Sub Precalc(ByVal RTParameters As Scene.RT_Parameters)
            '******************************************************
            '****************** Costruzione Sfera ******************
            '******************************************************

            Dim temp As Single = m_Instance.TransformedSize.X * 0.5!
            ' Example: a transformed X size of 4 gives Radius 2, InvRadius 0.5 and RadiusSQR 4.
            ' The Y and Z sizes do not affect the radius.
            InvRadius = 1 / temp
            RadiusSQR = temp * temp
            Radius = temp

            If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Y Then
                If m_Instance.TransformedSize.X > m_Instance.TransformedSize.Z Then
                    m_MaxSectionObject = m_Instance.TransformedSize.X
                Else
                    m_MaxSectionObject = m_Instance.TransformedSize.Z
                End If
            Else
                If m_Instance.TransformedSize.Y > m_Instance.TransformedSize.Z Then
                    m_MaxSectionObject = m_Instance.TransformedSize.Y
                Else
                    m_MaxSectionObject = m_Instance.TransformedSize.Z
                End If
            End If
            '*************************************************
            '***********   Quick Calc Bound Sphere   *********
            '*************************************************
            Dim v_BoundWorld As BoundingBox = BoundingBox.Default
            ' The two opposite corners, position plus and minus the radius on every axis, define a
            ' cube that encloses the sphere.
            v_BoundWorld.AddPoint(m_Instance.TransformedPosition.X + temp, m_Instance.TransformedPosition.Y + temp, m_Instance.TransformedPosition.Z + temp)
            v_BoundWorld.AddPoint(m_Instance.TransformedPosition.X - temp, m_Instance.TransformedPosition.Y - temp, m_Instance.TransformedPosition.Z - temp)
            ' The padding uses the largest of the three sizes, although the radius comes only from
            ' X.
            v_BoundWorld.Increment(m_MaxSectionObject * BoundingBox.IncrementTollerance)
            m_Instance.Set_TransformedBoundBox(v_BoundWorld)
        End Sub


    End Class

End Namespace
