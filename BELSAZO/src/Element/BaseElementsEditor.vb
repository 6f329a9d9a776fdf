Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace Element
    Public Class BaseElementsEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' Modal style gives the grid's "..." button, which opens the dialog in EditValue.
        ''' </summary>
        Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, _
                                            provider As System.IServiceProvider, _
                                            value As Object) As Object


            Dim svc As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            If Not svc Is Nothing Then

                ' context.Instance, the object whose property is being edited, must be a
                ' BaseElement; it becomes the dialog's current element.
                Dim objActualElement As BaseElement = context.Instance
                Dim objDialog As ElementDialog = GetDialog(Nothing, "Elements", GetType(BaseElement), GetType(BaseElement), False, True, objActualElement)
                ' The dialog result is ignored; only ReturnElement decides whether anything is
                ' added.
                objDialog.ShowDialog()
                Dim objRet As BaseElement = objDialog.ReturnElement
                objDialog.Dispose()
                If Not objRet Is Nothing Then

                    Dim objExisting As BaseElements = GetCollectionToAdd(objActualElement)
                    ' An empty key makes Add use "Element" with the next free number.
                    objExisting.Add(objRet, "")

                End If

                ' The collection changes in place, so the same value is returned and the grid
                ' keeps its reference.
                Return value

            End If

            ' Without the editor service no dialog is shown and the value comes back unchanged.
            Return value
        End Function

        ''' <summary>GetDialog permits to be surcharge by developper, to add a personnal dialog.</summary>
        ''' <param name="objElements"></param>
        ''' <param name="v_LabelDialog"></param>
        ''' <param name="v_BaseType"></param>
        ''' <param name="v_Type"></param>
        ''' <param name="v_AddItSelf"></param>
        ''' <param name="FirstCalling"></param>
        ''' <param name="v_ActualElement"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetDialog(objElements As BaseElements, v_LabelDialog As String, v_BaseType As Type, v_Type As Type, v_AddItSelf As Boolean, FirstCalling As Boolean, v_ActualElement As BaseElement) As ElementDialog

            Return New ElementDialog(v_LabelDialog, v_BaseType, v_Type, objElements, v_AddItSelf, ElementDialog.DialogType.Full, v_ActualElement)

        End Function

        ''' <summary>GetCollectionToAdd permits to be surcharge by developper, to redirect the new element in an appropriate property in Parent class. Returned object must be a BaseElements.</summary>
        ''' <param name="objElement"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function GetCollectionToAdd(ByVal objElement As BaseElement) As BaseElements

            Return objElement.Parent

        End Function

    End Class

End Namespace
