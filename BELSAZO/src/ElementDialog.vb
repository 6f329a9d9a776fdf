' Implements a picker form that lists element types that can be created and lists element files
' that pass schema validation, then builds the element the user chooses. Loading waits for a timer
' after Load, so the form paints first. The library list is built from the base type's assembly,
' then from DLLs in a PlugIns folder, then from the scene collection. The file list comes from a
' folder remembered per base type. Long loops pump messages with DoEvents and stop when the shared
' m_Exit flag is set by OK, Cancel or a folder change. Each item's Tag says how cmdOk_Click must
' create the element, and Option Compare Text makes the string = and Select Case comparisons
' ignore case.
Option Compare Text
Imports Microsoft.Win32
Imports System.IO
''' <summary>
''' Lets the user pick an element from a kernel or plug-in type, from the scene, or from a validated
''' file. The caller reads the result from ReturnElement and ReturnFile after the form closes.
''' OK and Cancel end the form by DialogResult, which under Mono also gives its owner back.
''' </summary>
Public Class ElementDialog
    ''' <summary>
    ''' Set only by cmdOk_Click and reset to Nothing on every timer load, so it is Nothing unless OK
    ''' produced an element.
    ''' </summary>
    Public ReturnElement As Element.BaseElement
    ''' <summary>
    ''' Filled only when a file is loaded successfully; picks from the library list leave it "".
    ''' </summary>
    Public ReturnFile As String = ""
    Private m_LabelDialog As String = ""
    Private m_BaseType As Type
    Private m_Type As Type
    ''' <summary>
    ''' May be Nothing, in which case no scene items are listed; cmdOk_Click casts it to
    ''' BaseCollection to look items up by hash code.
    ''' </summary>
    Private m_SceneElements As Element.BaseElements
    ''' <summary>
    ''' Cancellation flag read by the list-building loops between DoEvents calls; OK, Cancel and
    ''' cmdDir_Click set it, and TimerLoad_Tick clears it before rebuilding.
    ''' </summary>
    Private m_Exit As Boolean
    ''' <summary>
    ''' When True, BuildLibraries lists m_BaseType itself first, because SearchBaseType matches only
    ''' strict descendants.
    ''' </summary>
    Private m_AddItSelf As Boolean
    Private m_DialogType As DialogType
    ''' <summary>
    ''' The order-menu Click handlers do nothing while this is True; the constructor clears it as
    ''' its last step.
    ''' </summary>
    Private m_InitializeComponent As Boolean = True
    ''' <summary>
    ''' Starts False (descending) and is flipped by each click on either order item.
    ''' </summary>
    Private m_OrderAsc As Boolean
    ''' <summary>
    ''' The scene element equal to this one is left out of the library list.
    ''' </summary>
    Private m_ActualElement As Element.BaseElement
    ''' <summary>
    ''' Besides collapsing a pane, the value decides which builders TimerLoad_Tick runs: Full runs
    ''' both, and each Only value runs just its own builder.
    ''' </summary>
    Public Enum DialogType
        Full = 0
        OnlyLibraries = 1
        OnlyFiles = 2
    End Enum
    ''' <summary>
    ''' Only stores state and sets up the UI; no scanning happens here. m_BaseType picks file
    ''' extensions, the registry value name and the ancestor to match, while m_Type is used for the
    ''' validator and for loaded files.
    ''' </summary>
    Public Sub New(ByVal v_LabelDialog As String, ByVal v_BaseType As Type, ByVal v_Type As Type, ByVal v_SceneElements As Element.BaseElements, ByVal v_AddItSelf As Boolean, ByVal v_DialogType As DialogType, ByVal v_ActualElement As Element.BaseElement)
        Me.m_LabelDialog = v_LabelDialog
        Me.m_BaseType = v_BaseType
        Me.m_Type = v_Type
        Me.m_SceneElements = v_SceneElements
        Me.m_Exit = False
        Me.m_AddItSelf = v_AddItSelf
        Me.m_DialogType = v_DialogType
        Me.m_ActualElement = v_ActualElement
        ReturnFile = ""
        InitializeComponent()
        ' The default is newest first: last-modified order with m_OrderAsc False.
        tsOrderByLastModified.Checked = True
        tsOrderByName.Checked = False
        m_OrderAsc = False
        Me.GroupBox1.Text = "Load a " & Me.m_LabelDialog
        Me.GroupBox2.Text = Me.m_LabelDialog & " Libraries"
        Me.Text = Me.m_LabelDialog & " Browser"
        If Me.m_DialogType = ElementDialog.DialogType.OnlyFiles Then
            SplitContainer2.Panel1Collapsed = True
        ElseIf Me.m_DialogType = ElementDialog.DialogType.OnlyLibraries Then
            SplitContainer2.Panel2Collapsed = True
        End If
        m_InitializeComponent = False
    End Sub
    ''' <summary>
    ''' Defers the slow scans to TimerLoad_Tick so the form appears before they start.
    ''' </summary>
    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TimerLoad.Enabled = True
    End Sub
    ''' <summary>
    ''' Filters the folder by extension, sorts, validates each file and lists the valid ones with
    ''' the full path in Tag. Any error, such as a missing folder, ends in the empty Catch with a
    ''' partial or empty list; Finally resets the progress bar and disposes the validators.
    ''' </summary>
    Private Sub BuildFileList()
        Me.lvwFiles.Items.Clear()
        'Try to validate Xml schema
        Dim myValidatorElement As ElementValidator = Nothing
        Dim myValidatorInstance As ElementValidator = Nothing
        Try
            ' Plain xml is always accepted, and the known base types add their own extension; for
            ' example, BaseInstance accepts .xml, .nxc, .nxl and .nxo. Any other base type keeps
            ' only xml.
            Dim myExtensions As String = "xml"
            If Me.m_BaseType.Equals(GetType(Scene)) Then
                myExtensions = "xml|nxs"
            ElseIf Me.m_BaseType.Equals(GetType(Material.BaseMaterial)) Or Me.m_BaseType.Equals(GetType(Material.NewMaterial)) Or Me.m_BaseType.Equals(GetType(Material.Surface)) Then
                myExtensions = "xml|nxm"
            ElseIf Me.m_BaseType.Equals(GetType(Instance.BaseCamera)) Then
                myExtensions = "xml|nxc"
            ElseIf Me.m_BaseType.Equals(GetType(Instance.BaseLight)) Then
                myExtensions = "xml|nxl"
            ElseIf Me.m_BaseType.Equals(GetType(Instance.BaseObject)) Then
                myExtensions = "xml|nxo"
            ElseIf Me.m_BaseType.Equals(GetType(Instance.BaseInstance)) Then
                myExtensions = "xml|nxc|nxl|nxo"
            ElseIf Me.m_BaseType.Equals(GetType(Node.BaseNode)) Then
                myExtensions = "xml|nxh"
            End If
            'Search valid files
            Dim ValidFiles() As String = {}
            ' GetFileSystemInfos also returns subfolders, so a folder whose name ends in a listed
            ' extension passes the filter too.
            Dim myfileinfo As New DirectoryInfo(Me.txtDir.Text)
            Dim myFiles = myfileinfo.GetFileSystemInfos()
            ' If neither order item is checked, ValidFiles stays empty and the method exits at the
            ' zero-count check.
            If (Me.tsOrderByName.Checked) Then
                If (m_OrderAsc) Then
                    ' Each query builds the dotted extension list and compares it with
                    ' Path.GetExtension through Contains, whose default string equality is
                    ' case-sensitive and is not affected by Option Compare Text.
                    ValidFiles = (From myfile In myFiles Where (myExtensions.Split("|"c).Select(Function(myExtension) "." & myExtension).Contains(System.IO.Path.GetExtension(myfile.Name))) Order By myfile.Name Select myfile.FullName).ToArray
                Else
                    ValidFiles = (From myfile In myFiles Where (myExtensions.Split("|"c).Select(Function(myExtension) "." & myExtension).Contains(System.IO.Path.GetExtension(myfile.Name))) Order By myfile.Name Descending Select myfile.FullName).ToArray
                End If
            ElseIf (Me.tsOrderByLastModified.Checked) Then
                If (m_OrderAsc) Then
                    ValidFiles = (From myfile In myFiles Where (myExtensions.Split("|"c).Select(Function(myExtension) "." & myExtension).Contains(System.IO.Path.GetExtension(myfile.Name))) Order By myfile.LastWriteTime Select myfile.FullName).ToArray
                Else
                    ValidFiles = (From myfile In myFiles Where (myExtensions.Split("|"c).Select(Function(myExtension) "." & myExtension).Contains(System.IO.Path.GetExtension(myfile.Name))) Order By myfile.LastWriteTime Descending Select myfile.FullName).ToArray
                End If
            End If
            Me.ProgressBar1.Maximum = ValidFiles.Length
            ' No matching files means exit before any validator is created; Finally still runs.
            If Me.ProgressBar1.Maximum <= 0 Then Exit Sub
            Dim myProgress = 0
            ' The element validator is needed only to read the main schema name of .xml files when
            ' listing instances. For other base types, the single validator built from m_Type is
            ' reused for every file.
            If Me.m_BaseType.Equals(GetType(Instance.BaseInstance)) Then
                myValidatorElement = New ElementValidator(Me.m_Type)
            End If
            myValidatorInstance = New ElementValidator(Me.m_Type)
            For Each fileName As String In ValidFiles
                If Me.m_Exit Then Exit For
                myProgress = myProgress + 1
                Me.ProgressBar1.Value = myProgress

                Dim RootType As System.Type = Nothing
                ' For instances, the validator is rebuilt per file for the concrete camera, light
                ' or object type, chosen by schema name for .xml and by extension otherwise;
                ' anything else is skipped.
                If Me.m_BaseType.Equals(GetType(Instance.BaseInstance)) Then
                    If System.IO.Path.GetExtension(fileName).ToUpper = ".XML" Then
                        Dim myFileSchema As String = myValidatorElement.GetXmlMainSchemaName(fileName).ToUpper
                        Select Case myFileSchema
                            Case "BELSAZO.XML.CAMERA"
                                myValidatorInstance = New ElementValidator(GetType(Instance.BaseCamera))
                            Case "BELSAZO.XML.LIGHT"
                                myValidatorInstance = New ElementValidator(GetType(Instance.BaseLight))
                            Case "BELSAZO.XML.OBJECT"
                                myValidatorInstance = New ElementValidator(GetType(Instance.BaseObject))
                            Case Else
                                ' A skipped file still honours m_Exit and pumps messages, just as
                                ' the normal end of the loop does.
                                If Me.m_Exit Then Exit For
                                System.Windows.Forms.Application.DoEvents()
                                Continue For
                        End Select
                    Else
                        Select Case System.IO.Path.GetExtension(fileName).ToUpper
                            Case ".NXC"
                                myValidatorInstance = New ElementValidator(GetType(Instance.BaseCamera))
                            Case ".NXL"
                                myValidatorInstance = New ElementValidator(GetType(Instance.BaseLight))
                            Case ".NXO"
                                myValidatorInstance = New ElementValidator(GetType(Instance.BaseObject))
                            Case Else
                                If Me.m_Exit Then Exit For
                                System.Windows.Forms.Application.DoEvents()
                                Continue For
                        End Select
                    End If
                End If
                ' ValidateXml fills RootType by reference, and the file is listed only if
                ' validation succeeds and CheckType accepts that root type.
                If (Me.CheckFile(myValidatorInstance, fileName, RootType)) Then
                    If (Me.CheckType(RootType)) Then
                        Me.lvwFiles.Items.Add(System.IO.Path.GetFileName(fileName)).Tag = fileName
                    End If
                End If
                ' A click handled during DoEvents can set m_Exit, which stops the loop on the next
                ' file.
                If Me.m_Exit Then Exit For
                System.Windows.Forms.Application.DoEvents()
            Next
        Catch ex As System.Exception
        Finally
            ' Reached on every exit path, including the early Exit Sub and the empty Catch.
            ProgressBar1.Value = 0
            If (myValidatorInstance IsNot Nothing) Then myValidatorInstance.Dispose()
            If (myValidatorElement IsNot Nothing) Then myValidatorElement.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Setting m_Exit first stops any running build. A changed folder is saved and a rebuild is
    ''' scheduled through the timer, which clears the flag again; otherwise the flag is cleared
    ''' here, and an unchanged or cancelled browse counts as unchanged.
    ''' </summary>
    Private Sub cmdDir_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDir.Click
        Me.m_Exit = True
        Me.FolderBrowserDialog1.SelectedPath = Me.txtDir.Text
        Me.FolderBrowserDialog1.ShowDialog()
        ' This <> compare ignores case under Option Compare Text, so a folder differing only in
        ' case is treated as the same folder.
        If Me.FolderBrowserDialog1.SelectedPath <> "" And Me.FolderBrowserDialog1.SelectedPath <> Me.txtDir.Text Then
            Me.txtDir.Text = Me.FolderBrowserDialog1.SelectedPath
            Dim mySubKey As RegistryKey
            ' Uses a key under HKEY_LOCAL_MACHINE\SOFTWARE; CreateSubKey opens each level if it
            ' already exists and needs write access to it.
            mySubKey = Registry.LocalMachine.CreateSubKey("SOFTWARE").CreateSubKey("Now3D2").CreateSubKey("ElementDialog")
            ' The value name is the simple type name plus "_Path", for example "BaseLight_Path",
            ' so each base type remembers its own folder.
            mySubKey.SetValue(Me.m_BaseType.Name & "_Path", Me.txtDir.Text)
            Me.TimerLoad.Enabled = True
        Else
            Me.m_Exit = False
        End If
    End Sub
    ''' <summary>
    ''' Walks up the inheritance chain and returns True when some strict ancestor equals Search. It
    ''' returns False at the chain's end, at any System. or Microsoft. type, or at
    ''' Element.BaseElement. Example: C inherits B, which inherits A; searching for A checks C's
    ''' parent B, recurses on B, and matches A.
    ''' </summary>
    Private Function SearchBaseType(ByRef myType As Type, ByVal Search As Type) As Boolean
        If myType Is Nothing Then
            Return False
        ElseIf myType.BaseType Is Nothing Then
            Return False
        ElseIf myType.BaseType.FullName Is Nothing Then
            Return False
        ElseIf myType.BaseType.FullName.StartsWith("System.") Then
            Return False
        ElseIf myType.BaseType.FullName.StartsWith("Microsoft.") Then
            Return False
        ElseIf myType.BaseType.Equals(GetType(Element.BaseElement)) Then
            Return False
        ElseIf myType.BaseType.Equals(Search) Then
            Return True
        Else
            Return SearchBaseType(myType.BaseType, Search)
        End If
    End Function
    ''' <summary>
    ''' Any exception from validation turns into False, so an unreadable or malformed file is simply
    ''' not listed.
    ''' </summary>
    Private Function CheckFile(ValidTest As ElementValidator, ByVal sFileName As String, ByRef RootType As System.Type) As Boolean
        ' Try to validate Xml schema
        Try
            Return ValidTest.ValidateXml(sFileName, RootType)
        Catch Ex As System.Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Hook for derived dialogs that accepts everything by default. It filters kernel types and
    ''' file root types, but not plug-in types or scene elements.
    ''' </summary>
    Protected Overridable Function CheckType(ByVal RootType As System.Type) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Plug-in counterpart of CheckType, which also receives the assembly the type was loaded from.
    ''' </summary>
    Protected Overridable Function CheckPlugInType(ByVal v_Assembly As System.Reflection.Assembly, ByVal RootType As System.Type) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' XML subclass whose file-type schema comes from the type's FileSchema attribute. Without that
    ''' attribute, it asks a new instance of the type through SetFileTypeSchema.
    ''' </summary>
    Public Class ElementValidator
        Inherits XML
        Public Sub New(ByVal v_Type As System.Type)
            'Try to validate Xml schema
            Dim m_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
            Dim myFileSchema As Global.BELSAZO.XML.FileSchema = CType(System.Attribute.GetCustomAttribute(v_Type, GetType(Global.BELSAZO.XML.FileSchema)), Global.BELSAZO.XML.FileSchema)
            If (myFileSchema IsNot Nothing) Then
                m_FileTypeSchema = New XML.FileType(New XML.SchemaType(myFileSchema.TypeFullName), "")
            Else
                ' CreateInstance looks the type up by name in the executing assembly and returns
                ' Nothing if it is not there, so the next line then throws.
                Dim PlugIn As Element.BaseElement = CType(m_assembly.CreateInstance(v_Type.FullName), Element.BaseElement)
                m_FileTypeSchema = PlugIn.SetFileTypeSchema
            End If
        End Sub
        ''' <summary>
        ''' Returns the schema fixed in the constructor.
        ''' </summary>
        Public Overrides Function SetFileTypeSchema() As XML.FileType
            Return Me.m_FileTypeSchema
        End Function
    End Class
    ''' <summary>
    ''' Fills the library list in this order: the base type itself, kernel types, plug-in types,
    ''' then scene elements. Tags hold a full type name, "PLUGIN|dll path|type name", or "Elements:"
    ''' plus a hash code.
    ''' </summary>
    Private Sub BuildLibraries()
        Me.lvwLibraries.Items.Clear()
        If (Me.m_AddItSelf) Then
            If Me.IsTypeForDialog(Me.m_BaseType) Then Me.lvwLibraries.Items.Add(Me.m_BaseType.FullName).Tag = Me.m_BaseType.FullName
        End If
        'Build kernel types
        Dim myAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetAssembly(Me.m_BaseType)
        ' A kernel type is listed when it is concrete and browsable, strictly derives from
        ' m_BaseType and passes CheckType.
        For Each myType As System.Type In myAssembly.GetTypes
            If (Me.IsTypeForDialog(myType)) Then
                If (Me.SearchBaseType(myType, Me.m_BaseType)) Then
                    If (Me.CheckType(myType)) Then Me.lvwLibraries.Items.Add(myType.FullName).Tag = myType.FullName
                End If
            End If
            If Me.m_Exit Then Exit For
            System.Windows.Forms.Application.DoEvents()
        Next
        'Build Plugins types
        Try
            ' Only DLLs directly inside the PlugIns folder beside the executable are scanned. A
            ' missing folder is silently skipped, other errors propagate, and each DLL that fails
            ' to load or enumerate is logged before the scan moves on.
            Dim myFiles = Directory.GetFiles(Path.Combine(System.Windows.Forms.Application.StartupPath, "PlugIns"), "*.dll", SearchOption.TopDirectoryOnly)
            Me.ProgressBar1.Maximum = myFiles.Length
            Dim myProgress = 0
            For Each fileName As String In myFiles
                myProgress = myProgress + 1
                Me.ProgressBar1.Value = myProgress
                Try
                    myAssembly = System.Reflection.Assembly.LoadFile(fileName)
                    For Each myType As System.Type In myAssembly.GetTypes
                        If (Me.IsTypeForDialog(myType)) Then
                            If Me.SearchBaseType(myType, Me.m_BaseType) Then
                                ' cmdOk_Click splits this Tag on "|" and reads the DLL path and
                                ' type name from positions 1 and 2.
                                If Me.CheckPlugInType(myAssembly, myType) Then Me.lvwLibraries.Items.Add(myType.FullName).Tag = "PLUGIN|" & fileName & "|" & myType.FullName
                            End If
                        End If
                        ' This leaves only the current DLL's type loop, so once m_Exit is set,
                        ' each remaining DLL is still loaded and stops after its first type.
                        If Me.m_Exit Then Exit For
                        System.Windows.Forms.Application.DoEvents()
                    Next
                Catch ex As System.Exception
                    BELSAZO.Exception.Exception.ErrorLog(ex)
                End Try
            Next
        Catch ex As IO.DirectoryNotFoundException
        Catch ex As System.Exception
            Throw ex
        Finally
            ProgressBar1.Value = 0
        End Try
        'Element
        If Me.m_SceneElements IsNot Nothing Then
            For Each myElement As Element.BaseElement In Me.m_SceneElements
                If (Me.IsTypeForDialog(myElement.GetType)) Then
                    Dim elementIsCurrent = False
                    If (Me.m_ActualElement IsNot Nothing) Then
                        elementIsCurrent = Me.m_ActualElement.Equals(myElement)
                    End If
                    If Not elementIsCurrent Then Me.lvwLibraries.Items.Add(myElement.Name).Tag = "Elements:" & myElement.GetHashCode
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Accepts a type that is not nested-private, not abstract and not marked Browsable(False);
    ''' inherited attributes count, and no attribute means browsable.
    ''' </summary>
    Private Function IsTypeForDialog(ByVal myType As System.Type) As Boolean
        If Not myType.IsNestedPrivate Then
            If Not myType.IsAbstract Then
                'check browsable
                Dim browsable = myType.GetCustomAttributes(GetType(System.ComponentModel.BrowsableAttribute), True)
                Dim myvalue As Boolean = True
                If browsable.Length > 0 Then
                    If Not DirectCast(browsable(0), System.ComponentModel.BrowsableAttribute).Browsable Then myvalue = False
                End If
                If myvalue Then Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' m_Exit is set first so a build interrupted by this click stops when its loop resumes. Files
    ''' are handled before libraries, and because each list clears the other's selection, usually
    ''' only one branch runs.
    ''' </summary>
    Private Sub cmdOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Me.m_Exit = True
        Windows.Forms.Application.DoEvents()
        If Me.lvwFiles.SelectedItems.Count = 0 And Me.lvwLibraries.SelectedItems.Count = 0 Then
            MsgBox("Select a " & Me.m_LabelDialog)
            Exit Sub
        End If
        Me.Cursor = Cursors.WaitCursor
        Windows.Forms.Application.DoEvents()
        ' Disabling the form blocks input while the element loads; it is re-enabled just before
        ' closing.
        Me.Enabled = False
        If Me.lvwFiles.SelectedItems.Count <> 0 Then
            Dim sFile As String = CStr(Me.lvwFiles.SelectedItems(0).Tag)
            If sFile <> "" Then
                Try
                    'Create a New element and initialize it
                    Dim myAssembly = System.Reflection.Assembly.GetAssembly(GetType(Element.BaseElement))
                    Dim myName = Me.m_Type.FullName
                    If Me.m_Type.Equals(GetType(Instance.BaseInstance)) Then
                        If System.IO.Path.GetExtension(sFile).ToUpper = ".XML" Then
                            Dim myValidatorElement As New ElementValidator(Me.m_Type)
                            Dim myFileSchema As String = myValidatorElement.GetXmlMainSchemaName(sFile).ToUpper
                            myValidatorElement.Dispose()
                            Select Case myFileSchema
                                Case "BELSAZO.XML.CAMERA"
                                    myName = GetType(Instance.BaseCamera).FullName
                                Case "BELSAZO.XML.LIGHT"
                                    myName = GetType(Instance.BaseLight).FullName
                                Case "BELSAZO.XML.OBJECT"
                                    myName = GetType(Instance.BaseObject).FullName
                                Case Else
                                    Throw New System.Exception("File format invalid!")
                            End Select
                        Else
                            Select Case System.IO.Path.GetExtension(sFile).ToUpper
                                Case ".NXC"
                                    myName = GetType(Instance.BaseCamera).FullName
                                Case ".NXL"
                                    myName = GetType(Instance.BaseLight).FullName
                                Case ".NXO"
                                    myName = GetType(Instance.BaseObject).FullName
                            End Select
                        End If
                    End If
                    ' A temporary element of that class loads the file. The loaded result is
                    ' returned, and the temporary one is disposed.
                    ' Reading is no edit, as in Scene.Load: what the temporary element and the file
                    ' set is not recorded.
                    Dim UndoLock As Integer = Undo.UndoModule.g_UndoManager.LockPush()
                    ' Try/Finally returns the token from LockPush even if creation or Load throws,
                    ' so the lock count stays balanced.
                    Try
                        Dim myElement As Element.BaseElement = CType(myAssembly.CreateInstance(myName), Element.BaseElement)
                        ' The temporary element's Load result goes through the GetReturnElement
                        ' hook, and ReturnFile is set only after that succeeds.
                        ReturnElement = Me.GetReturnElement(CType(myElement.Load(sFile, True), Element.BaseElement))
                        ReturnFile = sFile
                        myElement.Dispose()
                    Finally
                        Undo.UndoModule.g_UndoManager.UnLockPush(UndoLock)
                    End Try
                Catch ex As System.Exception
                    ' After an error the dialog still closes, with ReturnElement left Nothing, so
                    ' callers must check for Nothing.
                    MsgBox(ex.Message)
                End Try
            End If
        End If
        If Me.lvwLibraries.SelectedItems.Count <> 0 Then
            Dim sType As String = CStr(Me.lvwLibraries.SelectedItems(0).Tag)
            If sType <> "" Then
                Try
                    'Create a New element and initialize it
                    If sType.StartsWith("Elements:") Then
                        ' Substring(9) drops the 9-character "Elements:" prefix; for example,
                        ' "Elements:12345" becomes 12345, which is looked up in the scene
                        ' collection. The scene element is returned without passing through
                        ' GetReturnElement.
                        Me.ReturnElement = CType(Me.m_SceneElements, Element.BaseCollection).Item(New Element.HashCodeType(CInt(sType.Substring(9))))
                    Else
                        Dim myAssembly As System.Reflection.Assembly
                        If sType.StartsWith("PLUGIN|") Then
                            ' Yields "PLUGIN", the DLL path and the type name; the DLL is loaded
                            ' again from that path to create the type.
                            Dim myList() As String = Split(sType, "|")
                            myAssembly = System.Reflection.Assembly.LoadFile(myList(1))
                            sType = myList(2)
                        Else
                            'Create a New element and initialize it
                            myAssembly = System.Reflection.Assembly.GetAssembly(GetType(Element.BaseElement))
                        End If
                        ' CreateInstance returns Nothing for an unknown name, and that Nothing
                        ' passes through to ReturnElement.
                        Dim myElement As Element.BaseElement = CType(myAssembly.CreateInstance(sType), Element.BaseElement)
                        Me.ReturnElement = Me.GetReturnElement(myElement)
                    End If
                Catch ex As System.Exception
                    MsgBox(ex.Message)
                End Try
            End If
        End If
        Me.Cursor = Cursors.Default
        Windows.Forms.Application.DoEvents()
        Me.Enabled = True
        ' This is reached after caught errors too, so the form closes with ReturnElement possibly
        ' Nothing.
        Me.DialogResult = DialogResult.OK
    End Sub
    Private Sub lvwFiles_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwFiles.DoubleClick
        ' The double-clicked item is already selected, so this acts exactly like pressing OK.
        Me.cmdOk_Click(Nothing, Nothing)
    End Sub
    Private Sub lvwLibraries_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwLibraries.DoubleClick
        Me.cmdOk_Click(Nothing, Nothing)
    End Sub
    Private Sub cmdKO_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKO.Click
        ' Stops any running build before closing; ReturnElement stays as the timer left it.
        Me.m_Exit = True
        Windows.Forms.Application.DoEvents()
        Me.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Hook applied to loaded files and to new type instances, but not to existing scene elements.
    ''' </summary>
    Protected Overridable Function GetReturnElement(ByVal LoadedElement As Element.BaseElement) As Element.BaseElement
        Return LoadedElement
    End Function
    Private Sub lvwLibraries_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwLibraries.SelectedIndexChanged
        ' Keeps at most one list with a selection, so OK knows which source to use.
        Me.lvwFiles.SelectedItems.Clear()
    End Sub

    Private Sub lvwFiles_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvwFiles.MouseDown
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            ' Right-click opens the sort menu at the pointer, in the list's coordinates.
            mnuOrder.Show(CType(sender, Control), e.Location)
        End If
    End Sub

    Private Sub lvwFiles_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lvwFiles.SelectedIndexChanged
        Me.lvwLibraries.SelectedItems.Clear()
    End Sub
    ''' <summary>
    ''' One-shot: it disables itself, so it runs once after Load and once after each folder change.
    ''' If a build is stopped by m_Exit while libraries are loading, the file list is skipped.
    ''' </summary>
    Private Sub TimerLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerLoad.Tick
        Me.TimerLoad.Enabled = False
        Me.m_Exit = False
        Me.ReturnElement = Nothing
        'Disk dir
        ' Opened read-only. With no key or no saved folder, the application startup folder is used.
        Using mySubKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Now3D2\ElementDialog")
            Me.txtDir.Text = System.Windows.Forms.Application.StartupPath
            ' The startup folder doubles as the GetValue default when the key exists but has no
            ' value for this base type.
            If mySubKey IsNot Nothing Then Me.txtDir.Text = CStr(mySubKey.GetValue(Me.m_BaseType.Name & "_Path", Me.txtDir.Text))
        End Using
        'Build libraries and start Dirlist
        If Me.m_DialogType = DialogType.OnlyLibraries Or Me.m_DialogType = DialogType.Full Then Me.BuildLibraries()
        System.Windows.Forms.Application.DoEvents()
        If Me.m_Exit Then Exit Sub
        If Me.m_DialogType = DialogType.OnlyFiles Or Me.m_DialogType = DialogType.Full Then Me.BuildFileList()
    End Sub

    Private Sub tsOrderByLastModified_Click(sender As Object, e As EventArgs) Handles tsOrderByLastModified.Click
        If (Not Me.m_InitializeComponent) Then
            ' Each click flips the direction, even when it switches the sort key. For example,
            ' from the default newest-first order, clicking Name sorts ascending by name, and
            ' clicking Name again sorts descending.
            Me.m_OrderAsc = Not (Me.m_OrderAsc)
            Me.tsOrderByLastModified.Checked = True
            Me.tsOrderByName.Checked = False
            ' Rebuilds directly rather than through the timer, so m_Exit is not cleared first.
            Me.BuildFileList()
        End If
    End Sub

    Private Sub tsOrderByName_Click(sender As Object, e As EventArgs) Handles tsOrderByName.Click
        If (Not Me.m_InitializeComponent) Then
            ' Same toggle as the last-modified item: the direction flips and this item becomes the
            ' only checked sort key.
            Me.m_OrderAsc = Not (Me.m_OrderAsc)
            Me.tsOrderByName.Checked = True
            Me.tsOrderByLastModified.Checked = False
            Me.BuildFileList()
        End If
    End Sub
End Class
