Option Compare Text

Imports BELSAZO.Element
Imports BELSAZO.Undo

Namespace Instance
Public Class Instances
  Inherits BaseInstances
  Implements IUndo(Of Instances.UndoAction)

#Region "Enums"
  Public Enum UndoAction
      selectedindex = 1 'action for undo/redo change the selected instance
      add = 2 'action for undo/redo add instance
      remove = 3 'action for undo/redo remove instance
  End Enum
#End Region

  Protected m_SelectedItem As BaseInstance

  Public Event onInstanceSelected(ByVal Item As BaseInstance)

  Public Sub New()
    Initialize()
  End Sub

  Public Sub New(ByVal v_Parent As Scene)
    MyBase.New(v_Parent)
    m_Parent = v_Parent
    Initialize()
  End Sub

  Private Sub Initialize()
    Try
      If m_colElement Is Nothing Then
        m_colElement = New Collection
      Else
        ' Always removes item 1 until the collection is empty. Going through Remove deselects the
        ' item and records an undo point for each removal.
        While m_colElement.Count > 0
          Remove(CType(m_colElement.Item(1), BaseInstance))
        End While
      End If
      If Not m_SelectedItem Is Nothing Then
        m_SelectedItem.Selected = False
        m_SelectedItem = Nothing
      End If
      m_onInstanceDispose = False
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try

  End Sub

  Public Overrides Sub Clear()
    Try
      MyBase.Clear()
      Initialize()
    Catch ex As System.Exception
      Throw New Exception.Exception(ex)
    End Try
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If Not m_Disposed Then
      If disposing Then
        If Not m_colElement Is Nothing Then
          For Each i As BaseInstance In m_colElement
            i.Dispose()
          Next
        End If
        m_colElement = Nothing
      End If
      m_Parent = Nothing
    End If
    MyBase.Dispose(disposing)
    ' A second call skips disposing the elements but still calls the base Dispose.
    m_Disposed = True
  End Sub

