' Customizes the collection editor named in BaseInstances' Editor attribute. The first dialog is
' labeled Instances, restricted to BaseInstance and created with v_AddItSelf False. Nested dialogs
' pass their own arguments through, always with FirstCalling False.
Namespace Instance
    Public Class BaseInstancesEditor : Inherits Element.BaseElementsEditor
        Public Overrides Function GetDialog(ByVal objElements As Element.BaseElements, ByVal v_LabelDialog As String, ByVal v_BaseType As System.Type, ByVal v_Type As System.Type, ByVal v_AddItSelf As Boolean, ByVal FirstCalling As Boolean, ByVal v_ActualElement As Element.BaseElement) As ElementDialog
            If FirstCalling = True Then
                Return MyBase.GetDialog(objElements, "Instances", GetType(Instance.BaseInstance), GetType(Instance.BaseInstance), False, False, v_ActualElement)
            Else
                Return MyBase.GetDialog(objElements, v_LabelDialog, v_BaseType, v_Type, v_AddItSelf, False, v_ActualElement)
            End If
        End Function 'GetDialog
        ''' <summary>
        ''' Items added under a selected instance go into that instance's Children; other elements
        ''' use the base choice.
        ''' </summary>
        Public Overrides Function GetCollectionToAdd(ByVal objElement As Element.BaseElement) As Element.BaseElements
            If TypeOf objElement Is BELSAZO.Instance.BaseInstance Then
                Dim objInstance As BELSAZO.Instance.BaseInstance
                objInstance = objElement
                Return objInstance.Children
            Else : Return MyBase.GetCollectionToAdd(objElement)
            End If
        End Function
        ''' <summary>
        ''' A Scene returns itself, and another instance returns the Parent of its parent
        ''' collection. Anything else, including an instance with no parent collection, gives
        ''' Nothing.
        ''' </summary>
        Protected Function GetScene(ByVal objElement As Element.BaseElement) As Scene
            If TypeOf objElement Is BELSAZO.Instance.BaseInstance Then
                Dim objInstance As BELSAZO.Instance.BaseInstance
                objInstance = objElement

                If TypeOf objInstance Is Scene Then
                    Return objInstance
                Else
                    Dim objElements As Element.BaseElements
                    objElements = objInstance.Parent

                    If objElements Is Nothing = False Then
                        If Not objElements.Parent Is Nothing Then
                            Return objElements.Parent
                        End If
                    End If

                    Return Nothing
                End If
            Else : Return Nothing
            End If
        End Function
    End Class
End Namespace
