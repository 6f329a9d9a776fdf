' Perturbs surface normals with a 3D noise height field: it returns the change in noise height
' around the current hit point, rotated by the rendered instance's rotation. The constructor wires
' RayPoint into P3DToObjSpace, whose object-space point is read through a private connection, and
' exposes the inner Noise3D node's pattern input as this node's "Pattern" input. GetElaboration
' drives Noise3D by setting its In_P directly four times and reading its output after each, so
' those set-then-read pairs must stay in order. All noise properties are forwarded to Noise3D, and
' its change events are raised again as this node's own.
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.XML

Public Class Bump3D
    Inherits NPoint3D

#Region "Public Members (Them, no By Ref, no By Val)"
    Public ReadOnly Out_Point3D As Connection.Point3D
#End Region
#Region "Scripted Connections"
#End Region
#Region "Scripted Elements"
    Public ReadOnly NodeNoise3D As Node.Noise3D
    Public ReadOnly NodeP3DToObjSpace As P3DToObjSpace
    Public ReadOnly NodeRayPoint As RayPoint
#End Region
#Region "Scripted Resources"
#End Region
#Region "Private Members"
    ''' <summary>
    ''' Carries the object-space hit point from P3DToObjSpace.
    ''' </summary>
    Private m_AppoPoint3D As Connection.Point3D
    ''' <summary>
    ''' Reads Noise3D's Out_Single; GetElaboration relies on each read giving the height at the
    ''' point last set on In_P.
    ''' </summary>
    Private m_AppoSingle As Connection.[Single]
#End Region
#Region "Constructors"
    'Costruttore che si aspetta il nome del Sample da accreditare e lo archivia
    Public Sub New()
        MyBase.New()
        Me.m_FileInfo = My.Resources.Messages.FileInfo

        Me.NodeRayPoint = New RayPoint
        Me.NodeRayPoint.CanSave = False
        Me.NodeP3DToObjSpace = New P3DToObjSpace
        Me.NodeP3DToObjSpace.CanSave = False
        ' The ray's hit point is converted to object space so the noise stays fixed to the object.
        Me.NodeP3DToObjSpace.In_P.LinkedConnection = Me.NodeRayPoint.Out_P

        Me.m_AppoPoint3D = New Connection.Point3D(Me)
        Me.m_AppoPoint3D.LinkedConnection = Me.NodeP3DToObjSpace.Out_P

        Me.NodeNoise3D = New Node.Noise3D
        Me.NodeNoise3D.CanSave = False
        ' In_P is set repeatedly inside GetElaboration; its events are locked for those writes.
        Me.NodeNoise3D.In_P.m_LockEvents = True
        AddHandler Me.NodeNoise3D.onChanged, AddressOf Delegate_OnChanged
        ' Obtain the height in the current point
        Me.m_AppoSingle = New Connection.[Single](Me)
        Me.m_AppoSingle.LinkedConnection = Me.NodeNoise3D.Out_Single
        ' The noise node's own In_Pattern becomes this node's "Pattern" input, so a link made to
        ' Pattern lands directly on Noise3D.
        Me.m_colInConnection.Add(Me.NodeNoise3D.In_Pattern, "Pattern", False)
        ' Out Point3D
        Me.Out_Point3D = New Connection.Point3D(Me)
        ' The only output, "Point3D", carries the rotated height differences.
        Me.m_colOutConnection.Add(Me.Out_Point3D, "Point3D", False)

        Me.Initialize()
    End Sub

#End Region

#Region "Initialization"
    Private Sub Initialize()
        Try
            Me.m_Name = "Bump3DShader"
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
    Public Overridable Overloads Sub Clear()
        Try
            MyBase.Clear()
            Me.Initialize()
        Catch ex As System.Exception
            Throw New Exception.Exception(ex)
        End Try
    End Sub
#End Region

#Region "Dispose"
    ''' <summary>
    ''' Disposes the private connections, the inner nodes and the output once, then always calls the
    ''' base Dispose.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                ' dispose managed objects
                Me.m_AppoPoint3D.Dispose()
                Me.m_AppoSingle.Dispose()

                Me.NodeP3DToObjSpace.Dispose()
                Me.NodeRayPoint.Dispose()

                Me.NodeNoise3D.Dispose()
                Me.Out_Point3D.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
        Me.m_Disposed = True
    End Sub
