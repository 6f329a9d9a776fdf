' Exposes one shared animation manager to a property grid and lets a grid list the connections
' keyed at a single frame. The converter and editor attributes on AniManager make it an expandable
' entry whose value always maps back to the global instance. AniFrame is filled from that instance
' for one frame time. FrameTypeDescriptor turns each of its connections into a
' ConnectionsPropertyDescriptor, so every row reads and writes that connection's value at the
' frame through the connection's indexer.
Imports System.Windows.Forms.DialogResult

Namespace Animation
  Public Module AniModule
    ''' <summary>
    ''' The single shared manager: AniFrame.SelectFrame reads from it, and the converter hands it
    ''' back from ConvertFrom.
    ''' </summary>
    Public g_AniManager As New AniManager
  End Module

  Friend Class AniManagerConverter
    Inherits System.ComponentModel.ExpandableObjectConverter

    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
      Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
      ' The incoming value is ignored, so whatever the grid passes in converts to the global
      ' manager.
      Return AniModule.g_AniManager
    End Function

    ''' <summary>
    ''' Reports True for every source type, which matches ConvertFrom accepting anything.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
      Return True
    End Function

    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
      Return True
    End Function

  End Class
  <System.ComponentModel.TypeConverter(GetType(AniManagerConverter))> _
  <System.ComponentModel.Editor(GetType(AniManagerEditor), _
    GetType(System.Drawing.Design.UITypeEditor))> _
  Partial Public Class AniManager
    Inherits DisposableBase
  End Class

  Public Class AniManagerEditor : Inherits System.Drawing.Design.UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
    End Function

    ''' <summary>
    ''' Returns the value it was given, so using this editor leaves the manager as it was.
    ''' </summary>
    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      Return value
    End Function
  End Class

  <System.ComponentModel.TypeConverter(GetType(FrameTypeDescriptor))> _
  Public Class AniFrame
    Inherits Generic.List(Of Node.Connection.BaseConnection)
    ''' <summary>
    ''' The frame time whose keyed connections this list holds; FrameTypeDescriptor copies it into
    ''' every row it builds.
    ''' </summary>
    Public Frame As Single
    ''' <summary>
    ''' Clears and refills the list; for a frame with no keys ConnectionsByFrame yields an empty
    ''' list, so Frame is still set but no rows appear.
    ''' </summary>
    Public Sub SelectFrame(ByVal v_Frame As Single)
      Me.Clear()
      Me.Frame = v_Frame
      Me.AddRange(g_AniManager.ConnectionsByFrame(v_Frame))
    End Sub
  End Class


  Public Class FrameTypeDescriptor : Inherits System.ComponentModel.ExpandableObjectConverter

    Public Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As System.Attribute) As System.ComponentModel.PropertyDescriptorCollection
      ' One descriptor per connection, storing the list position iF so later GetValue and SetValue
      ' reach the same item.
      Dim AniFrame As AniFrame = DirectCast(value, AniFrame)
      Dim mProperties(AniFrame.Count - 1) As System.ComponentModel.PropertyDescriptor
      For [iF] As Integer = 0 To AniFrame.Count - 1
        Dim Key As String = AniFrame.Item([iF]).Key
        ' A parent connection's name is put before the key, e.g. parent "Pos" with key "X" becomes
        ' "Pos X", and the row is shown as "NodeName Pos X".
        If AniFrame.Item([iF]).ParentConnections IsNot Nothing AndAlso AniFrame.Item([iF]).ParentConnections.ParentConnection IsNot Nothing Then
          Key = AniFrame.Item([iF]).ParentConnections.ParentConnection.Name & " " & Key
        End If
        mProperties([iF]) = New ConnectionsPropertyDescriptor(AniFrame.Item([iF]).Node.Name, Key, [iF], AniFrame.Frame)
      Next
      Return New System.ComponentModel.PropertyDescriptorCollection(mProperties)
    End Function

    Public Overrides Function GetPropertiesSupported(ByVal context As System.ComponentModel.ITypeDescriptorContext) As Boolean
      Return True
    End Function
  End Class

  Public Class ConnectionsPropertyDescriptor : Inherits System.ComponentModel.PropertyDescriptor
    ''' <summary>
    ''' The component cached by the most recent call; PropertyType reads it rather than taking a
    ''' component argument.
    ''' </summary>
    Private _Component As Object
    Private _index As Integer = 0
    Private _Frame As Single
    Private _NodeName As String
    Public Sub New(ByVal NodeName As String, ByVal ConnectionKey As String, ByVal index As Integer, ByVal Frame As Single)
      MyBase.New(NodeName & " " & ConnectionKey, Nothing)
      _index = index
      _Frame = Frame
      _NodeName = NodeName
    End Sub

    Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
      _Component = component
      Return False
    End Function

    Public Overrides ReadOnly Property ComponentType() As System.Type
      Get
        Return GetType(Generic.List(Of Node.Connection.BaseConnection))
      End Get
    End Property

    Public Overrides Function GetValue(ByVal component As Object) As Object
      _Component = component
      Dim output As Generic.List(Of Node.Connection.BaseConnection) = DirectCast(_Component, Generic.List(Of Node.Connection.BaseConnection))
      ' The connection's indexer with the frame time gives its value at that frame.
      Return output.Item(_index)(_Frame)
    End Function

    Public Overrides ReadOnly Property IsReadOnly() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property PropertyType() As System.Type
      Get
        Dim output As Generic.List(Of Node.Connection.BaseConnection) = DirectCast(_Component, Generic.List(Of Node.Connection.BaseConnection))
        ' An empty list has no item to ask, so the type is Nothing.
        If output.Count > 0 Then
          Return output.Item(_index).Type
        Else
          Return Nothing
        End If
      End Get
    End Property

    Public Overrides Sub ResetValue(ByVal component As Object)
      _Component = component
    End Sub

    Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
      _Component = component
      Dim output As Generic.List(Of Node.Connection.BaseConnection) = DirectCast(_Component, Generic.List(Of Node.Connection.BaseConnection))
      ' Writes through the same indexer, storing the value at this row's frame.
      output.Item(_index)(_Frame) = value
    End Sub

    Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
      _Component = component
      Return False
    End Function

#Region "Ereditari da PropertyDescriptor"
    Public Overrides ReadOnly Property Category() As String
      Get
        ' Groups rows by frame, e.g. "Frame 1.5".
        Return "Frame " & _Frame
      End Get
    End Property
#End Region

  End Class

End Namespace
