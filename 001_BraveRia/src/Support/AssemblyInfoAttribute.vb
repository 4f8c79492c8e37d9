' Attribute type whose constructor accepts a string but stores nothing.
Namespace Support
	Friend Class AssemblyInfoAttribute
		Inherits Attribute

		Public Sub New(str As String)
		End Sub
	End Class
End Namespace