#End Region
#Region "Properties"
    ''' <summary>
    ''' This and the properties below are forwarded to Noise3D and keep no value here; Resolution is
    ''' hidden from the property browser.
    ''' </summary>
    <ComponentModel.Browsable(False)> Public Property Resolution As Integer
        Get
            Return Me.NodeNoise3D.Resolution
        End Get
        Set(Value As Integer)
            Me.NodeNoise3D.Resolution = Value
        End Set
    End Property
    Public Property Seed As Integer
        Get
            Return Me.NodeNoise3D.Seed
        End Get
        Set(Value As Integer)
            Me.NodeNoise3D.Seed = Value
        End Set
    End Property
    Public Property [Type] As Node.Noise3D.NoiseType
        Get
            Return Me.NodeNoise3D.Type
        End Get
        Set(Value As Node.Noise3D.NoiseType)
            Me.NodeNoise3D.Type = Value
        End Set
    End Property
    Public Property FractalValue As Single
        Get
            Return Me.NodeNoise3D.FractalValue
        End Get
        Set(value As Single)
            Me.NodeNoise3D.FractalValue = value
        End Set
    End Property
    Public Property PowParam1 As Single
        Get
            Return Me.NodeNoise3D.PowParam1
        End Get
        Set(value As Single)
            Me.NodeNoise3D.PowParam1 = value
        End Set
    End Property
    Public Property PowParam2 As Single
        Get
            Return Me.NodeNoise3D.PowParam2
        End Get
        Set(value As Single)
            Me.NodeNoise3D.PowParam2 = value
        End Set
    End Property

    Public Property fBmOctaves As Single
        Get
            Return Me.NodeNoise3D.fBmOctaves
        End Get
        Set(value As Single)
            Me.NodeNoise3D.fBmOctaves = value
        End Set
    End Property
    Public Property fBmLacunarity As Single
        Get
            Return Me.NodeNoise3D.fBmLacunarity
        End Get
        Set(value As Single)
            Me.NodeNoise3D.fBmLacunarity = value
        End Set
    End Property
    Public Property fBmFractalIncrement As Single
        Get
            Return Me.NodeNoise3D.fBmFractalIncrement
        End Get
        Set(value As Single)
            Me.NodeNoise3D.fBmFractalIncrement = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets a value indicating whether filters will be inverted.
    ''' </summary>
    <ComponentModel.Category("Filters")>
    Public Property Invert() As Boolean
        Get
            Return Me.NodeNoise3D.Invert
        End Get
        Set(value As Boolean)
            Me.NodeNoise3D.Invert = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Takes forward differences of the noise height along x, y and z at the object-space point,
    ''' then rotates that vector by the instance's rotation matrix.
    ''' </summary>
    Public Overrides Overloads Function GetElaboration(ByVal parameter As Connection.ConnectionParameter) As Point3D
        Dim vResult As Point3D
        Dim vReturn As New Point3D

        Dim vP As Point3D
        Dim nDelta As Single
        Dim nH As Single

        vP = Me.m_AppoPoint3D.GetValue(parameter)
        ' The step size is a fifth of the Pattern input: Pattern 0.5 gives nDelta 0.1; Pattern 0
        ' gives nDelta 0, so every difference is 0.
        nDelta = Me.NodeNoise3D.In_Pattern.GetValue(parameter) * 0.2


        'Ricalcolo delle z vicine e mie per ottenere la prima derivata su x e y
        Me.NodeNoise3D.In_P.SetValue(vP, parameter)
        ' Height at the point itself, subtracted from each offset sample below.
        nH = Me.m_AppoSingle.GetValue(parameter)

        ' Example: with nDelta 0.1, a height of 0.40 at the point and 0.46 at (x+0.1, y, z), X
        ' becomes 0.06; the differences are not divided by nDelta.
        Me.NodeNoise3D.In_P.SetValue(New Point3D(vP.X + nDelta, vP.Y, vP.Z), parameter)
        vReturn.X = Me.m_AppoSingle.GetValue(parameter) - nH
        Me.NodeNoise3D.In_P.SetValue(New Point3D(vP.X, vP.Y + nDelta, vP.Z), parameter)
        vReturn.Y = Me.m_AppoSingle.GetValue(parameter) - nH
        Me.NodeNoise3D.In_P.SetValue(New Point3D(vP.X, vP.Y, vP.Z + nDelta), parameter)
        vReturn.Z = Me.m_AppoSingle.GetValue(parameter) - nH

        ' When there is no render session, or the session has no instance, the result is the zero
        ' vector.
        Dim renS As RenderSession = parameter
        If renS Is Nothing Then
            ' no render 
            vResult = Point3D.Zero
        ElseIf renS.Instance Is Nothing Then
            ' no transform
            vResult = Point3D.Zero
        Else
            ' Only the rotation is applied, so the differences turn with the instance without
            ' being moved.
            vReturn = renS.Instance.RotationTransformMatrix.VertexMultiply(vReturn)
            vResult = vReturn
        End If

        Return vResult
    End Function

#Region "Script Serialization"
    ''' <summary>
    ''' Registers schema version 1.1, which adds the SingleUnit schema to the inner schemas used by
    ''' AmbientBitmap.
    ''' </summary>
    Public Overrides Overloads Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
        ' ATTENZIONE! Ho dovuto riportare questa classe a Inherits NPoint3D. Ho anche modificato le versioni + 0.1
        Dim S As SchemaType

        ' Schema for current version
        S = New XML.SchemaType("BELSAZO.ShadersLib.Bump3D", "PlugIns/Schemas/BELSAZO.ShadersLib.Bump3D.v1.1.xsd", BELSAZO.ShadersLib.Resources.Schemas.ResourceManager, 1.1, "")
        S.InnerSchemas = New List(Of XML.SchemaType)
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        S.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.SingleUnit", "Schemas/BELSAZO.Node.SingleUnit.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, ""))
        Schemas.Add(S)
    End Sub
    ''' <summary>
    ''' Base attributes are written before the noise settings, while ReadAttributes reads the noise
    ''' settings first.
    ''' </summary>
    Public Overrides Overloads Sub WriteAttributes(ByRef Attributes As XML.Attributes)
        MyBase.WriteAttributes(Attributes)
        Me.NodeNoise3D.WriteAttributes(Attributes)
    End Sub
    Public Overrides Overloads Sub ReadAttributes(ByRef Attributes As XML.Attributes)
        Me.NodeNoise3D.ReadAttributes(Attributes)
        MyBase.ReadAttributes(Attributes)
    End Sub
#End Region

    ''' <summary>
    ''' Relays a change of the noise node as a change of this node.
    ''' </summary>
    Private Sub Delegate_OnChanged()
        MyBase.RaiseEvent_onChanged()
    End Sub
End Class
