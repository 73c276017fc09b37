Imports System.Xml.Serialization
Imports Objects

Partial Public Class _person

	''' <summary>
	''' Shared, so every instance and partial part uses this one document.
	''' </summary>
	Private Shared xdoc As XDocument = New XDocument

End Class
