Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization
Imports BELSAZO.Animation
Imports BELSAZO.Element
Imports BELSAZO.Exception
Imports BELSAZO.File
Imports BELSAZO.Node
Imports BELSAZO.Undo
Imports BELSAZO.Windows
Imports BELSAZO.XML
Imports TypeConverter = System.ComponentModel.TypeConverter

Namespace Node.Connection
#Region "BaseConnection"
    '''<summary>
    ''' Base Connection Class
    '''</summary>
    <TypeConverter(GetType(ExpandableObjectConverter)) _
    > _
    Public MustInherit Class BaseConnection(Of T)
        Inherits BaseConnection

        ''' <summary>
        ''' Event onBeforeValueChange
        ''' </summary>	
        ''' <param name="Source">sender of the Message</param>
        ''' <param name="OldValue">internal m_value of connection - not the LinkedConnection m_value ... the current value at the time, event <code>onBeforeValueChange</code> is fired!</param>
        ''' <param name="NewValue">new value of connection</param>
        ''' <exception cref="BELSAZO.Exception.Exception">
        ''' 500 Exception: Internal Error
        ''' </exception>
        Public Event onBeforeValueChange(ByVal Source As Object, ByVal OldValue As T, ByRef NewValue As T)

        Protected m_Value As T 'current m_Value
        ''' <summary>
        ''' Holds the value from before linking, restored on unlink.
        ''' </summary>
        Protected m_OldValue As T 'current FrameValue, saved, if Connection was Linked
        Protected m_bLinkable As Boolean ' if false connection cannot become linked! (but can link)
        ''' <summary>
        ''' Keys are frame numbers kept sorted ascending. AnimateFrame and the XML writer depend on
        ''' that order.
        ''' </summary>
        Protected m_FramedValues As New SortedDictionary(Of Single, T)

        Protected MustOverride Sub GetSubConnectionValue(ByRef myValue As T, ByVal parameter As ConnectionParameter)
        Protected MustOverride Sub SetSubConnectionValue(ByRef myValue As T)

        '''<summary>
        ''' Base Connection Constructor 1	
        ''' </summary>
        '''<param name="v_Node">Node, this connection is belongs to</param>
        Public Sub New(v_Node As BaseNode)
            MyBase.New(v_Node)
            m_bLinkable = True
        End Sub

        '''<summary>
        ''' Base Connection Constructor 2	
        ''' </summary>
        '''<param name="v_Node">Node, this connection is belongs to</param>
        '''<param name="v_Linkable">true, if this connection can be linked</param>
        Public Sub New(v_Node As BaseNode, v_Linkable As Boolean)
            MyBase.New(v_Node)
            m_bLinkable = v_Linkable
        End Sub

        '''<summary>
        ''' Destructor	
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Removes this connection from g_AniManager, where addFrameConnection registered it
            ' for its keyframes, before dropping the keys.
            MyBase.Dispose(disposing)
            g_AniManager.RemoveConnnection(Me)
            m_FramedValues.Clear()
        End Sub

        '''<summary>
        '''    In base Connection Property WRITES ONLY if connection is Linkable &amp; call base ...
        ''' </summary>
        <Browsable(False)>
        Public Shadows Property LinkedConnection() As BaseConnection(Of T)
            Set(ByVal Value As BaseConnection(Of T))
                ' A non-linkable connection never takes the new link; any existing link is cleared
                ' instead.
                If m_bLinkable Then
                    MyBase.LinkedConnection = Value
                Else
                    MyBase.LinkedConnection = Nothing
                End If
            End Set
            Get
                Return DirectCast(m_LinkedConnection, BaseConnection(Of T))
            End Get
        End Property

        '''<summary>
        ''' gets true, if connection can be linked to other connection	
        ''' </summary>
        <Browsable(False)>
        Public ReadOnly Property Linkable() As Boolean
            Get
                Return m_bLinkable
            End Get
        End Property

        '''<summary>
        ''' Value of Connection (may delegated by linked connection)	
        ''' </summary>
        <RefreshProperties(RefreshProperties.Repaint)>
        Public Property Value() As T
            Set(ByVal myValue As T)
                SetValue(myValue)
            End Set
            Get
                ' Reading Value follows the link with no parameter and caches the result in
                ' m_Value.
                Return GetValue(Nothing)
            End Get
        End Property

        <Browsable(False)>
        Public ReadOnly Property OldValue() As T
            Get
                Return m_OldValue
            End Get
        End Property

        <Browsable(False)>
        Public Overrides ReadOnly Property Type() As System.Type
            Get
                ' Reports T, not the runtime type of the stored value.
                Return GetType(T)
            End Get
        End Property

        '''<summary>
        ''' access to AnimationValues (for XML Editing)
        ''' </summary>
        <Browsable(False)>
        Public Overrides Default Property FrameValue(ByVal v_Frame As Single) As Object
            Set(ByVal v_Value As Object)
                ' Only existing keys can be overwritten; an unknown frame is ignored. A value that
                ' is not a T throws on the cast.
                If m_FramedValues.ContainsKey(v_Frame) Then _
                    m_FramedValues(v_Frame) = DirectCast(v_Value, T)
            End Set
            Get
                If m_FramedValues.ContainsKey(v_Frame) Then _
                    Return m_FramedValues(v_Frame)
                ' A missing frame gives Nothing rather than a default T.
                Return Nothing
            End Get
        End Property

        '''<summary>
        ''' Method for Handling Property LinkedConnection when
        '''  - a new Linked Connection will be set		
        ''' </summary>
        '''<param name="NewLink">new Link to this connection</param>
        Protected Overrides Sub BeforeLinked(NewLink As BaseConnection)
            ' On unlink, or when this connection is not linkable, the value saved before linking
            ' is restored. Relinking from one link to another leaves m_OldValue alone, so an
            ' unlink returns to the value from before the first link.
            If (NewLink Is Nothing Or Not m_bLinkable) And m_LinkedConnection IsNot Nothing Then
                m_Value = m_OldValue
            ElseIf m_LinkedConnection Is Nothing Then
                ' Save actual Value as OldValue
                m_OldValue = m_Value
            End If
        End Sub

        '''<summary>
        ''' sets new m_Value
        ''' </summary>
        '''<param name="myValue">new <code>m_Value</code></param>
        '''<exception cref="Exception">500 Exception: Internal Error</exception>
        Public Overridable Overloads Sub SetValue(myValue As T)
            ' Sets on a disposed connection are silently ignored.
            If m_Disposed Then
                Return
            End If
            Dim previousValue = m_Value

            ' after linked m_LinkedConnection give this value to m_Value
            RaiseEvent onBeforeValueChange(Me, previousValue, myValue)

            ' do Animation
            If m_CanAnimate Then _
                CheckFrame(m_Value, myValue)

            ' set connection m_Value
            m_Value = myValue

            ' set m_Value also for Subconnections
            If m_colSubConnection.Count > 0 Then _
                SetSubConnectionValue(myValue)

            ' Fired last so listeners see m_Value and the subconnections already updated.
            Fire_onValueChanged()
        End Sub

        ''' <summary>
        ''' Sets new value
        ''' </summary>
        ''' <param name="myValue">new <code>m_Value</code></param>
        ''' <exception cref="Exception">500 Exception: Internal Error</exception>
        Public Overridable Overloads Sub SetValue(myValue As T, ByRef parameter As ConnectionParameter)
            ' The parameter is ignored at this level.
            SetValue(myValue)
        End Sub

        '''<summary>
        ''' Convert *<code>Value</code> string to <code>T</code> so that it can be processed by <code>SetValue(T)</code>
        '''</summary>
        '''<param name="Value">String to convert</param>
        '''<exception cref="Exception">500 Exception: Internal Error</exception>
        Public Overridable Sub SetValueFromString(Value As String)
            ' Me.Value serves only as the parser instance. If it is Nothing or not IParseable(Of
            ' T), the string is ignored. The English culture keeps the parsed text
            ' culture-independent.
            If TypeOf Me.Value Is IParseable(Of T) Then _
                SetValue(DirectCast(Me.Value, IParseable(Of T)).Parse(Value, FileManager.EngCultureInfo))
        End Sub

        '''<summary>
        ''' gives current m_Value of connection (may look at the linked connection)
        '''</summary>
        '''<exception cref="Exception">500 Exception: Internal Error</exception>
        Public Overrides Function GetValue() As Object
            ' Unlike the Value property, this returns the stored m_Value without following a link
            ' or subconnections.
            Return m_Value
        End Function

        '''<summary>
        ''' gives current m_Value of connection (may look at the linked connection)
        '''</summary>
        '''<exception cref="Exception">500 Exception: Internal Error</exception>
        Public Overridable Overloads Function GetValue(ByVal parameter As ConnectionParameter) As T
            If m_Disposed Then
                ' A disposed connection returns its last stored value without following links.
                Return m_Value
            End If

            If m_LinkedConnection IsNot Nothing Then
                ' stop recursive loops
                m_LinkedConnection.m_LockEvents = True
                ' The value comes from the linked connection's node elaboration, not from the
                ' linked connection's stored m_Value.
                Dim MyValue As T = CType(m_LinkedConnection, BaseConnection(Of T)).GetValueElaborated(parameter)
                ' The flag is cleared straight after, so it only covers the elaboration call.
                m_LinkedConnection.m_LockEvents = False

                ' do Animation
                If m_CanAnimate Then
                    CheckFrame(m_Value, MyValue)
                End If

                ' Caching the linked result keeps m_Value current for GetValue() and XML writing
                ' while linked.
                m_Value = MyValue

                Return MyValue
            ElseIf m_colSubConnection.Count > 0 Then
                ' Modify m_Value if SubConnections are existing
                GetSubConnectionValue(m_Value, parameter)
            End If
            Return m_Value
        End Function

        '''<summary>
        ''' internal call by other connection the get this connection <code>m_Value</code>, enhanced to the <code>BaseNode.GetElaboration</code> of the parent Node
        '''</summary>
        ''' <param name="parameter">parameters to get right value</param>
        ''' <returns>calculated value</returns>
        ''' <exception cref="Exception">500 Exception: Internal Error</exception>
        Friend Overridable Overloads Function GetValueElaborated(ByVal parameter As ConnectionParameter) As T
            ' m_Node must be a BaseNode(Of T), or the cast throws.
            Dim MyValue As T = CType(m_Node, BaseNode(Of T)).GetElaboration(parameter)

            ' do Animation
            If m_CanAnimate Then
                CheckFrame(m_Value, MyValue)
            End If

            m_Value = MyValue

            Return MyValue
        End Function

