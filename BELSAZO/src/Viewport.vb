' Software scanline renderer and mouse bridge for one camera's view of a scene. SetScreen sizes a
' 24-bit byte buffer, a per-pixel depth buffer and related arrays. RenderScanLine transforms the
' scene's instances and lets each shape rasterise into those arrays through
' RenderViewportScanLine. Get_ImageBuffer then copies the bytes into the Image bitmap, and
' wireframes are drawn on top with GDI+. Optional paths render at double size and shrink the
' result, add up nine sub-pixel-shifted passes of a helper Viewport in a 16-bit accumulation
' buffer, or leave only a 2D triangle list with rescaled or sorted depths. Mouse events from
' EventControl are hit-tested through the camera to select, hover and forward input to instances,
' raising matching events.
Option Compare Text

#Region "Imports"

Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices
Imports BELSAZO.Instance
Imports BELSAZO.Color

#End Region

Public NotInheritable Class Viewport
    Inherits DisposableBase

#Region "Classi Eventi"

    ''' <summary>
    ''' Arguments passed to the instances' Fire_ methods: the original button, clicks, position and
    ''' wheel delta plus the viewport that saw the event. Handlers can then reach ScreenSize and
    ''' Camera through it, while the public events of Viewport get the plain MouseEventArgs.
    ''' </summary>
    Public Class ViewportEventArgs
        Inherits MouseEventArgs

#Region "Variabili Locali"

        Private m_ViewPort As Viewport

#End Region

#Region "Proprietà"

        Public ReadOnly Property Viewport As Viewport
            Get
                Return m_ViewPort
            End Get
        End Property

#End Region

#Region "Costruttori"

        Public Sub New(ByVal v_ViewPort As Viewport,
                       ByVal e As MouseEventArgs)
            ' Every field of the incoming event is copied, so an instance sees the same position
            ' and button the control reported.
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)

            m_ViewPort = v_ViewPort
        End Sub

#End Region

    End Class

#End Region

#Region "Variabili Locali"

    ''' <summary>
    ''' Used for projection, hit-testing and reaching the scene's selected item; its BeforeDispose
    ''' is relayed as onCameraDispose.
    ''' </summary>
    Private WithEvents m_Camera As BaseCamera
    ''' <summary>
    ''' Assigning a control hooks its mouse events to the handlers at the end of the class; the
    ''' handlers dereference m_Camera.
    ''' </summary>
    Private WithEvents m_EventControl As Control

    ''' <summary>
    ''' Instance under the cursor at the last buttonless move, kept so MouseLeave is fired on it
    ''' once the cursor reaches another instance or empty space.
    ''' </summary>
    Private m_OldInstanceMouseMove As BaseInstance

    ''' <summary>
    ''' Pixel width and height; the byte buffer, depth buffers, row stride and camera projection all
    ''' follow it and are only rebuilt by SetScreen.
    ''' </summary>
    Private m_ScreenSize As Point2D
    ''' <summary>
    ''' Region that Get_ZBuffer writes and RenderWireframe clips to; SetScreen resets it to the
    ''' whole screen unless a set ClipArea is passed.
    ''' </summary>
    Private m_ClipArea As ClipArea
    Private m_Image As Image
    Private m_sOffSet2D As PointF2D
    Private m_bGetBuffer As Boolean
    ''' <summary>
    ''' Read only when SetScreen builds the accumulation fill value, scaled from 0..255 to 0..65535
    ''' and multiplied by the weight.
    ''' </summary>
    Private m_byteBackGround As Byte
    Private m_sWeightABuffer As Single
    Private m_bUseExternalEngine As Boolean
    Private m_bUseExternalEngineZBuffer As Boolean
    Private m_AntiAliasing As Boolean
    Private m_ABufferAA As Boolean
    Private m_ScanLineType As RenderScanLineType
    Private m_bSimpleMaterial As Boolean
    Private m_bFastShade As Boolean
    Private m_bFlatColor As Boolean
    Private m_bShadow As Boolean
    Private m_UseSemplifyShape As Boolean

    ''' <summary>
    ''' Released only in Dispose.
    ''' </summary>
    Private m_ScreenBuffer As Drawing.ImageBase

#End Region

