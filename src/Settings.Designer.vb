<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0")>
Friend NotInheritable Class Settings
	Inherits Global.System.Configuration.ApplicationSettingsBase

	Public Sub New()
	End Sub

	Private Shared defaultInstance As Settings = CType(Global.System.Configuration.SettingsBase.Synchronized(New Settings()), Settings)

	Public Shared ReadOnly Property [Default]() As Settings
		Get
			Return defaultInstance
		End Get
	End Property
End Class
