Imports System.CodeDom.Compiler
Imports System.Globalization
Imports System.Resources

<DebuggerNonUserCode>
<GeneratedCode("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")>
Friend NotInheritable Class ResourceAccessor
	Private Shared resourceMan As ResourceManager
	Private Shared resourceCulture As CultureInfo

	Friend Sub New()
	End Sub

	'''<summary>
	'''  Returns the cached ResourceManager instance used by this class.
	'''</summary>
	Friend Shared Function GetResourceManager() As ResourceManager
		If ReferenceEquals(resourceMan, Nothing) Then
			Dim temp As ResourceManager = New ResourceManager(StringResolver.Resolve(312282015), GetType(ResourceAccessor).Assembly)
			resourceMan = temp
		End If
		Return resourceMan
	End Function

	'''<summary>
	'''  Returns the culture used for resource lookups by this class.
	'''</summary>
	Friend Shared Function GetCulture() As CultureInfo
		Return resourceCulture
	End Function

	'''<summary>
	'''  Overrides the current thread's CurrentUICulture property for all
	'''  resource lookups using this strongly typed resource class.
	'''</summary>
	Friend Shared Sub SetCulture(value As CultureInfo)
		resourceCulture = value
	End Sub

	'''<summary>
	'''  Looks up a localized resource of type System.Drawing.Bitmap.
	'''</summary>
	Friend Shared Function GetImage() As Bitmap
		Dim obj As Object = GetResourceManager().GetObject(StringResolver.Resolve(312282002), resourceCulture)
		Return CType(obj, Bitmap)
	End Function
End Class
