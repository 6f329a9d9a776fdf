' Defines the concrete map types, each bound to one value type through its input connection.
' Single, Point3D and Color each create a typed connection and a starting value, and their
' ApplyMapAttributes combine an incoming value with an intensity. Displacement, Bump, Light and
' Opacity derive from these to add parameters or to change that combination. Every type registers
' its XML schemas and names the xsi type that BaseMap's writer places on the element. Displacement
' writes its own attributes after the inherited ones, reads them before the inherited ones, and
' fires the map-change event only when a value actually changes.
Imports System.ComponentModel

Namespace Map

    ''' <summary>
    ''' A Single map with extra displacement settings: subdivision levels, an offset, a min/max
    ''' range and the hidden TestNewNormal switch. Every setter compares the new value with the
    ''' stored one first, so only real changes call FireMapValueChanged.
    ''' </summary>
    Public Class Displacement : Inherits Map.Single

        ''' <summary>
        ''' Starts at 16; the Subdivision setter keeps it at 1 or more.
        ''' </summary>
        Private m_nSubdivLevels As Integer = 16
        ''' <summary>
        ''' Offset starts at 0 and the range at 0 to 1. These field initializers run only at
        ''' construction, so Clear leaves the current values in place.
        ''' </summary>
        Private m_DisplacementOffset As Single = 0
        Private m_DisplacementMax As Single = 1
        Private m_DisplacementMin As Single = 0

        ''' <summary>
        ''' Starts True, is hidden from the grid and is not among the attributes WriteAttributes
        ''' saves.
        ''' </summary>
        Private m_TestNewNormal As Boolean = True
        <Browsable(False)>
        Public Property TestNewNormal() As Boolean
            Get
                Return m_TestNewNormal
            End Get
            Set(ByVal Value As Boolean)
                ' The early return keeps a repeated assignment of the same value from firing the
                ' change event.
                If m_TestNewNormal = Value Then Return
                m_TestNewNormal = Value
                FireMapValueChanged()
            End Set
        End Property

        ''' <summary>
        ''' Map.Single's constructor runs first, creating the Single connection with value 1, before
        ''' this class's empty Initialize.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

        ''' <summary>
        ''' Holds no reset logic, so Clear restores only what the base classes reset.
        ''' </summary>
        Private Sub Initialize()

        End Sub

        ''' <summary>
        ''' Shadows Map.Single's Clear. MyBase.Clear gives the base a new Single connection and sets
        ''' its value back to 1, but subdivision, offset, min, max and TestNewNormal keep their
        ''' current values.
        ''' </summary>
        Public Overridable Shadows Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Has no resources of its own: the empty block leaves cleanup to the base chain, and the
        ''' map is then marked disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Because of the equality check, setting the same offset again raises no event.
        ''' </summary>
        Public Property Offset() As Single
            Get
                Return m_DisplacementOffset
            End Get
            Set(value As Single)
                If m_DisplacementOffset <> value Then
                    m_DisplacementOffset = value
                    Me.FireMapValueChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored as given with no comparison against Max; ReadAttributes applies min before max.
        ''' </summary>
        Public Property Min() As Single
            Get
                Return m_DisplacementMin
            End Get
            Set(value As Single)
                If m_DisplacementMin <> value Then
                    m_DisplacementMin = value
                    FireMapValueChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Like Min, any value is accepted; only a real change fires the event.
        ''' </summary>
        Public Property Max() As Single
            Get
                Return m_DisplacementMax
            End Get
            Set(value As Single)
                If m_DisplacementMax <> value Then
                    m_DisplacementMax = value
                    FireMapValueChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The comparison happens before the clamp. If the value is 1, setting 0 passes the check,
        ''' stores 0, clamps back to 1 and still fires the event. If the value is 16, setting -5
        ''' ends at 1.
        ''' </summary>
        Public Property Subdivision() As Integer
            Get
                Return m_nSubdivLevels
            End Get
            Set(Value As Integer)
                If m_nSubdivLevels <> Value Then
                    m_nSubdivLevels = Value
                    If m_nSubdivLevels <= 0 Then m_nSubdivLevels = 1
                    FireMapValueChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Registers only the Displacement schema, nesting Maps v2.0, BaseNode under "bn" and
        ''' Connections. MyBase.SetSchemas is not called, so Single's own entries and the older Maps
        ''' v1.0 entry are not added by this type.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim NewSchemaType As New XML.SchemaType("BELSAZO.Map.Displacement", "Schemas/BELSAZO.Map.Displacement.v1.0.xsd",
                                                    BELSAZO.Resources.Schemas.ResourceManager, 1.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Map.Maps",
                                                                                 "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 2.0F, ""),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            ' The base attributes, including intensity, are written first and the displacement
            ' values follow.
            MyBase.WriteAttributes(Attributes)

            ' Read through the property, so the saved subdivision is always 1 or more.
            Attributes.Add(New XML.Attribute("subdivision",
                                             Subdivision.ToString()))
            ' The three Single values use EngCultureInfo, the same culture ReadAttributes parses
            ' them with.
            Attributes.Add(New XML.Attribute("offset",
                                             m_DisplacementOffset.ToString(File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("min",
                                             m_DisplacementMin.ToString(File.FileManager.EngCultureInfo)))
            Attributes.Add(New XML.Attribute("max",
                                             m_DisplacementMax.ToString(File.FileManager.EngCultureInfo)))
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            ' Each value is applied only when Read returns a string; otherwise the current value
            ' stays, so files without these attributes keep the defaults.
            Dim strTmp As String = Attributes.Read("subdivision", False)
            ' Assigning through the property applies the clamp, so a stored 0 loads as 1, and each
            ' changed value fires FireMapValueChanged.
            If strTmp IsNot Nothing Then Subdivision = Integer.Parse(strTmp,
                                                                     File.FileManager.EngCultureInfo)
            strTmp = Attributes.Read("offset", False)
            If strTmp IsNot Nothing Then Offset = Single.Parse(strTmp,
                                                               File.FileManager.EngCultureInfo)
            strTmp = Attributes.Read("min", False)
            If strTmp IsNot Nothing Then Min = Single.Parse(strTmp,
                                                            File.FileManager.EngCultureInfo)
            strTmp = Attributes.Read("max", False)
            If strTmp IsNot Nothing Then Max = Single.Parse(strTmp,
                                                            File.FileManager.EngCultureInfo)
            ' Displacement's own attributes are read before the base ones, the reverse of
            ' WriteAttributes; BaseMap then parses intensity.
            MyBase.ReadAttributes(Attributes)
        End Sub

        ''' <summary>
        ''' BaseMap.SetWriterMainTag writes this string as the element's xsi type.
        ''' </summary>
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:displacement"
        End Function
    End Class

    ''' <summary>
    ''' A Color map with no state of its own. It reuses Color's connection, start value and
    ''' ApplyMapAttributes, and writes the same "map:color" xsi type, so saved Light and Color
    ''' elements carry the same type.
    ''' </summary>
    Public Class Light : Inherits Map.Color

        Public Sub New()
            MyBase.New()
            Initialize()
        End Sub

        Private Sub Initialize()

        End Sub

        ''' <summary>
        ''' Shadows Color's Clear, which creates a new Color connection and resets the value to
        ''' ColorF.One.
        ''' </summary>
        Public Overridable Shadows Sub Clear()
            Try
                MyBase.Clear()
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Has nothing of its own to release; it defers to Color.Dispose and then marks the map
        ''' disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Adds the same two entries as Color.SetSchemas: Color v2.0 read through resources,
        ''' nesting Maps v2.0, BaseNode and Connections, followed by Maps v1.0 with no resource
        ''' manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim NewSchemaType As New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd",
                                                    BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Map.Maps",
                                                                                 "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 2.0F, ""),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)

            NewSchemaType = New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)
        End Sub

        ''' <summary>
        ''' The same string that Color returns.
        ''' </summary>
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:color"
        End Function
    End Class

    ''' <summary>
    ''' A map over BELSAZO.Point3D values; the base receives a new Point3D connection constructed
    ''' with Nothing as its argument.
    ''' </summary>
    Public Class Point3D : Inherits BaseMap(Of BELSAZO.Point3D)

        Public Sub New()
            MyBase.New(New Node.Connection.Point3D(Nothing))
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                ' The start value is the origin (0, 0, 0).
                Me.InConnection.SetValue(New BELSAZO.Point3D(0, 0, 0))
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Overloads rather than Shadows: this parameterless Clear sits beside the base Clear that
        ''' takes a connection. It passes that Clear a new connection and then resets the value to
        ''' the origin.
        ''' </summary>
        Public Overridable Overloads Sub Clear()
            Try
                MyBase.Clear(New Node.Connection.Point3D(Nothing))
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the incoming point unchanged and ignores v_Intensity. OldValue is ByRef but is
        ''' not modified here; Bump overrides this to apply the intensity.
        ''' </summary>
        Public Overrides Function ApplyMapAttributes(ByRef OldValue As BELSAZO.Point3D,
                                                     ByVal v_Intensity As Single) As BELSAZO.Point3D
            Return OldValue
        End Function

        ''' <summary>
        ''' Adds Point3D v2.0, nesting Maps v2.0, BaseNode under "bn" and Connections, and then the
        ''' older Maps v1.0 entry with no resource manager.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim NewSchemaType As New XML.SchemaType("BELSAZO.Map.Point3D", "Schemas/BELSAZO.Map.Point3D.v2.0.xsd",
                                                    BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Map.Maps",
                                                                                 "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 2.0F, ""),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)

            NewSchemaType = New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)
        End Sub

        ''' <summary>
        ''' Bump inherits this string, so Bump elements are also saved with "map:point3d".
        ''' </summary>
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:point3d"
        End Function
    End Class

    ''' <summary>
    ''' A Point3D map whose only change is that ApplyMapAttributes uses the intensity. Its schemas,
    ''' xsi type and origin start value all come from Map.Point3D.
    ''' </summary>
    Public Class Bump : Inherits Map.Point3D

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides Function ApplyMapAttributes(ByRef OldValue As BELSAZO.Point3D,
                                                     ByVal v_Intensity As Single) As BELSAZO.Point3D
            ' Unlike Point3D's version, the result now depends on intensity, through the
            ' Point3D-by-Single multiplication.
            Return OldValue * v_Intensity
        End Function
    End Class

    ''' <summary>
    ''' A map over Single values; Displacement builds on it.
    ''' </summary>
    Public Class [Single] : Inherits BaseMap(Of Single)

        Public Sub New()
            ' CType(Nothing, Node.BaseNode) gives the Nothing argument a type, which selects the
            ' connection constructor overload that takes a BaseNode.
            MyBase.New(New Node.Connection.Single(CType(Nothing, Node.BaseNode)))
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                ' Starts at 1.0, which leaves a product unchanged.
                Me.InConnection.SetValue(1.0F)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Passes the base a new Single connection typed the same way as in the constructor, then
        ''' puts the value back to 1.0.
        ''' </summary>
        Public Overridable Overloads Sub Clear()
            Try
                MyBase.Clear(New Node.Connection.Single(CType(Nothing, Node.BaseNode)))
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' A plain product: a value of 0.8 with intensity 0.5 gives 0.4, and intensity 0 gives 0
        ''' for any finite value.
        ''' </summary>
        Public Overrides Function ApplyMapAttributes(ByRef OldValue As Single, ByVal v_Intensity As Single) As Single
            Return OldValue * v_Intensity
        End Function

        ''' <summary>
        ''' Adds Single v2.0, nesting Maps v2.0, BaseNode under "bn" and Connections, and then Maps
        ''' v1.0 with no resource manager. Displacement replaces this list with its own.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim NewSchemaType As New XML.SchemaType("BELSAZO.Map.Single", "Schemas/BELSAZO.Map.Single.v2.0.xsd",
                                                    BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Map.Maps",
                                                                                 "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 2.0F, ""),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)

            NewSchemaType = New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)
        End Sub

        ''' <summary>
        ''' Displacement overrides this with "map:displacement".
        ''' </summary>
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:single"
        End Function
    End Class


    ''' <summary>
    ''' A Color map whose ApplyMapAttributes inverts the scaled colour. The empty constructor still
    ''' runs Color's parameterless constructor implicitly, so the Color connection and the
    ''' ColorF.One start value are set up.
    ''' </summary>
    Public Class Opacity : Inherits Map.Color
        Public Sub New()

        End Sub

        Public Overrides Function ApplyMapAttributes(ByRef OldValue As BELSAZO.Color.ColorF, ByVal v_Intensity As Single) As BELSAZO.Color.ColorF
            ' Scales by the complement of the intensity: with intensity 0.25 the colour is
            ' multiplied by 0.75, and with intensity 1 it is multiplied by 0.
            Dim buffer As BELSAZO.Color.ColorF = OldValue * (1 - v_Intensity)
            ' The result is ColorF.One minus the ToUnit form of the scaled colour, an inverted
            ' form of Color's plain product.
            Return (BELSAZO.Color.ColorF.One - BELSAZO.Color.ColorF.ToUnit(buffer))
        End Function
    End Class

    ''' <summary>
    ''' A map over ColorF values; Light and Opacity derive from it.
    ''' </summary>
    Public Class Color : Inherits BaseMap(Of BELSAZO.Color.ColorF)

        Public Sub New()
            MyBase.New(New Node.Connection.Color(Nothing))
            Initialize()
        End Sub

        Private Sub Initialize()
            Try
                ' Starts at ColorF.One.
                Me.InConnection.SetValue(BELSAZO.Color.ColorF.One)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Passes the base a new Color connection, then resets the value to ColorF.One.
        ''' </summary>
        Public Overridable Overloads Sub Clear()
            Try
                MyBase.Clear(New Node.Connection.Color(Nothing))
                Initialize()
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Has no resources of its own; it defers to the base Dispose and marks the map disposed.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If Not m_Disposed Then
            End If
            MyBase.Dispose(disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' The colour multiplied by the intensity; Opacity replaces this with its inverted form.
        ''' </summary>
        Public Overrides Function ApplyMapAttributes(ByRef OldValue As BELSAZO.Color.ColorF,
                                                     ByVal v_Intensity As Single) As BELSAZO.Color.ColorF
            Return OldValue * v_Intensity
        End Function

        ''' <summary>
        ''' Adds Color v2.0, nesting Maps v2.0, BaseNode under "bn" and Connections, and then Maps
        ''' v1.0 with no resource manager. Light adds the same two entries.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As System.Collections.Generic.List(Of XML.SchemaType))
            Dim NewSchemaType As New XML.SchemaType("BELSAZO.Map.Color", "Schemas/BELSAZO.Map.Color.v2.0.xsd",
                                                    BELSAZO.Resources.Schemas.ResourceManager, 2.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Map.Maps",
                                                                                 "Schemas/BELSAZO.Map.Maps.v2.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 2.0F, ""),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 BELSAZO.Resources.Schemas.ResourceManager,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)

            NewSchemaType = New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v1.0.xsd", Nothing, 1.0F, "")
            NewSchemaType.InnerSchemas = New List(Of XML.SchemaType)(New XML.SchemaType() _
                                                                         {
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.BaseNode",
                                                                                 "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "bn"),
                                                                             New XML.SchemaType(
                                                                                 "BELSAZO.Node.Connections",
                                                                                 "Schemas/BELSAZO.Node.Connections.v1.0.xsd",
                                                                                 Nothing,
                                                                                 1.0F, "")
                                                                         })
            Schemas.Add(NewSchemaType)
        End Sub

        ''' <summary>
        ''' Light returns this same string.
        ''' </summary>
        Public Overrides Function GetXsiTypeAttribute() As String
            Return "map:color"
        End Function
    End Class

End Namespace
