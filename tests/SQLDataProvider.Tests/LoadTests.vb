Imports SQLDataProvider

''' <summary>
''' Loading and caching, the system structure and object data, through DataProvider as the back
''' end joins it.
''' </summary>
Public Class LoadTests

    <Fact>
    Public Sub GetDBLoadsEveryLicenseTableAndCachesTheNames()
        Dim user = SignIn()
        ' GetDB gives the DataSet of the user's license, one table per value type.
        Dim data = Provider.GetDB(user)
        For Each table In {"Relation", "ShortText", "LongText", "Integer", "Decimal", "Date", "Time", "Xml"}
            Assert.True(data.Tables.Contains(table), table)
        Next
        ' The value column is typed by table: integer ids in Relation, dates in Date.
        Assert.Equal(GetType(Integer), data.Tables("Relation").Columns("value").DataType)
        Assert.Equal(GetType(Date), data.Tables("Date").Columns("value").DataType)
        ' Names are also cached in Redis, in the hash "<license>:Names", keyed by object id as a
        ' string.
        Assert.Equal("Acme Ltd", _data.RedisDb.HashGet(user.License & ":Names", "100020").ToString)
        Assert.True(Provider.IsServerAlive())
        ' A user of a second license gets that license's tables, and the first user its own again.
        Dim token As String = Provider.Login(New Objects.LicenseDto With {.Guid = "second", .License = New Objects.License With {
            .Server = Server, .DataBase = "Payroll", .Password = _data.GetClaimValue(user.Token, "Password"), .Guid = "SECOND"}})
        Dim second = Provider.GetDB(Provider.User(New Objects.UserDto With {.Token = token, .Language = English}))
        Assert.NotSame(data, second)
        ' cds holds one DataSet per license Guid, and the second user's set is the one stored
        ' under SECOND.
        Assert.Same(_data.cds("SECOND"), second)
        ' The first user gets the very same cached object back, not a reload.
        Assert.Same(data, Provider.GetDB(user))
    End Sub

    <Fact>
    Public Sub RefreshReadsTheDatabaseAgain()
        Dim user = SignIn()
        Dim before = _data.ds
        Provider.Refresh()
        ' Refresh builds a new DataSet; it has the same rows because the database is unchanged.
        Assert.NotSame(before, _data.ds)
        Assert.Equal(before.Tables("ShortText").Rows.Count, _data.ds.Tables("ShortText").Rows.Count)
        Provider.PopulateMemory(user)
        ' PopulateMemory points ds back at the license's cached set.
        Assert.Same(_data.cds(user.License), _data.ds)
        Provider.PopulateMemory(New Objects.User With {.License = "NO-SUCH-LICENSE"})
        ' An unknown license leaves ds empty, with no tables.
        Assert.Equal(0, _data.ds.Tables.Count)
        ' Restores the user's data for the tests that follow.
        Provider.PopulateMemory(user)
    End Sub

    <Fact>
    Public Sub RedisConnectGivesALiveDatabase()
        SignIn()
        Dim db = Provider.RedisConnect()
        Assert.NotNull(db.Ping())
    End Sub

    <Fact>
    Public Sub StructureNamesEveryPath()
        SignIn()
        Dim s = Provider.GetStructure()
        ' GetStructure exposes the structure as dotted paths ending in ids.
        Assert.Equal(101, CInt(s.field.identif.name))
        Assert.Equal(5013, CInt(s.cluster.identity.employee))
        Dim xml = XDocument.Parse(Provider.SyStructure())
        Assert.Equal("5213", xml.Root.Element("MenuElements").Element("CntxtMenuElements").Element("CntxMenuSeparator").Attribute("id").Value)
        Assert.NotNull(xml.Root.Element("SideBarComponents").Element("CntxMenu"))
        ' The Field object's own Name child is not a row of the structure: it sits above the cluster.
        Assert.Single(xml.Descendants("Name"))
        ' The first map gives each parent its own children.
        Dim first = _system.MyStructure()
        Assert.Equal(101, CInt(first.Field.Name))
        Assert.Equal(5300, CInt(first.Element.Cluster))
        ' The first map keeps each parent's children apart: Element holds Cluster but not Name.
        Assert.False(CType(first.Element, IDictionary(Of String, Object)).ContainsKey("Name"))
    End Sub

    <Fact>
    Public Sub SetLanguageStoresTheLanguageOfAKnownKey()
        Dim user = SignIn()
        Assert.Equal("51", Provider.SetLanguage("Deutsch"))
        ' SetLanguage returns the language id as a string and also stores it on the signed-in
        ' user.
        Assert.Equal(51, user.Language)
        Assert.Equal("Verwaltung", Provider.GetName(10001))
        ' An unknown language gives Nothing.
        Assert.Null(Provider.SetLanguage("Klingon"))
        ' Setting English again keeps later tests in English.
        Assert.Equal("50", Provider.SetLanguage("English"))
    End Sub

    <Fact>
    Public Sub FullDataFollowsRelationsAndGetElementDataFindsTheSubModules()
        SignIn()
        Dim data = Provider.FullData(100040)
        Dim role = data(100040)
        ' FullData maps object id to fields. Field 101 is the name, and field 5161 nests the
        ' related object's names by language.
        Assert.Equal("Payroll officer", CStr(role(101)))
        Assert.Equal("Administration", CStr(role(5161)(10001)(English)))
        Assert.Equal("Timesheets", CStr(role(22)(100042)(101)))
        ' GetElementData finds the sub-objects whose field 5161 points to 10001: 100041 and
        ' 100042.
        Dim modules = Provider.GetElementData(data, 5161, 10001)
        Assert.Equal(New Integer() {100041, 100042}, CType(modules, IDictionary).Keys.Cast(Of Integer).ToArray)
        Assert.Equal("Acme Ltd", Provider.GetName(100020))
        ' A name and a label in the user's language: the label.
        Assert.Equal("Delete record", Provider.GetName(90413))
        ' An unknown id is named "-".
        Assert.Equal("-", Provider.GetName(99999))
    End Sub

    <Fact>
    Public Sub GetElementDataKeepsAHitThatANestedObjectAfterItDoesNotHold()
        SignIn()
        ' An object with a role (field.identif.company) and after it a person (field.identif.address).
        Dim data As New Dictionary(Of Integer, Object) From {{1, New Dictionary(Of Integer, Object) From {
            {5163, Provider.FullData(100040)}, {5162, Provider.FullData(20001)}}}}
        Dim modules = Provider.GetElementData(data, 5161, 10001)
        ' The person object that follows the role does not clear the modules found under the role.
        Assert.Equal(New Integer() {100041, 100042}, CType(modules, IDictionary).Keys.Cast(Of Integer).ToArray)
    End Sub

End Class