#Region "animation"

        ''' <summary>
        ''' Animates m_Value, depending on <code>v_Frame</code>
        ''' </summary>
        ''' <param name="v_Frame">Actual Frame, Time elapsed in Frames</param>
        ''' <param name="v_FrameActual">Actual Frame used for interpolation</param>
        ''' <exception cref="Exception">500 Exception: Internal Error</exception>
        Protected Overrides NotOverridable Sub AnimateFrame(ByVal v_Frame As Single, ByVal v_FrameActual As Single)

            Dim MaxFramePrev As Single = Single.MinValue
            Dim MinFrameAfter As Single = Single.MinValue
            Dim CurFrame As Single

            ' MaxFramePrev ends as the largest key strictly below v_Frame. Single.MinValue stays
            ' as the "no such key" marker.
            For Each CurFrame In m_FramedValues.Keys
                If CurFrame < v_Frame AndAlso CurFrame > MaxFramePrev Then
                    MaxFramePrev = CurFrame
                End If
            Next

            ' SortedDictionary enumerates keys in ascending order, so the first key >= v_Frame is
            ' the nearest keyframe at or after it.
            For Each CurFrame In m_FramedValues.Keys
                If CurFrame >= v_Frame Then
                    MinFrameAfter = CurFrame
                    Exit For
                End If
            Next

            If MinFrameAfter = Single.MinValue Then
                ' kein Key größer/ist modulo : halte letzten Wert
                Dim newValue As T = m_FramedValues.Values(m_FramedValues.Values.Count - 1)
                ' The held value is only applied when CheckValues reports a difference. With the
                ' base CheckValues this never happens.
                If CheckValues(m_Value, newValue) = True Then _
                    SetValue(newValue)
            Else
                ' With no keyframe before v_Frame, the first keyframe's value is applied directly,
                ' without interpolation.
                If MaxFramePrev = Single.MinValue Then
                    'noch kein Wert gestarted ... erster Value
                    SetValue(m_FramedValues(MinFrameAfter))
                Else
                    ' wert animieren

                    Dim fraction As Single = 1 - ((MinFrameAfter - v_FrameActual) / (MinFrameAfter - MaxFramePrev))
                    If (MinFrameAfter = MaxFramePrev) Then
                        ' Animation with start-frame = end-frame
                        fraction = 1
                    End If
                    ' A v_FrameActual past MinFrameAfter would give a fraction above 1. Clamping
                    ' it keeps the result at the later keyframe value instead of running past it.
                    If fraction > 1 Then fraction = 1
                    SetValue(InterpolateValues(m_FramedValues(MaxFramePrev), m_FramedValues(MinFrameAfter), fraction))
                End If
            End If
        End Sub

        '''<summary>
        ''' interpolates between two values by using <code>AnimationValue._Frame</code>
        ''' </summary>
        '''<param name="v_ValuePrev">Value at <code>v_FrameOld</code></param>
        '''<param name="v_ValueNew">Value at <code>v_FrameNew</code></param>
        '''<param name="v_PercentageOfNew">percentage of <code>v_ValueNew</code> to elaborate from <code>v_ValuePrev</code></param>
        '''<exception cref="Exception">500 Exception: Internal Error</exception>
        Protected Overridable Function InterpolateValues(v_ValuePrev As T, v_ValueNew As T, v_PercentageOfNew As Single) As T
        End Function

        Private Sub CheckFrame(v_OldValue As T, v_NewValue As T)
            ' Auto-keying only records when AutoKey is on, playback is not running, undo is not
            ' stopping, and CheckValues sees a change. This stops playback and undo from writing
            ' keys back into the animation.
            If g_AniManager.AutoKey AndAlso Not g_AniManager.Animation AndAlso
                    g_UndoManager.State <> UndoManager.StateEnum.Stopping AndAlso CheckValues(v_OldValue, v_NewValue) Then

                ' The first recorded key also stores the previous value at frame 0, so the
                ' animation starts from the pre-edit state. Example: a value of 1 changed to 5 at
                ' frame 30 gives {0: 1, 30: 5}.
                If m_FramedValues.Count = 0 Then
                    m_FramedValues.Add(0, v_OldValue)
                    g_AniManager.addFrameConnection(Me, 0)
                End If

                ' SortedDictionary.Add throws on an existing key, so a key at the current frame is
                ' removed first and then replaced.
                If m_FramedValues.ContainsKey(g_AniManager.Frame) Then _
                    m_FramedValues.Remove(g_AniManager.Frame)

                m_FramedValues.Add(g_AniManager.Frame, v_NewValue)
                g_AniManager.addFrameConnection(Me, g_AniManager.Frame)
            End If
        End Sub

        '''<summary>
        ''' has to be overwritten to test if the paramters of the connection makes an animation possible
        ''' </summary>
        '''<param name="oldValue"></param>
        '''<param name="newValue"></param>
        '''<returns>true if animation is possible</returns>
        Public Overridable Function CheckValues(oldValue As T, newValue As T) As Boolean
            ' The base never reports a change, so auto-keying and the hold-last path in
            ' AnimateFrame stay inactive unless overridden.
            Return False
        End Function

        '''<summary>
        ''' changes a Animation at Frame v_frame ... only Frame! to become new value of v_NewFrame
        '''</summary>
        '''<param name="v_FrameOld">old FrameTime</param>
        '''<param name="v_FrameNew">new FrameTime</param>
        Public Overrides Sub ChangeFrame(ByVal v_FrameOld As Single, ByVal v_FrameNew As Single)
            ' A frame is only moved when the target frame is free. Otherwise nothing changes and
            ' the key already at the target is kept.
            If m_FramedValues.Keys.Contains(v_FrameOld) AndAlso Not m_FramedValues.ContainsKey(v_FrameNew) Then
                Dim frameValue As T = m_FramedValues(v_FrameOld)
                m_FramedValues.Remove(v_FrameOld)
                m_FramedValues.Add(v_FrameNew, frameValue)
            End If
        End Sub

        '''<summary>
        ''' deletes a Animation definition at Frame v_frame
        '''</summary>
        '''<param name="v_Frame">Frametime to delete</param>
        Public Overrides Sub DeleteFrame(ByVal v_Frame As Single)

            If m_FramedValues.ContainsKey(v_Frame) Then
                m_FramedValues.Remove(v_Frame)
            End If
        End Sub

        '''<summary>
        ''' Counts all Frames in FramedValues collection		
        '''</summary>
        <Browsable(False)>
        Public Overrides ReadOnly Property FramesCount() As Integer
            Get
                ' Counts only this connection's keys, not those of its subconnections.
                Return m_FramedValues.Count
            End Get
        End Property

#End Region 'animation

#Region "implementation IXMLableExt"

        ''' <summary>
        ''' Schema from connection (null)
        ''' </summary>
        Public Overrides Function GetSchema() As XmlSchema
            Return Nothing
        End Function

        'XML Store

        Protected Overrides Sub SetWriterMainTag(ByVal v_MainElementTag As String,
                                                 ByVal v_MainElementPrefix As String, ByVal v_MainElementNS As String,
                                                 ByVal v_XSITypeValue As String,
                                                 ByVal v_XSITypePrefix As String, ByVal v_MainElementWriteClass As Boolean)


            Dim strNameSpace As String = ""
            Dim objParentNode As BaseNode = Nothing
            GetElementAttributes(objParentNode, strNameSpace)


            ' The element is always named after Key, whatever tag is passed. SetReaderMainTag
            ' likewise reads by Key, so both sides match.
            MyBase.SetWriterMainTag(Me.Key, "", strNameSpace, "", "map", False)
        End Sub

        Private Enum WriteNodeCheckValue
            Value
            Link
            SubConnection
        End Enum

        Public Overrides Sub WriteAttributes(ByRef Attributes As Attributes)
            MyBase.WriteAttributes(Attributes)
            'id
            Attributes.Add(New Attribute("id", GetHashCode.ToString()))

            Select Case GetWriteNodeCheckValue()
                Case WriteNodeCheckValue.Value
                    ' A Nothing value writes no value attribute, so the default stays in place on
                    ' reload.
                    If m_Value IsNot Nothing Then
                        If TypeOf (m_Value) Is IFormattable Then
                            ' IFormattable values are written with the English culture, matching
                            ' the culture used when reading them back.
                            Attributes.Add(New Attribute("value", DirectCast(m_Value, IFormattable).ToString("", FileManager.EngCultureInfo)))
                        Else
                            Attributes.Add(New Attribute("value", m_Value.ToString))
                        End If
                    End If

                    ' Keys and values are written as two space-separated lists in the same
                    ' ascending frame order. A value whose text contains spaces spreads over
                    ' several tokens, which ReadAttributes regroups per frame.
                    If m_FramedValues.Count > 0 Then
                        Dim frames As String = ""
                        Dim values As String = ""
                        For Each v_Frame As Single In m_FramedValues.Keys
                            frames = frames & v_Frame.ToString(FileManager.EngCultureInfo) & " "
                            Dim frameValue As T = m_FramedValues(v_Frame)
                            If TypeOf (frameValue) Is IFormattable Then
                                values = values & DirectCast(frameValue, IFormattable).ToString("", FileManager.EngCultureInfo) & " "
                            Else
                                values = values & frameValue.ToString & " "
                            End If
                        Next
                        Attributes.Add(New Attribute("aniframes", frames.Trim))
                        Attributes.Add(New Attribute("anivalues", values.Trim))
                    End If

                Case WriteNodeCheckValue.Link
                    Attributes.Add(New Attribute("link", m_LinkedConnection.GetHashCode.ToString))
            End Select
        End Sub

        '''<summary>
        ''' Writes NextSiblingTag, MUST Call base!
        '''</summary>
        '''<param name="writer">handle to currently open XMLWriter at version 1.1.+</param>
        Protected Overrides Sub WriteXml_NextSibling(ByVal writer As System.Xml.XmlWriter)
            MyBase.WriteXml_NextSibling(writer)

            Dim CheckValue As WriteNodeCheckValue = GetWriteNodeCheckValue()

            ' Without linked or animated subconnections, the parent's own value already covers
            ' them and no subconnections element is written.
            If CheckValue = WriteNodeCheckValue.SubConnection Then
                writer.WriteStartElement("subconnections", "BELSAZO.Node.Connections")
                m_colSubConnection.WriteXml(writer)
                writer.WriteEndElement()
            End If
        End Sub


        Private Function GetWriteNodeCheckValue() As WriteNodeCheckValue
            ' Priority is Link over SubConnection over Value. A linked connection writes only its
            ' link, and its stored value is not saved.
            If m_LinkedConnection Is Nothing Then
                Dim hasSubconLink As Boolean = False
                ' A subconnection counts if it is linked or has keyframes. Only then are the
                ' subconnections written as their own element.
                For Each subConnection As BaseConnection In m_colSubConnection
                    If subConnection.LinkedConnection IsNot Nothing Then
                        hasSubconLink = True
                        Exit For
                    End If
                Next

                If hasSubconLink = False Then
                    For Each subConnection As BaseConnection In m_colSubConnection
                        If subConnection.FramesCount > 0 Then
                            hasSubconLink = True
                            Exit For
                        End If
                    Next
                End If

                If hasSubconLink Then
                    Return WriteNodeCheckValue.SubConnection
                End If
                Return WriteNodeCheckValue.Value
            End If
            Return WriteNodeCheckValue.Link
        End Function

        Private Sub GetElementAttributes(ByRef objParentNode As BaseNode, ByRef strNameSpace As String)
            If Me.ParentConnections Is Nothing Then
                objParentNode = Nothing
            Else
                objParentNode = Me.ParentConnections.ParentNode
            End If

            ' The namespace is taken from the parent node's schema name, then from
            ' m_ParentNameSpace, then from the default. The default is the same namespace used for
            ' the subconnections element.
            If objParentNode Is Nothing Then
                If Me.m_ParentNameSpace.hm <> "" Then
                    strNameSpace = Me.m_ParentNameSpace.hm
                Else
                    strNameSpace = "BELSAZO.Node.Connections"
                End If
            Else
                strNameSpace = objParentNode.ConnectionsTag.SchemaName
            End If
        End Sub

        Protected Overrides Sub SetReaderMainTag(ByVal v_MainElementTag As String)
            MyBase.SetReaderMainTag(Me.Key)
        End Sub

        Protected Overrides Sub ReadXml_NextSibling(ByVal LocalName As String, ByVal reader As System.Xml.XmlReader)
            Select Case LocalName
                ' "in" and "out" child elements are accepted and skipped.
                Case "in"
                Case "out"
                Case "subconnections"
                    m_colSubConnection.ReadXml(reader.ReadSubtree())
            End Select
        End Sub

        ' AniFrame-Werte in einem String, durch ' ' getrennt
        Public Overrides Sub ReadAttributes(ByRef Attributes As Attributes)
            If Not Attributes.Contains("value") Then
                Dim valueString As String = Attributes.Read("value", False)
                If valueString IsNot Nothing Then _
                    SetValueFromString(valueString)
            End If

            If Not Attributes.Contains("aniframes") Then
                Dim frames As String = Attributes.Read("aniframes", False)
                If frames IsNot Nothing Then
                    Dim listFrames = frames.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries).ToList
                    If Not Attributes.Contains("anivalues") Then
                        Dim values As String = Attributes.Read("anivalues", False)
                        If values IsNot Nothing Then
                            Dim listValues = values.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries).ToList
                            ' Each frame owns dimension tokens. Example: frames "0 30" with values
                            ' "1 2 3 4 5 6" give dimension 3, so frame 0 gets "1 2 3" and frame 30
                            ' gets "4 5 6".
                            Dim dimension As Integer = Math.Floor(listValues.Count / listFrames.Count)
                            Dim count As Integer = -1
                            For indFrame As Integer = 0 To listValues.Count - 1 Step dimension
                                count += 1
                                Dim frame As Single = Single.Parse(listFrames(count), FileManager.EngCultureInfo)
                                values = ""
                                For indValue As Integer = 0 To dimension - 1
                                    values &= listValues(indFrame + indValue) & " "
                                Next
                                Dim frameValue As T
                                ' Parsing uses m_Value as the parser instance, so m_Value must
                                ' already hold a parseable T. A Single is parsed with the English
                                ' culture first, and any other T goes through Convert.ChangeType
                                ' on the raw text.
                                If TypeOf m_Value Is IParseable(Of T) Then
                                    frameValue = DirectCast(m_Value, IParseable(Of T)).Parse(values.Trim, FileManager.EngCultureInfo)
                                Else
                                    If TypeOf m_Value Is Single Then
                                        frameValue = DirectCast(Convert.ChangeType(Single.Parse(values, FileManager.EngCultureInfo), GetType(T)), T)
                                    Else
                                        frameValue = DirectCast(Convert.ChangeType(values, GetType(T)), T)
                                    End If
                                End If
                                ' Add throws if aniframes repeats a frame.
                                m_FramedValues.Add(frame, frameValue)
                                ' Each loaded key is registered with g_AniManager, as CheckFrame
                                ' does for recorded keys.
                                g_AniManager.addFrameConnection(Me, frame)
                            Next
                        End If
                    End If
                End If
            End If

            Dim strID = Attributes.Read("id", False)
            Dim strLink = Attributes.Read("link", False)
            LoadData = New LoadDataType(strID, strLink)

            ' The pending link is kept in m_LoadingLinks as well as checked right away by id and
            ' by link.
            Dim objLoadingLink = New BaseElement.LoadingLink(Me, strID, strLink)
            m_LoadingLinks.Add(objLoadingLink)

            If Not IsNothing(objLoadingLink) Then _
                CheckLoadingLinkByID(objLoadingLink)

            If Not IsNothing(objLoadingLink) Then _
                CheckLoadingLinkByLink(objLoadingLink)

            ' Base attributes are read only after value, keyframes and link data have been
            ' applied.
            MyBase.ReadAttributes(Attributes)

        End Sub
