Imports System.IO
Imports Xunit

' The scene, the undo and animation managers and the registry are process-wide, as in the program.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary> The program as the tests start it: its main window, which builds the scene and joins the parts. </summary>
Friend Module TestProgram
    Private m_Started As Boolean
    Private m_Program As App.MainForm

    <Runtime.InteropServices.DllImport("__Internal", EntryPoint:="mono_runtime_set_main_args")>
    Private Function SetMainArgs(ByVal argc As Integer, ByVal argv() As String) As Integer
    End Function

    Friend Function StartProgram() As App.MainForm
        If Not m_Started Then
            ' Under the test host Application.StartupPath is the host's folder, where PlugIns (the parts, their
            ' schemas) are not: Mono takes it from the process's first argument, set to the program beside the tests.
            SetMainArgs(1, New String() {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BELSAZO.App.exe")})
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf App.MainForm.ResolvePlugIn
            m_Started = True
        End If
        ' One program at a time, as when it runs: the window of the test before is closed.
        If m_Program IsNot Nothing Then m_Program.Dispose()
        m_Program = New App.MainForm
        Return m_Program
    End Function

    ''' <summary> The window's control of type T (its controls are its own). </summary>
    Friend Function Find(Of T As Control)(ByVal parent As Control) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T Then Return CType(c, T)
            Dim inner As T = Find(Of T)(c)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary> Raises a control's event as a user's action does, through its protected On method. </summary>
    Friend Sub Raise(ByVal target As Object, ByVal method As String, ByVal e As EventArgs)
        target.GetType.GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(target, {e})
    End Sub

    ''' <summary> Picks a material in the list as a click does: selects its item and raises the mouse-up. </summary>
    Friend Function PickMaterial(ByVal form As App.MainForm, ByVal material As Material.BaseMaterial) As ListViewItem
        Dim list As Controls.List.MaterialList = Find(Of Controls.List.MaterialList)(form)
        Dim item As ListViewItem = list.Items.Cast(Of ListViewItem).First(Function(i) CStr(i.Tag) = material.Key)
        item.Selected = True
        Raise(list, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Return item
    End Function

    ''' <summary> The grid's row of that label, the nearest to the top: among all its rows, or below the given one. </summary>
    Friend Function GridRow(ByVal grid As PropertyGrid, ByVal label As String) As GridItem
        Dim root As GridItem = grid.SelectedGridItem
        Do While root.Parent IsNot Nothing
            root = root.Parent
        Loop
        Return GridRow(root, label)
    End Function

    Friend Function GridRow(ByVal parent As GridItem, ByVal label As String) As GridItem
        ' Level by level: a row's own rows (the render settings' Camera) are read only when it is not found above.
        Dim level As List(Of GridItem) = parent.GridItems.Cast(Of GridItem).ToList
        Do While level.Count > 0
            Dim found As GridItem = level.FirstOrDefault(Function(i) i.Label = label)
            If found IsNot Nothing Then Return found
            level = level.SelectMany(Function(i) i.GridItems.Cast(Of GridItem)).ToList
        Loop
        Return Nothing
    End Function

    ''' <summary> The entry of the window's menu, as a user finds it. </summary>
    Friend Function MenuItem(ByVal form As App.MainForm, ByVal menu As String, ByVal item As String) As ToolStripMenuItem
        Dim top As ToolStripMenuItem = form.MainMenuStrip.Items.OfType(Of ToolStripMenuItem).First(Function(m) m.Text = menu)
        Return top.DropDownItems.OfType(Of ToolStripMenuItem).First(Function(m) m.Text = item)
    End Function

    ''' <summary> Deletes the keys of the program's single animation manager, which outlives each window. </summary>
    Friend Sub DeleteKeys()
        For Each frame As Single In Animation.AniModule.g_AniManager.FramedValues.Keys.ToList
            Animation.AniModule.g_AniManager.DeleteFrame(frame)
        Next
    End Sub
End Module
