' Shows a shader graph as a Windows Forms tree and reports which graph element the user picks.
' Each build method clears the tree and the four keyed collections, then adds either map branches
' or a single connection branch. The branch builders walk input connections and recurse through
' CreaAlbero into each linked node. Every tree node gets a string tag that is also its key in one
' of the collections, so the click handler can turn a tag back into its object and raise
' SelectChanged. The two toolstrip toggles only change label text, so they rebuild from the saved
' maps and connection root.
Imports BELSAZO.Node
Imports BELSAZO.Node.Connection
Imports BELSAZO.Map

Namespace Tree

Public Class ShaderTree

#Region "Types"
    ''' <summary>
    ''' Selection event data: the chosen object, its kind, and the mouse arguments of the click, or
    ''' of a synthetic click with no button when the selection came from code or the keyboard.
    ''' </summary>
    Public Class ShaderTreeMouseClickEventArgs
        Inherits ElementClickEventArgs(Of SelectionEnum)

        Public Sub New(ByVal SelectionObject As Object, ByVal SelectionType As SelectionEnum, ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.New(SelectionObject, SelectionType, e)
        End Sub

        Public Enum SelectionEnum
            inConnection
            Map
            Node
        End Enum

        ''' <summary>
        ''' Hides the base property with a typed view. The cast holds because the constructor only
        ''' accepts MouseEventArgs, which TreeNodeMouseClickEventArgs derives from.
        ''' </summary>
        Public Shadows ReadOnly Property EventArgs() As System.Windows.Forms.MouseEventArgs
            Get
                Return DirectCast(MyBase.EventArgs, System.Windows.Forms.MouseEventArgs)
            End Get
        End Property

    End Class
    Public Delegate Sub SelectChangedEventHandler(ByVal sender As Object, e As ShaderTreeMouseClickEventArgs)
    Public Delegate Sub ChangedEventHandler()
#End Region

    ''' <summary>
    ''' Tree objects are keyed by the tag strings of their tree nodes, so NodeMouseClick can look
    ''' them up. A key must be unique within its collection, because Collection.Add rejects a key
    ''' already present.
    ''' </summary>
    Private m_arConnections As New Collection
    Private m_arMaps As New Collection
    Private m_arShaders As New Collection
    Private m_arNodes As New Collection
    ''' <summary>
    ''' Label from the last BuildByConnection call with a connection, reused by Rebuild to recreate
    ''' the connection root.
    ''' </summary>
    Private m_strConnLabel As String = ""

#Region "Event"
    Public Event Changed As ChangedEventHandler
    Public Event SelectChanged As SelectChangedEventHandler
#End Region


#Region "Methods"
    Public Sub Rebuild()
        ' The maps are copied before m_arMaps is cleared, because the rebuild reads from that same
        ' collection. Map roots and a connection root are kept across a rebuild.
        Dim arSaveMaps As New Collection
        For Each o As BaseMap In m_arMaps
            arSaveMaps.Add(o)
        Next
        Dim objSaveConn As BaseConnection = Nothing
        ' A connection root comes only from BuildByConnection, and it is the first root because
        ' that method clears the tree before adding it.
        If Me.tvwEditor.Nodes.Count > 0 AndAlso CStr(Me.tvwEditor.Nodes(0).Tag).StartsWith("MainConnection") Then
            objSaveConn = DirectCast(m_arConnections(CStr(Me.tvwEditor.Nodes(0).Tag)), BaseConnection)
        End If

        Me.tvwEditor.Nodes.Clear()
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()
        For Each myMap As BaseMap In arSaveMaps
            Me.AggiornaRamoMappa(myMap)
        Next
        If objSaveConn IsNot Nothing Then
            Me.AggiornaRamoConnection(m_strConnLabel, objSaveConn)
        End If

        arSaveMaps = Nothing

        RaiseEvent Changed()
    End Sub

    Public Sub BuildByMaterial(ByVal v_Material As BELSAZO.Material.BaseMaterial)
        Me.tvwEditor.Nodes.Clear()
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()

        ' Each map adds its own root, and AggiornaRamoMappa selects each new root in turn, so the
        ' last map's root is the one left selected.
        For Each myMap As BaseMap In v_Material.Maps
            Me.AggiornaRamoMappa(myMap)
        Next myMap
        RaiseEvent Changed()
    End Sub

    ''' <summary>
    ''' Unlike BuildByMaterial and Rebuild, this raises no Changed event. A Nothing map leaves an
    ''' empty tree.
    ''' </summary>
    Public Sub BuildByMap(ByVal v_Map As BaseMap)
        Me.tvwEditor.Nodes.Clear()
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()

        If v_Map IsNot Nothing Then
            Me.AggiornaRamoMappa(v_Map)
        End If
    End Sub

    ''' <summary>
    ''' Adds one green map root with an "In" child for the map's input connection. If that input is
    ''' linked, the linked node's subtree hangs below it. Otherwise each sub connection is listed in
    ''' gray, and only those linked to a node whose CanSave is true get a subtree.
    ''' </summary>
    Private Sub AggiornaRamoMappa(ByVal myMap As BaseMap)
        Dim objRootNode As TreeNode = Me.tvwEditor.Nodes.Add(getNodeText(myMap))
        ' Example: a map whose hash code is 42 gets the tag and key "Map-42".
        objRootNode.Tag = "Map-" & myMap.GetHashCode

        objRootNode.ForeColor = System.Drawing.Color.Green
        m_arMaps.Add(myMap, objRootNode.Tag)

        Dim objInConnection As TreeNode = objRootNode.Nodes.Add("In" & getNodeText(myMap.InConnection))
        objInConnection.Tag = "InConnection-" & myMap.InConnection.GetHashCode & "-" & myMap.InConnection.GetType.FullName
        m_arConnections.Add(myMap.InConnection, objInConnection.Tag)

        If myMap.InConnection.LinkedConnection IsNot Nothing Then
            CreaAlbero(objInConnection, myMap.InConnection.LinkedConnection.Node)
            objInConnection.Expand()
        Else
            For Each objConnection As BaseConnection In myMap.InConnection.SubConnections
                Dim objSubInConnection As TreeNode = objInConnection.Nodes.Add(objConnection.Key & getNodeText(objConnection))
                objSubInConnection.Tag = "InConnection-" & objConnection.GetHashCode & "-" & objConnection.GetType.FullName
                objSubInConnection.ForeColor = System.Drawing.Color.Gray
                m_arConnections.Add(objConnection, objSubInConnection.Tag)

                If Not objConnection.LinkedConnection Is Nothing AndAlso objConnection.LinkedConnection.Node.CanSave Then
                    CreaAlbero(objSubInConnection, objConnection.LinkedConnection.Node)
                    objSubInConnection.Expand()
                    objInConnection.Expand()
                End If
            Next objConnection
        End If
        objRootNode.Expand()

        ' Selecting the new root and then scanning for the selection makes CheckNodeSelection
        ' report this map through SelectChanged as if it had been clicked.
        Me.tvwEditor.SelectedNode = objRootNode
        Me.CheckNodeSelection(Me.tvwEditor.Nodes)
    End Sub


    Public Sub SelectNone()
        Me.tvwEditor.SelectedNode = Nothing
        Me.CheckNodeSelection(Me.tvwEditor.Nodes)
    End Sub


    ''' <summary>
    ''' The label is stored for Rebuild only when a connection is given. Like BuildByMap, this
    ''' raises no Changed event.
    ''' </summary>
    Public Sub BuildByConnection(ByVal strLabel As String, ByVal v_Conn As BaseConnection)
        Me.tvwEditor.Nodes.Clear()
        m_arConnections.Clear()
        m_arMaps.Clear()
        m_arShaders.Clear()
        m_arNodes.Clear()

        If Not v_Conn Is Nothing Then
            m_strConnLabel = strLabel
            Me.AggiornaRamoConnection(strlabel, v_Conn)
        End If

    End Sub

    ''' <summary>
    ''' Builds a green root labelled with strLabel plus the connection text, and an "In" child for
    ''' the same connection. The object is stored twice, under the MainConnection and InConnection
    ''' keys, so clicking the root raises nothing while clicking the child selects the connection.
    ''' Sub connections are not listed here.
    ''' </summary>
    Private Sub AggiornaRamoConnection(ByVal strLabel As String, ByVal myConn As BaseConnection)
        Dim objSelConnection As TreeNode = Me.tvwEditor.Nodes.Add(strLabel & getNodeText(myConn))
        objSelConnection.Tag = "MainConnection-" & myConn.GetHashCode
        objSelConnection.ForeColor = System.Drawing.Color.Green
        m_arConnections.Add(myConn, objSelConnection.Tag)

        Dim objInConnection As TreeNode = objSelConnection.Nodes.Add("In" & getNodeText(myConn))
        objInConnection.Tag = "InConnection-" & myConn.GetHashCode & "-" & myConn.GetType.FullName
        m_arConnections.Add(myConn, objInConnection.Tag)

        If myConn.LinkedConnection IsNot Nothing Then
            CreaAlbero(objInConnection, myConn.LinkedConnection.Node)
            objInConnection.Expand()
        End If
        objSelConnection.Expand()

    End Sub

    ''' <summary>
    ''' Adds a blue tree node for v_Node under v_TvwNode and recurses into every node that feeds a
    ''' visible input connection. Hidden connections and their subtrees are skipped. When a
    ''' connection is not linked itself, its gray sub connections are listed and linked ones are
    ''' followed, here without the CanSave check used for map inputs.
    ''' </summary>
    Private Sub CreaAlbero(ByVal v_TvwNode As TreeNode, ByVal v_Node As BaseNode)
        Dim objNode As TreeNode = v_TvwNode.Nodes.Add(getNodeText(v_Node))
        objNode.Tag = "Node-" & v_Node.GetHashCode
        m_arNodes.Add(v_Node, objNode.Tag)
        objNode.ForeColor = System.Drawing.Color.Blue

        For Each objConnection As BaseConnection In v_Node.InConnections
            If objConnection.Hide = False Then
                Dim objInConnection As TreeNode = objNode.Nodes.Add(objConnection.Key & getNodeText(objConnection))
                objInConnection.Tag = "InConnection-" & objConnection.GetHashCode & "-" & objConnection.GetType.FullName
                m_arConnections.Add(objConnection, objInConnection.Tag)

                If Not objConnection.LinkedConnection Is Nothing Then
                    CreaAlbero(objInConnection, objConnection.LinkedConnection.Node)
                    objInConnection.Expand()
                Else
                    For Each objSubConnection As BaseConnection In objConnection.SubConnections
                        Dim objSubInConnection As TreeNode = objInConnection.Nodes.Add(objSubConnection.Key & getNodeText(objSubConnection))
                        objSubInConnection.Tag = "InConnection-" & objSubConnection.GetHashCode & "-" & objSubConnection.GetType.FullName
                        objSubInConnection.ForeColor = System.Drawing.Color.Gray
                        m_arConnections.Add(objSubConnection, objSubInConnection.Tag)

                        If Not objSubConnection.LinkedConnection Is Nothing Then
                            CreaAlbero(objSubInConnection, objSubConnection.LinkedConnection.Node)
                            objSubInConnection.Expand()
                            objInConnection.Expand()
                        End If
                    Next objSubConnection
                End If
            End If
        Next objConnection

        objNode.Expand()
    End Sub


    ''' <summary>
    ''' Builds a label from the name, plus " (full type name)" when tsType is checked and a value
    ''' when tsValue is checked. Connections have no name part, so callers put the key or a prefix
    ''' in front. Example: a map named Base with intensity 1 and both toggles on gives "Base (type
    ''' name) {1}".
    ''' </summary>
    Private Function getNodeText(ByVal objType As Object) As String
        Dim strText As String = ""
        Dim strElement As String = ""
        Dim strValue As String = ""

        If TypeOf objType Is BaseMap Then
            Dim p_Map As BaseMap = objType
            strText = p_Map.Name
            If Me.tsType.Checked Then
                strElement = " (" & p_Map.GetType.FullName & ")"
            End If
            If Me.tsValue.Checked Then
                strValue = " {" & p_Map.Intensity & "}"
            End If

        ElseIf TypeOf objType Is BaseConnection Then
            Dim p_Conn As BaseConnection = objType
            If Me.tsType.Checked Then
                strElement = " (" & p_Conn.GetType.FullName & ")"
            End If
            If Me.tsValue.Checked Then
                strValue = " " & GetStringValue(p_Conn)
            End If

        ElseIf TypeOf objType Is BaseNode Then
            Dim p_Node As BaseNode = objType
            strText = p_Node.Name
            If Me.tsType.Checked Then
                strElement = " (" & p_Node.GetType.FullName & ")"
            End If


        Else
            ' Any other object is labelled only by its full type name, ignoring the toggles.
            Return objType.GetType.FullName
        End If

        Return strText & strElement & strValue
    End Function


    Private Function GetStringValue(ByVal objConn As BaseConnection) As String
        If isConnectionLinked(objConn) Then
            Return ""
        End If

        Select Case objConn.GetType.FullName
            Case "BELSAZO.Node.Connection.BaseCamera", "BELSAZO.Node.Connection.BaseInstance", "BELSAZO.Node.Connection.RenderSession"
                Return "<object>"
            Case "BELSAZO.Node.Connection.Color"
                Dim objRealConn As BaseConnection(Of BELSAZO.Color.ColorF) = objConn
                Dim objValue As BELSAZO.Color.ColorF = objRealConn.GetValue(Nothing)
                ' A Nothing colour leaves the Select and reaches the final empty return.
                If Not IsNothing(objValue) Then
                    Return "{" & objValue.R & ";" & objValue.G & ";" & objValue.B & "}"
                End If
            Case "BELSAZO.Node.Connection.Point3D"
                Dim objRealConn As BaseConnection(Of Point3D) = objConn
                Dim objValue As Point3D = objRealConn.GetValue(Nothing)
                ' Example: a point at 1, 2, 3 gives "{1;2;3}". Numbers are turned into text with
                ' the current culture.
                Return "{" & objValue.X & ";" & objValue.Y & ";" & objValue.Z & "}"
            Case "BELSAZO.Node.Connection.PointF2D"
                Dim objRealConn As BaseConnection(Of PointF2D) = objConn
                Dim objValue As PointF2D = objRealConn.GetValue(Nothing)
                Return "{" & objValue.X & ";" & objValue.Y & "}"
            Case "BELSAZO.Node.Connection.Single"
                Dim objRealConn As BaseConnection(Of Single) = objConn
                Return "{" & objRealConn.GetValue(Nothing) & "}"
            Case "BELSAZO.Node.Connection.String"
                Dim objRealConn As BaseConnection(Of String) = objConn
                Return "{" & objRealConn.GetValue(Nothing) & "}"
            Case "BELSAZO.Node.Connection.Integer"
                Dim objRealConn As BaseConnection(Of Integer) = objConn
                Return "{" & objRealConn.GetValue(Nothing) & "}"

            Case Else
                Return "<none>"

        End Select

        Return ""
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Dice se la connessione è collegata o se una delle sue griglia è collegata
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Function isConnectionLinked(ByVal objConn As BaseConnection) As Boolean
        If Not objConn.LinkedConnection Is Nothing Then
            Return True
        End If

        ' Only one level of sub connections is checked; deeper levels are not visited.
        For Each subConn As BaseConnection In objConn.SubConnections
            If Not subConn.LinkedConnection Is Nothing Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Dispatches on the tag prefix. MainConnection roots match none of the prefixes, so they raise
    ''' no SelectChanged but still become selected.
    ''' </summary>
    Private Sub tvwEditor_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles tvwEditor.NodeMouseClick
        Dim sTag As String = CStr(e.Node.Tag)

        If sTag.StartsWith("Node") Then
            RaiseEvent SelectChanged(Me, New ShaderTreeMouseClickEventArgs(m_arNodes(CStr(e.Node.Tag)), ShaderTreeMouseClickEventArgs.SelectionEnum.Node, e))

        ElseIf sTag.StartsWith("InConnection") Then
            RaiseEvent SelectChanged(Me, New ShaderTreeMouseClickEventArgs(m_arConnections(CStr(e.Node.Tag)), ShaderTreeMouseClickEventArgs.SelectionEnum.inConnection, e))

        ElseIf sTag.StartsWith("Map") Then
            RaiseEvent SelectChanged(Me, New ShaderTreeMouseClickEventArgs(m_arMaps(CStr(e.Node.Tag)), ShaderTreeMouseClickEventArgs.SelectionEnum.Map, e))
        End If

        ' Setting the selection here means a click with any button, or a synthetic click from
        ' CheckNodeSelection, leaves the node selected.
        Me.tvwEditor.SelectedNode = e.Node
    End Sub

    Private Sub tvwEditor_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tvwEditor.KeyUp
        ' After keyboard navigation moves the selection, this raises SelectChanged again for the
        ' newly selected node.
        Me.CheckNodeSelection(Me.tvwEditor.Nodes)
    End Sub

    ''' <summary>
    ''' Searches depth first for the selected node. The first one found gets a synthetic click with
    ''' no button and zero coordinates, and returning True stops the search. With no selection,
    ''' nothing is raised.
    ''' </summary>
    Private Function CheckNodeSelection(ByVal objNodes As TreeNodeCollection) As Boolean
        For Each objNode As TreeNode In objNodes
            If objNode.IsSelected Then
                Me.tvwEditor_NodeMouseClick(Me.tvwEditor, New TreeNodeMouseClickEventArgs(objNode, MouseButtons.None, 0, 0, 0))
                Return True
            Else
                If CheckNodeSelection(objNode.Nodes) Then
                    Return True
                End If
            End If

        Next objNode
        Return False
    End Function


    Private Sub tsType_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsType.Click
        ' Rebuilding relabels every node with the new toggle state and raises Changed.
        Rebuild()
    End Sub

    Private Sub tsValue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsValue.Click
        Rebuild()
    End Sub

    Private Sub N3DShaderTree_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Places the tree one pixel below the toolstrip and sizes it to fill the rest of the
        ' control.
        Me.tvwEditor.Location = New Point(0, Me.ToolStrip1.Height + 1)
        Me.tvwEditor.Size = New Size(Me.Width, Me.Height - (Me.ToolStrip1.Height + 1))
    End Sub

#End Region

End Class
End Namespace
