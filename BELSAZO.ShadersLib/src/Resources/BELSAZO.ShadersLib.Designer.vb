Namespace Resources

	<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
	 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
	Public Class Schemas

		Private Shared resourceMan As Global.System.Resources.ResourceManager

		Private Shared resourceCulture As Global.System.Globalization.CultureInfo

		Friend Sub New()
			MyBase.New()
		End Sub

		<Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
		Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
			Get
				If Object.ReferenceEquals(resourceMan, Nothing) Then
					resourceMan = New Global.System.Resources.ResourceManager("BELSAZO.ShadersLib.Schemas", GetType(Schemas).Assembly)
				End If
				Return resourceMan
			End Get
		End Property
	End Class

End Namespace
