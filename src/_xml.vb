' Loads an XML file from disk and saves its whole text as one value for the given object and
' field, tagged with the XML data type, through _data.Save.
Imports System.IO
Imports System.Xml.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Generic
Imports Objects



Public Class _xml

    Public Shared Sub Upload(objectid As Integer, field As Integer, file As String)
        Dim xml As System.Xml.Linq.XDocument = System.Xml.Linq.XDocument.Load(file)
        Dim saves As New List(Of SaveDto)
        saves.Add(New SaveDto With {.[Object] = objectid, .Field = field, .Value = xml.ToString, .Table = _data._structure.DataType.Xml})
        _data.Save(saves)

    End Sub
End Class
