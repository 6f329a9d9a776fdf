' These types provide property-grid support for BaseRenderEngine. RenderEngineConverter shows an
' engine as its Name, or "(none)" for Nothing, and turns anything that is not a render engine into
' a new RayTracing engine. RenderEngineEditor opens a modal ElementDialog limited to libraries and
' returns the chosen engine. It keeps the current value when nothing is chosen or no editor
' service is available.
Namespace Engine.Render

  Friend Class RenderEngineConverter
    Inherits System.ComponentModel.ExpandableObjectConverter

    ''' <summary>
    ''' A Nothing value gives "(none)" whatever the destination type. Only string conversion of a
    ''' render engine uses its Name; every other case goes to the base converter.
    ''' </summary>
    Public Overrides Function ConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
      If value IsNot Nothing Then
        If destinationType Is GetType(String) AndAlso TypeOf (value) Is BaseRenderEngine Then
          Return CType(value, BaseRenderEngine).Name
        Else
          Return MyBase.ConvertTo(context, culture, value, destinationType)
        End If
      Else
        Return "(none)"
      End If
    End Function

    ''' <summary>
    ''' Only a BaseRenderEngine input is returned as it is. Any other value, a typed string included,
    ''' becomes a new RayTracing engine.
    ''' </summary>
    Public Overrides Function ConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
      If value IsNot Nothing Then
        If TypeOf (value) Is BaseRenderEngine Then
          Return CType(value, BaseRenderEngine)
        Else
          Return New RayTracing
        End If
      Else
        Return New RayTracing
      End If
    End Function

    ''' <summary>
    ''' Accepting every source type lets the grid pass typed text to ConvertFrom.
    ''' </summary>
    Public Overrides Function CanConvertFrom(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal sourceType As System.Type) As Boolean
      Return True
    End Function

    ''' <summary>
    ''' This accepts every destination type; the actual conversion in ConvertTo falls back to the
    ''' base for anything but string.
    ''' </summary>
    Public Overrides Function CanConvertTo(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
      Return True
    End Function

  End Class

  Public Class RenderEngineEditor
    Inherits System.Drawing.Design.UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
      ' Modal style gives the property grid an ellipsis button that calls EditValue.
      Return System.Drawing.Design.UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
      ' access the property browser's UI display service, 
      Dim editorService As System.Windows.Forms.Design.IWindowsFormsEditorService = CType(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

      ' The editor service is only checked for presence; the dialog is shown through its own
      ' ShowDialog. When there is no service, the value is returned unchanged.
      If editorService IsNot Nothing Then
        ' The Using block disposes the dialog after ReturnElement is read, including when Return
        ' leaves the block early.
        Using ElemDial As New ElementDialog("Render Engine", GetType(BaseRenderEngine), GetType(BaseRenderEngine), Nothing, False, ElementDialog.DialogType.OnlyLibraries, Nothing)
          ElemDial.ShowDialog()

          ' A dialog closed without a selection leaves ReturnElement as Nothing, so the current
          ' value is kept.
          If ElemDial.ReturnElement IsNot Nothing Then
            Return CType(ElemDial.ReturnElement, BaseRenderEngine)
          Else
            Return value
          End If
        End Using
      Else
        Return value
      End If
    End Function

  End Class

End Namespace