#Region "Properties"
  Public Property SelectedItem() As BaseInstance
    Get
      Try
        Return m_SelectedItem
      Catch ex As System.Exception
        Return Nothing
      End Try
    End Get
    Set(ByVal Value As BaseInstance)
      'ajout du point d'annulation
      Dim UndoId As Integer = PushActionStart(UndoAction.selectedindex)
      If Not Value Is Nothing Then
        ' A value that cannot be selected leaves the current selection as it is, but the undo
        ' point and the event still happen.
        If Value.CanSelect Then
          'Suppression de lélément sélectionné
          If Not m_SelectedItem Is Nothing Then
            m_SelectedItem.Selection(False)
            m_SelectedItem = Nothing
          End If
          'Recherche de l'instance à sélectionner
          Dim Instance As BaseInstance = SearchItem(Value)
          'Sélection de l'instance
          If Not Instance Is Nothing Then
            ' If the instance refuses the selection, nothing stays selected, because the previous
            ' selection has already been cleared.
            If Instance.Selection(True) Then
              m_SelectedItem = Instance
            End If
          End If
        End If
      Else
        'désélection
        If Not m_SelectedItem Is Nothing Then
          m_SelectedItem.Selection(False)
          m_SelectedItem = Nothing
        End If
      End If
      'ajout du point d'annulation
      PushActionEnd(UndoId)
      ' Raised on every set, even when the selection did not change.
      RaiseEvent onInstanceSelected(m_SelectedItem)
    End Set
  End Property

  ''' <summary>
  ''' Search an item in the instances collection
  ''' </summary>
  ''' <param name="Find">Instance who must be seach in the collection</param>
  ''' <returns>Item search, Nothing when nonexistent</returns>
  Private Function SearchItem(ByVal Find As BaseInstance) As BaseInstance
    For Each objInstance As BaseInstance In Me
      If objInstance.Equals(Find) Then
        Return objInstance
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Array of instance
  ''' </summary>
  ''' <param name="v_Item">Item from which we need the indice</param>
  ''' <returns>Item according to it's place in the hierarchy and it's name; Nothing if non existent</returns>
  Default Public Overloads ReadOnly Property Item(ByVal v_Item As BaseInstance) As BaseInstance
    Get
      Return SearchItem(v_Item)
    End Get
  End Property

  ''' <summary>
  ''' Search an instance with it's hashcode
  ''' </summary>
  ''' <param name="HashCode">HashCode of the instance who must be found</param>
  ''' <returns>Instance find or Nothing if not exist</returns>
  Default Public Overloads ReadOnly Property Item(ByVal HashCode As HashCodeType) As BaseElement
    Get
      Return MyBase.Item(HashCode)
    End Get
  End Property

  ''' <summary>
  ''' Always returns Nothing. From outside, lookups go through the instance or hash code overloads.
  ''' </summary>
  Default Protected Overloads ReadOnly Property Item(ByVal Key As String) As BaseInstance
    Get
      Return Nothing
    End Get
  End Property

  ''' <summary>
  ''' Always returns Nothing. Items are not reachable by position from outside.
  ''' </summary>
  Default Protected Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseInstance
    Get
      Return Nothing
    End Get
  End Property
#End Region

#Region "Overloads"
  ''' <summary>
  ''' Add a new child
  ''' </summary>
  ''' <param name="objInstance">New child to add</param>
  ''' <returns>The new child</returns>
  ''' <remarks>if child already part of the tree structure return the existing value</remarks>
  Public Overloads Overrides Function Add(ByRef objInstance As BaseInstance, Optional ByRef sKey As String = "") As BaseInstance
    Try
      If objInstance Is Nothing Then Throw New BELSAZO.Exception.AddingOjectNullException()
      ' An instance that is already in the collection is returned unchanged, with no new key and
      ' no undo point.
      If Contains(objInstance) Then Return (objInstance)
      objInstance.FinishCompute()
      'adding instance to the collection
      objInstance.Parent = Me
      ' sKey is ByRef, so the caller gets back the key that was finally used.
      If sKey = "" Then
        sKey = objInstance.GetType.Name
      End If
      sKey = Enumerate(sKey, objInstance)
      'add start point undo
      Dim UndoId As Integer = MyBase.PushActionStart(UndoAction.add, sKey)
      MyBase.Add(objInstance, sKey)
      UpdateHierarchyKeys(objInstance)
      Dim PushUndo As Boolean = True
      'add null instance in the stack (magic system)
      If UndoModule.g_UndoManager.State <> UndoManager.StateEnum.Stopping Then
        PushUndo = False
        UndoModule.g_UndoManager.PushNullInstanceBefore(objInstance)
      End If
      'add end point undo
      PushActionEnd(UndoId)
      'magic system (lock the add action from the undo crate the instance, replace null instance)
      Dim iLock As Integer = UndoModule.g_UndoManager.LockPush()
      If Not PushUndo Then UndoModule.g_UndoManager.PushInstanceAfter(objInstance)
      UndoModule.g_UndoManager.UnLockPush(iLock)
      'return value
      Return (objInstance)
    Catch ex As System.Exception
      Throw New BELSAZO.Exception.Exception(ex)
    End Try
  End Function
#End Region

#Region "Function"
  ''' <summary>
  ''' alias of the Add of the basis class
  ''' </summary>
  ''' <remarks>speed copy from library compiling (manage undo, tree, ...)</remarks>
  Public Function SpeedyAdd(ByRef objInstance As BaseInstance, ByVal strKey As String) As BaseInstance
    Try
      If objInstance Is Nothing Then Throw New BELSAZO.Exception.AddingOjectNullException()
      'Ajout de l'instance dans la collection
      objInstance.FinishCompute()
      objInstance.Parent = Me
      ' Skips key numbering, undo recording and hierarchy keys. A duplicate key makes
      ' Collection.Add throw, and the error is rethrown wrapped.
      m_colElement.Add(objInstance, strKey)
      'retour
      Return (objInstance)
    Catch ex As System.Exception
      Throw New BELSAZO.Exception.Exception(ex)
    End Try
  End Function
#End Region

#Region "Removing instance"
  Overloads Sub Remove(ByRef Key As String)
    ' An unknown key does nothing and records no undo point.
    If m_colElement.Contains(Key) Then
      Dim Item As BaseInstance = m_colElement.Item(Key)
      ' Deselection is recorded as its own undo point before the remove point, and
      ' onInstanceSelected is raised with Nothing.
      If Item.Equals(m_SelectedItem) Then SelectedItem = Nothing
      'add start point undo
      Dim UndoId As Integer = MyBase.PushActionStart(UndoAction.remove, Key)
      Dim PushUndo As Boolean = True
      'add the instance before remove in the stack (magic system)
      If UndoModule.g_UndoManager.State <> UndoManager.StateEnum.Stopping Then
        PushUndo = False
        UndoModule.g_UndoManager.PushInstanceBefore(Item)
      End If
      'remove item in the collection
      m_colElement.Remove(Key)
      'add stop point undo
      PushActionEnd(UndoId)
      'add null instance in the stack if not push before (magic system)
      If Not PushUndo Then UndoModule.g_UndoManager.PushNullInstanceAfter()
      'magic system (lock the remove action from the undo remove the instance, replace the old instance)
      Dim iLock As Integer = UndoModule.g_UndoManager.LockPush()
      ' Runs under the push lock, so removing it from the parent's children adds no separate undo
      ' step.
      Parent.Children.Remove(Key)
      UndoModule.g_UndoManager.UnLockPush(iLock)
    End If
  End Sub

  Overloads Sub Remove(ByVal v_objInstance As BaseInstance)
    Dim objInstance As BaseInstance = SearchItem(v_objInstance)
    If Not objInstance Is Nothing Then
      If objInstance.Equals(m_SelectedItem) Then SelectedItem = Nothing
      'add start point undo
      Dim UndoId As Integer = MyBase.PushActionStart(UndoAction.remove, objInstance.Key)
      SearchItemToRemove(objInstance)
      'add end point undo
      PushActionEnd(UndoId)
    End If
  End Sub

  ''' <summary>
  ''' Remove the item in the collection
  ''' </summary>
  ''' <param name="Find">Item</param>
  ''' <returns>If the item was found and remove then True, else False</returns>
  Private Function SearchItemToRemove(ByVal Find As BaseInstance) As Boolean
    ' Each function returns right after its Remove, so the shifted indexes of the collection are
    ' never read again. Only the first match, searched depth-first, is removed.
    For iIndex As Integer = 1 To m_colElement.Count
      If m_colElement.Item(iIndex).Equals(Find) Then
        m_colElement.Remove(iIndex)
        Return (True)
      End If
      If SearchItemToRemove(m_colElement.Item(iIndex), Find) Then
        Return (True)
      End If
    Next
    Return (False)
  End Function

  ''' <summary>
  ''' Remove the item of the collection
  ''' </summary>
  ''' <param name="Find">Item</param>
  ''' <returns>If the item was found and remove then True, else False</returns>
  Private Function SearchItemToRemove(ByVal objFather As BaseInstance, ByVal Find As BaseInstance) As Boolean
    For iIndex As Integer = 1 To objFather.Children.Count
      If objFather.Children.Item(iIndex).Equals(Find) Then
        objFather.Children.Remove(iIndex)
        Return (True)
      End If
      If SearchItemToRemove(objFather.Children.Item(iIndex), Find) Then
        Return (True)
      End If
    Next
    Return (False)
  End Function

  Dim m_onInstanceDispose As Boolean
  Friend Sub onInstanceBeforeDispose(ByVal objInstance As BaseInstance)
    ' An instance that is already being removed is not removed a second time. The flag marks that
    ' this removal was started by a dispose.
    If Not objInstance.onRemovingInstance Then
      'Suppression par programmation
      m_onInstanceDispose = True
      Remove(objInstance.Key)
      m_onInstanceDispose = False
    End If
  End Sub
#End Region

#Region "Interface IUndo"
  Public Overloads Function PushActionStart(ByVal v_UndoAction As Instances.UndoAction) As Integer Implements IUndo(Of Instances.UndoAction).PushActionStart
    ' Casting to System.Enum sends the call to the base overload.
    Return PushActionStart(CType(v_UndoAction, System.Enum))
  End Function
  Protected Overrides Sub PopUndo(ByRef r_UndoValue As UndoValue)
    Select Case CType(r_UndoValue.ActionEnum, UndoAction)
      Case UndoAction.selectedindex
        ' The value is the selected instance's hash code, written by PushUndo; the instance is
        ' found again by comparing it with the hash code of each top-level instance.
        Dim Index As Integer = Integer.Parse(r_UndoValue.Value)
        Dim objInstance As BaseInstance = Nothing
        ' Nothing compares as 0 for an Integer, so the "0" written by PushUndo when nothing was
        ' selected restores as deselection.
        If Index <> Nothing Then
          For Each objInstance2 As BaseInstance In Me
            Dim HashCode As Integer = objInstance2.GetHashCode
            If HashCode.Equals(Index) Then
              objInstance = objInstance2
              Exit For
            End If
          Next
        End If
        SelectedItem = objInstance
      Case UndoAction.add
        ' An empty value means the start point was taken before the key existed. Restoring that
        ' state deletes the instance; any other value is XML to rebuild it from.
        If r_UndoValue.Value <> "" Then
          'Removing the Instances (for redo cases)
          If m_colElement.Contains(r_UndoValue.Key) Then
            Remove(r_UndoValue.Key)
          End If
          ' GetXmlMainSchemaName reads from this stream, so Load is later given a new stream that
          ' starts at the beginning of the same XML.
          Dim Stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
          Dim ElementValidator As New ElementDialog.ElementValidator(GetType(BaseInstance))
          Dim MainSchemaName As String = ElementValidator.GetXmlMainSchemaName(Stream).ToUpper
          ElementValidator.Dispose()
          Dim InstanceFullTypeName As String
          ' Option Compare Text already makes this match case-insensitive. An unknown root schema
          ' throws before anything is created.
          Select Case MainSchemaName
            Case "BELSAZO.XML.CAMERA" : InstanceFullTypeName = GetType(Camera).FullName
            Case "BELSAZO.XML.LIGHT" : InstanceFullTypeName = GetType(Light).FullName
            Case "BELSAZO.XML.OBJECT" : InstanceFullTypeName = GetType(BaseObject).FullName
            Case "BELSAZO.XML.INSTANCE" : InstanceFullTypeName = GetType(BaseInstance).FullName
            Case Else : Throw New System.Exception("File format invalid!")
          End Select
          'Create instance
          Dim Instance As BaseInstance = DirectCast(System.Reflection.Assembly.GetAssembly(GetType(BaseInstance)).CreateInstance(InstanceFullTypeName), BaseInstance)
          'Loading Instance definition (must be loaded two times to have stack)
          Stream.Close()
          Stream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
          Add(CType(Instance.Load(Stream, True), BaseInstance), r_UndoValue.Key)
          Stream.Close()
          ' The counter starts at -1 because it is increased before each use, so the rebuilt
          ' instance fills entry 0.
          ApplyInstanceUndoByIndex(r_UndoValue, m_colElement.Item(r_UndoValue.Key), -1)
        Else
          'Removing the Instances (for redo cases)
          If m_colElement.Contains(r_UndoValue.Key) Then
            'Removing the Instances (for undo cases)
            Remove(r_UndoValue.Key)
          End If
          'magic system (remove instance)
          For Each UndoInstance As UndoInstance In r_UndoValue.UndoInstances.Values
            ' Releases the references kept by the undo entries once their instance is gone.
            UndoInstance.Instance = Nothing
          Next 'Next UndoInstance
        End If
      Case UndoAction.remove
        'Removing the Instances (for redo cases)
        If m_colElement.Contains(r_UndoValue.Key) Then
          'Removing the Instances (for undo cases)
          Remove(r_UndoValue.Key)
          'magic system (remove instance)
          For Each UndoInstance As UndoInstance In r_UndoValue.UndoInstances.Values
            UndoInstance.Instance = Nothing
          Next 'Next UndoInstance
        ElseIf Not r_UndoValue.Value Is Nothing Then
          Dim Stream As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
          Dim Key As String = r_UndoValue.Key
          Dim ElementValidator As New ElementDialog.ElementValidator(GetType(BaseInstance))
          Dim MainSchemaName As String = ElementValidator.GetXmlMainSchemaName(Stream).ToUpper
          ElementValidator.Dispose()
          Dim InstanceFullTypeName As String
          Select Case MainSchemaName
            Case "BELSAZO.XML.CAMERA" : InstanceFullTypeName = GetType(Camera).FullName
            Case "BELSAZO.XML.LIGHT" : InstanceFullTypeName = GetType(Light).FullName
            Case "BELSAZO.XML.OBJECT" : InstanceFullTypeName = GetType(BaseObject).FullName
            Case "BELSAZO.XML.INSTANCE" : InstanceFullTypeName = GetType(BaseInstance).FullName
            Case Else : Throw New System.Exception("File format invalid!")
          End Select
          'Create instance
          Dim Instance As BaseInstance = DirectCast(System.Reflection.Assembly.GetAssembly(GetType(BaseInstance)).CreateInstance(InstanceFullTypeName), BaseInstance)
          'Loading Instance definition (must be loaded two times to have stack)
          Stream.Close()
          Stream = New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(r_UndoValue.Value))
          Add(CType(Instance.Load(Stream, True), BaseInstance), r_UndoValue.Key)
          Stream.Close()
          ApplyInstanceUndoByIndex(r_UndoValue, m_colElement.Item(r_UndoValue.Key), -1)
        Else
          'magic system (remove instance)
          For Each UndoInstance As UndoInstance In r_UndoValue.UndoInstances.Values
            UndoInstance.Instance = Nothing
          Next 'Next UndoInstance
        End If
    End Select
  End Sub

  Private Sub ApplyInstanceUndoByIndex(ByVal v_UndoValue As UndoValue, ByVal objInstance As BaseInstance, ByRef v_Index As Integer)
    Try
      'Instance
      v_Index += 1
      v_UndoValue.UndoInstances.Values(v_Index).Instance = objInstance
      'Shape
      If TypeOf objInstance Is BELSAZO.Instance.BaseObject And
        Not TypeOf objInstance Is BELSAZO.Instance.Object.BasePrimitive AndAlso
        Not objInstance.Shape Is Nothing Then
        ' Only non-primitive objects that have a shape use a slot for it; this order must match
        ' the order in which the undo entries were recorded.
        v_Index += 1
        v_UndoValue.UndoInstances.Values(v_Index).Instance = objInstance.Shape
      End If
      'Childrens
      For Each child As BELSAZO.Instance.BaseInstance In objInstance.Children
        ApplyInstanceUndoByIndex(v_UndoValue, child, v_Index)
      Next
    Catch ex As System.Exception
      Throw New BELSAZO.Exception.Exception(ex)
    End Try
  End Sub

  Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum) As UndoValue
    Dim UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)
    Select Case CType(v_UndoAction, UndoAction)
      Case UndoAction.selectedindex
        If Not SelectedItem Is Nothing Then
          ' Written with the English culture so that PopUndo can parse it back as an integer.
          UndoValue.Value = SelectedItem.GetHashCode.ToString(File.FileManager.EngCultureInfo).ToLower
        Else
          UndoValue.Value = "0"
        End If
        If Not SelectedItem Is Nothing Then
          UndoValue.Description = "Selection '" & SelectedItem.Name & "'"
        Else
          UndoValue.Description = "Deselection"
        End If
      Case Else : Return UndoValue
    End Select
    Return UndoValue
  End Function
  Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As UndoValue
    Dim UndoValue As New UndoValue(GetType(UndoAction), v_UndoAction)
    UndoValue.Key = v_Key
    Select Case CType(v_UndoAction, UndoAction)
      Case UndoAction.add
        UndoValue.Description = "Build Instance"
        ' An add point taken before the key exists stores an empty value and a null undo instance.
        ' Once the key exists, the instance is saved as XML.
        If Not m_colElement.Contains(v_Key) Then
          UndoValue.Value = ""
          UndoValue.UndoInstances.Add(v_Key, New UndoInstance())
        Else
          Dim objInstance As BaseInstance = DirectCast(m_colElement.Item(v_Key), BaseInstance)
          UndoValue.Description &= " '" & v_Key & "'"
          Dim Stream As New System.IO.MemoryStream
          objInstance.Save(Stream)
          Stream.Flush()
          UndoValue.Value = System.Text.Encoding.UTF8.GetString(Stream.ToArray)
          Stream.Close()
          UndoValue.UndoInstances.Add(v_Key, New UndoInstance(objInstance))
        End If
      Case UndoAction.remove
        UndoValue.Description = "Delete Instance"
        ' When the key is absent, no XML is stored; PopUndo then only clears the undo instances.
        If Not m_colElement.Contains(v_Key) Then
          UndoValue.UndoInstances.Add(v_Key, New UndoInstance())
          UndoValue.Description &= " '" & v_Key & "'"
        Else
          Dim objInstance As BaseInstance = DirectCast(m_colElement.Item(v_Key), BaseInstance)
          UndoValue.Description &= " '" & v_Key & "'"
          Dim Stream As New System.IO.MemoryStream
          objInstance.Save(Stream)
          Stream.Flush()
          UndoValue.Value = System.Text.Encoding.UTF8.GetString(Stream.ToArray)
          Stream.Close()
          UndoValue.UndoInstances.Add(v_Key, New UndoInstance(objInstance))
        End If
    End Select
    Return UndoValue
  End Function
#End Region
End Class
End Namespace
