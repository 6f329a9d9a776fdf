Option Compare Text

Namespace Undo
''' <summary>
''' One recorded undoable action. ActionName holds the enum member's name as text, and GetPop
''' matches it against the owner's nested UndoAction enum.
''' </summary>
Public Class UndoValue
  Public ActionEnum As System.Enum
  Public ReadOnly ActionName As String
  Public Description As String
  Private m_UndoObject As BaseUndo
  Private m_HashCode As Integer
  Public Value As String
  Public Key As String
  Private m_UndoInstances As New Dictionary(Of String, UndoInstance)

  ''' <summary>
  ''' Gets/sets the object having  created the undo.
  ''' </summary>
  Friend Property UndoObject As BaseUndo
    Get
      Return m_UndoObject
    End Get
    Set(value As BaseUndo)
      If Not value Is Nothing Then
        ' The hash code is stored when the object is assigned. It is 0 whenever no object is set.
        m_HashCode = value.GetHashCode
      Else
        m_HashCode = 0
      End If
      m_UndoObject = value
    End Set
  End Property

  Public ReadOnly Property HashCode As Integer
    Get
      Return m_HashCode
    End Get
  End Property

  Public ReadOnly Property UndoInstances As Dictionary(Of String, UndoInstance)
    Get
      Return m_UndoInstances
    End Get
  End Property

  Friend Sub New()
  End Sub

  Friend Sub New(v_Description As String)
    Description = v_Description
  End Sub
  Public Sub New(v_ActionType As Type, v_ActionName As System.Enum)
    ActionName = [Enum].GetName(v_ActionType, v_ActionName)
  End Sub

  Private Function GetName(ByVal enumType As Type) As String
    Dim FiList() As System.Reflection.FieldInfo
    FiList = CType(enumType.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.Public), System.Reflection.FieldInfo())

    If FiList.Length > 0 Then
      Return FiList(0).Name
    Else
      Return ""
    End If
  End Function

  ''' <summary>
  ''' Use the function to create the UndoValue
  ''' </summary>
  Friend Sub New(v_UndoValue As UndoValue, v_UndoObject As BaseUndo, v_ActionEnum As System.Enum)
    ActionEnum = v_ActionEnum
    ActionName = v_UndoValue.ActionName
    Description = v_UndoValue.Description
    Value = v_UndoValue.Value
    ' Dictionary is a reference type, so this shares the instance dictionary with v_UndoValue
    ' rather than copying it. Changes made through either value are seen by both.
    m_UndoInstances = v_UndoValue.UndoInstances
    Key = v_UndoValue.Key

    ' Assigned through the property so that HashCode is refreshed as well.
    UndoObject = v_UndoObject
  End Sub

  ''' <summary>
  ''' Creates a pop stack by finding recursively the enumeration type and calling GetPop
  ''' </summary>
  Friend Function PopUndo() As List(Of PopUndoType)
    ' UndoObject must be set before this call. Nothing is returned when no class in the chain
    ' declares an UndoAction enum.
    Dim UndoActionType As Type = GetEnumType(UndoObject.GetType)
    If UndoActionType Is Nothing Then Return Nothing
    Return GetPop(UndoActionType)
  End Function
  Public Structure PopUndoType
    Public UndoEnum As System.Enum
    Public Key As String
    Sub New(v_UndoEnum As System.Enum, v_Key As String)
      UndoEnum = v_UndoEnum
      Key = v_Key
    End Sub
  End Structure
  ''' <summary>
  ''' Create a pop stack having the enumeration key and makes a callbak to the object's PopUndo_Friend
  ''' </summary>
  ''' <param name="v_UndoActionType">Type of the user defined enumaratioon UndoAction</param>
  Private Function GetPop(v_UndoActionType As Type) As List(Of PopUndoType)
    Dim l_PopUndoStack As New List(Of PopUndoType)
    ' Only an action whose name is defined in the owner's UndoAction enum is popped. Otherwise the
    ' list comes back empty and no callback is made.
    If [Enum].IsDefined(v_UndoActionType, ActionName) Then
      l_PopUndoStack.Add(New PopUndoType(ActionEnum, Key))
      UndoObject.PopUndo_Friend(Me)
    End If
    Return l_PopUndoStack
  End Function

  ''' <summary>
  ''' Retrieves the UndoAction enumeration type of the object's class or of its base classes
  ''' </summary>
  Private Function GetEnumType(UndoObjectType As Type) As Type
    Dim EnumType As Type
    ' Reflection names nested types "Outer+Inner", so this finds an enum called UndoAction
    ' declared inside the class itself.
    EnumType = UndoObjectType.Assembly.GetType(UndoObjectType.FullName + "+UndoAction")
    If EnumType Is Nothing Then
      ' The search climbs the base classes and stops when it meets a base class named Dispose.
      If UndoObjectType.BaseType.Name = "Dispose" Then
        EnumType = Nothing
      Else
        EnumType = GetEnumType(UndoObjectType.BaseType)
      End If
    End If
    GetEnumType = EnumType
  End Function

End Class

''' <summary>
''' Used to remember on undo value's that the object is part of the scene
''' It was incorporated in undovalue but was a waste of memory for most undovalues
''' as a single object is used by many values. The idea is: each object has an undoinstance,
''' used by many undovalues. 
''' New for 01.07
''' </summary>
Public Class UndoInstance
  Inherits BELSAZO.Element.BaseElement
  Private m_Instance As BaseUndo = Nothing
  Private m_HashCode As Integer = 0

  ''' <summary>
  ''' Gets/sets the Instance.
  ''' </summary>
  Friend Property Instance As BaseUndo
    Get
      Return m_Instance
    End Get
    Set(value As BaseUndo)
      m_Instance = value
      If Not m_Instance Is Nothing Then
        m_HashCode = m_Instance.GetHashCode
      Else
        m_HashCode = 0
      End If
    End Set
  End Property

  Public ReadOnly Property HashCode As Integer
    Get
      Return m_HashCode
    End Get
  End Property

  ''' <summary>
  ''' Sets the hashcode
  ''' </summary>
  Friend Sub SetHashCode(v_HashCode As Integer)
    ' This overrides the stored value without touching Instance. The next Instance assignment
    ' replaces it.
    m_HashCode = v_HashCode
  End Sub

  Friend Sub New()
  End Sub
  Friend Sub New(v_HashCode As Integer)
    m_HashCode = v_HashCode
  End Sub

  ''' <summary>
  ''' Only the hash code is taken here; Instance stays Nothing.
  ''' </summary>
  Friend Sub New(v_Instance As BaseUndo)
    If Not v_Instance Is Nothing Then
      m_HashCode = v_Instance.GetHashCode
    Else
      m_HashCode = 0
    End If
  End Sub

End Class


Public Module UndoModule

  ''' <summary>
  ''' A single shared manager for the whole program.
  ''' </summary>
  Public g_UndoManager As New UndoManager

End Module
End Namespace
