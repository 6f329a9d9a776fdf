' Extends a tessellated shape with separate detail counts along U and V, while still giving its
' base class a single Details value, which is the rounded average of the two. Property changes go
' through UVDetails, which records one uvdetails undo entry for the pair and then passes the
' average to the base with undo pushes locked. PopUndo restores the pair by parsing the text that
' PushUndo stored. Files keep the base's single "details" attribute when U equals V and replace it
' with a two-value point otherwise. UVTessellation holds the pair, and UVTessellationConverter
' turns it to and from text such as "16" or "8; 32" for undo and property grids.
Option Compare Text

Imports System.ComponentModel
Imports BELSAZO.Undo

Namespace Shape

    Public MustInherit Class BaseUVTessellation
        Inherits BaseTessellation
        Implements IUVTessellation
        Implements IUndo(Of BaseUVTessellation.UndoAction)

#Region "Variables, Enumerators & Constants"

        ' Enumerators
        Enum UndoAction
            ''' <summary>
            ''' Only uvdetails is handled in this class; any other action value is passed on to the
            ''' base class by PushUndo and PopUndo.
            ''' </summary>
            name
            details
            uvdetails
        End Enum

        ' Variables
        Protected m_UVDetails As UVTessellation

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Defaults to 16 in both directions, matching the 16 given to the base, so Details reads
        ''' 16.
        ''' </summary>
        Sub New()
            MyBase.New(16)
            m_UVDetails = New UVTessellation(16, 16)
        End Sub

        ' New
        Sub New(ByVal v_Details As Integer)
            ' Both directions get the same count, so Details returns v_Details unchanged, because
            ' the average of two equal values is that value.
            MyBase.New(v_Details)
            ' Replace default value
            m_UVDetails = New UVTessellation(v_Details, v_Details)
        End Sub

        ' New
        Sub New(ByVal v_Details As UVTessellation)
            ' Replace default value
            m_UVDetails = New UVTessellation(v_Details.DetailsU, v_Details.DetailsV)
            ' No base constructor with a count is called here, so the base's m_Details is set by
            ' hand to the average. The pair is copied without clamping.
            m_Details = m_UVDetails.Details
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Hidden from property grids so the pair is edited only through UVDetails. Reading gives
        ''' the rounded average. Writing sets both U and V to the value through the UVDetails
        ''' setter, so the change is recorded as a uvdetails action.
        ''' </summary>
        <Browsable(False)>
        Overrides Property Details As Integer
            Get
                Return m_UVDetails.Details
            End Get
            Set(value As Integer)
                Dim v_UVDetails As New UVTessellation(value, value)
                Me.UVDetails = v_UVDetails
            End Set
        End Property

        Property UVDetails As UVTessellation Implements IUVTessellation.UVDetails
            Get
                Return m_UVDetails
            End Get
            Set(value As UVTessellation)
                ' The undo entry is opened before m_UVDetails changes. The base Details is updated
                ' only after that entry is closed, between LockPush and UnLockPush, so the average
                ' reaches m_Details without being pushed as a separate base action.
                Dim l_UndoGroup As Integer = PushActionStart(UndoAction.uvdetails)
                m_UVDetails = value
                PushActionEnd(l_UndoGroup)
                Dim l_LockUndo As Integer = UndoModule.g_UndoManager.LockPush()
                MyBase.Details = m_UVDetails.Details
                UndoModule.g_UndoManager.UnLockPush(l_LockUndo)
            End Set
        End Property

#End Region

#Region "Undo"

        Public Overloads Function PushActionStart(ByVal v_UndoAction As UndoAction) As Integer Implements IUndo(Of UndoAction).PushActionStart
            ' The cast to System.Enum selects the base overload, so this typed entry point only
            ' forwards.
            Return PushActionStart(DirectCast(v_UndoAction, System.Enum))
        End Function

        Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
            ' The action comes back as an enum. uvdetails text such as "8; 32" is parsed back and
            ' assigned through UVDetails, so the base Details is refreshed too.
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.uvdetails
                    UVDetails = New UVTessellationConverter().ConvertFromString(r_UndoValue.Value)
                Case Else
                    MyBase.PopUndo(r_UndoValue)
            End Select
        End Sub

        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
            ' For actions other than uvdetails, this value is discarded and the base builds its
            ' own.
            Dim l_UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)
            Select Case CType(v_UndoAction, UndoAction)
                Case UndoAction.uvdetails
                    ' The text is whatever ConvertTo yields: "16" when U and V match, "8; 32" when
                    ' they differ, so PopUndo can restore either form.
                    l_UndoValue.Value = New UVTessellationConverter().ConvertToString(UVDetails)
                    l_UndoValue.Description = "UVDetails '" + m_Name + "'"
                Case Else
                    Return MyBase.PushUndo(v_UndoAction)
            End Select
            Return l_UndoValue
        End Function

#End Region

#Region "Serialization"

        ''' <summary>
        ''' Two schema versions are registered, 1.1 first and then 1.0. The newer one also lists the
        ''' version 2.0 maps schema and the 1.1 tessellation schema, and passes an extra "sh"
        ''' argument for the base shape schema.
        ''' </summary>
        Public Overrides Sub SetSchemas(ByVal Schemas As List(Of XML.SchemaType))
            ' Version 1.1
            Dim BELSAZO_Shape_BaseUVTessellation As New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1)
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas = New List(Of XML.SchemaType)
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0, "sh"))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.1.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.1))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Map.Maps", "Schemas/BELSAZO.Map.Maps.v2.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 2.0))
            Schemas.Add(BELSAZO_Shape_BaseUVTessellation)
            ' Version 1.0
            BELSAZO_Shape_BaseUVTessellation = New XML.SchemaType("BELSAZO.Shape.BaseUVTessellation", "Schemas/BELSAZO.Shape.BaseUVTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0)
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas = New List(Of XML.SchemaType)
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Element", "Schemas/BELSAZO.Element.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.BaseNode", "Schemas/BELSAZO.Node.BaseNode.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connection.Shape", "Schemas/BELSAZO.Node.Connection.Shape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Node.Connections", "Schemas/BELSAZO.Node.Connections.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseShape", "Schemas/BELSAZO.Shape.BaseShape.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            BELSAZO_Shape_BaseUVTessellation.InnerSchemas.Add(New XML.SchemaType("BELSAZO.Shape.BaseTessellation", "Schemas/BELSAZO.Shape.BaseTessellation.v1.0.xsd", BELSAZO.Resources.Schemas.ResourceManager, 1.0))
            Schemas.Add(BELSAZO_Shape_BaseUVTessellation)
        End Sub

        Public Overrides Sub WriteAttributes(ByRef Attributes As XML.Attributes)
            MyBase.WriteAttributes(Attributes)
            ' The base has already written "details". Only when U and V differ is it replaced by a
            ' Point2D of the two counts, formatted with the English culture so ReadAttributes
            ' parses it the same way in any locale.
            If Not m_UVDetails.DetailsU = m_UVDetails.DetailsV Then
                Attributes.Remove("details")
                Attributes.Add(New BELSAZO.XML.Attribute("details", New Point2D(m_UVDetails.DetailsU, m_UVDetails.DetailsV).ToString(File.FileManager.EngCultureInfo)))
            End If
        End Sub

        Public Overrides Sub ReadAttributes(ByRef Attributes As XML.Attributes)
            MyBase.ReadAttributes(Attributes)
            ' Start from a square pair built from the single count the base just read. That pair
            ' stays in force when there is no "details" attribute or when Point2D parsing throws.
            m_UVDetails = New UVTessellation(m_Details, m_Details)
            Dim v_details As String = Attributes.Read("details", False)
            If Not v_details Is Nothing Then
                Dim pt As New Point2D
                Try
                    pt = pt.Parse(v_details, File.FileManager.EngCultureInfo)
                    m_UVDetails = New UVTessellation(pt.X, pt.Y)
                    ' Keep the base count equal to the average, for example 20 for a pair of 8 and
                    ' 32.
                    m_Details = m_UVDetails.Details
                Catch ex As System.Exception
                End Try
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The attribute makes designers such as the property grid use UVTessellationConverter, which
    ''' also shows DetailsU and DetailsV as expandable sub-properties. The constructor stores counts
    ''' as given, while each property setter clamps to 1 through 1024. A default instance holds 0
    ''' and 0.
    ''' </summary>
    <TypeConverter(GetType(UVTessellationConverter))> _
    Public Structure UVTessellation

        Private m_DetailsU As Integer
        Private m_DetailsV As Integer

#Region "Constructors"

        Sub New(ByVal v_DetailsU As Integer, ByVal v_DetailsV As Integer)
            m_DetailsU = v_DetailsU
            m_DetailsV = v_DetailsV
        End Sub

#End Region

#Region "Properties"

        Property Details As Integer
            Get
                ' The / operator divides as floating point and CInt rounds halves to the even
                ' integer, so 8 and 9 give 8 while 9 and 10 give 10.
                Return CInt((m_DetailsU + m_DetailsV) / 2)
            End Get
            Set(value As Integer)
                ' Setting the average writes the same clamped count to both directions, so 0
                ' becomes 1 and 2000 becomes 1024.
                value = Clamp(value, 1, 1024)
                m_DetailsU = value
                m_DetailsV = value
            End Set
        End Property

        Property DetailsU As Integer
            Get
                Return m_DetailsU
            End Get
            Set(value As Integer)
                value = Clamp(value, 1, 1024)
                m_DetailsU = value
            End Set
        End Property

        Property DetailsV As Integer
            Get
                Return m_DetailsV
            End Get
            Set(value As Integer)
                value = Clamp(value, 1, 1024)
                m_DetailsV = value
            End Set
        End Property

#End Region

#Region "Overloaders"

        ''' <summary>
        ''' Equality compares U and V separately, so 8 and 32 differ from 20 and 20 even though both
        ''' average 20.
        ''' </summary>
        Shared Operator =(ByVal A As UVTessellation, ByVal B As UVTessellation) As Boolean
            If Not A.DetailsU = B.DetailsU Then Return False
            If Not A.DetailsV = B.DetailsV Then Return False
            Return True
        End Operator

        Shared Operator <>(ByVal A As UVTessellation, ByVal B As UVTessellation) As Boolean
            If Not A.DetailsU = B.DetailsU Then Return True
            If Not A.DetailsV = B.DetailsV Then Return True
            Return False
        End Operator

#End Region

    End Structure

    Friend Class UVTessellationConverter
        Inherits ExpandableObjectConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As System.Type) As Boolean
            If sourceType Is GetType(String) Then
                Return True
            End If
            Return MyBase.CanConvertFrom(context, sourceType)
        End Function
        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object) As Object
            If TypeOf (value) Is String Then
                Try
                    ' Text is split on semicolons. One part sets both counts through Details, two
                    ' parts set U and V, and any other number of parts throws so the catch reports
                    ' the expected forms. ConvertTo's "8; 32" splits into "8" and " 32".
                    Dim Points() As String = Split(value, ";")
                    If Not IsNothing(Points) Then
                        ' The pair starts at 0 and 0, and each part goes through a clamping
                        ' setter, so "0; 5" yields 1 and 5.
                        Dim l_UVDetails As UVTessellation
                        If Points.Length = 1 Then
                            If Not IsNothing(Points(0)) Then l_UVDetails.Details = Points(0)
                        ElseIf Points.Length = 2 Then
                            If Not IsNothing(Points(0)) Then l_UVDetails.DetailsU = Points(0)
                            If Not IsNothing(Points(1)) Then l_UVDetails.DetailsV = Points(1)
                        Else
                            Throw New System.Exception()
                        End If
                        Return l_UVDetails
                    End If
                Catch ex As System.Exception
                    ' Every failure inside the Try, including a part that is not a number,
                    ' surfaces as this ArgumentException.
                    Throw New ArgumentException("Can not convert '" + value.ToString + "' to type UVTessellation (es: 'details' or 'detailsu; detailsv')")
                End Try
            End If
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
        Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As System.Globalization.CultureInfo, value As Object, destinationType As System.Type) As Object
            If destinationType Is GetType(String) AndAlso TypeOf (value) Is UVTessellation Then
                Dim l_uv As UVTessellation = CType(value, UVTessellation)
                ' Unequal counts are written as two values joined by "; ", and equal counts as the
                ' single average, which ConvertFrom reads back as the same pair.
                If Not l_uv.DetailsU = l_uv.DetailsV Then
                    Return l_uv.DetailsU.ToString() + "; " + l_uv.DetailsV.ToString()
                Else
                    Return l_uv.Details.ToString()
                End If
            End If
            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function
        Public Overrides Function CanConvertTo(context As ITypeDescriptorContext, destinationType As System.Type) As Boolean
            If destinationType Is GetType(UVTessellation) Then
                Return True
            End If
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

    End Class

End Namespace