#Region "Variabili a livello di Modulo"

    ''' <summary>
    ''' Row stride in bytes of Buffer: 3 bytes per pixel plus width Mod 4, which always makes a
    ''' multiple of 4 and matches the 4-byte-aligned rows of a Format24bppRgb bitmap. Width 5 gives
    ''' 15 + 1 = 16, width 6 gives 18 + 2 = 20, width 4 gives 12.
    ''' </summary>
    Public XBuffer As Integer
    ''' <summary>
    ''' XBuffer * height bytes, copied in one block into the locked bitmap, so its layout must equal
    ''' the bitmap's.
    ''' </summary>
    Public Buffer() As Byte

    ''' <summary>
    ''' One depth per pixel at index y * width + x, without row padding.
    ''' </summary>
    Public ZBuffer() As Single

    Public ZBufferTransparent() As Single

    Public m_ImageAppo As Image

    Private WithEvents m_Multichannel As Drawing.Multichannel

    Private m_sensor As PixelSensor

    ''' <summary>
    ''' One UInt16 per byte of Buffer (same XBuffer * height length), so Get_ABuffer and Accumulate
    ''' can walk both with one index.
    ''' </summary>
    Public ABuffer() As UInt16
    Public AZBuffer() As Single
    ''' <summary>
    ''' 1024-entry template holding the fill value, replicated across ABuffer by Init_ABuffer.
    ''' </summary>
    Private ABuffer_Line() As UInt16

    ''' <summary>
    ''' Emptied at the start of each RenderScanLine and grown through ReDimDXBuffer during
    ''' rasterisation.
    ''' </summary>
    Public Gouraud2DTrianglesBuffer() As Gouraud2DTriangle

    ''' <summary>
    ''' Depth range reset to inverted extremes before the external-engine pass and used afterwards
    ''' to rescale the triangle depths.
    ''' </summary>
    Friend MinZ As Single
    Friend MaxZ As Single

    ''' <summary>
    ''' Upper bound on each side when the size is taken from a Graphics.
    ''' </summary>
    Private cstMaxScreenSize As Integer = 20000
    ''' <summary>
    ''' Depths at or below this are treated as empty pixels by Get_ZBuffer.
    ''' </summary>
    Public Const MinZBuffer As Single = -1.6947395E+38!

#End Region

#Region "Eventi"

    Public Event onScreenSet()
    Public Event onRender()

    Public Event onRefreshRTChannel()
    Public Event onCameraDispose()

    Public Event RefreshViewport()

    Public Event onSaveRender(ByVal filename As String)

    ''' <summary>
    ''' Raised from MouseDown hit-testing; InstanceSelected also receives the whole hit list.
    ''' </summary>
    Public Event InstanceSelected(ByVal instance As BaseInstance, ByVal Instances As List(Of InstanceHitted), ByVal e As MouseEventArgs)
    Public Event NoInstanceSelected(ByVal e As MouseEventArgs)
    Public Event InstanceUnSelected(ByVal objInstance As BaseInstance, ByVal e As MouseEventArgs)

    Public Event InstanceMouseEnter(ByVal objInstance As BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseMove(ByVal objInstance As BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseLeave(ByVal objInstance As BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseClick(ByVal objInstance As BaseInstance, ByVal e As MouseEventArgs)
    Public Event InstanceMouseDoubleClick(ByVal objInstance As BaseInstance, ByVal e As MouseEventArgs)

#End Region

#Region "Enumerate"

    ''' <summary>
    ''' Chooses between the shapes' Gouraud and Phong rasterisers; Phong also enables transparent
    ''' sorting and the accumulation-buffer antialiasing.
    ''' </summary>
    Public Enum RenderScanLineType
        Gouraud = 1
        Phong = 2
    End Enum

#End Region

#Region "Costruttore"

    ''' <summary>
    ''' Initialize leaves 1x1 buffers; SetScreen must be called with the real size before rendering.
    ''' </summary>
    Public Sub New(ByVal v_Camera As BaseCamera)

        m_Camera = v_Camera

        Initialize()

    End Sub

#End Region

#Region "Proprietà"

    Public Property Camera As BaseCamera
        Get
            Return m_Camera
        End Get
        Set(ByVal value As BaseCamera)
            m_Camera = value
            ' Keeps the projection consistent with the current ScreenSize when the camera is
            ' swapped.
            If Not m_Camera Is Nothing Then m_Camera.RefreshProjectionMatrix(ScreenSize)
        End Set
    End Property

    <Browsable(False)>
    Public Property EventControl As Control
        Get
            Return m_EventControl
        End Get
        Set(ByVal value As Control)
            m_EventControl = value
        End Set
    End Property

    Public ReadOnly Property Width As Integer
        Get
            Return m_ScreenSize.X
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return m_ScreenSize.Y
        End Get
    End Property

    Public Property Image As Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As Image)
            m_Image = value
        End Set
    End Property

    Public ReadOnly Property ScreenSize As Point2D
        Get
            Return m_ScreenSize
        End Get
    End Property

    Public Property OffSet2D As PointF2D
        Get
            Return m_sOffSet2D
        End Get
        Set(ByVal value As PointF2D)
            m_sOffSet2D = value
        End Set
    End Property

    Public Property GetBuffer As Boolean
        Get
            Return m_bGetBuffer
        End Get
        Set(ByVal value As Boolean)
            m_bGetBuffer = value
        End Set
    End Property

    Public Property BackGround As Byte
        Get
            Return m_byteBackGround
        End Get
        Set(ByVal value As Byte)
            m_byteBackGround = value
        End Set
    End Property

    Public Property AntiAliasing As Boolean
        Get
            Return m_AntiAliasing
        End Get
        Set(ByVal value As Boolean)
            m_AntiAliasing = value
        End Set
    End Property

    Public Property ABufferAA As Boolean
        Get
            Return m_ABufferAA
        End Get
        Set(ByVal value As Boolean)
            m_ABufferAA = value
        End Set
    End Property

    Public ReadOnly Property Multichannel As Drawing.Multichannel
        Get
            Return m_Multichannel
        End Get
    End Property

    Public Property Shadow As Boolean
        Get
            Return m_bShadow
        End Get
        Set(ByVal value As Boolean)
            m_bShadow = value
        End Set
    End Property

    Public Property UseSemplifyShape As Boolean
        Get
            Return m_UseSemplifyShape
        End Get
        Set(ByVal value As Boolean)
            m_UseSemplifyShape = value
        End Set
    End Property

    Friend ReadOnly Property ClipArea As ClipArea
        Get
            Return m_ClipArea
        End Get
    End Property

    Friend ReadOnly Property UseExternalEngine As Boolean
        Get
            Return m_bUseExternalEngine
        End Get
    End Property

    Friend Property WeightABuffer As Single
        Get
            Return m_sWeightABuffer
        End Get
        Set(ByVal value As Single)
            m_sWeightABuffer = value
        End Set
    End Property

    Friend ReadOnly Property ScanLineType As RenderScanLineType
        Get
            Return m_ScanLineType
        End Get
    End Property

    Friend ReadOnly Property SimpleMaterial As Boolean
        Get
            Return m_bSimpleMaterial
        End Get
    End Property

    Friend ReadOnly Property FastShade As Boolean
        Get
            Return m_bFastShade
        End Get
    End Property

    Friend ReadOnly Property FlatColor As Boolean
        Get
            Return m_bFlatColor
        End Get
    End Property

    Friend Property Sensor As PixelSensor
        Get
            Return m_sensor
        End Get
        Set(ByVal value As PixelSensor)
            m_sensor = value
        End Set
    End Property

#End Region

#Region "Sub e Function"

    ''' <summary>
    ''' Resets every render flag to its default, replaces the channel set and rebuilds 1x1 buffers.
    ''' Image, Camera and EventControl are left as they are.
    ''' </summary>
    Private Sub Initialize()

        Try

            'Flags
            m_byteBackGround = 255
            m_bGetBuffer = True
            m_sOffSet2D = New PointF2D(0, 0)
            m_sWeightABuffer = 0
            m_bUseExternalEngine = False
            m_bUseExternalEngineZBuffer = True
            m_AntiAliasing = False
            m_ABufferAA = False
            m_bShadow = False

            ' Per evitare che rimangano in memoria i canali precedenti
            ' che non necessariamente verrano rimpiazzati
            If Not m_Multichannel Is Nothing Then m_Multichannel.Dispose()

            'Canali
            m_Multichannel = New Drawing.Multichannel

            If Not m_ImageAppo Is Nothing Then
                m_ImageAppo.Dispose()
                m_ImageAppo = Nothing
            End If

            ' With no Graphics, m_Image is not touched and the scratch bitmap is not recreated.
            SetScreen(Nothing, 1, 1, False)

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Same as Initialize, so Shadow, AntiAliasing, BackGround and the other flags return to their
    ''' defaults too.
    ''' </summary>
    Public Sub Clear()

        Try

            Initialize()

        Catch ex As System.Exception

            Throw New BELSAZO.Exception.Exception(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Arrays are dropped whether or not disposing is set; only the screen buffer and the scratch
    ''' image get Dispose calls, and only when disposing.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If Not m_Disposed Then

            If disposing Then

                If Not m_ScreenBuffer Is Nothing Then
                    m_ScreenBuffer.Dispose()
                End If

                If Not Buffer Is Nothing Then
                    Buffer = Nothing
                End If

                If Not ZBuffer Is Nothing Then
                    ZBuffer = Nothing
                End If

                If Not ZBufferTransparent Is Nothing Then
                    ZBufferTransparent = Nothing
                End If

                If Not m_ImageAppo Is Nothing Then m_ImageAppo.Dispose()

                If Not ABuffer Is Nothing Then
                    ABuffer = Nothing
                End If

                If Not ABuffer_Line Is Nothing Then
                    ABuffer_Line = Nothing
                End If

                If Not Gouraud2DTrianglesBuffer Is Nothing Then
                    Gouraud2DTrianglesBuffer = Nothing
                End If

            End If

            m_ScreenBuffer = Nothing
            Buffer = Nothing
            ZBuffer = Nothing
            ZBufferTransparent = Nothing
            m_ImageAppo = Nothing
            ABuffer = Nothing
            ABuffer_Line = Nothing
            Gouraud2DTrianglesBuffer = Nothing

        End If

        MyBase.Dispose(disposing)

        m_Disposed = True

    End Sub

    Public Sub Save(ByVal FileName As String)

        ' With Option Compare Text and ToUpper the extension match ignores case. .HDR writes the
        ' channel data directly, any other extension goes through ToBitmap first.
        If Path.GetExtension(FileName).ToUpper = ".HDR" Then
            Multichannel.BufferChannel.SavePicture(FileName)
        Else
            Multichannel.BufferChannel.ToBitmap(New Point2D(0, 0), 0).SavePicture(FileName)
        End If

        ' Raised only after the save returns without throwing.
        RaiseEvent onSaveRender(FileName)

    End Sub

    ''' <summary>
    ''' Allocates ABuffer at one entry per byte of Buffer. With bZeroState it stays all zeros;
    ''' otherwise it is filled with the ABuffer_Line value by copying ever larger blocks of itself.
    ''' </summary>
    Public Sub Init_ABuffer(ByVal bZeroState As Boolean)

        If Not ABuffer Is Nothing Then ABuffer = Nothing

        ReDim ABuffer(XBuffer * m_ScreenSize.Y - 1)

        If bZeroState Then Exit Sub

        Dim appoC As Integer = 0

        Dim appoC2 As Integer = ABuffer_Line.Length

        ' Clamp keeps the first copy inside ABuffer when it is shorter than the 1024-entry
        ' template, e.g. a 1x1 screen gives XBuffer 4 and 4 entries.
        Array.Copy(ABuffer_Line, 0, ABuffer, 0, Clamp(ABuffer_Line.Length, 0, ABuffer.Length))

        ' Each round copies the filled prefix right after itself, doubling it. For 3000 entries:
        ' 1024 from the template, then 1024 more to reach 2048, then the last 952 (3000 - 2048),
        ' after which appoC2 is 4096 and the loop ends. When the length is exactly 1024 one round
        ' copies zero entries.
        Do Until appoC2 > ABuffer.Length

            appoC += 1
            If appoC2 + appoC2 > ABuffer.Length Then
                Array.Copy(ABuffer, 0, ABuffer, appoC2, ABuffer.Length - appoC2)
            Else
                Array.Copy(ABuffer, 0, ABuffer, appoC2, appoC2)
            End If
            appoC2 += appoC2

        Loop

    End Sub

    ''' <summary>
    ''' Rebuilds the screen size, clip area, stride and every per-pixel array, so all buffer
    ''' contents are lost. Passing a Graphics also replaces Image and the scratch bitmap. The
    ''' projection is refreshed and onScreenSet raised afterwards. ABuffer is not reallocated here;
    ''' Init_ABuffer does that from the new stride.
    ''' </summary>
    Public Sub SetScreen(ByRef G As Graphics,
                         ByVal iWidth As Integer,
                         ByVal iHeight As Integer,
                         ByVal bABuffer As Boolean,
                         Optional ByVal RenderClipArea As ClipArea = Nothing)

        If Not G Is Nothing Then
            If Not m_Image Is Nothing Then m_Image.Dispose()

            ' The visible clip bounds are Single and are clamped to 1..cstMaxScreenSize before
            ' becoming the integer size.
            m_ScreenSize.X = Clamp(G.VisibleClipBounds.Width, 1, cstMaxScreenSize)
            m_ScreenSize.Y = Clamp(G.VisibleClipBounds.Height, 1, cstMaxScreenSize)

            m_Image = New Bitmap(m_ScreenSize.X, m_ScreenSize.Y, G)
        Else
            ' Sizes given directly are used unclamped.
            m_ScreenSize.X = iWidth
            m_ScreenSize.Y = iHeight
        End If

        ' m_ClipArea is taken from the argument when IsSet is True, otherwise it is set to
        ' the whole screen.
        If RenderClipArea.IsSet Then
            m_ClipArea = RenderClipArea
        Else
            m_ClipArea = New ClipArea(0, 0, m_ScreenSize.X, m_ScreenSize.Y)
        End If

        ' Stride must be computed before Buffer and after the size; see XBuffer for worked values.
        XBuffer = m_ScreenSize.X * 3 + (m_ScreenSize.X Mod 4)

        If Not Buffer Is Nothing Then Buffer = Nothing
        ReDim Buffer(XBuffer * m_ScreenSize.Y - 1)

        If Not ZBuffer Is Nothing Then ZBuffer = Nothing
        ReDim ZBuffer(m_ScreenSize.X * m_ScreenSize.Y - 1)

        If Not ZBufferTransparent Is Nothing Then ZBufferTransparent = Nothing
        ReDim ZBufferTransparent(m_ScreenSize.X * m_ScreenSize.Y - 1)

        If Not ABuffer_Line Is Nothing Then ABuffer_Line = Nothing
        ReDim ABuffer_Line(1023)

        ' BackGround 255 with weight 1/9 gives 65535 / 9 ≈ 7281.7, stored as 7282; with the
        ' default weight 0 the fill is 0.
        Dim str As UInt16 = CInt(m_byteBackGround / 255 * 65535 * m_sWeightABuffer)

        For c As Integer = 0 To (ABuffer_Line.Length - 1)
            ABuffer_Line(c) = str
        Next

        If Not G Is Nothing Then
            If Not m_ImageAppo Is Nothing Then m_ImageAppo.Dispose()
            ' Created only on the Graphics path, so GenerateAntialiasing relies on an earlier
            ' SetScreen call that received a Graphics.
            m_ImageAppo = New Bitmap(m_ScreenSize.X, m_ScreenSize.Y)
        End If

        ' Forces collection of the large arrays released just above before the caller renders
        ' again.
        GC.Collect()

        If Not m_Camera Is Nothing Then m_Camera.RefreshProjectionMatrix(ScreenSize)

        RaiseEvent onScreenSet()

    End Sub

    ''' <summary>
    ''' Shrinks the double-size render: m_Image is drawn at half scale into the scratch bitmap,
    ''' copied back into the top-left of m_Image, and the screen is reset to half the current size.
    ''' The Graphics on m_Image is returned with antialiased smoothing.
    ''' </summary>
    Friend Function GenerateAntialiasing() As Graphics

        Dim G As Graphics
        G = Graphics.FromImage(m_ImageAppo)
        G.ScaleTransform(0.5!, 0.5!)
        G.InterpolationMode = InterpolationMode.HighQualityBicubic
        G.DrawImage(m_Image, 0, 0)
        G.Dispose()

        Dim G1 As Graphics
        G1 = Graphics.FromImage(m_Image)
        G1.DrawImage(m_ImageAppo, 0, 0)

        ' Halves the size doubled by RenderScanLine. m_Image keeps its larger pixel size until the
        ' next RefreshSize compares it with ScreenSize.
        SetScreen(Nothing, (Width * 0.5!), (Height * 0.5!), False)

        G1.SmoothingMode = SmoothingMode.AntiAlias
        Return G1

    End Function

    ''' <summary>
    ''' Clears the colour bytes and fills both depth buffers with the same value before a scanline
    ''' pass.
    ''' </summary>
    Friend Sub Init_Buffer()

        ' Every colour byte is set to 255 whatever BackGround holds.
        For i As Integer = 0 To Buffer.Length - 1 : Buffer(i) = 255 : Next

        ' One value built from four identical bytes is written to every depth entry.
        Dim sFill As Single = BitConverter.ToSingle(New Byte() {254, 254, 254, 254}, 0)
        For i As Integer = 0 To ZBuffer.Length - 1 : ZBuffer(i) = sFill : Next

        ' The transparent depth buffer starts as an exact copy, so both buffers share the same
        ' starting state.
        ZBufferTransparent = CType(ZBuffer.Clone, Single())

    End Sub

#End Region

#Region "Funzioni Buffer"

    ''' <summary>
    ''' Public lock object held while Buffer is copied into the bitmap; other code can take it to
    ''' avoid touching the bitmap mid-copy.
    ''' </summary>
    Public ReadOnly Property BMPLockKey As Object = New Object

    ''' <summary>
    ''' Copies Buffer into m_Image through LockBits. This relies on the bitmap being exactly
    ''' ScreenSize in 24bpp, which RefreshSize ensures, so the stride equals XBuffer.
    ''' </summary>
    Public Sub Get_ImageBuffer()

        SyncLock BMPLockKey

            Dim BMP As Bitmap = m_Image

            Dim BMPBuffer As BitmapData = Nothing
            Dim BufferLocked As Boolean = False

            Try

                BMPBuffer = BMP.LockBits(New Rectangle(0, 0, BMP.Size.Width,
                                                       BMP.Size.Height),
                                         ImageLockMode.WriteOnly,
                                         PixelFormat.Format24bppRgb)

                BufferLocked = True

                ' Copies Buffer.Length bytes in one block, padding bytes included.
                Marshal.Copy(Buffer, 0, BMPBuffer.Scan0, Buffer.Length)

                BMP.UnlockBits(BMPBuffer)

                BufferLocked = False

            Catch ex As Exception.Exception

                ' Unlocks only if LockBits succeeded, and ignores any failure while doing so.
                If BufferLocked Then
                    Try
                        BMP.UnlockBits(BMPBuffer)
                    Catch e As System.Exception
                    End Try

                End If

            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' A channel refresh pushes the current bytes into the bitmap before listeners are told.
    ''' </summary>
    Private Sub m_Multichannel_onRefreshChannelBuffer() Handles m_Multichannel.onRefreshChannelBuffer

        Get_ImageBuffer()

        RaiseEvent onRefreshRTChannel()

    End Sub

    ''' <summary>
    ''' Converts the accumulation buffer back to bytes, e.g. 65535 becomes 255 and 32768 becomes
    ''' 127.5, which CInt rounds to 128. The bitmap is then updated.
    ''' </summary>
    Public Sub Get_ABuffer()

        For c2 As Integer = 0 To Buffer.Length - 1

            Buffer(c2) = CInt(ABuffer(c2) / 65535 * 255)

        Next

        Get_ImageBuffer()

    End Sub

    ''' <summary>
    ''' Adds one pass into ABuffer at the given weight and clamps each sum to 0..65535. For example,
    ''' nine passes of the 7282 background fill sum to 65538 and clamp to 65535.
    ''' </summary>
    Private Sub Accumulate(ByRef v_ABuffer() As UInt16, ByRef sWeight As Single)

        Dim out As Single

        For c2 As Integer = 0 To Buffer.Length - 1
            out = ABuffer(c2) + v_ABuffer(c2) * sWeight
            If out < 0 Then out = 0 : GoTo a
            If out > UInt16.MaxValue Then out = UInt16.MaxValue
a:
            ABuffer(c2) = out

        Next

    End Sub

    ''' <summary>
    ''' Replaces m_Image with a blank 24bpp bitmap only when its pixel size differs from ScreenSize.
    ''' Buffer is left unchanged.
    ''' </summary>
    Friend Sub RefreshSize()

        Dim myImg As Bitmap = m_Image

        'Il .Size.With/Height ritornano le Size reali del BMP
        If myImg.Size.Width = m_ScreenSize.X And
           myImg.Size.Height = m_ScreenSize.Y Then Exit Sub

        If Not m_Image Is Nothing Then
            m_Image.Dispose()
            m_Image = Nothing
        End If

        m_Image = New Bitmap(m_ScreenSize.X, m_ScreenSize.Y, PixelFormat.Format24bppRgb)

    End Sub

    ''' <summary>
    ''' Writes the depth buffer into Buffer as a normalised image over the clip area, then copies it
    ''' to the bitmap.
    ''' </summary>
    Public Sub Get_ZBuffer()

        Dim c As Integer, c2 As Integer
        Dim out As Single
        Dim BCol As ColorF = ColorF.Zero
        Dim YyXBuffer As Integer

        Dim MaxZval As Single = Single.MaxValue
        Dim MinZval As Single = -Single.MaxValue

        ' MaxZval ends as the smallest value above MinZBuffer and MinZval as the largest entry of
        ' all.
        For c2 = 0 To ZBuffer.Length - 1
            If ZBuffer(c2) < MaxZval And ZBuffer(c2) > MinZBuffer Then MaxZval = ZBuffer(c2)
            If ZBuffer(c2) > MinZval Then MinZval = ZBuffer(c2)
        Next

        ' A flat range uses a factor of 1 instead of dividing by zero.
        Dim DiffZ As Single = MinZval - MaxZval
        Dim InverseDiffZ As Single
        If DiffZ <> 0 Then
            InverseDiffZ = 1 / DiffZ
        Else
            InverseDiffZ = 1
        End If

        ' Only rows and columns inside the clip area are written; the byte row starts at y *
        ' XBuffer.
        For c2Y As Integer = m_ClipArea.Top To m_ClipArea.Down - 1

            YyXBuffer = XBuffer * c2Y

            For c2X As Integer = m_ClipArea.Left To m_ClipArea.Right - 1

                If ZBuffer(c2Y * m_ScreenSize.X + c2X) > MinZBuffer Then
                    ' With smallest 2, largest 10 and a pixel at 6: 1 - (6 - 2) / 8 = 0.5; the
                    ' smallest depth maps to 1 and the largest to 0. Empty pixels keep their
                    ' bytes.
                    out = 1 - InverseDiffZ * (ZBuffer(c2Y * m_ScreenSize.X + c2X) - MaxZval)
                    BCol.set_Values(out)
                    BCol.ToBMPBuffer(Buffer, c2X * 3 + YyXBuffer)
                Else
                    out = 1
                End If

            Next

        Next

        Get_ImageBuffer()

    End Sub

#End Region

#Region "Rendering"

    ''' <summary>
    ''' Renders the scene into the buffers and then the bitmap. The external-engine flag stops after
    ''' rasterising and leaves only the triangle list. Otherwise it either renders once, or renders
    ''' nine sub-pixel passes when ABufferAA is set with Phong. It then halves a double-size image
    ''' when AntiAliasing is set, overlays wireframe-only instances and raises onRender. Any failure
    ''' is wrapped in the library exception.
    ''' </summary>
    Public Sub RenderScanLine(ByVal objScene As Scene,
                              ByVal ScanLineType As RenderScanLineType,
                              ByVal bOnlyScanLineInstances As Boolean,
                              ByVal bUseExternalEngine As Boolean,
                              ByVal bUseExternalEngineZBuffer As Boolean,
                              ByVal bSimpleMaterial As Boolean,
                              ByVal bFastShade As Boolean,
                              ByVal bFlatColor As Boolean,
                              ByVal bAlsoWireFrame As Boolean)

        Try

            If m_Image Is Nothing Then Throw New Exception.ScreenBufferNothingException
            If m_Camera Is Nothing Then Throw New Exception.CameraNothingException

            m_Camera.RefreshProjectionMatrix(ScreenSize)

            Dim objInstance As BaseInstance

            ' Stored so the shapes can read the chosen mode and material options through the
            ' Friend properties during rasterisation.
            m_ScanLineType = ScanLineType
            m_bSimpleMaterial = bSimpleMaterial
            m_bFastShade = bFastShade
            m_bFlatColor = bFlatColor

            If m_bShadow Then
                ' Shadows are precomputed before any instance is transformed or drawn.
                objScene.PrecalcScanlineShadows(ScanLineType, bOnlyScanLineInstances)
            End If

            Gouraud2DTrianglesBuffer = Nothing
            ReDim Gouraud2DTrianglesBuffer(-1)

            m_bUseExternalEngine = bUseExternalEngine
            m_bUseExternalEngineZBuffer = bUseExternalEngineZBuffer

            If m_bUseExternalEngine Then

                For Each objInstance In objScene.AllInstances
                    If objInstance.Visible AndAlso
                     Not objInstance.Equals(m_Camera) AndAlso
                     objInstance.CanRender Then objInstance.Transform(m_Camera)
                Next

                MinZ = Single.MaxValue
                MaxZ = Single.MinValue

                RenderViewportScanLine(objScene, ScanLineType, bAlsoWireFrame)

                ' Returns before the bitmap copy, wireframe overlay and onRender.
                Exit Sub

            End If

            ' Doubles the screen for supersampling; GenerateAntialiasing near the end halves it
            ' again, so both must run in the same call.
            If m_AntiAliasing Then SetScreen(Nothing, Width * 2, Height * 2, False)

            For Each objInstance In objScene.AllInstances
                If objInstance.Visible AndAlso
                Not objInstance.Equals(m_Camera) AndAlso
                    objInstance.CanRender Then objInstance.Transform(m_Camera)
            Next

            ' Transforms are done once above, so every sub-pixel pass reuses the same transformed
            ' instances.
            If m_ABufferAA And ScanLineType = RenderScanLineType.Phong Then

                ' Resets this viewport's buffers at the current size, and Init_ABuffer(True) below
                ' leaves the accumulator all zeros.
                SetScreen(Nothing, Width, Height, True)
                RefreshSize()
                Init_Buffer()
                Init_ABuffer(True)

                ' The helper viewport shares the camera and owns its own buffers. Each pass is
                ' rendered there and summed here.
                Dim Vp As New Viewport(m_Camera)

                Vp.BackGround = m_byteBackGround

                ' Nine passes, each worth 1/9; the share travels through the helper's
                ' WeightABuffer rather than the Accumulate weight.
                Dim Weight As Single = 1 / (3 * 3)

                Vp.WeightABuffer = Weight
                ' Must come after WeightABuffer and BackGround, because SetScreen bakes both into
                ' the fill template that Init_ABuffer replicates.
                Vp.SetScreen(Nothing, Width, Height, False)

                Vp.ABufferAA = True
                ' The passes draw with this viewport's settings, not a new viewport's defaults.
                Vp.Shadow = m_bShadow
                Vp.GetBuffer = m_bGetBuffer
                Vp.m_bSimpleMaterial = m_bSimpleMaterial
                Vp.UseSemplifyShape = m_UseSemplifyShape
                Vp.Camera = m_Camera

                ' Configurazione RGSS a 4 campionamenti
                Dim PuntoRGSS(4) As PointF2D
                PuntoRGSS(1) = New PointF2D(0.625, 0.125)
                PuntoRGSS(2) = New PointF2D(0.125, 0.375)
                PuntoRGSS(3) = New PointF2D(0.875, 0.625)
                PuntoRGSS(4) = New PointF2D(0.375, 0.875)

                Dim iDivX As Integer = 3
                Dim iDivY As Integer = 3

                ' Arrays are used from index 1, so index 0 stays empty.
                Dim Punto(0 To (iDivX * iDivY)) As PointF2D

                ' iDivX x iDivY 
                ' Configurazione plaustibile di 9 campionamenti subpixel ...

                Punto(1) = New PointF2D(0.5, 0.5)
                Punto(2) = New PointF2D(1 / 6, 17 / 18)
                Punto(3) = New PointF2D(0.5, 1 / 6)
                Punto(4) = New PointF2D(0.5, 1 - 1 / 6)
                Punto(5) = New PointF2D(1 / 6, 5 / 18)
                Punto(6) = New PointF2D(1 - 1 / 6, 7 / 18)
                Punto(7) = New PointF2D(1 / 6, 11 / 18)
                Punto(8) = New PointF2D(1 - 1 / 6, 13 / 18)
                Punto(9) = New PointF2D(1 - 1 / 6, 1 / 18)

                For z As Integer = 1 To (iDivX * iDivY)
                    Vp.Init_Buffer()
                    Vp.Init_ABuffer(False)
                    ' Samples sit in the unit pixel square and are shifted to -0.5..0.5. Sample 1
                    ' (0.5, 0.5) gives no shift; sample 2 (1/6, 17/18) gives (-1/3, 4/9).
                    Vp.OffSet2D = New PointF2D((Punto(z).X - 0.5), (Punto(z).Y - 0.5))
                    Vp.RenderViewportScanLine(objScene, ScanLineType, False)
                    ' Each pass's full accumulation buffer, background fill included, is summed at
                    ' weight 1.
                    Accumulate(Vp.ABuffer, 1)
                Next

                ' Converts the summed passes to bytes and updates the bitmap; the helper is
                ' disposed only afterwards.
                Get_ABuffer()
                Vp.Dispose()
                Vp = Nothing

            Else

                ' The bitmap must match ScreenSize before Get_ImageBuffer copies into it.
                RefreshSize()
                RenderViewportScanLine(objScene, ScanLineType, False)

                Get_ImageBuffer()

            End If

            If m_AntiAliasing Then GenerateAntialiasing()

            ' Empty colour means no clear, and True limits the overlay to instances that cannot be
            ' rendered by scanline.
            If Not bOnlyScanLineInstances And m_bGetBuffer = True Then RenderWireframe(objScene, System.Drawing.Color.Empty, True)

            RaiseEvent onRender()

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Rasterises every eligible instance through its shape, then draws sorted transparent Phong
    ''' polygons. With the external engine it also rewrites the collected triangle depths. Buffers
    ''' are cleared first only when the external engine is off.
    ''' </summary>
    Friend Sub RenderViewportScanLine(ByVal objScene As Scene,
                                      ByVal ScanLineType As RenderScanLineType,
                                      ByVal bAlsoWireFrame As Boolean)

        Try

            If Not m_bUseExternalEngine Then Init_Buffer()

            Dim bCurrentInstanceIsTransparent As Boolean = False

            Dim Lights() As Light
            Dim objInstance As BaseInstance

            Lights = Light.ToArray(objScene.Lights)

            ' Without shadows each light's shadow colour is set to one, which also changes the
            ' scene's lights after the render.
            If m_bShadow = False Then
                For c As Integer = 0 To Lights.Length - 1
                    Lights(c).Set_ShadowColor(ColorF.One)
                Next
            End If

            Dim Instances As BaseInstances = Nothing

            ' GetBuffer off restricts drawing to the scene's Objects collection.
            If GetBuffer = True Then
                Instances = objScene.AllInstances
            Else
                Instances = objScene.Objects
            End If

            Dim objLight As Light = Nothing

            For Each objInstance In Instances

                With objInstance
                    If .Visible Then
                        If Not .Shape Is Nothing Then
                            If Not .Equals(m_Camera) Then
                                If .CanRender Then
                                    ' Instances not meant for scanline still go through when
                                    ' wireframe is also requested or the external engine collects
                                    ' triangles.
                                    If .CanRenderScanline Or bAlsoWireFrame Or m_bUseExternalEngine Then
                                        Select Case ScanLineType

                                            Case RenderScanLineType.Gouraud
                                                ' Gouraud
                                                .Shape.Gouraud(objInstance, m_Camera, Me, Lights)

                                            Case RenderScanLineType.Phong
                                                ' Phong
                                                bCurrentInstanceIsTransparent = False
                                                ' Transparent materials are skipped here only when
                                                ' the shape is a mesh; RenderTransparentPhong draws
                                                ' them once all opaque instances are done.
                                                If Not .Material Is Nothing Then
                                                    If .Material.Trasparent Then
                                                        bCurrentInstanceIsTransparent = Not Shape.Mesh.MeshShape(objInstance) Is Nothing
                                                    End If
                                                End If
                                                If bCurrentInstanceIsTransparent = False Then .Shape.Phong(objInstance, m_Camera, Me, Lights)

                                        End Select
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With

            Next

            ' Runs after the opaque pass so the transparent polygons are drawn over it.
            If ScanLineType = RenderScanLineType.Phong Then RenderTransparentPhong(objScene)

            If m_bUseExternalEngine Then

                Dim iTrianglesUbound As Integer = Gouraud2DTrianglesBuffer.Length
                Dim Range As Single = MaxZ - MinZ
                ' The range is widened by 0.1 / range and depths are shifted by half that, so
                ' results fall strictly inside 0..1. With MinZ 0 and MaxZ 10: range 10.01, depth 0
                ' becomes about 0.9995 and depth 10 about 0.0005, nearer depths giving larger
                ' values.
                Dim OffSet As Single = 0.1 / Range
                Dim CorrSet As Single = OffSet / 2
                Range += OffSet

                Dim InverseZGap As Single

                If Range <> 0 Then
                    If m_bUseExternalEngineZBuffer Then
                        InverseZGap = 1 / Range
                    Else
                        InverseZGap = 2.1464836E+9! / Range
                    End If
                Else
                    InverseZGap = 1
                End If

                Dim itmp As Integer()

                ' Either rewrite each vertex depth in place, or order the triangles by mean depth.
                If m_bUseExternalEngineZBuffer Then
                    For c As Integer = 0 To iTrianglesUbound - 1
                        Gouraud2DTrianglesBuffer(c).Z1 = 1 - (InverseZGap * (Gouraud2DTrianglesBuffer(c).Z1 - MinZ + CorrSet))
                        Gouraud2DTrianglesBuffer(c).Z2 = 1 - (InverseZGap * (Gouraud2DTrianglesBuffer(c).Z2 - MinZ + CorrSet))
                        Gouraud2DTrianglesBuffer(c).Z3 = 1 - (InverseZGap * (Gouraud2DTrianglesBuffer(c).Z3 - MinZ + CorrSet))
                    Next
                Else
                    ReDim itmp(iTrianglesUbound - 1)
                    For c As Integer = 0 To iTrianglesUbound - 1
                        With Gouraud2DTrianglesBuffer(c)
                            ' The key is the triangle's mean depth minus MinZ, times a fixed
                            ' factor so CInt keeps enough precision.
                            itmp(c) = CInt(InverseZGap * (
                                  (.Z1 + .Z2 + .Z3) * 0.33333333333333! - MinZ))
                        End With
                    Next
                    ' Sorts the triangles by ascending key together with the keys.
                    Array.Sort(itmp, Gouraud2DTrianglesBuffer)
                End If

            End If

        Catch ex As System.Exception

            Throw ex

        End Try

    End Sub

    ''' <summary>
    ''' Gathers the polygons of every mesh whose opacity intensity is below 1 and orders all of them
    ''' by a shared depth key. Each run of consecutive polygons from the same instance is passed to
    ''' that mesh's PhongTransparent, so one instance can be drawn in several runs when its polygons
    ''' interleave with others'.
    ''' </summary>
    Private Sub RenderTransparentPhong(ByVal objScene As Scene)

        Dim Instance As BaseInstance
        Dim iPoligoni As Integer = -1
        Dim sMinZ As Single = Single.MaxValue
        Dim sMaxZ As Single = Single.MinValue

        Dim ArrDistanzaCentroidePoligono() As Single = New Single() {}
        Dim ArrZBuffer() As Integer = New Integer() {}
        Dim ArrPoligoniZOrdinati() As Shape.Mesh.tpSortPolygons = New Shape.Mesh.tpSortPolygons() {}
        Dim ArrPsuedoBufferPoligoniTrasparenti() As Integer = New Integer() {}
        Dim objMesh As Shape.Mesh = Nothing

        For Each Instance In objScene.AllInstances

            With Instance

                If .Visible Then
                    If Not .Shape Is Nothing Then
                        If Not .Equals(m_Camera) Then
                            If .CanRender Then
                                If .CanRenderScanline Then
                                    If Not (.Material Is Nothing) Then
                                        If .Material.OpacityMap.Intensity < 1 Then
                                            objMesh = Shape.Mesh.MeshShape(Instance)
                                            If Not (objMesh Is Nothing) Then
                                                ' Appends to the shared arrays by reference,
                                                ' advancing iPoligoni as the last used index and
                                                ' widening sMinZ and sMaxZ.
                                                objMesh.get_PolygonsToRender(Instance, m_Camera, iPoligoni, sMinZ, sMaxZ, ArrDistanzaCentroidePoligono, ArrPoligoniZOrdinati)
                                            End If
                                            objMesh = Nothing
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End With

        Next

        ' Trims to iPoligoni + 1 entries; with no transparent polygons iPoligoni is -1 and every
        ' array becomes empty.
        ReDim Preserve ArrDistanzaCentroidePoligono(iPoligoni)
        ReDim Preserve ArrZBuffer(iPoligoni)
        ReDim Preserve ArrPoligoniZOrdinati(iPoligoni)
        ReDim Preserve ArrPsuedoBufferPoligoniTrasparenti(iPoligoni)

        Dim sRangeZ As Single = sMaxZ - sMinZ

        Dim sInverseZGap As Single

        If sRangeZ <> 0 Then
            ' A single polygon or equal distances give a zero range, and the factor 1 is used
            ' instead.
            sInverseZGap = 2.1464836E+9! / sRangeZ
        Else
            sInverseZGap = 1
        End If

        For iZByDist As Integer = 0 To ArrDistanzaCentroidePoligono.Length - 1
            ' Integer keys from the distance above sMinZ, so Array.Sort can order the polygon
            ' records with them.
            ArrZBuffer(iZByDist) = sInverseZGap * (ArrDistanzaCentroidePoligono(iZByDist) - sMinZ)
        Next

        ArrDistanzaCentroidePoligono = Nothing

        ' Ascending key order with the records kept in step.
        Array.Sort(ArrZBuffer, ArrPoligoniZOrdinati)

        Dim iPsuedoPoligoni() As Integer = New Integer() {}
        Dim iPsuedoPoligoniIndex As Integer = -1
        Dim objTmpInstance As BaseInstance = Nothing
        objMesh = Nothing

        For c As Integer = 0 To ArrPoligoniZOrdinati.Length - 1

            Instance = ArrPoligoniZOrdinati(c).iInstance

            ' A change of instance flushes the previous run before the new polygon is added.
            If Not Instance.Equals(objTmpInstance) And Not (objTmpInstance Is Nothing) Then

                objMesh = Shape.Mesh.MeshShape(objTmpInstance)

                ' Trims the growable index array to the run's length before handing it over.
                ReDim Preserve iPsuedoPoligoni(iPsuedoPoligoniIndex)
                objMesh.PhongTransparent(iPsuedoPoligoni, objTmpInstance, m_Camera, Me)

                objMesh = Nothing
                iPsuedoPoligoniIndex = -1
                ReDim iPsuedoPoligoni(-1)

            End If

            objTmpInstance = Instance
            iPsuedoPoligoniIndex += 1

            ' Growth to upper bound (length + 1) * 2: an empty array becomes 3 long, then 9, then
            ' 21.
            If iPsuedoPoligoniIndex > iPsuedoPoligoni.Length - 1 Then
                ReDim Preserve iPsuedoPoligoni((iPsuedoPoligoni.Length + 1) * 2)
            End If

            iPsuedoPoligoni(iPsuedoPoligoniIndex) = ArrPoligoniZOrdinati(c).iPolygon

        Next

        ' The last run is never flushed inside the loop.
        If Not objTmpInstance Is Nothing Then

            objMesh = Shape.Mesh.MeshShape(objTmpInstance)

            ReDim Preserve iPsuedoPoligoni(iPsuedoPoligoniIndex)
            objMesh.PhongTransparent(iPsuedoPoligoni, objTmpInstance, m_Camera, Me)

            objMesh = Nothing
            objTmpInstance = Nothing

        End If

        ArrZBuffer = Nothing
        ArrPoligoniZOrdinati = Nothing
        ArrPsuedoBufferPoligoniTrasparenti = Nothing

    End Sub

    ''' <summary>
    ''' Sets the new upper bound while keeping the triangles already stored.
    ''' </summary>
    Friend Sub ReDimDXBuffer(ByVal iTrianglesUbound As Integer)
        ReDim Preserve Gouraud2DTrianglesBuffer(iTrianglesUbound)
    End Sub

    ''' <summary>
    ''' Draws outlines straight onto m_Image with GDI+, optionally clearing it first. Each instance
    ''' that allows wireframe is transformed, and those that can render and have a shape get a path
    ''' drawn. With bOnlyWireFrameInstances, instances that scanline can render are skipped.
    ''' </summary>
    Public Sub RenderWireframe(ByVal objScene As Scene,
                               ByVal BackGroundColor As System.Drawing.Color,
                               ByVal bOnlyWireFrameInstances As Boolean)

        Try

            If m_Image Is Nothing Then Throw New Exception.ScreenBufferNothingException
            If m_Camera Is Nothing Then Throw New Exception.CameraNothingException

            m_Camera.RefreshProjectionMatrix(Me.ScreenSize)

            Dim objInstance As BaseInstance
            Dim G As Graphics

            G = Graphics.FromImage(m_Image)

            If Not BackGroundColor.Equals(System.Drawing.Color.Empty) Then
                G.Clear(BackGroundColor)
            End If

            If m_AntiAliasing Then G.SmoothingMode = SmoothingMode.AntiAlias

            ' Confines drawing to the same clip area as the scanline buffers.
            G.Clip = ClipArea.ToRegion

            Dim gP As GraphicsPath

            For Each objInstance In objScene.AllInstances

                With objInstance

                    If Not .Equals(m_Camera) Then
                        If .CanRenderWireframe AndAlso (Not bOnlyWireFrameInstances Or Not .CanRenderScanline) Then
                            ' Transform runs before CanRender and regardless of Visible, so hidden
                            ' instances are still drawn, greyed.
                            .Transform(m_Camera)
                            If .CanRender Then
                                If Not .Shape Is Nothing Then

                                    gP = New GraphicsPath
                                    gP.StartFigure()

                                    .Shape.WireFrame(objInstance, m_Camera, Me, gP)

                                    gP.CloseFigure()

                                    Dim BrushColor As System.Drawing.Color

                                    ' Selection colour wins over the instance colour; hidden
                                    ' instances get a greyed version of their own colour.
                                    BrushColor = .Color.ToColor(True)
                                    If .Selected Then
                                        BrushColor = System.Drawing.Color.Gold
                                    Else
                                        If Not .Visible Then
                                            BrushColor = ColorF.Greysh(BrushColor, 85, 1.25)
                                        End If
                                    End If

                                    G.DrawPath(New Pen(BrushColor), gP)

                                    gP.Dispose() : gP = Nothing

                                End If
                            End If
                        End If

                    End If

                End With

            Next

            G.Dispose() : G = Nothing

            RaiseEvent onRender()

        Catch ex As System.Exception

            Throw New Exception.Exception(ex)

        End Try

    End Sub

#End Region

#Region "WithEventsHandlers"

    Private Sub m_Camera_BeforeDispose(ByVal source As DisposableBase, ByRef bCancel As Boolean) Handles m_Camera.BeforeDispose

        RaiseEvent onCameraDispose()

    End Sub

#Region "Eventi"

    ''' <summary>
    ''' Click, double click and mouse up go to the scene's selected item, not the item under the
    ''' cursor; selection changes only in MouseDown.
    ''' </summary>
    Private Sub m_EventControl_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseClick

        Dim objInstance As BaseInstance

        objInstance = m_Camera.Scene.AllInstances.SelectedItem

        If Not objInstance Is Nothing Then
            objInstance.Fire_MouseClick(New ViewportEventArgs(Me, e))
            RaiseEvent InstanceMouseClick(objInstance, e)
        End If

    End Sub

    Private Sub m_EventControl_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseDoubleClick

        Dim objInstance As BaseInstance

        objInstance = m_Camera.Scene.AllInstances.SelectedItem

        If Not objInstance Is Nothing Then
            objInstance.Fire_MouseDoubleClick(New ViewportEventArgs(Me, e))
            RaiseEvent InstanceMouseDoubleClick(objInstance, e)
        End If

    End Sub

    ''' <summary>
    ''' The only handler that hit-tests, so it decides which instance later click, up and drag
    ''' events reach.
    ''' </summary>
    Private Sub m_EventControl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_EventControl.MouseDown

        Dim objInstance As BaseInstance

        objInstance = CheckInstanceSelection(sender, e)

        If Not objInstance Is Nothing Then objInstance.Fire_MouseDown(New ViewportEventArgs(Me, e))

    End Sub

    Private Sub m_EventControl_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_EventControl.MouseUp

        Dim objInstance As BaseInstance

        objInstance = m_Camera.Scene.AllInstances.SelectedItem

        If Not objInstance Is Nothing Then objInstance.Fire_MouseUp(New ViewportEventArgs(Me, e))

    End Sub

    ''' <summary>
    ''' Hit-tests the point and returns the instance that ends up selected, or Nothing. A hit list
    ''' whose first entry has a ZOrder not above the selection's keeps the selection if it is among
    ''' the hits. For example, first hit ZOrder 2, selection ZOrder 3 and hit: selection kept. With
    ''' a first hit of ZOrder 5 the first hit is selected instead.
    ''' </summary>
    Private Function CheckInstanceSelection(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) As BaseInstance

        Dim objInstance As BaseInstance = Nothing

        If m_Camera Is Nothing Then Return Nothing

        Dim Instances As List(Of InstanceHitted)
        Instances = m_Camera.HitTest(e.X, e.Y, ScreenSize)

        ' No hits clears the current selection and raises NoInstanceSelected whether or not
        ' something was selected.
        If Instances.Count > 0 Then

            'previousSelection stuff
            If Not m_Camera.Scene.AllInstances.SelectedItem Is Nothing AndAlso Instances.Item(0).ZOrder <= m_Camera.Scene.AllInstances.SelectedItem.ZOrder Then

                ' A hit on the instance that is already selected wins over the frontmost hit,
                ' so clicking stacked objects keeps the current selection. A hit of a higher
                ' ZOrder, an editor's handle over the selection, keeps the press.
                For Each i As InstanceHitted In Instances
                    If m_Camera.Scene.AllInstances.SelectedItem.Equals(i.Instance) Then

                        objInstance = i.Instance

                        objInstance.Fire_onSelection(New ViewportEventArgs(Me, e))

                        RaiseEvent InstanceSelected(objInstance, Instances, e)

                        Return objInstance

                    End If
                Next

            End If

            ' New selection
            objInstance = Instances.Item(0).Instance

            If Not objInstance Is Nothing Then

                ' The first hit is marked selected and notified even when it is already the
                ' selected item.
                objInstance.Selected = True
                objInstance.Fire_onSelection(New ViewportEventArgs(Me, e))

                RaiseEvent InstanceSelected(objInstance, Instances, e)

            End If

        Else

            objInstance = m_Camera.Scene.AllInstances.SelectedItem
            If Not objInstance Is Nothing Then

                objInstance.Selected = False
                objInstance.Fire_onSelection(New ViewportEventArgs(Me, e))

                RaiseEvent InstanceUnSelected(objInstance, e)
                objInstance = Nothing

            End If

            ' Raised after InstanceUnSelected; the function then returns Nothing.
            RaiseEvent NoInstanceSelected(e)

        End If

        Return objInstance

    End Function

    ''' <summary>
    ''' Without buttons, tracks which instance is under the cursor and fires enter, leave and move
    ''' on it. While a button is held, moves go to the selected item only, which supports dragging.
    ''' </summary>
    Private Sub m_EventControl_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_EventControl.MouseMove

        ' A Static local in an instance method is kept per Viewport, holding the last processed
        ' position.
        Static ch As Point

        If m_Image Is Nothing Then Exit Sub
        If m_Camera Is Nothing Then Exit Sub

        ' Repeated events at the same point are ignored; the position is stored only at the end,
        ' after the early exits.
        If ch.X = e.X And ch.Y = e.Y Then Exit Sub

        If e.Button = MouseButtons.None Then

            Dim objInstance As BaseInstance
            Dim objCollection As List(Of InstanceHitted)

            objCollection = m_Camera.HitTest(e.X, e.Y, ScreenSize)

            If objCollection.Count > 0 Then

                objInstance = objCollection.Item(0).Instance

                ' Enter and leave fire only when the frontmost hit changes; RefreshViewport
                ' follows so the hover can be redrawn.
                If Not objInstance.Equals(m_OldInstanceMouseMove) Then
                    If Not m_OldInstanceMouseMove Is Nothing Then

                        m_OldInstanceMouseMove.Fire_MouseLeave(New ViewportEventArgs(Me, e))

                        RaiseEvent InstanceMouseLeave(m_OldInstanceMouseMove, e)

                        m_OldInstanceMouseMove = Nothing

                    End If

                    objInstance.Fire_MouseEnter(New ViewportEventArgs(Me, e))
                    RaiseEvent InstanceMouseEnter(objInstance, e)

                    RaiseEvent RefreshViewport()

                    m_OldInstanceMouseMove = objInstance
                End If

                objInstance.Fire_MouseMove(New ViewportEventArgs(Me, e))
                RaiseEvent InstanceMouseMove(objInstance, e)

            Else

                ' Leaving every instance clears the hover and asks for one refresh.
                If Not m_OldInstanceMouseMove Is Nothing Then
                    m_OldInstanceMouseMove.Fire_MouseLeave(New ViewportEventArgs(Me, e))
                    RaiseEvent InstanceMouseLeave(m_OldInstanceMouseMove, e)
                    m_OldInstanceMouseMove = Nothing
                    RaiseEvent RefreshViewport()
                End If

            End If

        Else

            ' Drag moves go to the selection without hit-testing, even when the cursor leaves it.
            Dim objInstance As BaseInstance = m_Camera.Scene.AllInstances.SelectedItem

            If Not objInstance Is Nothing Then
                objInstance.Fire_MouseMove(New ViewportEventArgs(Me, e))
                RaiseEvent InstanceMouseMove(objInstance, e)
            End If

        End If

        ch = e.Location

    End Sub

#End Region

#End Region

End Class
