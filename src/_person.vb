Imports System.Xml.Serialization
Imports Objects

Partial Public Class _person

	''' <summary>
	''' Shared, so every instance and partial part uses this one document.
	''' </summary>
	Private Shared xdoc As XDocument = New XDocument

	''' <summary>
	''' Persons are registered as (structure.identity, cluster.identity.person, id) with a name row.
	''' A personid above zero reads only that person; the Personinfo bits go to GetCards.
	''' </summary>
	Public Shared Function GetAll(ByVal info As Object) As List(Of Person)
		Dim persons = (From r In _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.identity & " and field=" & _data._structure.cluster.Identity.person & If(info.personid > 0, " and value=" & info.personid, Nothing))
					   Join n In _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name) On r("value") Equals n("object")
					   Group Join adr In _data.ds.Tables("Xml").Select("field = " & _data._structure.field.identif.address) On r("value") Equals adr("object") Into ga = Group
					   From gad In ga.DefaultIfEmpty
					   Select New Person With {.id = r("value"), .Name = n("value"), .Address = If(IsNothing(gad), Nothing, gad("value"))}).ToList
		Return _address.GetCards(info, persons)
	End Function

	''' <summary>
	''' Registers a new person under a new id, with its name, through the insert path.
	''' </summary>
	Public Shared Function Create(ByVal Name As String) As Person
		Dim id As Integer = _data.Insert.NewObject
		_data.Insert.Relation(_data._structure.Structure.identity, _data._structure.cluster.Identity.person, id)
		_data.Save(New List(Of SaveDto) From {New SaveDto With {.Object = id, .Field = _data._structure.field.identif.name, .Value = Name}})
		Return New Person With {.id = id, .Name = Name}
	End Function

	''' <summary>
	''' One row per person id, with that person in Leafs.
	''' </summary>
	Public Shared Function AsTable(ByVal info As Object) As DataTable
		Return (From p In GetAll(info) Group By key = p.id Into c = Group Select key, Leafs = c.ToList).CopyToDataTable
	End Function

End Class
