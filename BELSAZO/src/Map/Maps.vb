' Holds the maps owned by a node, keyed by name. Add ties each map to this collection, its XML
' namespace and its aliases. Reading XML routes each child element to the map whose key or alias
' matches the element name. Writing lets each map write itself, in collection order.
Option Compare Text

Namespace Map
''' <summary>
''' Maps represents the Maps instance to this node.
''' A Map is instanciated in the Maps with this node as owner.
''' </summary>
Public NotInheritable Class Maps
    Inherits Element.BaseElements


    ''' <summary>
    ''' Add a new map
    ''' </summary>
    Overloads Function Add(ByRef objMap As BaseMap, _
                           ByVal ParentNameSpace As XML.NameSpace, _
                           Optional ByRef sKey As String = "", _
                           Optional ByVal v_Alias() As String = Nothing) As BaseMap

        Try

            ' An empty key becomes "Map"; sKey is ByRef, so the caller also sees the default.
            If sKey = "" Then
                sKey = "Map"
            End If

            objMap.ParentMaps = Me
            objMap.ParentNameSpace = ParentNameSpace
            objMap.Alias = v_Alias

            MyBase.Add(objMap, sKey)
            Return objMap

        Catch ex As System.Exception
            Throw New Exception.Exception(ex)

        End Try

    End Function

    Public Overrides Sub StandardWriterXML(ByVal writer As System.Xml.XmlWriter)

        For Each objNode As BaseMap In m_colElement
            objNode.WriteXml(writer)
        Next

    End Sub

    Public Overrides Sub GetClasses(ByVal v_colClass As Collection)

        For Each objMap As BaseMap In m_colElement
            objMap.GetClasses(v_colClass)
        Next

    End Sub

    Public Overrides Sub StandardReadXML(ByVal reader As System.Xml.XmlReader)

        Try

            ' The first Read lands on the enclosing element, so the loop begins with its children.
            reader.Read()

            Do While reader.Read()

                If reader.NodeType = System.Xml.XmlNodeType.Element Then

                    Dim sName As String = reader.LocalName

                    Dim bAlias As Boolean = False
                    Dim save_key As String = ""
                    Dim objMap As BaseMap = Nothing

                    Try
                        ' Lookup by key. A failed lookup falls through to a search of the aliases,
                        ' and an element matching neither is skipped.
                        objMap = m_colElement(sName)
                    Catch ex As System.Exception

                        For Each map As BaseMap In m_colElement
                            If map.Alias IsNot Nothing AndAlso map.Alias.Contains(sName) Then
                                objMap = map
                                bAlias = True
                                Exit For
                            End If
                        Next

                    End Try

                    If Not objMap Is Nothing Then

                        If Not bAlias Then

                            objMap.ReadXml(reader.ReadSubtree)

                        Else

                            ' The key is set to the element name only while the map reads, then
                            ' restored, so the map keeps its stored key.
                            save_key = objMap.Key

                            objMap.SetKey(sName)
                            objMap.ReadXml(reader.ReadSubtree)
                            objMap.SetKey(save_key)


                        End If

                    End If

                End If
            Loop

            reader.Close()

        Catch ex As System.Exception
            Throw ex
        End Try

    End Sub

End Class
End Namespace
