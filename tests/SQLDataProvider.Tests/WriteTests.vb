Imports SQLDataProvider

''' <summary>
''' Saving, changing and deleting data: each write is read back from memory, from the Redis copy and,
''' after Refresh, from the stand-in's database. Every test writes to new objects and deletes them.
''' </summary>
Public Class WriteTests
    ' Holds the relations (field.identif.document) that reserve the new ids, so NewObject moves on.
    Private Const Owner As Integer = 60000

    ''' <summary>
    ''' NewObject gives the next free id. Saving a unique relation from Owner's field 5164 to that
    ''' id marks it as taken, so the next NewObject call returns another id.
    ''' </summary>
    Private Shared Function NewId() As Integer
        SignIn()
        Dim id = CInt(_data.Insert.NewObject())
        Provider.Save(New List(Of Objects.SaveDto) From {Dto(Owner, 5164, id, True)})
        Return id
    End Function

    Private Shared Function Dto(o As Integer, f As Integer, v As Object, Optional unique As Boolean = False) As Objects.SaveDto
        Return New Objects.SaveDto With {.Object = o, .Field = f, .Value = v, .Unique = unique}
    End Function

    ''' <summary>
    ''' Reads the in-memory DataSet; after Refresh that holds the database's rows. An f of 0 matches
    ''' any field.
    ''' </summary>
    Private Shared Function Rows(table As String, o As Integer, Optional f As Integer = 0) As Object()
        Return _data.ds.Tables(table).Select("object=" & o & If(f = 0, "", " and field=" & f)).Select(Function(r) r("value")).ToArray
    End Function

    Private Shared Function InRedis(table As String, o As Integer, f As Integer) As Boolean
        ' The trailing comma stops a prefix match: for field 514, "Field":514, does not match
        ' inside "Field":5142,.
        Return _data.RedisDb.StringGet(_data.User.License & ":" & table).ToString.Contains($"{{""Object"":{o},""Field"":{f},")
    End Function

    ''' <summary>
    ''' Removes the object from the database first and then from memory.
    ''' </summary>
    Private Shared Sub Drop(id As Integer)
        _data.Edit.DeleteFromDB(id)
        _data.Edit.Memory.Delete(id)
    End Sub

    <Fact>
    Public Sub SaveWritesValueFieldsAndUniqueRelations()
        Dim id = NewId()
        Provider.Save(New List(Of Objects.SaveDto) From {Dto(id, 101, $"Ann {id}"), Dto(id, 5142, 1234.5D), Dto(id, 5111, "2024-03-20"), Dto(id, 5161, 10001, True), Dto(0, 5122, "zero")})
        ' Saving a field again changes its one row; CreateObject returns what Save returns.
        Assert.Equal("ok", CStr(Provider.CreateObject(Dto(id, 101, $"Anna {id}"))))
        Assert.Equal($"Anna {id}", Provider.GetName(id))
        Assert.True(InRedis("Decimal", id, 5142) And InRedis("Relation", id, 5161))
        Assert.Equal("Invalid Field type", CStr(Provider.CreateObject(Dto(id, 5106, "x"))))
        Provider.Refresh()
        Assert.Equal($"Anna {id}", CStr(Rows("ShortText", id).Single))
        Assert.Equal(1234.5D, CDec(Rows("Decimal", id).Single))
        Assert.Equal(#3/20/2024#, CDate(Rows("Date", id).Single))
        Assert.Equal(10001, CInt(Rows("Relation", id, 5161).Single))
        Assert.Empty(Rows("ShortText", 0))
        Drop(id)
    End Sub

    <Fact>
    Public Sub SaveManyWritesSeveralTablesAndSkipsRowsAlreadyPresent()
        Dim id = NewId()
        Provider.Save(New List(Of Objects.SaveDto) From {Dto(id, 101, $"Old {id}")})
        Provider.SaveMany(New List(Of Objects.SaveDto) From {Dto(id, 101, "New"), Dto(id, 5122, "O'Brien's"), Dto(id, 5181, 2.5D), Dto(id, 5161, 10001), Dto(0, 5122, "zero")})
        ' SaveMany skips field 101 because a row already exists, so the name stays Old.
        Assert.Equal($"Old {id}", Provider.GetName(id))
        Assert.True(InRedis("ShortText", id, 5122) And InRedis("Decimal", id, 5181))
        Provider.Refresh()
        Assert.Equal($"Old {id}", CStr(Rows("ShortText", id, 101).Single))
        ' The apostrophes of O'Brien's reach the database intact.
        Assert.Equal("O'Brien's", CStr(Rows("ShortText", id, 5122).Single))
        Assert.Equal(2.5D, CDec(Rows("Decimal", id).Single))
        Assert.Equal(10001, CInt(Rows("Relation", id).Single))
        Assert.Empty(Rows("ShortText", 0))
        Drop(id)
    End Sub

    <Fact>
    Public Sub UploadsStoreTheXmlDocument()
        Dim id = NewId()
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, $"<AddressList><Person>{id}</Person></AddressList>")
        ' The Upload calls of _settings, _rates (into settings object 50000) and _company write to fixed objects: restored below.
        Dim fixed = {(50000, 5170), (50000, 5166), (101300, 5162)}
        ' SingleOrDefault keeps Nothing where a fixed object had no Xml row, and nothing is
        ' reinserted for that object afterwards.
        Dim before = fixed.Select(Function(x) Rows("Xml", x.Item1, x.Item2).SingleOrDefault).ToArray
        Provider.UploadXml(id, 5166, file)
        _address.Upload(file, id)
        _settings.Upload(file)
        _rates.Upload(file)
        _company.Upload(file)
        Assert.True(InRedis("Xml", id, 5166) And InRedis("Xml", 101300, 5162))
        Provider.Refresh()
        ' _address.Upload writes the file to field 5162 of id. All five rows must hold the marker.
        For Each x In fixed.Concat({(id, 5166), (id, 5162)})
            Assert.Contains($"<Person>{id}</Person>", CStr(Rows("Xml", x.Item1, x.Item2).Single))
        Next
        For i = 0 To fixed.Length - 1
            _data.Edit.Remove(fixed(i).Item1, fixed(i).Item2, "Xml")
            ' Each fixed row is first removed, then its earlier value is put back.
            If before(i) IsNot Nothing Then _data.Insert.Value(fixed(i).Item1, fixed(i).Item2, before(i), 37)
        Next
        ' Replaces the private static field xdoc of _rates with an empty XDocument, so that module
        ' state is not carried into other tests.
        GetType(_rates).GetField("xdoc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, New XDocument)
        IO.File.Delete(file)
        Drop(id)
    End Sub

    <Fact>
    Public Sub ChangeidMovesTheRowsAndRefusesAnIdARelationPointsTo()
        ' refersId holds id as the Integer value of field 5182.
        Dim id = NewId(), refersId = NewId()
        Provider.Save(New List(Of Objects.SaveDto) From {Dto(id, 101, $"Moved {id}"), Dto(refersId, 5182, id)})
        Dim movedId = CInt(_data.Insert.NewObject())
        ' Acme Ltd (100020) is the value of a company relation.
        Assert.False(Provider.Changeid(id, 100020))
        Assert.True(Provider.Changeid(id, movedId))
        Provider.Refresh()
        Assert.Empty(Rows("ShortText", id))
        Assert.Equal($"Moved {id}", Provider.GetName(movedId))
        ' The Owner relation that reserved the id now points to movedId.
        Assert.Contains(movedId, Rows("Relation", Owner, 5164))
        ' An Integer row that holds the id as its value keeps its field and takes the new id.
        Assert.Equal(movedId, CInt(Rows("Integer", refersId, 5182).Single))
        Drop(movedId)
        Drop(refersId)
    End Sub

    <Fact>
    Public Sub DeletesReachMemoryAndTheDatabase()
        Dim id = NewId(), stdin = Console.In
        Provider.SaveMany(New List(Of Objects.SaveDto) From {Dto(id, 101, $"Del {id}"), Dto(id, 5122, "note"), Dto(id, 5161, 10001), Dto(id, 5161, 100020, True)})
        _data.Edit.Remove(id, 5122, "ShortText")
        ' Unrelate removes both 5161 relations, the unique one included.
        _data.Edit.Unrelate(id, 5161)
        Assert.Empty(Rows("Relation", id))
        ' Asked, anything but yes keeps the object.
        Console.SetIn(New IO.StringReader("no"))
        ' With the answer no, Delete keeps the object, but the earlier Remove and Unrelate have
        ' already reached the database.
        _data.Edit.Delete(id)
        Provider.Refresh()
        Assert.Equal($"Del {id}", CStr(Rows("ShortText", id).Single))
        Assert.Empty(Rows("Relation", id))
        Console.SetIn(New IO.StringReader("yes"))
        _data.Edit.Delete(id)
        Console.SetIn(stdin)
        ' Delete clears memory and the Redis copy too.
        Assert.Equal("-", Provider.GetName(id))
        Assert.False(InRedis("ShortText", id, 101))
        Provider.Refresh()
        Assert.Empty(Rows("ShortText", id))
        ' The Owner relation that reserved the id is gone too.
        Assert.DoesNotContain(id, Rows("Relation", Owner, 5164))
    End Sub

    <Fact>
    Public Sub NewIdsStartAboveTheSystemIdsAndFollowTheLastOne()
        ' The full DataSet is saved so memory can be restored in Finally.
        Dim user = SignIn(), saved = _data.ds
        ' A database and a memory whose Relation tables are empty.
        _data.User = Provider.User(New Objects.UserDto With {.Token = Provider.Login(New Objects.LicenseDto With {.Guid = "empty", .License = New Objects.License With {
            .Server = Server, .DataBase = "master", .Password = _data.GetClaimValue(user.Token, "Password"), .Guid = "EMPTY"}})})
        ' Creates an empty Relation table in master, which the Finally block drops again.
        DataAccess.WriteDB("CREATE TABLE [Relation]([Object] int, [Field] int, [Value] int)")
        _data.ds = New DataSet
        ' Clone copies the columns of Relation but none of its rows.
        _data.ds.Tables.Add(saved.Tables("Relation").Clone)
        Try
            ' With no relations anywhere, both methods give 100001.
            Assert.Equal(100001L, _data.Insert.NewObject())
            Assert.Equal(100001L, _data.Insert.iNewObject())
            ' With no gap, the id after the last one.
            _data.ds.Tables("Relation").Rows.Add(1, 5164, 100002)
            ' The rows go in out of order (100002, then 100001); the next id is still 100003, one
            ' past the highest.
            _data.ds.Tables("Relation").Rows.Add(1, 5164, 100001)
            Assert.Equal(100003L, _data.Insert.iNewObject())
        Finally
            _data.ds = saved
            DataAccess.WriteDB("DROP TABLE [Relation]")
            ' SignIn puts back the cached user, so later tests use the Payroll database again.
            SignIn()
        End Try
    End Sub

    <Fact>
    Public Sub DeleteListDeletesTheIdsOfItsFile()
        Dim id = NewId()
        Provider.Save(New List(Of Objects.SaveDto) From {Dto(id, 101, $"Listed {id}")})
        ' DeleteList reads the ids from this file, one per line.
        IO.File.WriteAllText("D:\Cydaria\contractsold.csv", id & vbLf)
        _data.DeleteList()
        IO.File.Delete("D:\Cydaria\contractsold.csv")
        Provider.Refresh()
        ' "-" shows that the listed id no longer has a name.
        Assert.Equal("-", Provider.GetName(id))
    End Sub
End Class
