' Stores and reads each person's address XML in the "Xml" table of the shared data set. Upload
' saves a whole XML file as one row keyed by object id and the address field. GetAddress reads
' that row back and returns the newest Personal card, and GetAddressItem reads one named element
' from that card. GetCards builds Person objects from Relation and Xml rows when none are passed
' in, then fills cards, emergency contacts and references according to bit flags in
' info.Personinfo, with GetContact handling both contact kinds.
Imports Objects
Imports System.Xml.Linq
Public Class _address
    Shared Sub Upload(file As String, id As Integer)
        Dim xml As XDocument = XDocument.Load(file)
        Dim saves As New List(Of SaveDto)
        ' The whole document is stored as text in a single row, so the reading methods re-parse it
        ' on every call.
        saves.Add(New SaveDto With {.[Object] = id, .Field = _data._structure.field.identif.address, .Value = xml.ToString, .Table = _data._structure.DataType.Xml})
        _data.Save(saves)
    End Sub
    Shared Function GetAddress(Personid As Integer)
        Dim addresses = _data.ds.Tables("Xml").Select("object=" & Personid & " and field = " & _data._structure.field.identif.address)
        ' SingleOrDefault throws if more than one row matches this object and field, so at most
        ' one address row per person is expected.
        Dim query = addresses.Select(Function(adr) adr("value")).SingleOrDefault
        If IsNothing(query) Then Return Nothing
        Dim xdoc As XDocument = Xml.Linq.XDocument.Parse(query)
        Dim addresslist As New Dictionary(Of Date, String)
        ' A missing AddressList or Person element makes Element return Nothing, and the loop then
        ' throws.
        For Each adr In xdoc.Element("AddressList").Element("Person").Elements
            If adr.Name = "Address" And adr.Attribute("type") = "Personal" Then
                For Each item In adr.Element("Cards").Elements
                    ' The date attribute is converted to Date as the key; a missing or unparseable
                    ' date fails, and Add throws if two Personal cards share a date.
                    addresslist.Add(item.Attribute("date"), item.ToString)
                Next
            End If
        Next
        ' Newest date wins. If the person has no Personal card, the address is Nothing.
        Return (From x In addresslist Order By x.Key Descending).FirstOrDefault.Value
    End Function
    Shared Function GetAddressItem(Personid As Integer, Item As String)
        Dim address = GetAddress(Personid)
        If IsNothing(address) Then Return Nothing
        Dim xdoc As XDocument = Xml.Linq.XDocument.Parse(address)
        ' The stored card string has Card as its root; only the first child named Item is used.
        Dim select_item = xdoc.Element("Card").Elements(Item).FirstOrDefault
        If Not IsNothing(select_item) Then
            Return select_item.Attribute("Value").Value
        Else
            Return Nothing
        End If
    End Function
    Shared Function GetCards(info As Object, Persons As List(Of Person)) As List(Of Person)
        'contact and address information
        If IsNothing(Persons) Then
            ' When info.personid is 0 or less, If yields Nothing, nothing is appended, and every
            ' person under the identity relation is selected.
            Dim family = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.identity & " and field=" & _data._structure.cluster.Identity.person & If(info.personid > 0, " and value=" & info.personid, Nothing))
            Dim address = _data.ds.Tables("Xml").Select("field = " & _data._structure.field.identif.address)
            ' This is an inner join, so persons without an address row are left out.
            Persons = (From r In family Join adr In address On r("value") Equals adr("object")
                       Select New Person With {.id = r("value"), .Address = adr("value")}).ToList
        End If
        For Each p In Persons
            ' The address is looked up again by id even when Persons was passed in, so the Address
            ' property is not used here.
            Dim personaladdress = _data.ds.Tables("Xml").Select("Object=" & p.id & "and field = " & _data._structure.field.identif.address)

            Dim query = personaladdress.Select(Function(adr) adr("value")).SingleOrDefault
            Dim cards As New List(Of Card)
            If Not IsNothing(query) Then
                Dim cardlist As New List(Of CardItem)
                Dim xdoc As XDocument = Xml.Linq.XDocument.Parse(query)
                Dim addresses = xdoc.Elements("AddressList").Elements("Person").Elements("Address")
                If Not IsNothing(addresses) Then
                    'card information
                    If (info.Personinfo And 16) Then
                        ' The trailing Elements returns the children of each Personal Address, and
                        ' Card elements are read beneath those. An Address without a type
                        ' attribute throws.
                        For Each adr In addresses.Where(Function(x As XElement) x.Attribute("type").Value = "Personal").Elements
                            For Each ite In adr.Elements("Card")
                                cardlist = New List(Of CardItem)
                                ' p.Card is set to the same list on every pass, so it ends up
                                ' holding all cards. A new cardlist gives each Card its own items.
                                p.Card = cards
                                cards.Add(New Card With {.id = p.id, .Date = ite.Attribute("date").Value, .Items = cardlist})
                                For Each it In ite.Elements
                                    cardlist.Add(New CardItem With {.id = it.Attribute("id"), .Item = it.Name.LocalName, .Value = it.Attribute("Value")})
                                Next
                            Next
                        Next
                    End If
                    'contact information
                    If (info.Personinfo And 32) Then p.Contact = GetContact(addresses, "Emergency", p)
                    If (info.Personinfo And 64) Then p.References = GetContact(addresses, "Reference", p)

                End If
            End If
        Next
        Return Persons
    End Function
    Shared Function GetContact(addresses As IEnumerable(Of XElement), contact As String, p As Objects.Person)
        Dim contacts As New List(Of Contact)
        ' A child is expanded only if it has a Contact element; in that case each of its children
        ' becomes a contact.
        For Each co In addresses.Where(Function(x As XElement) x.Attribute("type").Value = contact).Elements
            If Not IsNothing(co.Element("Contact")) Then
                For Each con In co.Elements
                    Dim cards As New List(Of Card)
                    ' A missing name becomes "Unknown" and a missing title becomes Nothing, but a
                    ' missing id throws. Account carries the contact kind passed in.
                    contacts.Add(New Contact With {.id = con.Attribute("id").Value, .Name = If(IsNothing(con.Attribute("name")), "Unknown", con.Attribute("name").Value), .Title = If(IsNothing(con.Attribute("title")), Nothing, con.Attribute("title").Value), .Account = New Identity With {.Name = contact}, .Cards = cards})
                    If Not IsNothing(con.Elements("Cards")) Then
                        For Each ca In con.Elements("Cards")
                            If Not IsNothing(ca.Element("Card")) Then
                                For Each ite In ca.Elements("Card")
                                    Dim items As New List(Of CardItem)
                                    ' Contact cards require both an id and a date attribute, while
                                    ' personal cards in GetCards read only the date.
                                    cards.Add(New Card With {.id = ite.Attribute("id").Value, .Date = ite.Attribute("date").Value, .Items = items})
                                    For Each i In ite.Elements
                                        items.Add(New CardItem With {.id = i.Attribute("id"), .Item = i.Name.LocalName, .Value = i.Attribute("Value")})
                                    Next
                                Next
                            End If
                        Next

                    End If
                Next
            End If
        Next
        Return contacts
    End Function
End Class
