' Keeps a scene's materials as a keyed collection with undo support. Add gives each material a key
' and registers it, while Remove detaches a material from every instance that uses it before
' deleting and disposing it; both wrap their changes in PushActionStart/PushActionEnd pairs.
' PushUndo snapshots a material as UTF-8 XML text under its key, and PopUndo replays such a record
' by removing the current entry, reloading the text into a new Surface, or both. Option Compare
' Text makes the string comparisons written with = and <> in this file case-insensitive. The
' editor class at the end opens the element dialog for Surface materials.
Option Compare Text

Namespace Material
    <ComponentModel.Editor(GetType(BaseMaterialsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public NotInheritable Class Materials
        Inherits Element.BaseElements

        ''' <summary>
        ''' Action codes stored in each undo record. PushUndo switches on their integer value and
        ''' PopUndo converts ActionEnum back to this type, so the numbers must stay distinct and
        ''' stable.
        ''' </summary>
        Public Enum UndoAction
            [add] = 1
            [remove] = 2

            '18.04.2013 A bugfix for removing materials
            removeMat = 3
        End Enum

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Stores the owning scene in m_Parent; Dispose clears it again.
        ''' </summary>
        Public Sub New(ByVal v_Parent As Scene)
            MyBase.New()
            m_Parent = v_Parent
        End Sub

        ''' <summary>
        ''' Disposes every material first, taking the dummy instance out of any that has no
        ''' instances, then drops the collection and the parent. m_Disposed stops this work from
        ''' repeating, but MyBase.Dispose still runs on each call.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
            If Not m_Disposed Then
                If Disposing Then
                    If Not (m_colElement Is Nothing) Then
                        Dim Material As BaseMaterial
                        For Each Material In m_colElement
                            ' 27.11.2007 Material removing workaround
                            If Material.Instances.Count = 0 Then
                                Material.RemoveDummyInstance()
                            End If
                            Material.Dispose()
                        Next
                        m_colElement = Nothing
                    End If
                End If
                m_Parent = Nothing
            End If
            MyBase.Dispose(Disposing)
            m_Disposed = True
        End Sub

        ''' <summary>
        ''' Runs as two nested undo actions. The outer remove record only carries a description. The
        ''' inner removeMat record is opened after the material is detached from its instances but
        ''' before MyBase.Remove, so it still finds the material in the collection and saves it as
        ''' XML.
        ''' </summary>
        Public Overrides Sub Remove(ByRef Key As String)
            Dim Mat As BaseMaterial
            Dim tmp As Integer = PushActionStart(UndoAction.remove, Key)
            Mat = CType(m_colElement.Item(Key), BaseMaterial)
            ' 27.11.2007 Material removing workaround
            If Mat.Instances.Count = 0 Then
                Mat.RemoveDummyInstance()
            End If
            Dim PartIdx As Integer
            ' Walks the instance list from the end so that each RemoveMaterial call, if it shrinks
            ' Instances, does not shift the indices still to visit; with three instances it visits
            ' indices 2, 1, 0.
            For PartIdx = Mat.Instances.Count To 1 Step -1
                Mat.Instances.Item(PartIdx - 1).RemoveMaterial(Mat)
            Next
            Dim action As Integer = PushActionStart(UndoAction.removeMat, Key)
            MyBase.Remove(Key)
            PushActionEnd(action)
            ' Disposed only after the snapshot and the collection removal, since PushUndo needs
            ' the live material to serialise it.
            Mat.Dispose()
            PushActionEnd(tmp)
        End Sub

        ''' <summary>
        ''' Returns the stored material and, because sKey is ByRef, hands the final key back to the
        ''' caller. A blank or whitespace-only key becomes the material's type name, and
        ''' MyBase.Enumerate then decides the key actually used. The add record is opened while that
        ''' key is not yet in the collection, so its Value is empty. Any failure is rewrapped in the
        ''' project's Exception type.
        ''' </summary>
        Public Overloads Function Add(ByRef objMaterial As BaseMaterial, Optional ByRef [sKey] As String = "") As Material.BaseMaterial
            Try
                Dim UndoEn As Integer

                sKey = Trim(sKey)
                If [sKey] = "" Then
                    sKey = objMaterial.GetType.Name
                End If
                [sKey] = MyBase.Enumerate([sKey], objMaterial)
                UndoEn = PushActionStart(UndoAction.add, [sKey])

                Add = CType(MyBase.Add(objMaterial, [sKey]), BaseMaterial)
                ' Set after the base Add so the stored material points back to this collection.
                Add.Parent = Me
                ' 27.11.2007 Material removing workaround
                If Add.Instances.Count = 0 Then
                    Add.AddDummyInstance()
                End If
                PushActionEnd(UndoEn)
            Catch ex As System.Exception
                Throw New Exception.Exception(ex)
            End Try
        End Function

        ''' <summary>
        ''' Replays one record. For add, an empty Value means the key did not exist when the record
        ''' was made, so the current entry is just removed; otherwise the entry is removed and
        ''' rebuilt from the saved XML. For removeMat, a present key is removed, and an absent one
        ''' is rebuilt from Value when there is one. Either way, the record's UndoInstance is
        ''' pointed at the resulting object or set to Nothing.
        ''' </summary>
        Protected Overrides Sub PopUndo(ByRef r_UndoValue As Undo.UndoValue)
            Select Case CType(r_UndoValue.ActionEnum, UndoAction)
                Case UndoAction.add
                    If r_UndoValue.Value <> "" Then
                        If m_colElement.Contains(r_UndoValue.Key) Then
                            Remove(r_UndoValue.Key)
                        End If
                        Dim MemStream As New System.IO.MemoryStream(System.Text.UTF8Encoding.UTF8.GetBytes(r_UndoValue.Value))
                        ' The saved text is always loaded into a new Surface, whatever the saved
                        ' material's class was. It then goes back through Add, which opens its own
                        ' undo action and may add a dummy instance.
                        Add(CType(CType(New Surface(), XML).Load(MemStream, True), BaseMaterial), r_UndoValue.Key)
                        MemStream.Close()
                        r_UndoValue.UndoInstances(r_UndoValue.Key).Instance = CType(m_colElement.Item(r_UndoValue.Key), Undo.BaseUndo)
                    Else
                        If m_colElement.Contains(r_UndoValue.Key) Then
                            Remove(r_UndoValue.Key)
                        End If
                        r_UndoValue.UndoInstances(r_UndoValue.Key).Instance = Nothing
                    End If

                    ' 18.04.2013 A bugfix for removing materials
                Case UndoAction.removeMat
                    If m_colElement.Contains(r_UndoValue.Key) Then
                        Remove(r_UndoValue.Key)
                        ' A workaround, its not very clean but works ;-)
                        r_UndoValue.UndoInstances(r_UndoValue.Key).Instance = Nothing
                    Else
                        If r_UndoValue.Value IsNot Nothing Then
                            Dim MemStream As New System.IO.MemoryStream(System.Text.UTF8Encoding.UTF8.GetBytes(r_UndoValue.Value))
                            ' UVKey keeps the key from before Add, which receives r_UndoValue.Key
                            ' ByRef and may hand back a different one. If it does, the
                            ' UndoInstance entry is moved from the old key to the new one so the
                            ' lookup below still finds it.
                            Dim UVKey As String = r_UndoValue.Key
                            Add(CType(CType(New Surface(), XML).Load(MemStream, True), BaseMaterial), r_UndoValue.Key)
                            MemStream.Close()
                            'In case the name change
                            If UVKey <> r_UndoValue.Key Then
                                Dim UI As Undo.UndoInstance = r_UndoValue.UndoInstances(UVKey)
                                r_UndoValue.UndoInstances.Remove(UVKey)
                                r_UndoValue.UndoInstances.Add(r_UndoValue.Key, UI)
                            End If
                            r_UndoValue.UndoInstances(r_UndoValue.Key).Instance = DirectCast(m_colElement.Item(r_UndoValue.Key), Undo.BaseUndo)
                        Else
                            ' Now again a strange workaround
                            r_UndoValue.UndoInstances(r_UndoValue.Key).Instance = Nothing
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Builds the undo record for an action before the change happens. For add, an absent key
        ''' gives an empty Value and an empty UndoInstance, which PopUndo reads as removal only. A
        ''' present key saves the material's XML and holds the material itself. The remove action
        ''' only sets a description. removeMat saves the XML when the key is present; otherwise it
        ''' records the key with an empty UndoInstance and leaves Value unset, which PopUndo treats
        ''' as nothing to rebuild.
        ''' </summary>
        Protected Overrides Function PushUndo(ByVal v_UndoAction As System.Enum, ByVal v_Key As String) As Undo.UndoValue
            PushUndo = New Undo.UndoValue(GetType(UndoAction), v_UndoAction)
            PushUndo.Key = v_Key
            Select Case Convert.ToInt32(v_UndoAction)
                Case UndoAction.add
                    PushUndo.Description = "Build Material"
                    If Not m_colElement.Contains(v_Key) Then
                        PushUndo.Value = ""
                        PushUndo.UndoInstances.Add(v_Key, New Undo.UndoInstance())
                    Else
                        Dim Mat As BaseMaterial = CType(m_colElement.Item(v_Key), BaseMaterial)
                        PushUndo.Description &= " '" & Mat.Name & "'"
                        ' Save writes into the memory stream, and its bytes are decoded as UTF-8
                        ' so the snapshot can be kept as a string and re-encoded by PopUndo.
                        Dim MemStream As New System.IO.MemoryStream
                        Mat.Save(MemStream)
                        MemStream.Flush()
                        PushUndo.Value = System.Text.UTF8Encoding.UTF8.GetString(MemStream.ToArray())
                        MemStream.Close()
                        PushUndo.UndoInstances.Add(v_Key, New Undo.UndoInstance(CType(Mat, Undo.BaseUndo)))
                    End If

                Case UndoAction.remove
                    PushUndo.Description = "Delete Material"
                    If m_colElement.Contains(v_Key) Then
                        With CType(m_colElement.Item(v_Key), BaseMaterial)
                            PushUndo.Description &= " '" & .Name & "'"
                        End With
                    Else
                        PushUndo.Description &= " '" & v_Key & "'"
                    End If

                    ' 18.04.2013 A bugfix for removing materials
                Case UndoAction.removeMat
                    PushUndo.Description = "Delete Material"
                    If Not m_colElement.Contains(v_Key) Then
                        PushUndo.Description &= " '" & v_Key & "'"
                        ' A workaround
                        PushUndo.UndoInstances.Add(v_Key, New Undo.UndoInstance())
                    Else
                        Dim Mat As BaseMaterial = CType(m_colElement.Item(v_Key), BaseMaterial)
                        Dim MemStream As New System.IO.MemoryStream
                        Mat.Save(MemStream)
                        MemStream.Flush()
                        PushUndo.Value = System.Text.UTF8Encoding.UTF8.GetString(MemStream.ToArray())
                        MemStream.Close()
                        PushUndo.UndoInstances.Add(v_Key, New Undo.UndoInstance(DirectCast(Mat, Undo.BaseUndo)))
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Returns Nothing instead of failing when the key is absent.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal strKey As String) As BaseMaterial
            Get
                If m_colElement.Contains(strKey) Then
                    Return CType(m_colElement.Item(strKey), BaseMaterial)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for a negative index.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseMaterial
            Get
                If iIndex >= 0 And iIndex <= m_colElement.Count Then
                    Return CType(m_colElement.Item(iIndex), BaseMaterial)
                Else
                    Return Nothing
                End If
            End Get
        End Property
    End Class

    Public Class BaseMaterialsEditor
        Inherits Element.BaseElementsEditor

        ''' <summary>
        ''' On the first call, the dialog is forced to the label Materials, with Surface as both
        ''' base and concrete type and AddItSelf off. Later calls pass the caller's arguments
        ''' through. Both paths give the base FirstCalling as False.
        ''' </summary>
        Overrides Function GetDialog(ByVal objElements As Element.BaseElements, ByVal v_LabelDialog As String, _
                                      ByVal v_BaseType As System.Type, ByVal v_Type As System.Type, ByVal v_AddItSelf As Boolean, _
                                      ByVal FirstCalling As Boolean, ByVal v_ActualElement As Element.BaseElement) As ElementDialog
            If FirstCalling Then
                Return MyBase.GetDialog(objElements, "Materials", GetType(Surface), GetType(Surface), False, False, v_ActualElement)
            Else
                Return MyBase.GetDialog(objElements, v_LabelDialog, v_BaseType, v_Type, v_AddItSelf, False, v_ActualElement)
            End If
        End Function

        ''' <summary>
        ''' When the selected element is an instance, new elements go into its Children collection;
        ''' any other element uses the base class's choice.
        ''' </summary>
        Overrides Function GetCollectionToAdd(ByVal objElement As Element.BaseElement) As Element.BaseElements
            If TypeOf objElement Is Instance.BaseInstance Then
                Return CType(objElement, Instance.BaseInstance).Children
            Else
                Return MyBase.GetCollectionToAdd(objElement)
            End If
        End Function
    End Class
End Namespace