#End Region 'implementation IXMLableExt


    End Class
#End Region 'BaseConnection

#Region "BaseConnections"

    '''<summary>
    ''' Collection of Connection Objects	
    '''</summary>
    <TypeConverter(GetType(ConnectionsConverter)) _
    > _
    Public NotInheritable Class BaseConnections
        Inherits BaseElements
        Implements ICustomTypeDescriptor

        ''' <summary>
        ''' Event onLinked
        ''' </summary>	
        ''' <param name="Source">sender of the Message</param>
        ''' <exception cref="Exception">500 Exception: Internal Error</exception>
        Public Event onLinked(ByVal Source As BaseConnection)

        ''' <summary>
        ''' Event onValueChanged
        ''' </summary>	
        ''' <exception cref="Exception">500 Exception: Internal Error</exception>
        Public Event onValueChanged()

        '''<summary>
        ''' identifier for connections on Node => *m_ParentNode; &amp; null for connection in connection	
        '''</summary>	
        Private m_ParentConnection As BaseConnection
        '''<summary>
        ''' identifier for connections in node => *m_ParentConnection; &amp; null for connection in connection	
        '''</summary>	
        Private m_ParentNode As BaseNode

        '''<summary>
        ''' Constructor for connections in node => *m_ParentConnection	
        '''</summary>
        '''<param name="v_ParentNode">handle to *m_ParentNode</param>
        Public Sub New(v_ParentNode As BaseNode)
            m_ParentNode = v_ParentNode
        End Sub

        '''<summary>
        ''' Constructor for Subconnections in connection => *m_ParentNode	
        '''</summary>
        '''<param name="v_ParentConnection">handle to *m_ParentConnection</param>
        Public Sub New(v_ParentConnection As BaseConnection)
            m_ParentConnection = v_ParentConnection
        End Sub

        '''<summary>
        '''    if BaseConnections have a ParentConnection is only important for later linking
        ''' which connection (ColorRGB vs ColorDiffuse) is for example important!
        ''' </summary>
        Public Property ParentConnection() As BaseConnection
            Set(ByVal Value As BaseConnection)
                m_ParentConnection = Value
            End Set
            Get
                Return m_ParentConnection
            End Get
        End Property

        '''<summary>
        ''' handle to *m_ParentNode => not set by Subconnections
        '''</summary>	
        Public Property ParentNode() As BaseNode
            Set(ByVal Value As BaseNode)
                m_ParentNode = Value
            End Set
            Get
                Return m_ParentNode
            End Get
        End Property

        '''<summary>
        ''' gives BaseConnection with key <code>SKey</code> in collection	
        '''</summary>	
        Public Default Overloads ReadOnly Property Item(ByVal strKey As String) As BaseConnection
            Get
                Return CType(MyBase.Item(strKey), BaseConnection)
            End Get
        End Property

        '''<summary>
        ''' gives BaseConnection with index <code>vIndex</code> in collection	
        '''</summary>	
        Public Default Overloads ReadOnly Property Item(ByVal iIndex As Integer) As BaseConnection
            Get
                Return CType(MyBase.Item(iIndex), BaseConnection)
            End Get
        End Property

        '''<summary>
        ''' add a BaseConnection to the collection under key <code>sKey</code>	
        '''</summary>
        '''<param name="objConnection">handle to BaseConnection</param>
        '''<param name="sKey">key to be adressed</param>
        '''<param name="bHide">true if connection should be hidden in GUIs</param>
        '''<returns>handle to added connection</returns>
        Public Overloads Function Add(ByVal objConnection As BaseConnection,
                                      Optional ByRef sKey As String = "", Optional bHide As Boolean = False) As BaseConnection
            Try
                ' sKey is ByRef, so the caller sees the substituted default key.
                If sKey = "" Then
                    sKey = "Connection"
                End If

                objConnection.ParentConnections = Me

                ' A connection that is already hidden stays hidden whatever bHide says.
                If Not objConnection.Hide Then _
                    objConnection.Hide = bHide

                ' Linked and value-changed events of every member are re-raised by the collection.
                AddHandler objConnection.onLinked, AddressOf Delegate_onLinked
                AddHandler objConnection.onValueChanged, AddressOf Delegate_onValueChanged

                Return CType(MyBase.Add(CType(objConnection, BaseElement), sKey), BaseConnection)
            Catch Ex As System.Exception
                Throw New BELSAZO.Exception.Exception(Ex)
            End Try
        End Function

        Private Sub Delegate_onLinked(Source As BaseConnection)
            RaiseEvent onLinked(Source)
        End Sub

        Public Sub Delegate_onValueChanged()
            RaiseEvent onValueChanged()
        End Sub

        Public Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName
            Return TypeDescriptor.GetClassName(Me, True)
        End Function

        Public Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes
            Return TypeDescriptor.GetAttributes(Me, True)
        End Function

        Public Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName
            Return TypeDescriptor.GetComponentName(Me, True)
        End Function

        Public Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
            Return TypeDescriptor.GetConverter(Me, True)
        End Function

        Public Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent
            Return TypeDescriptor.GetDefaultEvent(Me, True)
        End Function

        Public Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
            Return TypeDescriptor.GetDefaultProperty(Me, True)
        End Function

        Public Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
            Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
        End Function

        Public Function GetEvents(ByVal attributes() As System.Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, attributes, True)
        End Function

        Public Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
            Return TypeDescriptor.GetEvents(Me, True)
        End Function

        Public Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner
            Return Me
        End Function

        Public Function GetProperties(ByVal attributes() As System.Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            ' The attribute filter is ignored so the grid always lists every connection.
            Return GetProperties()
        End Function

        Public Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties
            Dim props As New PropertyDescriptorCollection(Nothing)
            Dim count As Integer = Me.m_colElement.Count
            Dim i As Integer
            ' Numbers start at 1. The same number is passed to Item(Integer) inside
            ' ConnectionPropertyDescriptor.
            For i = 1 To count
                Dim pd As New ConnectionPropertyDescriptor(Me, i)
                props.Add(pd)
            Next
            Return props
        End Function

        ' Store

        Public Overrides Sub StandardWriterXML(writer As XmlWriter)
            For Each Connection As BaseConnection In m_colElement
                ' Hidden connections are not saved.
                If Not Connection.Hide Then
                    Connection.WriteXml(writer)
                End If
            Next
        End Sub

        ' Load
        Public Overrides Sub StandardReadXML(reader As XmlReader)
            Dim Key As String
            Try
                ' The first Read moves onto the collection's own element before its children are
                ' walked.
                reader.Read()

                While reader.Read

                    If reader.NodeType = XmlNodeType.Element Then
                        Key = reader.LocalName

                        ' Only children whose local name matches an existing key are loaded.
                        ' Unknown elements are skipped, and no connection is created from XML.
                        If m_colElement.Contains(Key) Then
                            DirectCast(m_colElement(Key), BaseConnection).ReadXml(reader.ReadSubtree())
                        End If
                    End If

                End While

                reader.Close()
            Catch e As System.Exception
                Throw e
            End Try
        End Sub

    End Class
#End Region 'BaseConnections

    '''<summary>
    ''' Converter between classes and type
    '''</summary>
    Class ConnectionsConverter
        Inherits ExpandableObjectConverter

        '''<summary>
        ''' Constructor
        '''</summary>
        Public Sub New()

        End Sub

        '''<summary>
        ''' Specifies if type of source can be converted
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="sourceType">type to be checked</param>
        '''<returns>true if CanConvert, false if not</returns>
        Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
            ' Strings are accepted in addition to what the base converter handles.
            If sourceType Is GetType(String) Then
                Return True
            Else
                Return MyBase.CanConvertFrom(context, sourceType)
            End If

        End Function

        '''<summary>
        ''' converts value
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="culture">cultureinfo to give back</param>
        '''<param name="value">value to be converted</param>
        '''<returns>converted <code>value</code></returns>
        Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext,
                                              ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

            Return MyBase.ConvertFrom(context, culture, value)
        End Function

        '''<summary>
        ''' converts vValue to destinationType
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="culture">cultureinfo to give back</param>
        '''<param name="value">value to be converted</param>
        '''<param name="destinationType">target type of <code>value</code></param>
        '''<returns>converted <code>value</code></returns>
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext,
                                            ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object

            Return MyBase.ConvertTo(context, culture, value, destinationType)
        End Function

        '''<summary>
        ''' Specifies if type of source can be converted
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="destinationType">type to be checked</param>
        '''<returns>true if CanConvert, false if not</returns>
        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return MyBase.CanConvertTo(context, destinationType)
        End Function

    End Class

    '''<summary>
    ''' Converter between classes and type
    '''</summary>
    Class ConnectionConverter
        Inherits ExpandableObjectConverter

        '''<summary>
        ''' Constructor
        '''</summary>
        Public Sub New()

        End Sub

        '''<summary>
        ''' Converts given value object to the specified destination type.
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="culture">cultureinfo to give back</param>
        '''<param name="value">value to be converted</param>
        '''<param name="destinationType">target type of <code>value</code></param>
        '''<returns>converted <code>value</code></returns>
        Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext,
                                            ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object

            ' An empty slot shows "(none)". Otherwise the owning node's name is shown for any
            ' destination type.
            If value Is Nothing Then
                Return "(none)"
            End If

            Return DirectCast(value, BaseConnection).Node.Name
        End Function

        '''<summary>
        ''' Specifies if type of source can be converted
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="destinationType">type to be checked</param>
        '''<returns>true if CanConvert, false if not</returns>
        Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return True
        End Function

        '''<summary>
        ''' Expanded, the linked connection shows its node's parameters; the association lets the grid,
        ''' which sets them on the connection, reach the node.
        '''</summary>
        Public Overrides Function GetProperties(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal value As Object, ByVal attributes() As System.Attribute) As PropertyDescriptorCollection
            Dim node As BaseNode = DirectCast(value, BaseConnection).Node
            If TypeDescriptor.GetAssociation(node.GetType, value) IsNot node Then TypeDescriptor.CreateAssociation(value, node)
            Return TypeDescriptor.GetProperties(node, attributes)
        End Function
    End Class

    '''<summary>
    ''' Editor to change Connections in Node and connection Elements
    '''</summary>
    Public Class ConnectionEditor
        Inherits UITypeEditor

        '''<summary>
        '''Constructor
        '''</summary>
        Public Sub New()

        End Sub

        '''<summary>
        ''' editorstyle	
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<returns>Modal</returns>
        Public Overrides Function GetEditStyle(context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
            ' Modal style makes the grid show a button that opens the dialog.
            Return UITypeEditorEditStyle.Modal
        End Function

        '''<summary>
        ''' edits value
        '''</summary>
        '''<param name="context">Format string that contains the format specifications.</param>
        '''<param name="provider">the call chain</param>
        '''<param name="value">value to be converted</param>
        '''<returns>selected element, or <code>value</code> if no editor service is available</returns>
        Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, provider As System.IServiceProvider, value As Object) As Object
            ' if succeeded the editValue returns with an Value<>Nothing
            Dim EditorService As System.Windows.Forms.Design.IWindowsFormsEditorService =
                CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)),
                              System.Windows.Forms.Design.IWindowsFormsEditorService)

            ' open Select-Dialog
            If EditorService Is Nothing Then
                ' Without an editor service the value is returned unchanged.
                Return value
            End If

            ' Element=Shader der Baseconnection in Shadern

            Using D As New NodeDialog("Shader",
                                    GetType(BaseNode),
                                    Nothing,
                                    DirectCast(context.Instance, BELSAZO.Map.BaseMap).InConnection.GetType())

                D.ShowDialog()
                Return D.ReturnElement
            End Using
        End Function
    End Class

    '''<summary>
    ''' Connections in Connections Collection
    '''</summary>
    Public Class ConnectionParameter

        ''' <summary> Location of the Pixel in world coordinates </summary>
        Public PointF2DValue As BELSAZO.PointF2D

        ''' <summary> Location of the voxel in world coordinates </summary>
        Public Point3DValue As BELSAZO.Point3D

    End Class 'ConnectionParameter

    '''<summary>
    ''' Property Descriptor to change a Connection in a ConnectionCollection	
    '''</summary>
    Public Class ConnectionPropertyDescriptor
        Inherits PropertyDescriptor
        Dim collection As BaseConnections = Nothing
        Dim index As Integer = -1

        '''<summary>
        ''' Constructor	
        '''</summary>
        '''<param name="coll">handle to BaseConnections collection</param>
        '''<param name="idx">index of Connection in collection</param>
        Public Sub New(coll As BaseConnections, idx As Integer)
            ' The name "#index" stays unique within one collection, and Name returns the same
            ' text.
            MyBase.New("#" & idx.ToString(), Nothing)
            collection = coll
            index = idx
        End Sub

        '''<summary>
        ''' Attributes from Connection parameters	
        '''</summary>
        Public Overrides ReadOnly Property Attributes As AttributeCollection
            Get
                Return New AttributeCollection(Nothing)
            End Get
        End Property

        '''<summary>
        '''Description from Connection	
        '''</summary>
        Public Overrides ReadOnly Property Description As String
            Get
                Dim p As BaseConnection = collection(index)
                Return "Type=" + p.GetType().ToString() + ",Name=" + p.Name + ",Key" + p.Key
            End Get
        End Property

        '''<summary>
        '''Key from connection	
        '''</summary>
        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return collection(index).Key
            End Get
        End Property

        '''<summary>
        ''' Name from connection	
        '''</summary>
        Public Overrides ReadOnly Property Name As String
            Get
                Return "#" + index.ToString()
            End Get
        End Property

        '''<summary>
        '''Reset reset m_Value desrciptor with default; NOT implemented	
        '''</summary>
        '''<param name="component">component collecton</param>
        Public Overrides Function CanResetValue(component As Object) As Boolean
            Return True
        End Function

        '''<summary>
        ''' owner type: the collection	
        '''</summary>
        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return collection.[GetType]()
            End Get
        End Property

        '''<summary>
        ''' get connection from collection with index	
        '''</summary>
        '''<param name="component">component collecton</param>
        Public Overrides Function GetValue(component As Object) As Object
            Return collection(index)
        End Function

        '''<summary>
        ''' is readonly?	
        '''</summary>
        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        '''<summary>
        ''' reset m_Value to default	
        '''</summary>
        '''<param name="component">component collecton</param>
        Public Overrides Sub ResetValue(component As Object)
        End Sub

        '''<summary>
        ''' gives property type of this connection - not the connection
        '''</summary>
        Public Overrides ReadOnly Property PropertyType As Type
            Get
                ' The concrete connection type is returned so the grid uses that type's converter
                ' and editor.
                Return collection(index).[GetType]()
            End Get
        End Property

        ''' <summary>
        ''' The connection object is edited in place through its own expandable properties, so
        ''' nothing is assigned here.
        ''' </summary>
        Public Overrides Sub SetValue(component As Object, value As Object)
            'Property gets/saves its own m_Value!!
        End Sub

        '''<summary>
        ''' Indicated, if m_Value have to be saved/loaded	
        '''</summary>
        '''<param name="component">component collecton</param>
        Public Overrides Function ShouldSerializeValue(component As Object) As Boolean
            Return True
        End Function
    End Class 'ConnectionPropertyDescriptor

End Namespace
