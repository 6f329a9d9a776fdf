' Wraps the editor text in a function that takes a Scene, compiles it against a list of assembly
' references, runs it on the current scene and puts its result or errors at the top of the log.
' Load restores window placement and the help toggle from a registry key, and builds the reference
' list from fixed framework and BELSAZO assemblies plus plugin DLLs. Closing writes the placement
' back. The editor text is copied to a cache file on every change and read back when the form is
' shown. The compiled method is kept until the text changes, so Execute compiles only after an
' edit and needs Load to have filled the references.
Imports BELSAZO.Editing
Imports System.ComponentModel
Imports Microsoft.Win32

Public Class frmScript

    Private m_Scene As Scene
    Public Property Scene() As Scene
        Get
            Return m_Scene
        End Get
        Set(ByVal Value As Scene)
            m_Scene = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means the current editor text has not been compiled yet.
    ''' </summary>
    Private m_CompiledCode As Evaluator.MethodResults
    Private m_References As List(Of String)
    ''' <summary>
    ''' True while the cache file is being read back, so the TextChanged that this raises does not
    ''' write the same text back to the file.
    ''' </summary>
    Private m_LockWrite As Boolean = False

    Private Sub Execute()
        If m_CompiledCode Is Nothing Then

            Dim sb As New System.Text.StringBuilder()
            ' The editor text becomes the body of a function named StringChanger with the
            ' parameter v_Scene and a String result, so a script has to Return a string.
            sb.Append("Public Function StringChanger(v_Scene As BELSAZO.Scene) As String")
            sb.Append(Environment.NewLine)

            Dim c_Code As String = rtbCode.Text
            ' Any line that contains one of these prefixes anywhere, in any letter case, is
            ' blanked whole, and its line break stays because . does not match a newline. For
            ' example "Return v_Scene.ToString" survives, but "Dim p = system.IO.Path.GetTempPath"
            ' becomes an empty line.
            Dim reg As New System.Text.RegularExpressions.Regex(".*(system\.|xml\.|microsoft\.|visualbasic\.).*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            c_Code = reg.Replace(c_Code, "")
            sb.Append(c_Code)

            sb.Append(Environment.NewLine)
            sb.Append("End Function")

            Try
                Cursor = Cursors.WaitCursor

                ' m_References must already be filled by Load, because ToArray is called on it
                ' here.
                m_CompiledCode = Evaluator.Eval.CreateVirtualMethod( _
                    New VBCodeProvider().CreateCompiler(), _
                    sb.ToString(), _
                    "StringChanger", _
                    New Evaluator.VBLanguage, _
                    False, _
                    m_References.ToArray)

                Cursor = Cursors.Default

            Catch ex As Evaluator.CompilationException
                ' Only compilation failures are caught. The errors go above the older log text and
                ' the method returns with m_CompiledCode still Nothing, so the next run compiles
                ' again.
                Cursor = Cursors.Default
                txtLog.Text = "Compilation Errors: " & _
                    Environment.NewLine & _
                    ex.ToString & _
                    Environment.NewLine & _
                    txtLog.Text
                Exit Sub
            End Try
        End If
        Try
            ' The scene is the only argument. The returned string is put before the existing log,
            ' so the newest output always comes first.
            txtLog.Text = CStr(m_CompiledCode.Invoke(New Object() {m_Scene})) & _
                Environment.NewLine & _
                txtLog.Text

        Catch ex As Reflection.TargetInvocationException
            ' Reflection wraps an exception thrown inside the script, so the inner exception is
            ' logged because it carries the script's own error.
            txtLog.Text = "Method-Thrown Exception: " & _
            Environment.NewLine & _
            ex.InnerException.ToString & _
            Environment.NewLine & _
            txtLog.Text

        End Try
    End Sub

    Private Sub rtbCode_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles rtbCode.TextChanged
        ' Clearing the compiled method on every edit, including the cache reload, makes Execute
        ' compile the new text.
        m_CompiledCode = Nothing
        If m_LockWrite = True Then Exit Sub
        ' The whole text overwrites the cache file on each change, so the last edit is read back
        ' the next time the form is shown.
        Dim c_Path As String = Application.StartupPath & "\PlugIns\script.cache"
        Using sw As New IO.StreamWriter(c_Path, False)
            sw.Write(rtbCode.Text)
        End Using
    End Sub

    Private Sub frmConsole_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        rtbCode.Focus()
        Dim c_Path As String = Application.StartupPath & "\PlugIns\script.cache"
        If Not IO.File.Exists(c_Path) Then Exit Sub
        Try
            ' Set before the text is assigned so that the TextChanged it raises skips the write.
            ' Finally clears it again even when reading fails.
            m_LockWrite = True
            Using sr As New IO.StreamReader(c_Path)
                rtbCode.Text = sr.ReadToEnd
            End Using
        Catch ex As System.Exception
            Throw ex
        Finally
            m_LockWrite = False
        End Try
    End Sub

    Public Function GetEmbeddedResource(ByVal assembly As System.Reflection.Assembly, ByVal name As String) As String
        Dim res As String = ""
        Using s As IO.Stream = assembly.GetManifestResourceStream(name)
            Using rdr As New IO.StreamReader(s)
                res = rdr.ReadToEnd()
                rdr.Close()
            End Using
            s.Close()
        End Using
        Return res
    End Function

    Private Sub SetHelp()
        WebBrowser1.DocumentText = GetEmbeddedResource(Reflection.Assembly.GetAssembly(GetType(frmScript)), "BELSAZO.Script.help.html")
    End Sub

    Private Function OpenSettingsKey() As RegistryKey
        ' CreateSubKey opens the key if it exists and creates it if not, so the reads below always
        ' have a key.
        Return Registry.LocalMachine.CreateSubKey("SOFTWARE\Now3D2\Plugins\Script")
    End Function

    Private Sub frmConsole_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Using RegKey As RegistryKey = OpenSettingsKey()
            ' Location is stored as a Point2D string. When the value is missing, the default is
            ' the current location as a string, so parsing it gives back the same position.
            Dim Location1 As String = CType(RegKey.GetValue("Location", New Point2D(Location.X, Location.Y).ToString), String)
            Dim c_ptLocation As New Point2D
            c_ptLocation = c_ptLocation.Parse(Location1)
            Me.Location = New Point(c_ptLocation.X, c_ptLocation.Y)

            Dim c_Size1 As String = CType(RegKey.GetValue("Size", New Point2D(Size.Width, Size.Height).ToString), String)
            Dim c_ptSize As New Point2D
            c_ptSize = c_ptSize.Parse(c_Size1)
            Me.Size = New Size(c_ptSize.X, c_ptSize.Y)
            ' Closing stores the state as an integer, which is converted straight to
            ' FormWindowState here.
            Me.WindowState = CType(RegKey.GetValue("WindowState", Str(Me.WindowState)), FormWindowState)

            ToolStripContainer1.Dock = DockStyle.Fill
            SplitContainer1.Dock = DockStyle.Fill
            SplitContainer2.Dock = DockStyle.Fill
            rtbCode.Dock = DockStyle.Fill
            txtLog.Dock = DockStyle.Fill
            WebBrowser1.Dock = DockStyle.Fill
            WebBrowser1.Visible = False
            ' The help panel starts hidden. ShowHelp, called after the saved Help flag is read,
            ' decides whether it is shown.
            SplitContainer1.Panel2Collapsed = True
            SetHelp()
            ' Closing stores this flag as "True" or "False", which Boolean.Parse reads back.
            tsbHelp.Checked = Boolean.Parse(RegKey.GetValue("Help", "False"))
        End Using
        ShowHelp()
        ' These are the assemblies the script is compiled against: XML, Drawing, the VB runtime
        ' and the BELSAZO core, editing and controls assemblies, followed by plugin DLLs.
        m_References = New List(Of String)
        Dim xml As String = Reflection.Assembly.GetAssembly(GetType(System.Xml.IHasXmlNode)).Location
        Dim img As String = Reflection.Assembly.GetAssembly(GetType(System.Drawing.Bitmap)).Location
        Dim vb As String = Reflection.Assembly.GetAssembly(GetType(Microsoft.VisualBasic.ControlChars)).Location
        Dim n3d As String = Reflection.Assembly.GetAssembly(GetType(BELSAZO.Color.ColorF)).Location
        Dim ned As String = Reflection.Assembly.GetAssembly(GetType(BELSAZO.Editing.MoveXY)).Location
        Dim plg As String = Reflection.Assembly.GetAssembly(GetType(BELSAZO.Controls.AniTrackBar)).Location
        Dim l_Values As New List(Of String)
        l_Values = Enumerable.Concat(l_Values, {xml, img, vb, n3d, ned, plg}).ToList
        ' The fixed assemblies come first and the plugin DLL paths follow them.
        m_References = Enumerable.Concat(l_Values, GetPlugins).ToList
    End Sub

    ''' <summary>
    ''' Loads each DLL at the top level of PlugIns and keeps its path if any of its types implements
    ''' iPlugInScene or iPlugInRender. A file that fails to load or list its types is logged and
    ''' skipped.
    ''' </summary>
    Private Function GetPlugins() As List(Of String)
        Dim c_List As New List(Of String)
        Dim s() As String = IO.Directory.GetFiles(Application.StartupPath() & "\PlugIns", "*.dll", IO.SearchOption.TopDirectoryOnly)
        For Each File As String In s
            Try
                Dim filenameAssembly As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(File)
                For Each type As System.Type In filenameAssembly.GetTypes()
                    If IsImplemented(type, GetType(iPlugInScene)) Then
                        ' The Contains checks keep each path only once when several types, or both
                        ' interfaces, match.
                        If Not c_List.Contains(File) Then
                            c_List.Add(File)
                        End If
                    End If
                    If IsImplemented(type, GetType(iPlugInRender)) Then
                        If Not c_List.Contains(File) Then
                            c_List.Add(File)
                        End If
                    End If
                Next
            Catch ex As System.Exception
                BELSAZO.Exception.Exception.ErrorLog(ex)
            End Try
        Next
        Return c_List
    End Function

    ''' <summary>
    ''' Matches by type identity over all interfaces the type implements, including inherited ones.
    ''' </summary>
    Public Shared Function IsImplemented(ByVal objectType As System.Type, ByVal interfacetype As System.Type) As Boolean
        For Each implementedType As System.Type In objectType.GetInterfaces()
            If implementedType Is interfacetype Then Return True
        Next
        Return False
    End Function

    Private Sub tsbExecute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbExecute.Click
        Execute()
    End Sub

    Private Sub tsbNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbNew.Click
        ' Clearing the text raises TextChanged, so the cache file is emptied as well.
        rtbCode.Text = ""
        txtLog.Text = ""
    End Sub

    Private Sub tsbHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsbHelp.Click
        tsbHelp.Checked = Not tsbHelp.Checked
        ShowHelp()
    End Sub
    Private Sub ShowHelp()
        If tsbHelp.Checked Then
            WebBrowser1.Visible = True
            SplitContainer1.Panel2Collapsed = False

        Else
            WebBrowser1.Visible = False
            SplitContainer1.Panel2Collapsed = True
        End If
    End Sub

    Private Sub frmConsole_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Using RegKey As RegistryKey = OpenSettingsKey()
            ' Stored as an integer so Load can convert it straight back to FormWindowState.
            RegKey.SetValue("WindowState", CType(Me.WindowState, Int32))
            RegKey.SetValue("Location", New Point2D(Me.Location.X, Me.Location.Y).ToString)
            RegKey.SetValue("Size", New Point2D(Me.Size.Width, Me.Size.Height).ToString)
            RegKey.SetValue("Help", CType(tsbHelp.Checked.ToString, String))
        End Using
    End Sub

    Private Sub tsbSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbSave.Click
        Try
            Using RegKey As RegistryKey = OpenSettingsKey()
                ' Save and Load share the Path value, the last folder used, which falls back to
                ' the startup folder.
                SaveFileDialog1.InitialDirectory = CType(RegKey.GetValue("Path", Application.StartupPath), String)
                SaveFileDialog1.Filter = "nsvb|*.nsvb"
                Dim result As DialogResult = SaveFileDialog1.ShowDialog
                If result = DialogResult.OK Then
                    ' The folder is remembered before the file is written, so it is kept even if
                    ' the write fails.
                    RegKey.SetValue("Path", IO.Path.GetDirectoryName(SaveFileDialog1.FileName))
                    Using writer As New IO.StreamWriter(SaveFileDialog1.FileName, False)
                        writer.Write(rtbCode.Text)
                    End Using
                End If
            End Using
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub tsbLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsbLoad.Click
        Try
            Using RegKey As RegistryKey = OpenSettingsKey()
                OpenFileDialog1.InitialDirectory = CType(RegKey.GetValue("Path", Application.StartupPath), String)
                OpenFileDialog1.Filter = "nsvb|*.nsvb"
                Dim result As DialogResult = OpenFileDialog1.ShowDialog
                If result = DialogResult.OK Then
                    RegKey.SetValue("Path", IO.Path.GetDirectoryName(OpenFileDialog1.FileName))
                    Using reader As New IO.StreamReader(OpenFileDialog1.FileName)
                        ' Assigning the text raises TextChanged, which drops the compiled method
                        ' and copies the loaded script into the cache file.
                        rtbCode.Text = reader.ReadToEnd
                    End Using
                End If
            End Using
        Catch ex As System.Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
