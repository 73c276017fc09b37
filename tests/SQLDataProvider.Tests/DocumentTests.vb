Imports SQLDataProvider

''' <summary>
''' Documents and disciplinary records of seed 40-documents.sql, through DataProvider.
''' </summary>
Public Class DocumentTests
    ''' <summary>
    ''' Collection id of the three seeded correspondence documents. Ids and the header test filter
    ''' by it.
    ''' </summary>
    Private Const Correspondence As Integer = 40000

    ''' <summary>
    ''' Sets Collection on the caller's dto, then sorts the ids so results compare regardless of the
    ''' provider's order.
    ''' </summary>
    Private Shared Function Ids(info As Objects.DocumentDto) As Integer()
        info.Collection = Correspondence
        Return CType(Provider.Document(info), List(Of Objects.Document)).Select(Function(d) d.id).OrderBy(Function(i) i).ToArray
    End Function

    <Fact>
    Public Sub DocumentHeadersCarryTheirFieldsAndDetailsOnlyWithBit2()
        SignIn()
        ' info 1 asks for headers only.
        Dim docs As List(Of Objects.Document) = Provider.Document(New Objects.DocumentDto With {.info = 1, .Collection = Correspondence})
        Assert.Equal(3, docs.Count)
        Dim offer = docs.Single(Function(d) d.id = 40001)
        Assert.Equal({"Offer letter", "Letter", "Jane Roe", "Acme Ltd", "Job offer"}, {offer.Name, offer.Account.Name, offer.Recipient.Name, offer.Sender.Name, offer.Subject})
        Assert.Equal(#1/15/2024#, offer.Date)
        Assert.StartsWith("We are pleased", offer.Text)
        ' Details are read only when info has bit 2, which 1 lacks.
        Assert.Null(offer.Details)
        ' The memo has no subject and no text but is still listed.
        Dim memo = docs.Single(Function(d) d.id = 40003)
        Assert.Null(memo.Subject)
        Assert.Null(memo.Text)

        ' info 3 adds details; the id alone finds the document, without a collection.
        offer = CType(Provider.Document(New Objects.DocumentDto With {.info = 3, .id = 40001}), List(Of Objects.Document)).Single
        Assert.Equal({5113, 5152, 5181}, offer.Details.Select(Function(x) x.Field).OrderBy(Function(f) f).ToArray)
        ' Detail values keep their type: this one is a decimal, field 5113 a date.
        Assert.Equal(2500.5D, CDec(offer.Details.Single(Function(x) x.Field = 5181).Value))
        Assert.Equal(#2/1/2024#, CDate(offer.Details.Single(Function(x) x.Field = 5113).Value))
    End Sub

    <Fact>
    Public Sub DocumentFiltersAndAccountIncludeExclude()
        SignIn()
        ' The Recipient filter keeps 40002 and 40003.
        Assert.Equal({40002, 40003}, Ids(New Objects.DocumentDto With {.info = 1, .Recipient = 40021}))
        Assert.Equal({40003}, Ids(New Objects.DocumentDto With {.info = 1, .Sender = 100021}))
        ' A minus sign excludes an account: keep 14001 and drop 14002, giving 40001 and 40003.
        Assert.Equal({40001, 40003}, Ids(New Objects.DocumentDto With {.info = 1, .Account = "14001,-14002"}))
        ' An exclusion alone keeps everything else in the collection, here 40002.
        Assert.Equal({40002}, Ids(New Objects.DocumentDto With {.info = 1, .Account = "-14001"}))
        ' A collection that does not hold the id gives an empty list, not Nothing.
        Assert.Empty(CType(Provider.Document(New Objects.DocumentDto With {.info = 1, .Collection = 5021, .id = 40001}), List(Of Objects.Document)))
        ' Without bit 1 there is no result at all.
        Assert.Null(Provider.Document(New Objects.DocumentDto With {.info = 2, .Collection = Correspondence}))
        ' A Nothing dto also gives Nothing.
        Assert.Null(Provider.Document(Nothing))
    End Sub

    <Fact>
    Public Sub DisciplinaryGivesTheDossiersOfTheAccountsNewestFirst()
        SignIn()
        Dim records As List(Of Objects.Dossier) = Provider.Disciplinary(New Objects.DocumentDto With {.info = 1, .Account = "14010,14011"})
        ' The dossier of the later date (40042) comes before 40041, whose date is 10 March 2024.
        Assert.Equal({40042, 40041}, records.Select(Function(r) r.id).ToArray)
        Assert.Equal({"Suspension", "Warning"}, records.Select(Function(r) r.Account.Name).ToArray)
        Assert.Equal(#3/10/2024#, records(1).Date)
        ' A note follows the document's name; without a note the document's account is named.
        Assert.Equal("Written warning - Late arrivals", records(1).Note)
        Assert.Equal("Memo - Letter", records(0).Note)
        ' The warning's document is 40002, the one whose name heads its note.
        Assert.Equal(40002, records(1).Document.id)
        ' With no filter, every dossier and no documents.
        Dim all = _dossier.GetAll(Nothing)
        Assert.Contains(40041, all.Select(Function(d) d.id))
        ' GetAll(Nothing) leaves Document empty on every dossier.
        Assert.All(all, Sub(d) Assert.Null(d.Document))
    End Sub
End Class
