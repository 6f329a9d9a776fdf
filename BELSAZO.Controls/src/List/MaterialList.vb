' Shows a Materials collection as list items, one per material, labeled with its name and tagged
' with its key. Mouse-up, and key-up while an item is selected, map the first selected item's tag
' back to its material through the stored collection and raise SelectChanged. The collection must
' be set, by the property or BuildByMaterials, before ReBuild or any selection. Items can also be
' selected by tag and dragged out as links.
Namespace List

    Partial Public Class MaterialList

        Private m_Materials As Material.Materials
        Public Event SelectChanged(ByVal sender As Object, ByVal e As MaterialListMouseClickEventArgs)

        Public Class MaterialListMouseClickEventArgs
            Inherits ElementClickEventArgs(Of SelectionEnum)

            Public Sub New(ByVal SelectionObject As Object, ByVal SelectionType As SelectionEnum, ByVal e As System.Windows.Forms.MouseEventArgs)
                MyBase.New(SelectionObject, SelectionType, e)
            End Sub

            Public Enum SelectionEnum
                none
                Material
            End Enum

            ''' <summary>
            ''' Narrows the base-class value to MouseEventArgs; every instance built here passes
            ''' one, so the cast holds.
            ''' </summary>
            Public ReadOnly Property EventArgs() As MouseEventArgs
                Get
                    Return CType(MyBase.EventArgs, MouseEventArgs)
                End Get
            End Property
        End Class

        Public Sub New()
            InitializeComponent()
        End Sub

        Public Property Materials() As Material.Materials
            Get
                Return m_Materials
            End Get
            Set(ByVal Value As Material.Materials)
                m_Materials = Value
            End Set
        End Property

        Public Sub ReBuild()
            If m_Materials Is Nothing Then
                Throw New System.Exception("The Materials is null!")
            Else
                BuildByMaterials(m_Materials)
            End If
        End Sub

        ''' <summary>
        ''' Stores the new collection first so later lookups use it, then clears and refills in
        ''' enumeration order.
        ''' </summary>
        Public Sub BuildByMaterials(ByVal v_Materials As Material.Materials)
            m_Materials = v_Materials
            Items.Clear()
            Dim LVI As ListViewItem
            For Each objMaterial As Material.BaseMaterial In m_Materials
                LVI = Items.Add(objMaterial.Name)
                LVI.ToolTipText = objMaterial.Name
                LVI.Tag = objMaterial.Key
            Next
        End Sub

        Private Sub MaterialList_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
            For Each lvwItem As ListViewItem In Items
                If lvwItem.Selected Then
                    ' Reuses the mouse-up path with a no-button, zero-position MouseEventArgs, so
                    ' subscribers see Button None; one call suffices since the handler reads only
                    ' the first selected item.
                    Me.MaterialList_MouseUp(Me, New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
                    Exit Sub
                End If
            Next
        End Sub

        Dim m_Selection As New MaterialListMouseClickEventArgs(Nothing, MaterialListMouseClickEventArgs.SelectionEnum.none, New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.None, 0, 0, 0, 0))
        Private Sub MaterialList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
            If SelectedItems.Count > 0 Then
                ' The tag is the material key, so this lookup only works while the list still
                ' matches m_Materials.
                m_Selection = New MaterialListMouseClickEventArgs(m_Materials(CStr(SelectedItems(0).Tag)), _
                                MaterialListMouseClickEventArgs.SelectionEnum.Material, _
                                e)
            Else
                m_Selection = New MaterialListMouseClickEventArgs(Nothing, _
                                MaterialListMouseClickEventArgs.SelectionEnum.none, _
                                e)
            End If
            ' Raised on every mouse-up, even with nothing selected, which reports
            ' SelectionEnum.none.
            RaiseEvent SelectChanged(Me, m_Selection)
        End Sub

        Public Sub DeselectMaterial()
            SelectedItems.Clear()
        End Sub

        Public Function SelectMaterialByTag(ByVal sTag As String) As Boolean
            For Each lvwItem As ListViewItem In Items
                ' Selects only the first matching item and neither clears other selections nor
                ' raises SelectChanged.
                If sTag = CType(lvwItem.Tag, String) Then
                    lvwItem.Selected = True
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' The drag data is the ListViewItem itself, whose Tag carries the material key.
        ''' </summary>
        Private Sub MaterialList_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles Me.ItemDrag
            'Set the drop AU LIEU D utiliser Drag drop
            DoDragDrop(e.Item, Windows.Forms.DragDropEffects.Link)
        End Sub

    End Class

End Namespace
