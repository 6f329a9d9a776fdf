' Adds property-grid support for preset objects. A type marks one enum property with
' PresetsEnumAttribute; the converter shows that enum's name, or the object's own text when the
' name is CUSTOM. The editor lists the other enum names in a drop-down. Picking one calls
' GetPresetsByEnum, whose result replaces the edited value. Option Compare Text makes string
' comparisons here case-insensitive.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace Properties
Public Class Presets
    Interface iPresets
        ''' <summary>
        ''' Implementers return the object holding the standard values for the given enum member.
        ''' </summary>
        Function GetPresetsByEnum(ByVal v_EnumValue As Object) As Object
        Shadows Function ToString() As String
        '       ------------------------------------------------------------------------------------------------------
        '       Se estendendo, scrivere nella classe getpresetsbyenum il codice per assegnare i valori standard
        '       ------------------------------------------------------------------------------------------------------
    End Interface
    Public Class PresetsConverter
        Inherits ExpandableObjectConverter

        ''' <summary>
        ''' Returns display text for any non-null value, whatever destinationType is asked for.
        ''' </summary>
        Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As System.Type) As Object
            If value Is Nothing Then Return MyBase.ConvertTo(context, culture, value, destinationType)
            Dim myEnum As [Enum] = Presets.PresetsEditor.GetEnumType(value)
            If myEnum.ToString.ToUpper = "CUSTOM" Then
                Return CType(value, Presets.iPresets).ToString
            Else
                Return myEnum.ToString
            End If
        End Function

        Public Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As System.Type) As Boolean
            Return False
        End Function
    End Class
    Public Class PresetsEditor
        Inherits UITypeEditor
        Private edSvc As IWindowsFormsEditorService

        Public Overloads Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.DropDown
        End Function

        ''' <summary>
        ''' Returns the value unchanged when it is Nothing or has no marked enum property.
        ''' </summary>
        Public Overloads Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            edSvc = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            If value Is Nothing Then
                Return value
            End If

            Dim lst As New ListBox
            lst.IntegralHeight = True

            Dim myEnum As [Enum] = GetEnumType(value)
            If myEnum Is Nothing Then Return value
            Dim myType As Type = myEnum.GetType

            Dim enumvalues As String() = [Enum].GetNames(myType)

            ' Sizes the list to show every name, capped at 200 pixels; 12 names with ItemHeight 13
            ' need 156 pixels. A zero ItemHeight falls back to 200.
            If lst.ItemHeight > 0 Then
                If (lst.Height / lst.ItemHeight) < enumvalues.Count Then
                    Dim myheight As Integer = enumvalues.Count * lst.ItemHeight
                    If myheight > 200 Then myheight = 200
                    lst.Height = myheight
                End If
            Else
                lst.Height = 200
            End If

            For Each s As String In enumvalues
                ' CUSTOM is never offered as a choice; the converter only displays it.
                If s.ToUpper <> "CUSTOM" Then lst.Items.Add(s)
            Next

            ' Selected before the handler is attached, so this initial selection does not close
            ' the drop-down.
            lst.SelectedItem = myEnum.ToString()
            AddHandler lst.SelectedIndexChanged, AddressOf handleSelection
            ' Blocks until the drop-down closes; the handler closes it on the first selection
            ' change, so one click picks a value.
            edSvc.DropDownControl(lst)
            If lst.SelectedItem IsNot Nothing Then
                ' Closing without a click keeps the preselected current name, so GetPresetsByEnum
                ' runs with the unchanged member. If the current name is CUSTOM, nothing is
                ' selected and the value is returned as is.
                value = CType(value, Presets.iPresets).GetPresetsByEnum([Enum].Parse(myType, lst.SelectedItem))
            End If
            Return value
        End Function

        Private Sub handleSelection(ByVal sender As Object, ByVal e As EventArgs)
            If edSvc IsNot Nothing Then
                edSvc.CloseDropDown()
            End If
        End Sub
        ''' <summary>
        ''' Returns the value of the first enum property whose attribute type is exactly
        ''' PresetsEnumAttribute, so subclasses of the attribute do not match. Returns Nothing when
        ''' there is none.
        ''' </summary>
        Friend Shared Function GetEnumType(ByVal value As Object) As [Enum]
            Dim properties As PropertyDescriptorCollection = TypeDescriptor.GetProperties(value)
            For Each prop As PropertyDescriptor In properties
                If prop.PropertyType.IsEnum Then
                    For Each attrib As Attribute In prop.Attributes
                        If attrib.GetType.Equals(GetType(PresetsEnumAttribute)) Then
                            Return CType(prop.GetValue(value), [Enum])
                        End If
                    Next
                End If
            Next
            Return Nothing
        End Function

    End Class
End Class


''' <summary>
''' Marker attribute with no data; only its presence on an enum property is checked.
''' </summary>
Public Class PresetsEnumAttribute
    Inherits Attribute

    Public Sub New()
        MyBase.New()
    End Sub
End Class

End Namespace
