' Holds a 3D scene: it owns the instance, camera, light, editor, material, constraint and map
' collections, reads and writes them as XML, and drives ray-traced rendering. Rendering transforms
' and precalculates each eligible object, then builds either a kd-tree or an octree over their
' transformed bounding boxes. After that, RunRendering hands batches of anti-aliasing samples to
' worker threads while the calling thread polls for finished batches, redraws and raises progress
' events. Ray queries go through CheckIntersection; Intersects implements IParentPrimitive and
' maps indices back through m_Primitives, which CreateKdtree fills in the same order as the boxes
' it gives the kd-tree. Settings live in one RT_Parameters object shared by the scene, the engine
' and the workers, and its Rendering flag is the stop signal. Initialize runs at construction and
' on Clear, and Option Compare Text makes the file's string comparisons, such as the "maps"
' element check, case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Xml
Imports System.Threading
Imports System.Drawing.Design.UITypeEditor
Imports System.Windows.Forms.Design


''' <summary>
''' Primitive Scene
''' </summary>
<XML.FileSchema("BELSAZO.XML.Scene")> _
Public NotInheritable Class Scene
    Inherits BELSAZO.Instance.BaseInstance
    Implements IParentPrimitive, Undo.IUndo(Of Scene.UndoAction)

    'Declaration Raytracing

    Private m_OcTreeScreen As Octree.OctreeScene
    ''' <summary>
    ''' Rebuilt by CreateKdtree on every Rendering or HitTestRayTracing while Kdtree is on, and
    ''' disposed by RenderingFinish; CheckIntersection uses it without a null check, so its kd-tree
    ''' branch needs PrecalcScene to have run first.
    ''' </summary>
    Private m_KDTreeScreen As KDTree.KdTreeAccel
    <Browsable(False)> _
    Public ReadOnly Property RTParameters() As Scene.RT_Parameters
        Get
            Return m_RTParameters
        End Get
    End Property
    ''' <summary>
    ''' Created anew by BeforeInitializeRT on every Initialize, so Clear also resets all render
    ''' settings to the defaults set there; the same object goes to shape precalc, the render engine
    ''' and every worker thread.
    ''' </summary>
    Private m_RTParameters As RT_Parameters
    <Browsable(False)> _
    Public ReadOnly Property AniRTParameters() As AniRT_Parameters
        Get
            Return m_AniRTParameters
        End Get
    End Property
    ''' <summary>
    ''' Recreated on every Initialize, like m_RTParameters.
    ''' </summary>
    Private m_AniRTParameters As AniRT_Parameters
    ''' <summary>
    ''' Assigned only in m_ConnRenderEngine_onLinked, BeforeDisposeRT and Initialize; being
    ''' WithEvents, every assignment moves the onRendering subscription to the new engine.
    ''' </summary>
    Private WithEvents m_RenderEngine As Engine.Render.BaseRenderEngine
    ''' <summary>
    ''' In-connection registered under the key RenderEngine; linking it is how the RenderEngine
    ''' property changes the engine.
    ''' </summary>
    Private WithEvents m_ConnRenderEngine As Node.Connection.BaseRenderEngine
    ''' <summary>
    ''' In-connection registered under the key AAEngine; its onLinked handler pushes the linked AA
    ''' engine into the current render engine.
    ''' </summary>
    Private WithEvents m_ConnAAEngine As Node.Connection.BaseAAEngine

    ''' <summary>
    ''' Restituisce il gestore delle animazioni (ogni tot secondo deve essere il massimo rendimento)
    ''' </summary>
    Public ReadOnly Property AniManager() As Animation.AniManager
        Get
            ' Every scene returns the same process-wide animation manager.
            Return Animation.AniModule.g_AniManager
        End Get
    End Property

    ''' <summary>
    ''' Stabilisce il motore di rendering della scena
    ''' </summary>
    <Category("Scene"), DisplayName("Rendering Engine")> _
    Public Property RenderEngine() As Engine.Render.BaseRenderEngine
        Get
            Return m_RenderEngine
        End Get
        Set(ByVal Value As Engine.Render.BaseRenderEngine)

            ' Assigning Nothing installs a fresh RayTracing engine; Initialize relies on this to
            ' give each scene its default engine.
            If Value Is Nothing Then Value = New BELSAZO.Engine.Render.RayTracing

            If Value Is Nothing Then
                m_ConnRenderEngine.LinkedConnection = Nothing
            Else
                ' The engine field is not written here: the scene's connection is linked to the
                ' engine's RenderEngine output, and m_ConnRenderEngine_onLinked takes the engine
                ' from that link.
                m_ConnRenderEngine.LinkedConnection = Value.OutConnections("RenderEngine")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Cancel is ByRef: a handler that sets it makes the polling loop in RunRendering clear
    ''' Rendering and stop launching batches.
    ''' </summary>
    Event onRaytracing(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Percentage As Single, ByRef Cancel As Boolean)
    ''' <summary>
    ''' Raised before and during shape precalc in Rendering with the percent done and the running
    ''' total of mesh octree nodes; a handler setting bCancel ends the render before anything is
    ''' drawn.
    ''' </summary>
    Event onPrecalcRaytracing(ByVal Percentage As Single, ByVal StepDescription As String, ByVal OctreeNodes As Integer, ByRef bCancel As Boolean)
    ''' <summary>
    ''' Raised last by RenderingFinish, after precalc data and trees are released, whether the
    ''' render completed, was cancelled during precalc or failed inside RunRendering.
    ''' </summary>
    Event onEndRaytracing()
    Private m_Threads() As System.Threading.Thread
    ''' <summary>
    ''' Unlinks the engine as the scene goes away and disposes it only when it has no other clients
    ''' and no parent, so an engine shared with other nodes survives; the trees, the environment map
    ''' and both parameter objects go with the scene.
    ''' </summary>
    Private Sub BeforeDisposeRT(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles MyBase.BeforeDispose
        If Not m_RenderEngine Is Nothing Then
            Dim RenderEng As Engine.Render.BaseRenderEngine = m_RenderEngine
            m_ConnRenderEngine.LinkedConnection = Nothing
            If Not RenderEng Is Nothing Then
                If RenderEng.ClientCount = 0 And RenderEng.Parent Is Nothing Then RenderEng.Dispose()
                RenderEng = Nothing
            End If
            m_RenderEngine = Nothing
        End If

        If Not m_OcTreeScreen Is Nothing Then m_OcTreeScreen.Dispose()
        If Not m_KDTreeScreen Is Nothing Then m_KDTreeScreen.Dispose()
        If Not m_EnvironmentMap Is Nothing Then m_EnvironmentMap.Dispose()
        m_RTParameters.Dispose()
        m_AniRTParameters.Dispose()
    End Sub

    ''' <summary>
    ''' Instances given to the kd-tree, at the same indices as the boxes passed to its constructor;
    ''' Intersects turns the tree's indices back into instances through this array, so it must
    ''' always be rebuilt together with the tree.
    ''' </summary>
    Private m_Primitives() As Instance.BaseInstance

    ''' <summary>
    ''' Handles this class's own shadowing BeforeInitialize event, raised at the start of every
    ''' Initialize, so construction and Clear both start from these defaults: white background,
    ''' kd-tree on and octree off, mesh octree depth 8, scene octree depth 6.
    ''' </summary>
    Private Sub BeforeInitializeRT() Handles Me.BeforeInitialize
        m_RTParameters = New Scene.RT_Parameters(Me)
        m_RTParameters.BackGroundColor = New BELSAZO.Color.ColorF(System.Drawing.Color.White)
        m_RTParameters.Octree = False
        m_RTParameters.Octree_Mesh_Depth = 8
        m_RTParameters.Octree_Mesh_MinFoundElements = 15
        m_RTParameters.Octree_Mesh_OctreeR = True
        m_RTParameters.Octree_Scene_Depth = 6
        m_RTParameters.Octree_Scene_MinFoundElements = 6
        m_RTParameters.Octree_Scene_OctreeR = True
        m_RTParameters.Kdtree = True

        m_AniRTParameters = New AniRT_Parameters
        ' Setting RenderSize also resets RenderClipArea to the full frame, here 0 to 443 across
        ' and 0 to 449 down.
        m_RTParameters.RenderSize = New Point2D(444, 450)
    End Sub

    ''' <summary>
    ''' True once RefreshTransformedBoundBox has run; cleared only by onInstanceAdding, so
    ''' WorldRadius and WorldCenter reuse the stored box until an instance is added.
    ''' </summary>
    Private m_PrecalcTransformedBoundBox As Boolean

    ''' <summary>
    ''' Transforms every visible, renderable object into the space of the first camera and
    ''' precalculates its shape, so that the transformed boxes used by RefreshTransformedBoundBox
    ''' are current; with no camera nothing is done.
    ''' </summary>
    Private Sub PrecalcInstances()
        Dim objCamera As Instance.BaseCamera
        If Cameras.Count <> 0 Then
            ' The camera collection is indexed from 1, so this is its first camera.
            objCamera = Cameras(1)
            For Each objPrim As Instance.BaseInstance In m_colObject
                If objPrim.Visible = True AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True Then
                    objPrim.Transform(objCamera)
                    If Not objPrim.PrecalcShape Is Nothing Then objPrim.PrecalcShape.Precalc(m_RTParameters)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Half the diagonal of the scene's transformed bounding box: for a box size of 2, 2 and 1 the
    ''' diagonal is 3 and the radius 1.5. The box is recomputed first only when
    ''' m_PrecalcTransformedBoundBox is False.
    ''' </summary>
    Public ReadOnly Property WorldRadius() As Single
        Get
            Dim BoxSize As Point3D
            Dim Radius As Single
            If m_PrecalcTransformedBoundBox = False Then
                ' Octree and Kdtree are switched off while shapes are precalculated and restored
                ' in Finally, so the caller's settings come back even when precalc throws.
                Dim bOctree As Boolean = m_RTParameters.Octree
                Dim bKdtree As Boolean = m_RTParameters.Kdtree
                Try
                    m_RTParameters.Octree = False
                    m_RTParameters.Kdtree = False
                    PrecalcInstances()
                    RefreshTransformedBoundBox()
                Catch ex As System.Exception
                    Throw ex
                Finally
                    m_RTParameters.Octree = bOctree
                    m_RTParameters.Kdtree = bKdtree
                End Try
            End If
            BoxSize = TransformedBoundBox.Size()
            Radius = CSng(Math.Sqrt(BoxSize.X * BoxSize.X + BoxSize.Y * BoxSize.Y + BoxSize.Z * BoxSize.Z)) / 2
            ' A zero radius, where every box extent is zero, falls back to BoundingBox.MaxSize.
            If Radius = 0 Then Radius = BoundingBox.MaxSize
            Return Radius
        End Get
    End Property

    ''' <summary>
    ''' Midpoint of the transformed bounding box, recomputed under the same condition as
    ''' WorldRadius: a box from (0,0,0) to (4,2,6) gives (2,1,3).
    ''' </summary>
    Public ReadOnly Property WorldCenter() As Point3D
        Get
            Dim PMax As Point3D
            If m_PrecalcTransformedBoundBox = False Then
                Dim bOctree As Boolean = m_RTParameters.Octree
                Dim bKdtree As Boolean = m_RTParameters.Kdtree
                Try
                    m_RTParameters.Octree = False
                    m_RTParameters.Kdtree = False
                    PrecalcInstances()
                    RefreshTransformedBoundBox()
                Catch ex As System.Exception
                    Throw ex
                Finally
                    m_RTParameters.Octree = bOctree
                    m_RTParameters.Kdtree = bKdtree
                End Try
            End If
            Dim PMin As New Point3D(TransformedBoundBox.XMin, TransformedBoundBox.YMin, TransformedBoundBox.ZMin)
            PMax = New Point3D(TransformedBoundBox.XMax, TransformedBoundBox.YMax, TransformedBoundBox.ZMax)
            Return (PMin + PMax) * 0.5!
        End Get
    End Property

    ''' <summary>
    ''' Full ray-traced render into the viewport's buffer. The order matters: transforms are
    ''' refreshed into the viewport camera's space, each eligible shape is precalculated, the scene
    ''' box and acceleration tree are built, the buffer is reset, and only then RunRendering draws.
    ''' A failure before drawing clears Rendering and is rethrown wrapped in the library's
    ''' exception; once drawing starts, RenderingFinish runs whatever happens.
    ''' </summary>
    <System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, Synchronization:=True, ExternalThreading:=True)> _
    Public Sub Rendering(ByVal v_Viewport As Viewport)
        Dim OctreeNodes As Integer = 0
        Dim objCamera As Instance.BaseCamera
        Dim objMesh As BELSAZO.Shape.Mesh
        Dim bCancel As Boolean = False
        Dim Clip As ClipArea
        Dim TotInstances, CountInstances As Integer
        Dim StepDescription As String

        Try
            ' Forces a full collection and waits for finalizers before the precalc starts
            ' allocating its structures.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            ' Both a missing viewport and a viewport without an image are rejected before any
            ' render state changes.
            If v_Viewport Is Nothing Then Throw New BELSAZO.Exception.ScreenBufferNothingException
            If v_Viewport.Image Is Nothing Then Throw New BELSAZO.Exception.ScreenBufferNothingException

            ' Rendering stays True for the whole render; workers and the polling loop stop drawing
            ' once it turns False.
            m_RTParameters.Rendering = True
            Ray.ResetStatistics()
            m_RTParameters.ViewPort = v_Viewport
            m_RTParameters.ViewPort.Sensor = PixelSensor.Create()
            objCamera = m_RTParameters.ViewPort.Camera
            ' The engines get the lights as an array built from the light collection at this
            ' point.
            m_RTParameters.Lights = BELSAZO.Instance.Light.ToArray(Lights)

            TotInstances = 0
            CountInstances = 0
            ' TotInstances counts exactly the objects the precalc loop below handles, using the
            ' same filter, so its percentage reaches 100 on the last one: 4 eligible objects
            ' report 25, 50, 75 and 100.
            For Each objPrim As Instance.BaseInstance In m_colObject
                If objPrim.Visible = True AndAlso objPrim.Equals(objCamera) = False AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True AndAlso Not objPrim.PrecalcShape Is Nothing Then
                    TotInstances += 1
                End If
            Next

            ' Every visible top-level instance has its hierarchy transform refreshed; renderable
            ' ones are also transformed into the camera's space, while the camera itself is
            ' refreshed but not transformed into itself.
            For Each objPrim As Instance.BaseInstance In CType(m_colMainInstance, Instance.BaseInstances)
                If objPrim.Visible = True Then
                    If objPrim.Equals(objCamera) = False Then
                        If objPrim.CanRender = True Then
                            objPrim.Refresh_Trasform(Nothing)
                            objPrim.Transform(objCamera)
                        End If
                    Else
                        objPrim.Refresh_Trasform(Nothing)
                    End If
                End If
            Next

            ' The step label follows the tree PrecalcScene will build: kd-tree when Kdtree is set,
            ' octree otherwise.
            StepDescription = "Octree"
            If m_RTParameters.Kdtree Then StepDescription = "KDtree"
            RaiseEvent onPrecalcRaytracing(0, StepDescription, OctreeNodes, bCancel)

            For Each objPrim As Instance.BaseInstance In m_colObject
                If objPrim.Visible = True AndAlso objPrim.Equals(objCamera) = False AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True AndAlso Not objPrim.PrecalcShape Is Nothing Then
                    objPrim.PrecalcShape.Precalc(m_RTParameters)
                    objMesh = BELSAZO.Shape.Mesh.MeshShape(objPrim)
                    ' Only mesh shapes add to the node count reported with the progress.
                    If Not objMesh Is Nothing Then OctreeNodes += objMesh.Octree.NodesCount
                    CountInstances += 1
                    RaiseEvent onPrecalcRaytracing(CSng(CountInstances) / CSng(TotInstances) * 100, StepDescription, OctreeNodes, bCancel)
                    ' A cancel from a precalc handler ends the render here, before the buffer
                    ' reset and RunRendering.
                    If bCancel Then
                        RenderingFinish(objCamera)
                        Return
                    End If
                End If
            Next

            RaiseEvent onPrecalcRaytracing(100, StepDescription, OctreeNodes, bCancel)

            ' The viewport size is refreshed before PrecalcScene builds the scene box and the
            ' kd-tree or octree over the precalculated objects.
            m_RTParameters.ViewPort.RefreshSize()
            PrecalcScene(objCamera, RTParameters)
        Catch ex As System.Exception
            m_RTParameters.Rendering = False
            Throw New BELSAZO.Exception.Exception(ex)
        End Try

        Clip = m_RTParameters.ViewPort.ClipArea
        Clip.Right -= 1
        Clip.Down -= 1
        ' The multichannel buffer is cleared to the background colour at the viewport's current
        ' size before any sample is drawn, so pixels no sample reaches keep that colour.
        m_RTParameters.ViewPort.Multichannel.ResetBuffer(New System.Drawing.Size(m_RTParameters.ViewPort.Width, m_RTParameters.ViewPort.Height), m_RTParameters.BackGroundColor, m_RTParameters.ViewPort.Buffer)
        If m_RTParameters.StartY >= 0 And m_RTParameters.StartY <= Clip.Down Then Clip.Top = m_RTParameters.StartY

        ' Module-wide kd-tree counters are zeroed per render; RT_Parameters exposes them as
        ' kdtree_just_checked_poly, kdtree_check_poly and kdtree_displacement_check_tmin.
        g_kdtree_just_checked_poly = 0
        g_kdtree_check_poly = 0
        g_kdtree_displacement_check_tmin = 0

        Try
            RunRendering(m_RTParameters, bCancel)
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        Finally
            ' In Finally the last samples are shown and RenderingFinish clears Rendering, releases
            ' precalc data and trees and raises onEndRaytracing, even when RunRendering throws.
            m_RTParameters.ViewPort.Multichannel.ReDraw()
            RenderingFinish(m_RTParameters.ViewPort.Camera)
        End Try
    End Sub

    ''' <summary>
    ''' Lets code that holds only the parameters, as RunRendering does through v_RTParameters.Scene,
    ''' raise this scene's precalc event.
    ''' </summary>
    Public Sub PrecalcRaytracing(ByVal Percentage As Single, ByVal StepDescription As String, ByVal OctreeNodes As Integer, ByRef bCancel As Boolean)
        RaiseEvent onPrecalcRaytracing(Percentage, StepDescription, OctreeNodes, bCancel)
    End Sub

    ''' <summary>
    ''' Drives the render engine after its Precalc. An engine taking the new Metropolis path renders
    ''' everything in one call; otherwise batches from getNextSamples are rendered by up to
    ''' NumThreads worker threads while this thread polls. The loop runs until no batch is pending
    ''' and no slot is free, which comes once getNextSamples returns an empty batch or Rendering has
    ''' been cleared and running batches drain.
    ''' </summary>
    Public Sub RunRendering(ByVal v_RTParameters As Scene.RT_Parameters, ByRef bCancel As Boolean)
        v_RTParameters.RenderEngine.Precalc(v_RTParameters)
        v_RTParameters.Scene.PrecalcRaytracing(-1, "", -1, bCancel)

        Dim swDoEvents As System.Diagnostics.Stopwatch
        Dim NumThreads, RenderMode As Integer
        Dim colData As List(Of PassaDatiRT)
        Dim SampleIndex, FreeThreads As Integer

        If TypeOf v_RTParameters.RenderEngine Is Engine.Render.IMetropolis AndAlso CType(v_RTParameters.RenderEngine, Engine.Render.IMetropolis).NewMetropolis Then
            v_RTParameters.RenderEngine.RenderSamples(0, v_RTParameters, Nothing, Nothing)
            Return
        End If

        ' The stopwatch paces Application.DoEvents to about every 500 ms, so the window keeps
        ' handling messages while this thread spins in the loop.
        swDoEvents = New System.Diagnostics.Stopwatch
        swDoEvents.Start()
        ' With the default ServerPropType on an 8-processor machine this is 8: half the
        ' processors, times two.
        NumThreads = v_RTParameters.ServerProperties.NumThreads
        ' RenderMode 0 starts a thread per batch; 1 would render each batch on this thread before
        ' asking for the next. It is fixed at 0 here.
        RenderMode = 0
        colData = New List(Of PassaDatiRT)
        SampleIndex = 0
        FreeThreads = NumThreads

        ' Each pass handles at most one finished batch, then launches FreeThreads new ones. With
        ' NumThreads 4 and four batches running, when one is Done the list still holds 4, so
        ' FreeThreads becomes 4 - 3 = 1 and one new batch takes its place.
        While colData.Count > 0 Or FreeThreads > 0
            For Each objData As PassaDatiRT In colData
                If objData.Done Then
                    ' While still rendering, the finished batch is shown and progress is the
                    ' engine's SampleIndex over SampleNumber: 30 of 120 reports 25 percent.
                    If v_RTParameters.Rendering Then
                        v_RTParameters.ViewPort.Multichannel.ReDraw()
                        RaiseEvent onRaytracing(v_RTParameters, CSng(v_RTParameters.RenderEngine.SampleIndex / v_RTParameters.RenderEngine.SampleNumber * 100), bCancel)
                        ' A cancel from a handler clears Rendering, so workers still running skip
                        ' drawing and no new slots open.
                        If bCancel Then
                            v_RTParameters.Rendering = False
                        Else
                            FreeThreads = NumThreads - (colData.Count - 1)
                        End If
                    Else
                        ' Rendering was already cleared, by StopRendering or an earlier cancel:
                        ' the batch is dropped and the cancel is passed back to the caller through
                        ' bCancel.
                        bCancel = True
                    End If
                    ' Exit For right after Remove is required: changing the list inside For Each
                    ' would make the enumerator throw on its next step.
                    colData.Remove(objData)
                    Exit For
                End If
            Next

            ' Each new batch takes the next SampleIndex, starting from 1, which getNextSamples
            ' receives and the batch keeps as its Index.
            If FreeThreads > 0 Then
                For i As Integer = 1 To FreeThreads
                    SampleIndex += 1
                    Dim Samples(-1) As Engine.AA.Sample
                    ' getNextSamples is serialised on the AA engine object; other code fetching
                    ' samples must lock the same object.
                    Monitor.Enter(v_RTParameters.RenderEngine.AAEngine)
                    Try
                        Samples = v_RTParameters.RenderEngine.getNextSamples(SampleIndex, v_RTParameters)
                    Finally
                        Monitor.Exit(v_RTParameters.RenderEngine.AAEngine)
                    End Try
                    ' An empty batch means there is nothing left: no job is added, and once the
                    ' running batches finish the loop ends.
                    If Samples.Count > 0 Then
                        colData.Add(New PassaDatiRT(v_RTParameters, Samples, SampleIndex))
                        If RenderMode = 1 Then
                            ParallelRow(colData(colData.Count - 1))
                        ElseIf RenderMode = 0 Then
                            ' The batch itself is the thread argument, so ParallelRow reads its
                            ' samples and index and sets its Done flag.
                            colData(colData.Count - 1).Thread = New System.Threading.Thread(New ParameterizedThreadStart(AddressOf ParallelRow))
                            colData(colData.Count - 1).Thread.Start(colData(colData.Count - 1))
                        End If
                    End If
                Next
                ' The free slots were just filled or found nothing to do; only a finished batch
                ' opens new ones.
                FreeThreads = 0
            End If

            If swDoEvents.ElapsedMilliseconds >= 500 Then
                swDoEvents.Restart()
                ' Application.DoEvents lets UI handlers run on this thread, including ones that
                ' call StopRendering.
                Application.DoEvents()
            End If
        End While
    End Sub

    ''' <summary>
    ''' Only clears Rendering; the loop in RunRendering notices it at the next finished batch and
    ''' then drains the batches still running.
    ''' </summary>
    Public Sub StopRendering()
        m_RTParameters.Rendering = False
    End Sub

    ''' <summary>
    ''' Ends a render: clears Rendering, releases the precalc data of each eligible top-level
    ''' instance, disposes both acceleration trees and forces a collection before raising
    ''' onEndRaytracing.
    ''' </summary>
    Private Sub RenderingFinish(ByVal objCamera As Instance.BaseCamera)
        m_RTParameters.Rendering = False

        For Each objPrim As Instance.BaseInstance In m_colMainInstance
            If objPrim.Visible = True AndAlso objPrim.Equals(objCamera) = False AndAlso objPrim.CanRender = True AndAlso Not objPrim.PrecalcShape Is Nothing Then
                objPrim.PrecalcShape.Clear()
            End If
        Next

        ' The tree fields keep their references after Dispose; CreateOctree and CreateKdtree
        ' replace them on the next render.
        If Not m_OcTreeScreen Is Nothing Then m_OcTreeScreen.Dispose()
        If Not m_KDTreeScreen Is Nothing Then m_KDTreeScreen.Dispose()

        GC.Collect()
        GC.WaitForPendingFinalizers()

        RaiseEvent onEndRaytracing()
    End Sub

    ''' <summary>
    ''' Worker body for one batch: renders its samples, then, if Rendering is still True, draws them
    ''' under a lock on the viewport's Multichannel so batches finishing together never write the
    ''' buffer at the same time.
    ''' </summary>
    <System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, Synchronization:=True, ExternalThreading:=True)> _
    Private Sub ParallelRow(ByVal data As Object)
        Dim v_RTParameters As RT_Parameters
        Dim objData As PassaDatiRT = CType(data, PassaDatiRT)
        v_RTParameters = objData.RTParameters
        Dim SamplesAA(-1) As Engine.AA.Sample
        ' Thread abort and interrupt exceptions are swallowed so a stopped worker still reaches
        ' Finally quietly.
        Try
            v_RTParameters.RenderEngine.RenderSamples(objData.Index, v_RTParameters, objData.Samples, SamplesAA)
            If v_RTParameters.Rendering Then
                Monitor.Enter(v_RTParameters.ViewPort.Multichannel)
                Try
                    v_RTParameters.RenderEngine.DrawSamples(v_RTParameters, objData.Samples, SamplesAA)
                Finally
                    Monitor.Exit(v_RTParameters.ViewPort.Multichannel)
                End Try
            End If
        Catch ex As ThreadAbortException
        Catch ex As ThreadInterruptedException
        Finally
            ' Done is set in Finally, after the sample arrays are released, so the polling loop
            ' frees this batch's slot even when rendering throws; without it the loop would wait
            ' forever.
            ReDim objData.Samples(-1)
            objData.Samples = Nothing
            ReDim SamplesAA(-1)
            SamplesAA = Nothing
            objData.Done = True
        End Try
    End Sub

    ''' <summary>
    ''' Forwards the engine's own progress as onRaytracing; Cancel passes through by reference so a
    ''' handler can stop the engine.
    ''' </summary>
    Private Sub m_RenderEngine_onRendering(ByVal v_RTParameters As Scene.RT_Parameters, ByVal Percentage As Single, ByRef Cancel As Boolean) Handles m_RenderEngine.onRendering
        RaiseEvent onRaytracing(v_RTParameters, Percentage, Cancel)
    End Sub

    ''' <summary>
    ''' Picks what lies under a viewport point: builds a primary ray through X, Y from the viewport
    ''' camera, precalculates eligible shapes and rebuilds the scene tree as Rendering does, then
    ''' returns the closest hit. A miss comes back with Distance equal to RT_MaxLenght.
    ''' </summary>
    Public Function HitTestRayTracing(ByVal v_Viewport As Viewport, ByVal X As Single, ByVal Y As Single) As IntersectionPoint
        Dim Direction As Point3D = Nothing
        Dim Origin As Point3D = Nothing
        v_Viewport.Camera.RT_GetPerspectiveRay(X, Y, Direction, Origin)
        Direction.Normalize()
        Dim RTRay As New Ray(Origin, Direction, Ray.RayType.Screen)

        m_RTParameters.ViewPort = v_Viewport

        For Each objPrim As Instance.BaseInstance In m_colObject
            If objPrim.Visible = True AndAlso objPrim.Equals(v_Viewport.Camera) = False AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True AndAlso Not objPrim.PrecalcShape Is Nothing Then
                objPrim.PrecalcShape.Precalc(m_RTParameters)
            End If
        Next

        m_RTParameters.ViewPort.RefreshSize()
        PrecalcScene(v_Viewport.Camera, RTParameters)
        Return CheckIntersection(RTRay)
    End Function

    ''' <summary>
    ''' Closest hit of a ray against the scene, through the kd-tree when Kdtree is set, else the
    ''' octree when Octree is set, else every visible renderable object. The result starts at
    ''' Distance RT_MaxLenght, which therefore means no hit; the tree matching the flag must already
    ''' be built by PrecalcScene.
    ''' </summary>
    Public Function CheckIntersection(ByVal RTRay As Ray) As IntersectionPoint
        Dim IntPoint As IntersectionPoint = Nothing
        Dim IntClosestPoint As IntersectionPoint = Nothing
        IntClosestPoint.Distance = RT_MaxLenght
        Dim colInstances As List(Of Instance.BaseInstance)
        Dim objPrim As Instance.BaseInstance
        Dim PrevHashCode, HashCode As Integer
        Dim bTrasparent As Boolean

        If RTParameters.Kdtree Then
            ' Each ray starts a fresh checked dictionary, which Intersects uses to test an
            ' instance once even when it sits in several kd-tree leaves.
            IntClosestPoint.IntersectionCount = 0
            IntClosestPoint.RTParameters = RTParameters
            IntClosestPoint.t = RT_MaxLenght
            IntClosestPoint.Distance = RT_MaxLenght
            IntClosestPoint.checked = New Dictionary(Of Integer, Integer)
            m_KDTreeScreen.Intersect(RTRay, IntClosestPoint)
        ElseIf m_RTParameters.Octree Then
            ' The octree returns an instance once for each node the ray crosses that holds it;
            ' sorting by hash code puts repeats of one instance side by side so the loop tests it
            ' once.
            colInstances = m_OcTreeScreen.Traversal(RTRay)
            Dim LastIndex As Integer = colInstances.Count - 1
            colInstances.Sort(New Comparison(Of Instance.BaseInstance)(AddressOf CompareBaseInstance))
            PrevHashCode = 0
            HashCode = 0
            For i As Integer = 0 To LastIndex
                objPrim = colInstances(i)
                HashCode = objPrim.GetHashCode
                If PrevHashCode = HashCode Then
                    PrevHashCode = HashCode
                Else
                    PrevHashCode = HashCode
                    IntPoint = objPrim.Intersect(RTRay, m_RTParameters)
                    ' A hit counts only if it is closer than the best so far and nearer than
                    ' RT_MaxLenght.
                    If IntPoint.Distance < IntClosestPoint.Distance And IntPoint.Distance < RT_MaxLenght Then
                        IntClosestPoint = IntPoint
                        ' A hit whose shape did not name its instance gets the instance just
                        ' tested.
                        If IntPoint.Instance Is Nothing Then IntClosestPoint.Instance = objPrim
                        ' A hit within the ray's ShadowCheckLength on a material that is not
                        ' transparent, or with no material at all, ends the search early; a
                        ' transparent one lets it go on.
                        If IntPoint.Distance <= RTRay.ShadowCheckLength Then
                            bTrasparent = False
                            If Not objPrim.Material Is Nothing Then bTrasparent = objPrim.Material.Trasparent
                            If Not bTrasparent Then Exit For
                        End If
                    End If
                End If
            Next
        Else
            ' Without an accelerator every visible object with a shape is tested and the closest
            ' kept; this branch has no early exit.
            For Each objInst As Instance.BaseInstance In m_colObject
                If objInst.Visible = True AndAlso Not objInst.Shape Is Nothing AndAlso objInst.CanRender = True AndAlso objInst.CanRenderScanline = True Then
                    IntPoint = objInst.Intersect(RTRay, m_RTParameters)
                    If IntPoint.Distance < IntClosestPoint.Distance And IntPoint.Distance < RT_MaxLenght Then
                        IntClosestPoint = IntPoint
                        If IntPoint.Instance Is Nothing Then IntClosestPoint.Instance = objInst
                    End If
                End If
            Next
        End If

        Return IntClosestPoint
    End Function

    ''' <summary>
    ''' Orders by hash code only to group duplicates; the order says nothing about distance along
    ''' the ray.
    ''' </summary>
    Private Function CompareBaseInstance(ByVal x As Instance.BaseInstance, ByVal y As Instance.BaseInstance) As Integer
        Return x.GetHashCode.CompareTo(y.GetHashCode)
    End Function

    ''' <summary>
    ''' True when CheckIntersection found a hit, that is when its Distance is below RT_MaxLenght;
    ''' isect receives the result either way.
    ''' </summary>
    Public Overloads Function Intersect(ByVal RTRay As Ray, ByRef isect As IntersectionPoint) As Boolean
        isect = CheckIntersection(RTRay)
        Return isect.Distance < RT_MaxLenght
    End Function

    ''' <summary>
    ''' Unions the transformed boxes of visible, renderable objects with a shape by adding each
    ''' box's max and min corners to a box that starts from its default value, stores it as the
    ''' scene's transformed box and marks it current.
    ''' </summary>
    Private Sub RefreshTransformedBoundBox()
        Dim BBox As BoundingBox = Nothing
        For Each objPrim As Instance.BaseInstance In m_colObject
            If objPrim.Visible = True AndAlso Not objPrim.Shape Is Nothing AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True Then
                BBox.AddPoint(objPrim.TransformedBoundBox.XMax, objPrim.TransformedBoundBox.YMax, objPrim.TransformedBoundBox.ZMax)
                BBox.AddPoint(objPrim.TransformedBoundBox.XMin, objPrim.TransformedBoundBox.YMin, objPrim.TransformedBoundBox.ZMin)
            End If
        Next
        Set_TransformedBoundBox(BBox)
        m_PrecalcTransformedBoundBox = True
    End Sub

    ''' <summary>
    ''' The box comes first because CreateOctree uses it as the root. Exactly one tree is built: the
    ''' kd-tree when Kdtree is set, the octree otherwise, even with Octree off.
    ''' </summary>
    Private Sub PrecalcScene(ByVal objCamera As Instance.BaseCamera, ByVal RTParameters As Scene.RT_Parameters)
        RefreshTransformedBoundBox()
        If RTParameters.Kdtree Then CreateKdtree(objCamera, RTParameters)
        If Not RTParameters.Kdtree Then CreateOctree(objCamera, RTParameters)
    End Sub

    ''' <summary>
    ''' Replaces the scene octree with one rooted at TransformedBoundBox and set up from the
    ''' scene-level depth, minimum-elements and OctreeR settings, inserts each eligible object with
    ''' its transformed box, then calls Release once all are in.
    ''' </summary>
    Private Sub CreateOctree(ByVal objCamera As Instance.BaseCamera, ByVal RTParameters As Scene.RT_Parameters)
        If Not m_OcTreeScreen Is Nothing Then m_OcTreeScreen.Dispose()
        m_OcTreeScreen = New Octree.OctreeScene
        m_OcTreeScreen.MaxDepth = RTParameters.Octree_Scene_Depth
        m_OcTreeScreen.MinFindElements = RTParameters.Octree_Scene_MinFoundElements
        m_OcTreeScreen.OctreeR = RTParameters.Octree_Scene_OctreeR
        m_OcTreeScreen.ResetRoot(TransformedBoundBox)

        For Each objPrim As Instance.BaseInstance In m_colObject
            If objPrim.Visible = True AndAlso Not objPrim.Shape Is Nothing AndAlso objPrim.Equals(objCamera) = False AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True Then
                m_OcTreeScreen.Add(objPrim, objPrim.TransformedBoundBox)
            End If
        Next

        m_OcTreeScreen.Release()
    End Sub

    ''' <summary>
    ''' IParentPrimitive callback: tests the instances at the given indices of m_Primitives and
    ''' merges any closer hit into IntClosestPoint, returning True only if this call improved it.
    ''' IntClosestPoint.checked must be set, as CheckIntersection does, and carries the instances
    ''' already tested for this ray.
    ''' </summary>
    Public Function Intersects(ByRef Indices() As Integer, ByVal v_RTRay As Ray, ByRef IntClosestPoint As IntersectionPoint) As Boolean Implements IParentPrimitive.Intersects
        Dim Index As Integer
        Dim IntPoint As IntersectionPoint = Nothing
        Dim bIntersect As Boolean = False
        Dim LastIndex As Integer = Indices.Count - 1
        Dim objPrim As Instance.BaseInstance
        Dim PrevIntersection As Point3D = IntClosestPoint.P
        Dim PrevDistance As Single = IntClosestPoint.Distance

        For i As Integer = 0 To LastIndex
            Index = Indices(i)
            ' An index already in checked was tested in another leaf and is skipped; otherwise it
            ' is recorded before the test.
            If Not (IntClosestPoint.checked.Count > 0 And IntClosestPoint.checked.ContainsKey(Index)) Then
                IntClosestPoint.checked.Add(Index, Index)
                objPrim = m_Primitives(Index)
                ' The ray carries the best hit point and distance so far into the shape's own
                ' intersection test; both follow each closer hit.
                v_RTRay.PrevIntersection = PrevIntersection
                v_RTRay.PrevIntersectDistance = PrevDistance
                IntPoint = objPrim.Shape.Get_IntersectRay(objPrim, v_RTRay, m_RTParameters)
                If IntPoint.Distance < IntClosestPoint.Distance And IntPoint.Distance < RT_MaxLenght Then
                    bIntersect = True
                    IntClosestPoint.Distance = IntPoint.Distance
                    PrevDistance = IntPoint.Distance
                    PrevIntersection = IntPoint.P
                    IntClosestPoint.t = IntPoint.t
                    IntClosestPoint.N = IntPoint.N
                    IntClosestPoint.P = IntPoint.P
                    IntClosestPoint.IntersectionCount = IntPoint.IntersectionCount
                    IntClosestPoint.SubIndex = IntPoint.SubIndex
                    IntClosestPoint.UV = IntPoint.UV
                    ' Instance and Shape come from the primitive just tested, not from IntPoint.
                    IntClosestPoint.Instance = objPrim
                    IntClosestPoint.Shape = objPrim.Shape
                    ' Same early exit as in CheckIntersection: a hit within ShadowCheckLength on
                    ' an opaque or material-less instance stops testing the remaining indices.
                    If IntPoint.Distance <= v_RTRay.ShadowCheckLength Then
                        Dim bTrasparent As Boolean = False
                        If Not objPrim.Material Is Nothing Then bTrasparent = objPrim.Material.Trasparent
                        If Not bTrasparent Then Exit For
                    End If
                End If
            End If
        Next

        Return bIntersect
    End Function

    ''' <summary>
    ''' Collects eligible objects and their transformed boxes into parallel arrays, stores the
    ''' instances in m_Primitives and builds a new kd-tree over the boxes, passing Me as the
    ''' IParentPrimitive.
    ''' </summary>
    Private Sub CreateKdtree(ByVal objCamera As Instance.BaseCamera, ByVal RTParameters As Scene.RT_Parameters)
        Dim LastIndex As Integer = -1
        Dim BBox As BoundingBox
        Dim arBBox() As BoundingBox
        Dim arPrimitives(-1) As Instance.BaseInstance
        ReDim arBBox(-1)
        Dim IsectCost, TraversalCost As Integer
        Dim EmptyBonus As Single
        Dim MaxPrims, MaxDepth As Integer

        For Each objPrim As Instance.BaseInstance In m_colObject
            If objPrim.Visible = True AndAlso Not objPrim.Shape Is Nothing AndAlso objPrim.Equals(objCamera) = False AndAlso objPrim.CanRender = True AndAlso objPrim.CanRenderScanline = True Then
                BBox = objPrim.TransformedBoundBox
                LastIndex += 1
                ' When full, the arrays grow to upper bound LastIndex * 2: their lengths go 0, 1,
                ' 3, 7, 15 as the 1st, 2nd, 4th and 8th items arrive.
                If arBBox.Length < LastIndex + 1 Then
                    ReDim Preserve arBBox(LastIndex * 2)
                    ReDim Preserve arPrimitives(LastIndex * 2)
                End If
                arBBox(LastIndex) = BBox
                arPrimitives(LastIndex) = objPrim
            End If
        Next

        ' Trimmed to the real count; with no eligible object, ReDim Preserve to -1 leaves both
        ' arrays empty.
        ReDim Preserve arBBox(LastIndex)
        ReDim Preserve arPrimitives(LastIndex)
        m_Primitives = arPrimitives

        ' Build settings handed to KdTreeAccel: intersection cost 80, traversal cost 1, empty
        ' bonus 0.5, MaxPrims 1 and MaxDepth -1.
        IsectCost = 80
        TraversalCost = 1
        EmptyBonus = 0.5
        MaxPrims = 1
        MaxDepth = -1

        If Not m_KDTreeScreen Is Nothing Then m_KDTreeScreen.Dispose()
        m_KDTreeScreen = New KDTree.KdTreeAccel(Me, arBBox, IsectCost, TraversalCost, EmptyBonus, MaxPrims, MaxDepth)
    End Sub

    ''' <summary>
    ''' Metodo per ottenere la schematura del file
    ''' </summary>
    Public Overrides Function SetFileTypeSchema() As XML.FileType
        ' The scene's file type pairs its schema with the shared BELSAZO.XML schema, both loaded
        ' through the Schemas resource manager.
        Dim sSchemas As New XML.SchemaType("BELSAZO.XML.Scene", "Schemas/BELSAZO.XML.Scene.xsd", BELSAZO.Resources.Schemas.ResourceManager)
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.XML", "Schemas/BELSAZO.XML.xsd", BELSAZO.Resources.Schemas.ResourceManager))

        Return New XML.FileType(sSchemas, "BELSAZO.Scene")
    End Function

    Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of BELSAZO.XML.SchemaType))
        ' Registers one schema per readable scene file version, from 2.8 down to 2.2, each with
        ' the same six inner schemas and the scn prefix; versions 2.3 and 2.2 are given no
        ' resource manager, unlike 2.4 and later.
        Dim sSchemas As New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.8.xsd", Resources.Schemas.ResourceManager, 2.8, "scn")

        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager))

        Schemas.Add(sSchemas)

        sSchemas = New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.7.xsd", Resources.Schemas.ResourceManager, 2.7, "scn")
        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager))

        Schemas.Add(sSchemas)

        sSchemas = New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.6.xsd", Resources.Schemas.ResourceManager, 2.6, "scn")
        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager))

        Schemas.Add(sSchemas)

        sSchemas = New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.5.xsd", Resources.Schemas.ResourceManager, 2.5, "scn")
        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager))

        Schemas.Add(sSchemas)

        sSchemas = New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.4.xsd", Resources.Schemas.ResourceManager, 2.4, "scn")
        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", Resources.Schemas.ResourceManager))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Resources.Schemas.ResourceManager, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd", Resources.Schemas.ResourceManager))

        Schemas.Add(sSchemas)

        sSchemas = New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.3.xsd", Nothing, 2.3, "scn")
        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd"))

        Schemas.Add(sSchemas)

        sSchemas = New XML.SchemaType("BELSAZO.Scene", "Schemas/BELSAZO.Scene.v2.2.xsd", Nothing, 2.2, "scn")
        'Schemature interne
        sSchemas.InnerSchemas = New List(Of XML.SchemaType)
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Instance", "Schemas/BELSAZO.Node.Connection.Instance.v1.0.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd"))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", Nothing, 2))
        sSchemas.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Engine", "Schemas/BELSAZO.Node.Connection.Engine.v1.0.xsd"))

        Schemas.Add(sSchemas)

    End Sub

    Public Overrides Sub GetClasses(ByVal v_colClass As Collection)
        ' Guarded by the scene's hash code in the collection, so a scene reached twice adds its
        ' classes once; the maps add theirs after the base.
        If Not v_colClass.Contains(GetHashCode) Then
            MyBase.GetClasses(v_colClass)

            For Each objMap As Map.BaseMap In Me.m_colMap
                objMap.GetClasses(v_colClass)
            Next

        End If
    End Sub

    Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String, ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String, ByVal v_XSITypeValue As String, ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)
        ' With no namespace given the scene is written as a generic node element, tag node in
        ' BELSAZO.Node.BaseNode with prefix bn and xsi type nt:scene; a caller passing a namespace
        ' keeps its own tag.
        If v_MainElementNS = "" Then
            MyBase.SetWriterMainTag("node", "bn", "BELSAZO.Node.BaseNode", "nt:scene", "nt", True)
        Else
            MyBase.SetWriterMainTag(v_MainElementTag, v_MainElementPrefix, v_MainElementNS, v_XSITypeValue, v_XSITypePrefix, v_MainElementWriteClass)
        End If
    End Sub

    Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
        MyBase.WriteXml_NextSibling(writer)

        ' After the base siblings, the maps go into a maps element in the BELSAZO.Scene namespace,
        ' typed nt:maps through the XML Schema instance type attribute; ReadXml_NextSibling reads
        ' that element back.
        writer.WriteStartElement("maps", "BELSAZO.Scene")
        writer.WriteAttributeString("type", "http://www.w3.org/2001/XMLSchema-instance", "nt:maps")
        m_colMap.WriteXml(writer)
        'Scritta le texture che vengono lette a parte per problemi di incrocio di connessioni
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' Scrive in uscita le proprietà come attributi
    ''' </summary>
    ''' <param name="Attributes">Attributi XML</param>
    Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        Attributes.Add(New XML.Attribute("name", m_Name))
        Attributes.Add(New XML.Attribute("backgroundcolor", m_RTParameters.BackGroundColor.ToString))
        Attributes.Add(New XML.Attribute("rendersize", m_RTParameters.RenderSize.ToString))
        ' Written as lower-case true or false, which Boolean.Parse in ReadAttributes accepts.
        Attributes.Add(New XML.Attribute("render_back_surfaces", m_RTParameters.RenderBackSurfaces.ToString(File.FileManager.EngCultureInfo).ToLower))
        ' The clip area is written only when its width or height differs from the render size, so
        ' full-frame scenes omit it.
        If m_RTParameters.RenderClipArea.Width <> m_RTParameters.RenderSize.X Or m_RTParameters.RenderClipArea.Height <> m_RTParameters.RenderSize.Y Then
            Attributes.Add(New XML.Attribute("render_clip_area", m_RTParameters.RenderClipArea.ToString))
        End If
    End Sub

    ''' <summary>Restituisce tutti gli elementi del nodo</summary>
    ''' <param name="NodeList">collezione nodi</param>
    Public Overrides Sub GetNodes(ByVal NodeList As Collection, Optional ByVal bJumpItSelf As Boolean = False)
        MyBase.GetNodes(NodeList, False)
        For Each objMap As Map.BaseMap In Me.m_colMap
            objMap.GetNodes(NodeList, True)
        Next
    End Sub

    ''' <summary>
    ''' Loads a scene file through the base loader with undo pushes locked, then fills in the
    ''' returned scene's material list; the lock is released in Finally even when loading throws.
    ''' </summary>
    Public Function Load(ByVal v_FileName As String) As Scene

        ' Reading is no edit: the values the file sets are not recorded, as the scene's own
        ' transforms cannot be (they are hidden).
        Dim UndoLock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
        Try
            Load = MyBase.Load(v_FileName, True)
            ' Only the materials that objects use are written; the loaded scene lists them again.
            For Each objInstance As Instance.BaseInstance In Load.Objects
                ' The extra parentheses pass the material as a value, so a ByRef parameter of Add
                ' could not replace objInstance.Material; the material's Name goes as the second
                ' argument.
                If objInstance.Material IsNot Nothing AndAlso Not Load.Materials.Contains(objInstance.Material) Then Load.Materials.Add((objInstance.Material), objInstance.Material.Name)
            Next
        Finally
            Undo.UndoModule.g_UndoManager.UnLockPush(UndoLock)
        End Try

    End Function

    Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
        MyBase.SetReaderMainTag(v_MainElementTag)
    End Sub

    Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
        MyBase.ReadXml_NextSibling(LocalName, reader)

        ' Every element name reaches the base class first; only maps is handled here, its subtree
        ' going to the map collection.
        If LocalName = "maps" Then
            Me.m_colMap.ReadXml(reader.ReadSubtree)
        End If
    End Sub

    ''' <summary>
    ''' Legge le proprietà dell'istanza da file come elementi
    ''' Durante la lettura delle connessioni alcune delle connessioni vengono lanciate con valore null. 
    ''' Tali connessioni possono essere risolte solo dopo l'intera lettura del file. 
    ''' </summary>
    ''' <param name="Attributes">Attributi XML</param>
    ''' <remarks>
    ''' Nel caso specifico i link della proprietà MainGroupCamera della classe Scene
    '''</remarks>
    Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        ' Each value is parsed with the Parse of the current value's type, and a missing name
        ' leaves m_Name as it was.
        Dim sValue As String

        sValue = Attributes.Read("name", True)
        If Not sValue Is Nothing Then Me.m_Name = sValue

        If Attributes.Contains("backgroundcolor") = False Then
            sValue = Attributes.Read("backgroundcolor")
            If Not sValue Is Nothing Then Me.m_RTParameters.BackGroundColor = Me.m_RTParameters.BackGroundColor.Parse(sValue)
        End If

        If Attributes.Contains("rendersize") = False Then
            sValue = Attributes.Read("rendersize")
            If Not sValue Is Nothing Then Me.m_RTParameters.RenderSize = Me.m_RTParameters.RenderSize.Parse(sValue)
        End If

        If Attributes.Contains("render_back_surfaces") = False Then
            sValue = Attributes.Read("render_back_surfaces")
            If Not sValue Is Nothing Then Me.m_RTParameters.RenderBackSurfaces = Boolean.Parse(sValue)
        End If

        ' The clip area must be applied after the render size: the RenderSize setter resets it to
        ' the full frame, and the RenderClipArea setter clamps to the size already in place.
        If Attributes.Contains("render_clip_area") = False Then
            sValue = Attributes.Read("render_clip_area")
            If Not sValue Is Nothing Then Me.m_RTParameters.RenderClipArea = Me.m_RTParameters.RenderClipArea.Parse(sValue)
        End If

    End Sub

    ''' <summary>
    ''' Accepts the link only when the linked node is a render engine; a link to any other node
    ''' leaves the current engine in place, and unlinking clears it.
    ''' </summary>
    Private Sub m_ConnRenderEngine_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnRenderEngine.onLinked
        Dim Value As Engine.Render.BaseRenderEngine = Nothing
        If Not Source.LinkedConnection Is Nothing Then
            If Not TypeOf (Source.LinkedConnection.Node) Is Engine.Render.BaseRenderEngine Then Exit Sub
            Value = Source.LinkedConnection.Node
        End If
        If Not m_RenderEngine Is Nothing Then
            If Not m_RenderEngine.Equals(Value) Then
                m_RenderEngine = Nothing
            End If
        End If
        If Not Value Is Nothing Then
            m_RenderEngine = Value
        Else
            m_RenderEngine = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Passes the linked AA engine, or Nothing when unlinked, to the current render engine,
    ''' ignoring a link to a node that is not an AA engine; m_RenderEngine is used without a check,
    ''' so a render engine must be set first.
    ''' </summary>
    Private Sub m_ConnAAEngine_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_ConnAAEngine.onLinked
        Dim Value As Engine.AA.BaseAAEngine = Nothing
        If Not Source.LinkedConnection Is Nothing Then
            If Not TypeOf (Source.LinkedConnection.Node) Is Engine.AA.BaseAAEngine Then Exit Sub
            Value = Source.LinkedConnection.Node
        End If
        m_RenderEngine.AAEngine = Value
    End Sub

    ''' <summary>
    ''' Distance that means no hit: CheckIntersection starts from it and every accepted hit must lie
    ''' below it.
    ''' </summary>
    Public Shared ReadOnly RT_MaxLenght As Single = 10 ^ 14

    ''' <summary>
    ''' This and the next three are typed views of m_colMainInstance taken by GetCollectionByType in
    ''' Initialize: objects, cameras, lights and editors.
    ''' </summary>
    Private WithEvents m_colObject As Instance.BaseInstances
    Private WithEvents m_colCamera As Instance.BaseInstances
    Private WithEvents m_colLight As Instance.BaseInstances
    Private WithEvents m_colEditor As Instance.BaseInstances
    ''' <summary>
    ''' All top-level instances of the scene; disposed and replaced on each Initialize.
    ''' </summary>
    Private WithEvents m_colMainInstance As Instance.Instances
    Private WithEvents m_colMaterial As BELSAZO.Material.Materials
    Private WithEvents m_colConstraint As Constraint.Instances.Constraints
    ''' <summary>
    ''' Holds the Environment colour map made in Initialize and is written under the maps element.
    ''' </summary>
    Protected m_colMap As Map.Maps

    ''' <summary>
    ''' The Environment map added to m_colMap; its onLinked handler shows or hides the environment
    ''' sphere.
    ''' </summary>
    Private WithEvents m_EnvironmentMap As Map.Color
    ''' <summary>
    ''' Editor instance holding the environment sphere, added to the editors under the key
    ''' Environment.
    ''' </summary>
    Private m_EnvironmentObject As EnvEditor

    Public Event onSelection(ByVal Item As Instance.BaseInstance)

    Delegate Sub BeforeInitializeEventHandler()
    ''' <summary>
    ''' Shadows the base event; BeforeInitializeRT handles this one, so it fires at the start of
    ''' every Initialize.
    ''' </summary>
    Public Shadows Event BeforeInitialize As BeforeInitializeEventHandler

    Event InstanceAdding(ByVal Item As Instance.BaseInstance)
    Event onAddMaterial(ByVal Item As BELSAZO.Material.BaseMaterial)
    Event onRemoveMaterial(ByVal Item As BELSAZO.Material.BaseMaterial)

    Public Sub New()
        MyBase.New()
        Initialize()
    End Sub

    ''' <summary>
    ''' v_ImportantEnvMapDetails is stored before Initialize, which passes it to EnvEditor: 0 keeps
    ''' the detail level in the registry, any other value fixes it.
    ''' </summary>
    Public Sub New(ByVal v_ImportantEnvMapDetails As Integer)
        MyBase.New()
        m_ImportantEnvMapDetails = v_ImportantEnvMapDetails
        Initialize()
    End Sub

    ''' <summary>
    ''' Clears the base state, then rebuilds every collection through Initialize, which also resets
    ''' the render settings to their defaults.
    ''' </summary>
    Public Overrides Sub Clear()

        Try
            MyBase.Clear()

            'Reistanzia le collezioni sotto oggetti
            Initialize()

        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the scene's collections, the environment map with its sphere and the engine
    ''' connections, replacing those of a previous run. Nothing here is recorded for undo.
    ''' </summary>
    Private Sub Initialize()
        ' Undo pushes stay locked for the whole rebuild and are unlocked in Finally, even on
        ' failure.
        Dim UndoLock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
        Try
            ' Raised first so BeforeInitializeRT makes fresh RT_Parameters before anything below
            ' uses them.
            RaiseEvent BeforeInitialize()

            If Not m_colMainInstance Is Nothing Then m_colMainInstance.Dispose()
            m_colMainInstance = New Instance.Instances(Me)
            ' The typed views are taken from the new main collection, so each Initialize replaces
            ' them too.
            m_colObject = m_colMainInstance.GetCollectionByType(GetType(Instance.BaseObject))
            m_colCamera = m_colMainInstance.GetCollectionByType(GetType(Instance.BaseCamera))
            m_colLight = m_colMainInstance.GetCollectionByType(GetType(Instance.Light))
            m_colEditor = m_colMainInstance.GetCollectionByType(GetType(Editing.Editor))

            If Not m_colMaterial Is Nothing Then
                m_colMaterial.Dispose()
                ' onRemoveMaterial with Nothing tells listeners the whole material list went away.
                RaiseEvent onRemoveMaterial(Nothing)
            End If
            m_colMaterial = New BELSAZO.Material.Materials(Me)

            If Not m_colConstraint Is Nothing Then m_colConstraint.Dispose()
            m_colConstraint = New Constraint.Instances.Constraints(Me)

            If Not m_colMap Is Nothing Then m_colMap.Dispose()
            m_colMap = New Map.Maps
            m_EnvironmentMap = CType(m_colMap.Add(New Map.Color, New XML.NameSpace("scn", "BELSAZO.Scene"), "Environment"), Map.Color)
            ' Clearing m_EnvMap makes the next EnvMap read build a new Environment from the new
            ' map.
            m_EnvMap = Nothing

            If Not m_EnvironmentObject Is Nothing Then m_EnvironmentObject.Dispose()
            m_EnvironmentObject = New EnvEditor(m_ImportantEnvMapDetails)
            m_colEditor.Add(CType(m_EnvironmentObject, Instance.BaseInstance), "Environment")

            ' The connections are registered again under the fixed keys RenderEngine and AAEngine
            ' after any from a previous run are removed.
            m_colInConnection.Remove("RenderEngine")
            m_ConnRenderEngine = New Node.Connection.BaseRenderEngine(Me)
            m_colInConnection.Add(m_ConnRenderEngine, "RenderEngine")
            m_colInConnection.Remove("AAEngine")
            m_ConnAAEngine = New Node.Connection.BaseAAEngine(Me)
            m_colInConnection.Add(m_ConnAAEngine, "AAEngine")

            ' The setter turns Nothing into a new RayTracing engine.
            m_RenderEngine = Nothing
            RenderEngine = Nothing
        Catch ex As System.Exception
            Throw New BELSAZO.Exception.Exception(ex)
        Finally
            Undo.UndoModule.g_UndoManager.UnLockPush(UndoLock)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the owned collections once, main collection first and then its typed views,
    ''' clearing each field; onRemoveMaterial with Nothing tells listeners the materials are gone.
    ''' The base Dispose runs on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Me.m_Disposed = False Then
            If disposing = True Then

                'Distrugge tutti gli oggetti appartenenti allla classe corrente
                If Not m_colMainInstance Is Nothing Then
                    m_colMainInstance.Dispose()
                    m_colMainInstance = Nothing
                End If
                If Not m_colObject Is Nothing Then
                    m_colObject.Dispose()
                    m_colObject = Nothing
                End If
                If Not m_colLight Is Nothing Then
                    m_colLight.Dispose()
                    m_colLight = Nothing
                End If
                If Not m_colCamera Is Nothing Then
                    m_colCamera.Dispose()
                    m_colCamera = Nothing
                End If
                If Not m_colEditor Is Nothing Then
                    m_colEditor.Dispose()
                    m_colEditor = Nothing
                End If
                If Not m_colConstraint Is Nothing Then
                    m_colConstraint.Dispose()
                    m_colConstraint = Nothing
                End If
                If Not m_colMaterial Is Nothing Then
                    m_colMaterial.Dispose()
                    m_colMaterial = Nothing
                    RaiseEvent onRemoveMaterial(Nothing)
                End If
                If Not m_colMap Is Nothing Then
                    m_colMap.Dispose()
                    m_colMap = Nothing
                End If
                If Not m_EnvironmentObject Is Nothing Then
                    m_EnvironmentObject.Dispose()
                    m_EnvironmentObject = Nothing
                End If
            End If
        End If

        MyBase.Dispose(disposing)
        m_Disposed = True
    End Sub

    ''' <summary>
    ''' Cached Environment built from m_EnvironmentMap; its onChanged marks the cache stale.
    ''' </summary>
    Private WithEvents m_EnvMap As Instance.Environment
    ''' <summary>
    ''' Hash code of the connection the cache was built from, 0 when there is none.
    ''' </summary>
    Private m_EnvMapConnHashCode As Integer
    Private m_EnvMapPrecalc As Boolean = True

    Private m_ImportantEnvMapDetails As Integer = 0

    ''' <summary>
    ''' Returns the cached Environment, rebuilding it when there is none, after onChanged, when the
    ''' environment map is linked to a different connection than last time, or when it has no link;
    ''' with no link every read builds a new one.
    ''' </summary>
    Friend ReadOnly Property EnvMap() As Instance.Environment
        Get
            If m_EnvMap Is Nothing Then
                m_EnvMapPrecalc = False
            Else
                If Not m_EnvironmentMap.InConnection.LinkedConnection Is Nothing Then
                    If m_EnvMapConnHashCode <> m_EnvironmentMap.InConnection.LinkedConnection.GetHashCode Then
                        m_EnvMapPrecalc = False
                        m_EnvMapConnHashCode = m_EnvironmentMap.InConnection.LinkedConnection.GetHashCode
                    End If
                Else
                    m_EnvMapConnHashCode = 0
                    m_EnvMapPrecalc = False
                End If
            End If
            If m_EnvMapPrecalc = False Then
                m_EnvMapPrecalc = True
                m_EnvMap = New Instance.Environment(m_EnvironmentMap, 256, True)
            End If
            Return m_EnvMap
        End Get
    End Property
    Private Sub m_EnvMap_onChanged() Handles m_EnvMap.onChanged
        m_EnvMapPrecalc = False
    End Sub

    <Browsable(False)> _
    Public ReadOnly Property Objects() As Instance.BaseInstances
        Get
            Return m_colObject
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Cameras() As Instance.BaseInstances
        Get
            Return m_colCamera
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Lights() As Instance.BaseInstances
        Get
            Return m_colLight
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Materials() As BELSAZO.Material.Materials
        Get
            Return m_colMaterial
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Editors() As Instance.BaseInstances
        Get
            Return m_colEditor
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Constraints() As Constraint.Instances.Constraints
        Get
            Return m_colConstraint
        End Get
    End Property

    <Browsable(False)> _
    Public Property SelectedItem() As Instance.BaseInstance
        Get
            Return m_colMainInstance.SelectedItem
        End Get
        Set(ByVal Value As Instance.BaseInstance)
            m_colMainInstance.SelectedItem = Value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property AllInstances() As Instance.Instances
        Get
            Return m_colMainInstance
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property Maps() As Map.Maps
        Get
            Return m_colMap
        End Get
    End Property

    <Category("Environment")> _
    Public ReadOnly Property EnvironmentMap() As Map.Color
        Get
            Return m_EnvironmentMap
        End Get
    End Property

    <Category("Environment"), DisplayName("Scanline Environment Details")> _
    Public Property EnvironmentMapDetails() As Integer
        Get
            ' Reads and writes the editor's detail level, which EnvEditor may store in the
            ' registry.
            Return m_EnvironmentObject.Details
        End Get
        Set(ByVal Value As Integer)
            m_EnvironmentObject.Details = Value
        End Set
    End Property
    ''' <summary>
    ''' Rimuove un oggetto dalla collezione di tutti gli elementi della scena
    ''' </summary>
    ''' <param name="Key">chiave</param>
    ''' <remarks>Si può digitare solo names</remarks>
    Public Overloads Sub Remove(ByRef Key As String)
        m_colMainInstance.Remove(Key)
    End Sub

    ''' <summary>
    ''' Rimuove un oggetto dalla collezione di tutti gli elementi della scena
    ''' </summary>
    ''' <param name="objInstance">Istanza generica di una scena</param>
    Public Overloads Sub Remove(ByVal objInstance As Instance.BaseInstance)
        ' By its key: that removal also takes the instance out of the scene's children, which are
        ' saved, and keeps it for Undo.
        m_colMainInstance.Remove((objInstance.Key))
    End Sub

    ''' <summary>
    ''' Scales objects, lights and cameras about the origin by one factor, then each camera's lens
    ''' radius and focal distance; a factor of zero or below is rejected before anything changes.
    ''' </summary>
    <CanExecAction("Scale world", "", New String() {"Scale;Single;1"})> _
    Public Sub ScaleWorld(ByVal Scale As Single)
        If Scale <= 0 Then Throw New System.Exception("Scale factor must be greater then zero")

        ScaleElements(Scale, m_colObject)
        ScaleElements(Scale, m_colLight)
        ScaleElements(Scale, m_colCamera)

        For Each objCamera As Instance.BaseCamera In m_colCamera
            objCamera.LensRadius *= Scale
            objCamera.FocalDistance *= Scale
        Next

    End Sub

    ''' <summary>
    ''' Only instances with CanRender set change: their Scale, Position and the translation of
    ''' ExtraMatrix are multiplied, rotation is left alone. With factor 2 a position of (1,0,3)
    ''' becomes (2,0,6) and an extra translation of (0,5,0) becomes (0,10,0).
    ''' </summary>
    Private Sub ScaleElements(ByVal Scale As Single, ByVal instances As BELSAZO.Instance.BaseInstances)

        For Each objC As Instance.BaseInstance In instances
            If objC.CanRender = True Then
                objC.Scale *= Scale
                objC.Position *= Scale
                ' ExtraMatrix is read, changed and assigned back, so its setter receives the new
                ' translation.
                Dim Extra As Matrix4 = objC.ExtraMatrix
                Dim Traslate As Point3D = Extra.GetTranslate * Scale
                Extra.SetTranslate(Traslate)
                objC.ExtraMatrix = Extra
            End If
        Next

    End Sub

    ''' <summary>
    ''' Both actions call VisibleMassive; the attribute lists From and To as Integer arguments
    ''' defaulting to 1.
    ''' </summary>
    <CanExecAction("Disable massive", "", New String() {"From;Integer;1", "To;Integer;1"})> _
    Public Sub DisableMassive(ByVal From As Integer, ByVal [To] As Integer)
        VisibleMassive(From, [To], False)
    End Sub
    <CanExecAction("Enable massive", "", New String() {"From;Integer;1", "To;Integer;1"})> _
    Public Sub EnableMassive(ByVal From As Integer, ByVal [To] As Integer)
        VisibleMassive(From, [To], True)
    End Sub

    ''' <summary>
    ''' Sets Visible on objects From to To, 1-based and inclusive, after clamping From up to 1 and
    ''' To down to the object count: From 0, To 99 with 10 objects covers 1 to 10. If From ends
    ''' above To nothing changes.
    ''' </summary>
    Public Sub VisibleMassive(ByVal From As Integer, ByVal [To] As Integer, ByVal visible As Boolean)

        If m_colObject.Count > 0 Then
            If From < 1 Then From = 1
            If [To] > m_colObject.Count Then [To] = m_colObject.Count
            For i As Integer = From To [To]
                m_colObject(i).Visible = visible
            Next
        End If

    End Sub
    ''' <summary>
    ''' Removes objects in the same clamped 1-based range, walking down from To so each removal
    ''' leaves the lower indices in place: for 2 to 4 it removes 4, then 3, then 2.
    ''' </summary>
    <CanExecAction("Remove massive", "", New String() {"From;Integer;1", "To;Integer;1"})> _
    Public Sub RemoveMassive(ByVal From As Integer, ByVal [To] As Integer)

        If m_colObject.Count > 0 Then
            If From < 1 Then From = 1
            If [To] > m_colObject.Count Then [To] = m_colObject.Count
            For i As Integer = [To] To From Step -1
                m_colObject.Remove(i)
            Next
        End If

    End Sub

    ''' <summary>
    ''' For each visible light that casts shadows, updates its light camera, transforms every
    ''' visible renderable top-level instance except that camera into the camera's space, and
    ''' renders the light's viewport with scanline.
    ''' </summary>
    Friend Sub PrecalcScanlineShadows(ByVal ScanLineType As Viewport.RenderScanLineType, ByVal bOnlyScanLineInstancess As Boolean)
        Dim objCamera As Instance.BaseCamera
        For Each objLight As Instance.Light In m_colLight
            If objLight.Visible = True AndAlso objLight.CastShadow = True Then
                objCamera = objLight.LightCamera
                objLight.UpdateCameraTransformation()

                For Each objPrim As Instance.BaseInstance In m_colMainInstance
                    If objPrim.Visible = True AndAlso objPrim.Equals(objCamera) = False AndAlso objPrim.CanRender = True Then
                        objPrim.Transform(objCamera)
                    End If
                Next

                objLight.LightViewPort.RenderViewportScanLine(Me, ScanLineType, False)
            End If
        Next
        objCamera = Nothing
    End Sub

    ''' <summary>
    ''' Called as an instance is added: the stored scene box is marked stale so WorldRadius and
    ''' WorldCenter recompute it.
    ''' </summary>
    Friend Sub onInstanceAdding(ByVal Item As Instance.BaseInstance)
        m_PrecalcTransformedBoundBox = False
        RaiseEvent InstanceAdding(Item)
    End Sub

    Private Sub m_colMainInstance_onInstanceSelected(ByVal Item As Instance.BaseInstance) Handles m_colMainInstance.onInstanceSelected
        RaiseEvent onSelection(Item)
    End Sub

    Private Sub m_colMaterial_onAddNewItem(ByVal source As Element.BaseElement) Handles m_colMaterial.onAddNewItem
        RaiseEvent onAddMaterial(source)
    End Sub

    Private Sub m_colMaterial_onRemove(ByVal source As Element.BaseElement) Handles m_colMaterial.onRemove
        RaiseEvent onRemoveMaterial(source)
    End Sub

    ''' <summary>
    ''' Removing the selected instance reports an empty selection through onSelection.
    ''' </summary>
    Private Sub m_colMainInstance_onRemove(ByVal source As Element.BaseElement) Handles m_colMainInstance.onRemove
        If source.Equals(m_colMainInstance.SelectedItem) = True Then
            If TypeOf (source) Is Instance.BaseInstance Then
                RaiseEvent onSelection(Nothing)
            End If
        End If
    End Sub

#Region "Hidden properties"
    ''' <summary>
    ''' Transform, appearance and hierarchy members of an instance don't apply to a scene: each
    ''' override in this region throws NotSupportedException and is hidden from designers and editor
    ''' browsing. The loops in this class call CanRender, Visible and PrecalcShape on child
    ''' instances, never on the scene itself.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property CanFireEventsMouse() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property CanRender() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property CanRenderScanline() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property CanSelect() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Color() As BELSAZO.Color.ColorF
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As BELSAZO.Color.ColorF)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Father() As Instance.BaseInstance
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Instance.BaseInstance)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Material() As BELSAZO.Material.BaseMaterial
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As BELSAZO.Material.BaseMaterial)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Parent() As Instance.Instances
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Instance.Instances)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Position() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property QuaternionTransform() As Quaternion
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Quaternion)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Rotation() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Scale() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Selected() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Shape() As BELSAZO.Shape.BaseShape
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As BELSAZO.Shape.BaseShape)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Size() As Point3D
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Point3D)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Visible() As Boolean
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Boolean)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property ExtraMatrix() As Matrix4
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Matrix4)
            Throw New NotSupportedException
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property PositionLink() As BELSAZO.Node.Connection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property RotationLink() As BELSAZO.Node.Connection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property ScaleLink() As BELSAZO.Node.Connection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property SizeLink() As BELSAZO.Node.Connection.Point3D
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property HierarchyTransform() As typeTransform
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property PrecalcShape() As BELSAZO.Shape.Precalc.BasePrecalc
        Get
            Throw New NotSupportedException
        End Get
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property ZOrder() As Byte
        Get
            Throw New NotSupportedException
        End Get
        Set(ByVal value As Byte)
            Throw New NotSupportedException
        End Set
    End Property

    ''' <summary>
    ''' These last three keep working: they pass through to the base class and are only hidden from
    ''' the property grid and editor browsing.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property CanRenderWireframe() As Boolean
        Get
            Return MyBase.CanRenderWireframe
        End Get
        Set(ByVal value As Boolean)
            MyBase.CanRenderWireframe = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides Property Name() As String
        Get
            Return MyBase.Name
        End Get
        Set(ByVal value As String)
            MyBase.Name = value
        End Set
    End Property

    <EditorBrowsable(EditorBrowsableState.Never), Browsable(False)> _
    Public Overrides ReadOnly Property Children() As Instance.BaseInstances
        Get
            Return MyBase.Children
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The environment sphere is visible only while something feeds the environment map, and its
    ''' material's ambient map is linked to that same source; the cast expects the editor's material
    ''' to be a Surface.
    ''' </summary>
    Private Sub m_EnvironmentMap_onLinked(ByVal Source As Node.Connection.BaseConnection) Handles m_EnvironmentMap.onLinked
        m_EnvironmentObject.Visible = m_EnvironmentMap.InConnection.LinkedConnection IsNot Nothing
        CType(m_EnvironmentObject.Material, BELSAZO.Material.Surface).AmbientMap.InConnection.LinkedConnection = m_EnvironmentMap.InConnection.LinkedConnection
    End Sub

    ''' <summary>
    ''' Implements the typed undo interface by passing the action on as a System.Enum to the base
    ''' overload.
    ''' </summary>
    Public Overloads Function PushActionStart(ByVal v_UndoAction As Scene.UndoAction) As Integer Implements Undo.IUndo(Of Scene.UndoAction).PushActionStart
        Return PushActionStart(CType(v_UndoAction, System.Enum))
    End Function

    ''' <summary>
    ''' Phong material on which lights have no effect: Get_SurfaceLights returns zero diffuse and
    ''' zero specular colour whatever lights are passed.
    ''' </summary>
    Private Class PhongWithOutLights
        Inherits BELSAZO.Material.Phong

        Public Sub New()
            MyBase.New()

        End Sub

        Public Overrides Sub Get_SurfaceLights(ByRef r_RenderSession As RenderSession, ByRef arLights() As Instance.Light, ByRef DColor As BELSAZO.Color.ColorF, ByRef SColor As BELSAZO.Color.ColorF)
            DColor = BELSAZO.Color.ColorF.Zero
            SColor = BELSAZO.Color.ColorF.Zero
        End Sub

    End Class

    ''' <summary>
    ''' Editor holding the environment sphere: a GeoSphere mesh 6,000,000 units in size on each axis
    ''' with inverted normals, not saved, selectable or mouse-driven, and hidden until the
    ''' environment map is linked. Its detail level is either read from and saved to the registry or
    ''' fixed by the scene's constructor.
    ''' </summary>
    Private Class EnvEditor
        Inherits BELSAZO.Editing.Editor
        ''' <summary>
        ''' Default detail level, used when neither the constructor nor the registry supplies one.
        ''' </summary>
        Private m_Details As Integer = 6

        Public Property SaveDetails As Boolean = True


        Public Sub New()
            MyBase.New(Point3D.Zero)
            SaveDetails = True
            Initialize()
        End Sub

        Public Sub New(ByVal v_ImportantDetails As Integer)
            MyBase.New(Point3D.Zero)
            ' 0 means the detail level is read from and written to the registry; any other value
            ' is used as given and never stored.
            If v_ImportantDetails = 0 Then
                SaveDetails = True
            Else
                SaveDetails = False
                m_Details = v_ImportantDetails
            End If
            Initialize()
        End Sub

        Private Sub Initialize()
            ' 2 * 10 ^ 6 is computed as a Double and converted to the Integer 2,000,000; the
            ' sphere's size is three times that on every axis.
            Dim FarClipPlane As Integer = 2 * 10 ^ 6
            ScaleLocked = False
            Visible = False
            Me.m_CanRender = True
            Me.m_CanRenderWireframe = False
            Me.m_CanRenderScanline = True
            Me.m_CanSave = False
            Me.m_CanSelect = False
            Me.m_CanFireEventsMouse = False
            Me.Size = New Point3D(FarClipPlane * 3, FarClipPlane * 3, FarClipPlane * 3)

            Dim objPhong As PhongWithOutLights = New PhongWithOutLights()
            objPhong.CanSave = False
            objPhong.DiffuseMap.Intensity = 1.0!
            objPhong.SpecularMap.Intensity = 0
            objPhong.AmbientMap.Intensity = 1.0!
            objPhong.AmbientMap.Flip = BELSAZO.Flag3D.[True]
            Me.Material = objPhong

            If SaveDetails Then
                ' CreateSubKey opens the application's key under LocalMachine, creating it if
                ' absent; a stored value that fails TryParse leaves m_Details at 0, which TryParse
                ' writes on failure.
                Using AppKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2")
                    Int32.TryParse(CStr(AppKey.GetValue("EnvironmentMapDetails", "6")), m_Details)
                End Using
            End If

            ' UpdateMesh applies the detail level to the GeoSphere and takes back the level it
            ' accepted.
            UpdateMesh()

        End Sub

        Public Property Details() As Integer
            Get
                Return m_Details
            End Get
            Set(ByVal Value As Integer)
                ' Only a changed value rebuilds the sphere and, when SaveDetails is set, is
                ' written to the registry as text.
                If m_Details <> Value Then
                    m_Details = Value
                    UpdateMesh()
                    If SaveDetails Then
                        Using AppKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2")
                            AppKey.SetValue("EnvironmentMapDetails", m_Details.ToString)
                        End Using
                    End If
                End If
            End Set
        End Property

        ''' <summary>
        ''' The GeoSphere may adjust the level, so m_Details is read back from it; the mesh is then
        ''' set to skip the z-buffer test and its normals inverted, as CreateMesh does at creation.
        ''' </summary>
        Private Sub UpdateMesh()
            CType(MyBase.Shape, BELSAZO.Shape.Primitive.GeoSphere).Details = Me.m_Details
            m_Details = CType(MyBase.Shape, BELSAZO.Shape.Primitive.GeoSphere).Details

            CType(Me.Shape, BELSAZO.Shape.Mesh).TestZBuffer = False
            CType(Me.Shape, BELSAZO.Shape.Mesh).InvertNormals()
        End Sub

        ''' <summary>
        ''' Builds the first sphere as an Icosa GeoSphere with first argument 1, skipping the
        ''' z-buffer test, attaches it without a connection and inverts its normals.
        ''' </summary>
        Protected Overrides Sub CreateMesh()
            Dim objMesh As BELSAZO.Shape.Mesh = New BELSAZO.Shape.Primitive.GeoSphere(1, BELSAZO.Shape.Primitive.GeoSphere.GeoEnum.Icosa)
            objMesh.TestZBuffer = False
            Me.SetShapeNoConnection(objMesh, False)
            CType(Me.Shape, BELSAZO.Shape.Mesh).InvertNormals()
        End Sub
    End Class


#Region "Functions for Raytracing"
    ''' <summary>
    ''' Settings for rendering animation frames to files: output folder, file format, frame rate and
    ''' first frame. The folder survives restarts in the registry; ActualFrame and TotalFrames are
    ''' worked out from the global animation manager.
    ''' </summary>
    Public Class AniRT_Parameters
        Private m_Folder As String
        Private m_FormatFile As FormatFileType = FormatFileType.JPG
        Private m_FormatName As String
        Private m_FramesPerSecond As FramesPerSecondPresetsType
        Private m_FrameStart As Integer

        Public Enum FormatFileType
            JPG
            PNG
            BMP
            HDR
        End Enum
        Public Sub New()
            'Image folder
            Dim Regkey As Microsoft.Win32.RegistryKey
            ' The folder falls back to the application's startup path when the registry holds
            ' none.
            Regkey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2\Animation")
            Using Regkey
                m_Folder = CType(Regkey.GetValue("Folder", Application.StartupPath), String)
            End Using
            ' New settings start at the PAL25p preset, 25 frames per second, from frame 1.
            m_FramesPerSecond = New FramesPerSecondPresetsType(FramesPerSecondPresets.PAL25p)
            m_FrameStart = 1
        End Sub

        Public Sub Dispose()

        End Sub

        <Editor(GetType(System.Windows.Forms.Design.FolderNameEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property Folder() As String
            Get
                Return m_Folder
            End Get
            Set(ByVal Value As String)
                ' Only a changed, non-empty folder is written to the registry; an empty one is
                ' kept in memory only.
                If m_Folder <> Value Then
                    If Value <> "" Then
                        Dim Regkey As Microsoft.Win32.RegistryKey
                        Regkey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2\Animation")
                        Using Regkey
                            Regkey.SetValue("Folder", Value)
                        End Using
                    End If
                    m_Folder = Value
                End If
            End Set
        End Property
        <Browsable(True)> _
        Public ReadOnly Property ActualFrame() As Integer
            Get
                ' Frame number counted from 1: the manager's Frame times the frame rate, rounded
                ' by CInt, plus 1; at 25 fps a Frame of 2 gives 51.
                Return CInt(FramesPerSecond.FramesPerSecond * Animation.AniModule.g_AniManager.Frame) + 1
            End Get
        End Property
        <Browsable(True)> _
        Public ReadOnly Property TotalFrames() As Integer
            Get
                Return Animation.AniModule.g_AniManager.TotalFrames(m_FramesPerSecond.FramesPerSecond)
            End Get
        End Property
        <Browsable(True)> _
        Public Property FormatFile() As FormatFileType
            Get
                Return m_FormatFile
            End Get
            Set(ByVal Value As FormatFileType)
                m_FormatFile = Value
            End Set
        End Property
        Public Enum FramesPerSecondPresets
            Custom = -1
            SilentFilm = 0
            Film24 = 1
            PAL25p = 2
            Film48 = 3
            UHDTV120 = 4
        End Enum
        ''' <summary>
        ''' Frame-rate value for the presets editor: a named preset and a rate kept in step both
        ''' ways, with Custom for any rate that has no preset. Being a structure it is copied on
        ''' assignment, so changing a copy leaves the stored value alone.
        ''' </summary>
        Public Structure FramesPerSecondPresetsType
            Implements Properties.Presets.iPresets

            Private m_Presets As FramesPerSecondPresets
            Private m_FramesPerSecond As Integer
            Public Sub New(ByVal v_Presets As FramesPerSecondPresets)
                ' Setting Presets fills in the rate belonging to the named preset.
                Presets = v_Presets

            End Sub

            ''' <summary>
            ''' The rate wins: the preset is recomputed from v_FramesPerSecond, so Film24 with 30
            ''' becomes Custom with 30.
            ''' </summary>
            Public Sub New(ByVal v_Presets As FramesPerSecondPresets, ByVal v_FramesPerSecond As Integer)
                m_Presets = v_Presets
                m_FramesPerSecond = v_FramesPerSecond
                m_Presets = GetFramesPerSecondPresets()
            End Sub

            <Browsable(False)> _
            <Properties.PresetsEnum()> _
            Public Property Presets() As FramesPerSecondPresets
                Get
                    Return m_Presets
                End Get
                Set(ByVal Value As FramesPerSecondPresets)
                    m_Presets = Value
                    Select Case m_Presets
                        Case FramesPerSecondPresets.Film24 : m_FramesPerSecond = 24
                        Case FramesPerSecondPresets.Film48 : m_FramesPerSecond = 48
                        Case FramesPerSecondPresets.UHDTV120 : m_FramesPerSecond = 120
                        Case FramesPerSecondPresets.PAL25p : m_FramesPerSecond = 25
                        Case FramesPerSecondPresets.SilentFilm : m_FramesPerSecond = 16
                        ' Custom leaves the current rate unchanged.
                        Case FramesPerSecondPresets.Custom
                    End Select
                End Set
            End Property

            Public Property FramesPerSecond() As Integer
                Get
                    Return m_FramesPerSecond
                End Get
                Set(ByVal Value As Integer)
                    ' The rate is clamped to 1 through 1000 and the preset recomputed: 24 gives
                    ' Film24, 30 gives Custom, and 5000 becomes 1000 and Custom.
                    m_FramesPerSecond = modCommons.Clamp(Value, 1, 1000)
                    m_Presets = GetFramesPerSecondPresets()
                End Set
            End Property

            ''' <summary>
            ''' Applies the chosen preset to this copy and returns a new value holding the resulting
            ''' preset and rate.
            ''' </summary>
            Public Function GetPresetsByEnum(ByVal v_Valore As Object) As Object Implements Properties.Presets.iPresets.GetPresetsByEnum
                Presets = CType(v_Valore, FramesPerSecondPresets)
                Return New FramesPerSecondPresetsType(m_Presets, m_FramesPerSecond)
            End Function

            Private Function GetFramesPerSecondPresets() As FramesPerSecondPresets
                If m_FramesPerSecond = 24 Then Return FramesPerSecondPresets.Film24
                If m_FramesPerSecond = 48 Then Return FramesPerSecondPresets.Film48
                If m_FramesPerSecond = 120 Then Return FramesPerSecondPresets.UHDTV120
                If m_FramesPerSecond = 25 Then Return FramesPerSecondPresets.PAL25p
                If m_FramesPerSecond = 16 Then Return FramesPerSecondPresets.SilentFilm
                Return FramesPerSecondPresets.Custom
            End Function

            ''' <summary>
            ''' The text is always Custom followed by the rate, whatever the preset.
            ''' </summary>
            Public Overrides Function ToString() As String Implements Properties.Presets.iPresets.ToString
                Return "Custom " & m_FramesPerSecond.ToString
            End Function
        End Structure
        <TypeConverter(GetType(Properties.Presets.PresetsConverter))> _
        <Editor(GetType(Properties.Presets.PresetsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Property FramesPerSecond() As FramesPerSecondPresetsType
            Get
                Return m_FramesPerSecond
            End Get
            Set(ByVal Value As FramesPerSecondPresetsType)
                m_FramesPerSecond = Value
            End Set
        End Property
        <Browsable(True)> _
        Public Property FrameStart() As Integer
            Get
                Return m_FrameStart
            End Get
            Set(ByVal Value As Integer)
                m_FrameStart = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Per-render settings shared by the scene, its engine and every worker thread: accelerator
    ''' switches and octree limits, render size and clip area, background colour, viewport and
    ''' lights, thread settings and the Rendering flag. Several properties read or write
    ''' module-level globals, so those values are shared by every RT_Parameters instance.
    ''' </summary>
    Public Class RT_Parameters

        Implements IEquatable(Of RT_Parameters)

        ''' <summary>
        ''' Shared by reference with every copy made by the copy constructors.
        ''' </summary>
        Public ReadOnly Limiter As CPULimiter
        ''' <summary>
        ''' Scene whose engine RenderEngine falls back to and whose precalc event RunRendering
        ''' raises.
        ''' </summary>
        Public ReadOnly Scene As Scene
        Private m_ViewPort As Viewport
        Private m_BackGroundColor As BELSAZO.Color.ColorF
        Private m_Kdtree As Boolean = True
        Private m_DisplacementKdtree As Boolean = True
        Private m_RenderBackSurfaces As Boolean
        Private m_jump_just_checked As Boolean
        Private m_use_t As Boolean = True
        Private m_Octree As Boolean
        Private m_Octree_Scene_Depth As Integer
        Private m_Octree_Scene_MinFoundElements As Integer
        Private m_Octree_Scene_OctreeR As Boolean
        Private m_Octree_Mesh_Depth As Integer
        Private m_Octree_Mesh_MinFoundElements As Integer
        Private m_Octree_Mesh_OctreeR As Boolean
        Private m_RenderSize As Point2D
        Private m_StartY As Integer
        Private m_RenderClipArea As ClipArea
        Private m_bRendering As Boolean
        Private m_arLights() As Instance.Light
        Private m_AlternativeRenderEngine As Engine.Render.BaseRenderEngine
        Private m_CameraPropType As New CameraPropType

        Public Sub New(ByVal v_Scene As Scene)
            Me.Scene = v_Scene
            Limiter = New CPULimiter
            m_StartY = 0
            ' Thread count and affinity default to half the processor count; see ServerPropType.
            m_ServerPropType = New ServerPropType(0.5)
        End Sub
        ''' <summary>
        ''' Copies settings from another instance; Limiter, ServerProperties, Scene and the lights
        ''' array are the same objects as in the source. DisplacementKdtree, jump_just_checked and
        ''' use_t are not copied and keep their defaults, and Camera is a new object pointed at the
        ''' copied viewport.
        ''' </summary>
        Public Sub New(ByVal v_CopyParameters As RT_Parameters)
            Limiter = v_CopyParameters.Limiter
            BackGroundColor = v_CopyParameters.BackGroundColor
            Kdtree = v_CopyParameters.Kdtree
            RenderBackSurfaces = v_CopyParameters.RenderBackSurfaces
            Octree = v_CopyParameters.Octree
            Octree_Mesh_Depth = v_CopyParameters.Octree_Mesh_Depth
            Octree_Mesh_MinFoundElements = v_CopyParameters.Octree_Mesh_MinFoundElements
            Octree_Mesh_OctreeR = v_CopyParameters.Octree_Mesh_OctreeR
            Octree_Scene_Depth = v_CopyParameters.Octree_Scene_Depth
            Octree_Scene_MinFoundElements = v_CopyParameters.Octree_Scene_MinFoundElements
            Octree_Scene_OctreeR = v_CopyParameters.Octree_Scene_OctreeR
            Kdtree = v_CopyParameters.Kdtree
            ' The clip area is saved before RenderSize is set, because that setter resets it to
            ' the full frame; it is then restored and clamped to the new size.
            Dim Clip As ClipArea = v_CopyParameters.RenderClipArea
            RenderSize = v_CopyParameters.RenderSize
            RenderClipArea = Clip
            ServerProperties = v_CopyParameters.ServerProperties
            StartY = v_CopyParameters.StartY
            Me.ViewPort = v_CopyParameters.ViewPort
            Rendering = v_CopyParameters.Rendering
            Me.Scene = v_CopyParameters.Scene
            Lights = v_CopyParameters.Lights

        End Sub
        ''' <summary>
        ''' Same copy, plus an alternative engine that RenderEngine returns instead of the scene's.
        ''' </summary>
        Public Sub New(ByVal v_CopyParameters As RT_Parameters, ByRef r_AlternativeRenderEngine As Engine.Render.BaseRenderEngine)
            Limiter = v_CopyParameters.Limiter
            BackGroundColor = v_CopyParameters.BackGroundColor
            Kdtree = v_CopyParameters.Kdtree
            RenderBackSurfaces = v_CopyParameters.RenderBackSurfaces
            Octree = v_CopyParameters.Octree
            Octree_Mesh_Depth = v_CopyParameters.Octree_Mesh_Depth
            Octree_Mesh_MinFoundElements = v_CopyParameters.Octree_Mesh_MinFoundElements
            Octree_Mesh_OctreeR = v_CopyParameters.Octree_Mesh_OctreeR
            Octree_Scene_Depth = v_CopyParameters.Octree_Scene_Depth
            Octree_Scene_MinFoundElements = v_CopyParameters.Octree_Scene_MinFoundElements
            Octree_Scene_OctreeR = v_CopyParameters.Octree_Scene_OctreeR
            Kdtree = v_CopyParameters.Kdtree
            Dim Clip As ClipArea = v_CopyParameters.RenderClipArea
            RenderSize = v_CopyParameters.RenderSize
            RenderClipArea = Clip
            ServerProperties = v_CopyParameters.ServerProperties
            StartY = v_CopyParameters.StartY
            Me.ViewPort = v_CopyParameters.ViewPort
            Rendering = v_CopyParameters.Rendering
            Me.Scene = v_CopyParameters.Scene
            Lights = v_CopyParameters.Lights
            m_AlternativeRenderEngine = r_AlternativeRenderEngine
        End Sub

        Public Sub Dispose()

        End Sub


        ''' <summary>
        ''' Filled by Scene.Rendering from the light collection; only this assembly can replace it.
        ''' </summary>
        <Browsable(False)> _
        Friend Property Lights() As Instance.Light()
            Get
                Return m_arLights
            End Get
            Set(ByVal value As Instance.Light())
                m_arLights = value
            End Set
        End Property

        ''' <summary>
        ''' Stop signal for a render: set True by Scene.Rendering and False by StopRendering,
        ''' cancels and RenderingFinish; worker threads read it before drawing, and only this
        ''' assembly can set it.
        ''' </summary>
        <Browsable(False)> _
        Public Property Rendering() As Boolean
            Get
                Return m_bRendering
            End Get
            Friend Set(ByVal Value As Boolean)
                m_bRendering = Value
            End Set
        End Property

        <Browsable(True)> _
        Public Property Camera() As CameraPropType
            Get
                Return m_CameraPropType
            End Get
            Set(ByVal value As CameraPropType)
                m_CameraPropType = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the alternative engine when one was given, else the scene's; setting always goes
        ''' to the scene, so with an alternative in place the getter keeps returning the
        ''' alternative.
        ''' </summary>
        <Browsable(True), DefaultValue(CType(Nothing, Object))> _
        Public Property RenderEngine() As Engine.Render.BaseRenderEngine
            Get
                If m_AlternativeRenderEngine Is Nothing Then
                    Return Scene.RenderEngine
                Else
                    Return m_AlternativeRenderEngine
                End If
            End Get
            Set(ByVal value As Engine.Render.BaseRenderEngine)
                Scene.RenderEngine = value
            End Set
        End Property

        <Browsable(False)> _
        Public Property ViewPort() As Viewport
            Get
                Return m_ViewPort
            End Get
            Set(ByVal Value As Viewport)
                ' Keeps the Camera property object pointed at the same viewport.
                m_ViewPort = Value
                m_CameraPropType.ViewPort = m_ViewPort
            End Set
        End Property

        Public Property BackGroundColor() As BELSAZO.Color.ColorF
            Get
                Return m_BackGroundColor
            End Get
            Set(ByVal Value As BELSAZO.Color.ColorF)
                m_BackGroundColor = Value
            End Set
        End Property

        ''' <summary>
        ''' Equality looks only at the kd-tree and octree switches and the three mesh-octree
        ''' settings; size, colour, viewport and scene-octree settings are ignored.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As RT_Parameters) As Boolean Implements System.IEquatable(Of RT_Parameters).Equals
            Return Kdtree = other.Kdtree AndAlso _
                   Octree = other.Octree AndAlso _
                   Octree_Mesh_Depth = other.Octree_Mesh_Depth AndAlso _
                   Octree_Mesh_MinFoundElements = other.Octree_Mesh_MinFoundElements AndAlso _
                   Octree_Mesh_OctreeR = other.Octree_Mesh_OctreeR
        End Function

        <Browsable(False)> _
        Public Property Kdtree() As Boolean
            Get
                Return m_Kdtree
            End Get
            Set(ByVal Value As Boolean)
                m_Kdtree = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property DisplacementKdtree() As Boolean
            Get
                Return m_DisplacementKdtree
            End Get
            Set(ByVal Value As Boolean)
                m_DisplacementKdtree = Value
            End Set
        End Property
        Public Property RenderBackSurfaces() As Boolean
            Get
                Return m_RenderBackSurfaces
            End Get
            Set(ByVal Value As Boolean)
                m_RenderBackSurfaces = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property jump_just_checked() As Boolean
            Get
                Return m_jump_just_checked
            End Get
            Set(ByVal Value As Boolean)
                m_jump_just_checked = Value
            End Set
        End Property

        <Browsable(False)> _
        Public Property use_t() As Boolean
            Get
                Return m_use_t
            End Get
            Set(ByVal Value As Boolean)
                m_use_t = Value
            End Set
        End Property

        ''' <summary>
        ''' This and the properties down to kdtree_displacement_check_tmin expose module-level
        ''' counters and switches; Scene.Rendering zeroes the three kd-tree counters at each render.
        ''' </summary>
        <Browsable(False)> _
        Public ReadOnly Property kdtree_just_checked_poly() As Long
            Get
                Return g_kdtree_just_checked_poly
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property kdtree_check_poly() As Long
            Get
                Return g_kdtree_check_poly
            End Get
        End Property

        <Browsable(False)> _
        Public Property displacement_check_tmin() As Boolean
            Get
                Return g_displacement_check_tmin
            End Get
            Set(ByVal Value As Boolean)
                g_displacement_check_tmin = Value
            End Set
        End Property

        <Browsable(False)> _
        Public ReadOnly Property kdtree_displacement_check_tmin() As Long
            Get
                Return g_kdtree_displacement_check_tmin
            End Get
        End Property

        'Octree
        <Browsable(False)> _
        Public Property Octree() As Boolean
            Get
                Return m_Octree
            End Get
            Set(ByVal value As Boolean)
                m_Octree = value
            End Set
        End Property
        <Browsable(False)> _
        Public Property Octree_Scene_Depth() As Integer
            Get
                Return m_Octree_Scene_Depth
            End Get
            Set(ByVal value As Integer)
                m_Octree_Scene_Depth = value
            End Set
        End Property
        <Browsable(False)> _
        Public Property Octree_Scene_MinFoundElements() As Integer
            Get
                Return m_Octree_Scene_MinFoundElements
            End Get
            Set(ByVal value As Integer)
                m_Octree_Scene_MinFoundElements = value
            End Set
        End Property
        <Browsable(False)> _
        Public Property Octree_Scene_OctreeR() As Boolean
            Get
                Return m_Octree_Scene_OctreeR
            End Get
            Set(ByVal value As Boolean)
                m_Octree_Scene_OctreeR = value
            End Set
        End Property
        <Browsable(False)> _
        Public Property Octree_Mesh_Depth() As Integer
            Get
                Return m_Octree_Mesh_Depth
            End Get
            Set(ByVal value As Integer)
                m_Octree_Mesh_Depth = value
            End Set
        End Property
        <Browsable(False)> _
        Public Property Octree_Mesh_MinFoundElements() As Integer
            Get
                Return m_Octree_Mesh_MinFoundElements
            End Get
            Set(ByVal value As Integer)
                m_Octree_Mesh_MinFoundElements = value
            End Set
        End Property
        <Browsable(False)> _
        Public Property Octree_Mesh_OctreeR() As Boolean
            Get
                Return m_Octree_Mesh_OctreeR
            End Get
            Set(ByVal value As Boolean)
                m_Octree_Mesh_OctreeR = value
            End Set
        End Property

        ''' <summary>
        ''' Setting the size also resets the clip area to the full frame: 640 by 480 gives 0 to 639
        ''' across and 0 to 479 down.
        ''' </summary>
        Public Property RenderSize() As Point2D
            Get
                Return m_RenderSize
            End Get
            Set(ByVal value As Point2D)
                m_RenderSize = value
                m_RenderClipArea = New ClipArea(0, 0, m_RenderSize.X - 1, m_RenderSize.Y - 1)
            End Set
        End Property
        ''' <summary>
        ''' Clamps into the frame, then keeps Left at most Right and Top at most Down by pulling
        ''' Left and Top in: with size 444 by 450, Left -5, Top 10, Right 600, Down 5 becomes Left
        ''' 0, Top 5, Right 443, Down 5.
        ''' </summary>
        Public Property RenderClipArea() As ClipArea
            Get
                Return m_RenderClipArea
            End Get
            Set(ByVal value As ClipArea)
                If value.Left < 0 Then value.Left = 0
                If value.Top < 0 Then value.Top = 0
                If value.Right > m_RenderSize.X - 1 Then value.Right = m_RenderSize.X - 1
                If value.Down > m_RenderSize.Y - 1 Then value.Down = m_RenderSize.Y - 1
                If value.Left > value.Right Then value.Left = value.Right
                If value.Top > value.Down Then value.Top = value.Down
                m_RenderClipArea = value
            End Set
        End Property

        ''' <summary>Usa percentuale CPU in uso</summary>
        ''' <value>percentuale CPU in uso (1/100)</value>
        Public Property CPU() As Integer
            Get
                Return Limiter.Ratio
            End Get
            Set(ByVal value As Integer)
                ' Clamped to 1 through 100 before it reaches the limiter: 0 becomes 1 and 150
                ' becomes 100.
                Limiter.Ratio = modCommons.Clamp(value, 1, 100)
            End Set
        End Property

        ''' <summary>Inizia ad eseguire il rendering da una certa riga video</summary>
        ''' <value>riga di inizio (Riga 0/riga altezza Schermo)</value>
        ''' <remarks>1 Solo Riga/Riga altezza schermo Render tutto</remarks>
        Public Property StartY() As Integer
            Get
                Return m_StartY
            End Get
            Set(ByVal value As Integer)
                m_StartY = value
            End Set
        End Property

        ''' <summary>
        ''' Reads through the current viewport, so ViewPort must be set.
        ''' </summary>
        <Browsable(True)> _
        Public ReadOnly Property Channels() As Drawing.Multichannel
            Get
                Return m_ViewPort.Multichannel
            End Get
        End Property

        <Browsable(False)> _
        Public ReadOnly Property MSPathWrong() As ULong
            Get
                Return g_MSPathWrong
            End Get
        End Property

        ''' <summary>Restituisce il tempo utilizzato per l'attraversamento dell'octree espresso in ms</summary>
        <Browsable(False)> _
        Public ReadOnly Property Time_Traversal() As Long
            Get
                Return g_Time_Traversal.ElapsedMilliseconds
            End Get
        End Property

        ''' <summary>Restituisce il tempo utilizzato per verificare le intersezioni con le primitive</summary>
        ''' <returns>valore espresso in millisecondi</returns>
        <Browsable(False)> _
        Public ReadOnly Property Time_CheckPolyIntersect() As Long
            Get
                Return g_Time_CheckPolyIntersect.ElapsedMilliseconds
            End Get
        End Property

        ''' <summary>Restituisce il tempo utilizzato per il calcolo dello shader</summary>
        ''' <value>Tempo utilizzato dal calcolo dello shader</value>
        ''' <returns>Tempo espresso in millisecondi</returns>
        <Browsable(False)> _
        Public ReadOnly Property Time_Shader() As Long
            Get
                Return g_Time_Shader.ElapsedMilliseconds
            End Get
        End Property

        <Browsable(False)> _
        Public Property TestSaveIntersect As Boolean
            Get
                Return g_bTestSaveIntersect
            End Get
            Set(value As Boolean)
                g_bTestSaveIntersect = value
            End Set
        End Property

        <Browsable(False)> _
        Public Property TestUseSavedIntersect As Boolean
            Get
                Return g_bTestUseSavedIntersect
            End Get
            Set(value As Boolean)
                g_bTestUseSavedIntersect = value
            End Set
        End Property


#Region "ServerProperties"
        ''' <summary>
        ''' Thread and CPU-affinity settings; its converter shows it in the property grid as CPU(n)
        ''' Threads(m) and lets it expand.
        ''' </summary>
        <TypeConverter(GetType(ServerPropConverter))> _
        Public Class ServerPropType

            Public Sub New(ByVal v_Default As Single)
                ' QThreads is the processor count times v_Default, rounded by CInt and at least 1;
                ' the affinity mask has that many low bits set and NumThreads is twice it. With 8
                ' processors and 0.5: QThreads 4, binary 1111 gives mask 15 for CPUs 0 to 3, and 8
                ' threads.
                Dim QThreads As Integer = CInt(System.Environment.ProcessorCount * v_Default)
                If QThreads <= 0 Then QThreads = 1
                Dim AffinityHexValue As String = New String("1".ToCharArray()(0), QThreads)

                ' Assigning Affinity applies the mask to the current process at once, so
                ' constructing this object already restricts the process.
                Affinity = New IntPtr(Convert.ToInt32(AffinityHexValue, 2))
                m_NumThreads = QThreads * 2
            End Sub
            Private m_Affinity As IntPtr
            <DisplayName("CPU Affinity")> _
            <TypeConverter(GetType(AffinityConverter))> _
            <Editor(GetType(ServerPropEditor), GetType(System.Drawing.Design.UITypeEditor))> _
            Public Property Affinity() As IntPtr
                Get
                    Return m_Affinity
                End Get
                Set(ByVal value As IntPtr)
                    m_Affinity = value
                    ' Every set changes the processor affinity of the whole process, not only of
                    ' the render threads.
                    Process.GetCurrentProcess.ProcessorAffinity = m_Affinity
                End Set
            End Property
            Public Sub setAffinity(ByVal v_Affinity As IntPtr)
                Affinity = v_Affinity
            End Sub
            Private m_NumThreads As Integer
            ''' <summary>
            ''' Largest number of batches RunRendering keeps in flight at once; nothing here caps it
            ''' by the processor count.
            ''' </summary>
            Public Property NumThreads() As Integer
                Get
                    Return m_NumThreads
                End Get
                Set(ByVal value As Integer)
                    m_NumThreads = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Modal editor for the affinity: shows an AffinityMask dialog seeded with the current mask
        ''' and writes its ReturnValue straight into the ServerPropType being edited, which also
        ''' applies it to the process. The original value object is returned, since the change was
        ''' made on the instance itself.
        ''' </summary>
        Public Class ServerPropEditor
            Inherits System.Drawing.Design.UITypeEditor
            Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
                Return System.Drawing.Design.UITypeEditorEditStyle.Modal
            End Function
            ' override the method to actually do something in a modal dialog below.
            Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, _
                    ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Dim editorService As IWindowsFormsEditorService = _
                        CType(provider.GetService(GetType(IWindowsFormsEditorService)), _
                        IWindowsFormsEditorService)
                If Not editorService Is Nothing Then
                    Dim SCPupdate As ServerPropType = context.Instance
                    Dim Af As AffinityMask = New AffinityMask(SCPupdate.Affinity)
                    Af.ShowDialog()
                    CType(context.Instance, ServerPropType).Affinity = Af.ReturnValue
                    Return value
                End If
                Return value
            End Function
            Public Overridable Function GetCollectionToAdd( _
                    ByVal objElement As Element.BaseElement) As Element.BaseElements
                Return objElement.Parent
            End Function
        End Class
        ''' <summary>
        ''' Shows an affinity mask as the number of CPUs it selects by counting the 1 digits of its
        ''' binary form: mask 15 (1111) shows 4, mask 5 (101) shows 2.
        ''' </summary>
        Friend Class AffinityConverter
            Inherits System.ComponentModel.TypeConverter
            Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, _
                        ByVal culture As System.Globalization.CultureInfo, _
                        ByVal value As Object, _
                        ByVal destinationType As System.Type) _
                        As Object

                If (destinationType Is GetType(System.String) AndAlso _
                          TypeOf value Is IntPtr) Then

                    Dim NumIntPtr As IntPtr

                    NumIntPtr = CType(value, IntPtr)

                    Dim NumToBitArray As Char() = Convert.ToString(NumIntPtr.ToInt32, 2).ToCharArray()
                    Dim ft As Integer = 0
                    For pos As Integer = NumToBitArray.Length - 1 To 0 Step -1
                        If CStr(NumToBitArray(pos)) = "1" Then
                            ft += 1
                        End If
                    Next
                    ConvertTo = ft.ToString

                Else
                    ConvertTo = MyBase.ConvertTo(context, culture, value, destinationType)
                End If

            End Function
            ''' <summary>
            ''' Claims every target type; anything other than an IntPtr going to a string is handed
            ''' to the base TypeConverter.
            ''' </summary>
            Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, _
                    ByVal destinationType As System.Type) As Boolean

                Return True

            End Function
        End Class
        ''' <summary>
        ''' Summarises a ServerPropType as CPU followed by the count of mask bits and Threads
        ''' followed by NumThreads, for example CPU(4) Threads(8); as an ExpandableObjectConverter
        ''' it also lets the grid open its properties.
        ''' </summary>
        Friend Class ServerPropConverter
            Inherits System.ComponentModel.ExpandableObjectConverter

            Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, _
                        ByVal culture As System.Globalization.CultureInfo, _
                        ByVal value As Object, _
                        ByVal destinationType As System.Type) _
                        As Object

                If (destinationType Is GetType(System.String) AndAlso _
                          TypeOf value Is ServerPropType) Then

                    ' Cast the value to a Af object.
                    Dim Af As ServerPropType = CType(value, ServerPropType)
                    Dim NumToBitArray As Char() = Convert.ToString(Af.Affinity.ToInt32, 2).ToCharArray()
                    Dim ft As Integer = 0
                    For pos As Integer = NumToBitArray.Length - 1 To 0 Step -1
                        If CStr(NumToBitArray(pos)) = "1" Then
                            ft += 1
                        End If
                    Next
                    ConvertTo = "CPU(" & ft & ") Threads(" & Af.NumThreads & ")"

                Else
                    ConvertTo = MyBase.ConvertTo(context, culture, value, destinationType)
                End If

            End Function
            Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, _
                    ByVal destinationType As System.Type) As Boolean

                Return True

            End Function
        End Class

        Private m_ServerPropType As ServerPropType
        Public Property ServerProperties As ServerPropType
            Get
                Return m_ServerPropType
            End Get
            Set(value As ServerPropType)
                m_ServerPropType = value
            End Set
        End Property


#End Region

        ''' <summary>
        ''' Exposes the viewport camera's focal distance and lens radius in the grid; ViewPort, kept
        ''' in step by RT_Parameters.ViewPort, must be set before either is read.
        ''' </summary>
        <TypeConverter(GetType(BELSAZO.Engine.Render.ChannelAttributesConverter))> _
        <Editor(GetType(System.Drawing.Design.UITypeEditor), GetType(System.Drawing.Design.UITypeEditor))> _
        Public Class CameraPropType
            Public Sub New()

            End Sub
            <Browsable(False)> _
            Public Property ViewPort() As Viewport
            <Browsable(True)> _
            Public Property FocalDistance() As Single
                Get
                    Return ViewPort.Camera.FocalDistance
                End Get
                Set(ByVal Value As Single)
                    ViewPort.Camera.FocalDistance = Value
                End Set
            End Property

            <Browsable(True)> _
            Public Property LensRadius() As Single
                Get
                    Return ViewPort.Camera.LensRadius
                End Get
                Set(ByVal Value As Single)
                    ViewPort.Camera.LensRadius = Value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Same no-hit distance as Scene.RT_MaxLenght, 10 ^ 14.
        ''' </summary>
        Public Shared ReadOnly RTMaxLenght As Single = 10 ^ 14
    End Class

    ''' <summary>
    ''' One batch of work in RunRendering: the samples, their batch index, the shared parameters,
    ''' the camera at creation time and the thread rendering it. ParallelRow sets Done when it
    ''' finishes, and the polling loop removes the batch once it sees that.
    ''' </summary>
    Private Class PassaDatiRT
        Public objCamera As Instance.BaseCamera
        Public RTParameters As RT_Parameters
        Public Samples() As Engine.AA.Sample
        Public Done As Boolean
        Public Thread As System.Threading.Thread
        Public ReadOnly Property Index() As Integer
        Public Sub New(ByVal v_RTParameters As RT_Parameters, ByVal v_Samples() As Engine.AA.Sample, ByVal v_Index As Integer)
            Index = -1
            Me.RTParameters = v_RTParameters
            Me.objCamera = v_RTParameters.ViewPort.Camera
            Me.Samples = v_Samples
            Me.Done = False
            Me.Index = v_Index
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Marks a scene method as a runnable action with a display name, optional request text and
    ''' argument specs of the form Name;Type;Default, as on ScaleWorld and the massive actions.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)> _
    Public Class CanExecAction
        Inherits System.Attribute

        Public Sub New(ByVal methodName As String, Optional ByVal requestText As String = "", Optional ByVal ActionArguments As String() = Nothing)
            Name = methodName
            Request = requestText
            Arguments = ActionArguments
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Request As String
        Public ReadOnly Property Arguments As String()
    End Class

    Public Structure ActionArgument
        Public Name As String
        Public ArgType As String
        Public DefaultValue As String

        ''' <summary>
        ''' Splits one argument spec on semicolons: Scale;Single;1 gives Name Scale, ArgType Single
        ''' and DefaultValue 1. A spec without exactly three parts leaves all three fields Nothing.
        ''' </summary>
        Public Sub New(ByVal Argument As String)
            Dim arParts() As String = Argument.Split(";".ToCharArray)
            If arParts.Count = 3 Then
                Name = arParts(0)
                ArgType = arParts(1)
                DefaultValue = arParts(2)
            End If
        End Sub
    End Structure

    ''' <summary>
    ''' Undo action kinds for this scene; PushActionStart forwards them as System.Enum.
    ''' </summary>
    Public Enum UndoAction
        engine = 1
    End Enum
End Class
