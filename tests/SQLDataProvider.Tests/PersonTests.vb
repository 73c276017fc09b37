Imports SQLDataProvider

''' <summary>
''' Persons and their addresses (seed 20-persons.sql) through DataProvider as the back end joins it.
''' </summary>
Public Class PersonTests

    ''' <summary>
    ''' A personid of 0 asks for every person. The bits of Personinfo choose which extra parts are
    ''' read: 16 for cards, 32 for contacts and 64 for references.
    ''' </summary>
    Private Shared Function Info(personid As Integer, bits As Integer) As Objects.PersonDto
        Return New Objects.PersonDto With {.personid = personid, .Personinfo = bits}
    End Function

    <Fact>
    Public Sub PersonsListsAllOrOnePersonAndNoneForAnIdThatIsNoPerson()
        SignIn()
        Dim all = Provider.Persons(Info(0, 0))
        Assert.Equal("Carl Diaz", all.Single(Function(p) p.id = 20002).Name)
        ' 20003 has no address row, so its Address stays Nothing while the person is still listed.
        Assert.Null(all.Single(Function(p) p.id = 20003).Address)
        Dim one = Provider.Persons(Info(20001, 0)).Single
        Assert.Equal("Anna Berg", one.Name)
        ' With bits 0 no cards are read, so Card stays Nothing rather than being an empty list.
        Assert.Null(one.Card)
        ' 100020 is a company. Even with all three bits (16 + 32 + 64 = 112) it yields an empty
        ' list, not Nothing.
        Assert.Empty(Provider.Persons(Info(100020, 112)))
    End Sub

    <Fact>
    Public Sub PersoninfoBitsReadCardsEmergencyContactsAndReferences()
        SignIn()
        ' Each bit fills only its own part; the parts that were not asked for stay Nothing.
        Dim cards = Provider.Persons(Info(20001, 16)).Single
        Assert.Equal({#1/15/2023#, #6/1/2024#}, cards.Card.Select(Function(c) c.Date))
        ' The items of both cards are flattened in card order and then item order.
        Assert.Equal({"Street:1 Old Road", "City:Leeds", "Street:9 New Street", "City:York"}, cards.Card.SelectMany(Function(c) c.Items).Select(Function(i) i.Item & ":" & i.Value))
        Assert.Null(cards.Contact)
        Dim contacts = Provider.Persons(Info(20001, 32)).Single
        Assert.Null(contacts.Card)
        Assert.Null(contacts.References)
        Dim bob = contacts.Contact.Single
        Assert.Equal({"Bob Berg", "Brother", "Emergency"}, {bob.Name, bob.Title, bob.Account.Name})
        Assert.Equal("0113 555 0101", bob.Cards.Single.Items.Single.Value)
        Dim ref = Provider.Persons(Info(20001, 64)).Single.References.Single
        Assert.Equal("Unknown", ref.Name)
        Assert.Null(ref.Title)
        Assert.Equal(#5/5/2022#, ref.Cards.Single.Date)
    End Sub

    <Fact>
    Public Sub CreatePersonStoresANewPersonThatPersonsLists()
        SignIn()
        Dim created = Provider.CreatePerson("Nora Quist")
        ' New ids start above the system ids, as NewIdsStartAboveTheSystemIdsAndFollowTheLastOne
        ' checks.
        Assert.True(created.id > 100000)
        Assert.Equal("Nora Quist", CStr(DataAccess.ReadData("SELECT [Value] FROM [ShortText] WHERE [Object] = " & created.id & " AND [Field] = 101")))
        Assert.Equal("Nora Quist", Provider.Persons(Info(created.id, 0)).Single.Name)
    End Sub

    <Fact>
    Public Sub AddressGivesTheNewestPersonalCard()
        SignIn()
        Assert.Equal("2024-06-01", XElement.Parse(Provider.Address(20001)).Attribute("date").Value)
        ' No address row, then an address without a Personal card: no address and no item.
        Assert.Null(Provider.Address(20003))
        Assert.Null(Provider.AddressItem(20003, "City"))
        ' The row is added only to memory, and Address reads it from there. The Delete in Finally,
        ' with Nothing as the value, removes it so other tests see 20003 without an address again.
        _data.Insert.Memory.Value(20003, 5162, "<AddressList><Person><Address type=""Emergency""><Cards/></Address></Person></AddressList>", "Xml")
        Try
            Assert.Null(Provider.Address(20003))
            Assert.Null(Provider.AddressItem(20003, "City"))
        Finally
            _data.Edit.Memory.Delete(20003, 5162, Nothing, "Xml")
        End Try
    End Sub

    <Fact>
    Public Sub AddressItemGivesTheValueOfAnItemTheCardHoldsElseNothing()
        SignIn()
        ' York comes from the newest card; Leeds, from the older card, is not used.
        Assert.Equal("York", Provider.AddressItem(20001, "City"))
        Assert.Null(Provider.AddressItem(20001, "Phone"))
    End Sub

    <Fact>
    Public Sub AddressListReadsCardsAndContactsOfOneOrTheGivenPersons()
        SignIn()
        ' With a personid and no list, that one person is read. With 0 and a list, the listed
        ' persons are read.
        Dim one = Provider.AddressList(20002, Nothing).Single
        Assert.Equal("4 Mill Lane", one.Card.Single.Items.Single.Value)
        Dim given = Provider.AddressList(0, New List(Of Objects.Person) From {New Objects.Person With {.id = 20001}}).Single
        Assert.Equal("Bob Berg", given.Contact.Single.Name)
        Assert.Equal("r1", given.References.Single.id)
    End Sub

End Class
