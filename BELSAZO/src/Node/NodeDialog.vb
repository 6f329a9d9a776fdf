' Dialog that offers only node types which expose an output connection of one given connection
' type, and that returns that output connection instead of the node. The wanted type is kept as
' its FullName. Both filters compare names exactly, so a subclass of the requested connection type
' does not match.
Option Compare Text

Imports BELSAZO.Element
Imports System.Reflection

Namespace Node
Partial Public Class NodeDialog
  Inherits ElementDialog

  Private m_ConnectionTypeIn As String = ""

  Public Sub New(ByVal v_LabelDialog As String, ByVal v_BaseType As Type, ByVal v_SceneElements As BaseElements, ByVal v_ConnectionTypeIn As Type)
    MyBase.New(v_LabelDialog, v_BaseType, v_BaseType, v_SceneElements, False, ElementDialog.DialogType.Full, Nothing)

    m_ConnectionTypeIn = v_ConnectionTypeIn.FullName

    ' Chiamata richiesta da Progettazione Windows Form.
    InitializeComponent()

    ' Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent
  End Sub

  Protected Overrides Function CheckType(ByVal RootType As Type) As Boolean
    ' The assembly argument is not used by the check, so Nothing is passed.
    Return CheckPlugInType(Nothing, RootType)
  End Function

  Protected Overrides Function CheckPlugInType(ByVal v_Assembly As Assembly, ByVal RootType As Type) As Boolean

    Dim NodeToCheck As BaseNode
    Try
      ' A node is created through its parameterless constructor only to inspect its outputs. Any
      ' failure to construct one counts as no match.
      NodeToCheck = RootType.Assembly.CreateInstance(RootType.FullName)
    Catch ex As System.Exception
      NodeToCheck = Nothing
    End Try
    If NodeToCheck IsNot Nothing Then
      For Each Connect As Connection.BaseConnection In NodeToCheck.OutConnections
        If Connect.GetType.FullName = m_ConnectionTypeIn Then
          Return True
        End If
      Next
    End If

    Return False
  End Function

  Protected Overrides Function GetReturnElement(ByVal LoadedElement As Element.BaseElement) As Element.BaseElement
    If TypeOf LoadedElement Is BaseNode Then

      ' The first output whose type name matches is returned. A non-node element, or a node with
      ' no match, gives Nothing.
      For Each Connect As Connection.BaseConnection In CType(LoadedElement, BaseNode).OutConnections
        If Connect.GetType.FullName = m_ConnectionTypeIn Then
          Return Connect
        End If
      Next
    End If
    Return Nothing
  End Function


End Class
End Namespace
