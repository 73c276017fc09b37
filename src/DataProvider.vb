' Serves as the data provider behind IDataProvider, with most members forwarding a request to a
' helper object and returning its result. GetDB is the entry point: it stores the caller as
' _data.User and then either builds the caches (PopulateCache) or reuses them (PopulateMemory).
' Building connects to Redis with the user's "Redis" claim, derives the element structure from the
' system tables, stores structure and name data in Redis, and loads each database table into one
' DataSet per license. All members share state through _data: User, RedisDb, the license-keyed
' DataSet cache cds, the current DataSet ds and _structure. License-guarded members therefore
' return Nothing or False until GetDB has set a user with a license.
Imports System.Dynamic
Imports StackExchange.Redis
Imports System.Reflection
Imports System.Text.Json
Public Class DataProvider
    Implements IDataProvider

    Public Function IsServerAlive() As Boolean Implements IDataProvider.IsServerAlive
        Try
            ' Ping returns the round-trip time, so any reply counts as alive; any exception,
            ' including one from a RedisDb that is still Nothing, yields False.
            Return _data.RedisDb.Ping() >= TimeSpan.Zero
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function FullData(objectid As Integer, Optional extended As Integer = 0, Optional IncludeGroup As Boolean = False) As Dictionary(Of Integer, Object) Implements IDataProvider.FullData
        Return _data.FullData(objectid, extended, IncludeGroup)

    End Function


    ''' <summary>
    ''' The connection string is the "Redis" claim of _data.User.Token, so _data.User must already
    ''' be set, as GetDB does before PopulateCache calls this.
    ''' </summary>
    Public Function RedisConnect() Implements IDataProvider.RedisConnect
        Dim redis As ConnectionMultiplexer = ConnectionMultiplexer.Connect(_data.GetClaimValue(_data.User.Token, "Redis"))
        _data.RedisDb = redis.GetDatabase()
        Return _data.RedisDb

    End Function
    ''' <summary>
    ''' Loads the system DataSet into _data.dss and writes each of its tables to Redis as a JSON
    ''' list of object/field/value triples. It then rebuilds _data._structure from the Relation and
    ''' ShortText tables.
    ''' </summary>
    Public Sub SystemStructure()
        Dim sp As New SystemData.SystemProvider
        _data.dss = sp.GetSystemData()
        For Each table As DataTable In _data.dss.Tables
            ' An existing key is left as it is, so a table's cached JSON is only replaced after
            ' its 18-hour expiry.
            If Not _data.RedisDb.KeyExists("dss:" & table.TableName) Then
                Dim triples = table.AsEnumerable().Select(Function(r) New With {.[Object] = r("object"), .Field = r("Field"), .Value = r("Value")}).ToList
                _data.RedisDb.StringSet("dss:" & table.TableName, JsonSerializer.Serialize(triples), TimeSpan.FromHours(18))

            End If
        Next

        _data._structure = _system.MyStructure
        ' Keeps group or child relations whose object lies below the cluster id; if cluster were
        ' 100, Group 5 and child 6, the filter would be "object<100 and (field=5 or field=6)".
        Dim right = _data.dss.Tables("Relation").Select("object<" & _data._structure.element.cluster & " and (field=" & _data._structure.element.Group & " or field=" & _data._structure.element.child & ")")
        Dim left = _data.dss.Tables("ShortText").Select(" field=" & _data._structure.Field.Name)

        ' Pairs each relation with the Name text of its own object, which becomes the row's o.
        Dim myJoin = From r In right Join i In left On r("object") Equals i("object")
                     Select New With {.r = r, .i = i}

        Dim left2 = _data.dss.Tables("ShortText").Select(" field=" & _data._structure.Field.Name)

        ' The second join names the relation's target (f, with its id in v). The group join finds
        ' Group relations that point at this element, and DefaultIfEmpty keeps elements that have
        ' no such relation, giving them a Parent of Nothing. An element with several parents
        ' yields one row per parent, and rows come out in ascending object id.
        Dim structureRows = From r In myJoin
                   Join s In left2 On r.r("value") Equals s("object")
                   Group Join p In _data.dss.Tables("Relation").Select(" field=" & _data._structure.element.Group) On r.r("object") Equals p("value") Into gb = Group
                   From gbd In gb.DefaultIfEmpty
                   Order By r.r("object")
                   Select New sobj With {
                       .o = r.i("value").ToString,
                       .f = s("value").ToString,
                       .v = s("object"),
                       .Parent = If(IsNothing(gbd), Nothing, _object.SysName(gbd("object")))
                   }

        Dim rows = structureRows.ToList
        ' A fresh ExpandoObject is folded through GetElement once per row, so row order decides
        ' the order in which elements are added.
        _data._structure = New ExpandoObject
        For Each row As sobj In rows
            _data._structure = _expando.GetElement(_data._structure, row)
        Next


    End Sub
    ''' <summary>
    ''' Steps in order: make sure Redis is connected, stop without a license, rebuild the structure,
    ''' cache it, load the license's tables once, then cache the names hash.
    ''' </summary>
    Public Sub PopulateCache(ByVal User As Objects.User)
        If IsNothing(_data.RedisDb) Then _data.RedisDb = RedisConnect()
        If IsNothing(_data.RedisDb) Then
            Console.WriteLine("Redis not Running")
            Exit Sub
        End If
        ' Returns before SystemStructure, so _data._structure and _data.ds keep whatever they held
        ' before.
        If IsNothing(User.License) Then Exit Sub
        SystemStructure()

        ' Written only when absent, with an 18-hour expiry; the in-memory structure is rebuilt on
        ' every call regardless.
        If Not _data.RedisDb.KeyExists(User.License & ":Structure") Then
            _data.RedisDb.StringSet(User.License & ":Structure", JsonSerializer.Serialize(_data._structure), TimeSpan.FromHours(18))

        End If
        _data.DBTablesBoolValue = _data.BoolValue

        ' A license's DataSet is built only once and then shared; Refresh clears cds to force a
        ' reload.
        If Not _data.cds.ContainsKey(User.License) Then
            ' Lists every table that is not a FileTable; each is then read whole with a SELECT *,
            ' its name wrapped in brackets.
            Dim DBTablesInFox = ReadTable("SELECT name FROM sys.tables WHERE is_filetable = 0")


            If Not IsNothing(DBTablesInFox) Then
                _data.cds.add(User.License, New DataSet())
                For Each t In DBTablesInFox
                    If _data.cds(User.License).Tables.Contains(t(0)) Then
                        _data.cds(User.License).Tables(t(0)).Merge(FoxTable("Select * from [" & t(0) & "]"))
                    Else
                        ' Tables.Add(name) creates an empty table, and Merge then supplies both
                        ' the schema and the rows.
                        _data.cds(User.License).Tables.Add(t(0)).Merge(FoxTable("Select * from [" & t(0) & "]"))
                    End If

                Next
            End If
        End If
        ' ds refers to the same DataSet held in cds, so changes made through ds are visible to
        ' every later request for this license.
        _data.ds = _data.cds(User.License)

        If Not _data.RedisDb.KeyExists(User.License & ":Names") Then
            ' Maps each object id to the text of its identifier field; the hash gets no expiry
            ' here and is only written while the key is missing.
            Dim nameRows = _data.ds.Tables("ShortText").Select("Field =" & _data._structure.field.identif.name)
            Dim nameEntries() = (From h In nameRows
                         Select New HashEntry(h("Object").ToString, h("value").ToString)).ToArray

            _data.RedisDb.HashSet(User.License & ":Names", nameEntries)

        End If
    End Sub

    ''' <summary>
    ''' The user is stored first because RedisConnect, PopulateCache and the license checks in other
    ''' members all read _data.User.
    ''' </summary>
    Public Function GetDB(_user As Objects.User) As System.Data.DataSet Implements IDataProvider.GetDB
        _data.User = _user


        ' The cache is built while the user's license is not loaded; otherwise the license's
        ' cached tables are returned.
        If IsNothing(_data.User.License) OrElse Not _data.cds.ContainsKey(_data.User.License) Then
            PopulateCache(_data.User)
        Else
            PopulateMemory(_data.User)
        End If


        Return _data.ds

    End Function
    ''' <summary>
    ''' Builds an object/field/value table whose value column type follows the table name: text for
    ''' ShortText and LongText, DateTime for Date, Decimal for Decimal, Int32 for anything else. For
    ''' example, "12,3,Smith" in ShortText becomes object 12, field 3 and value "Smith". A value
    ''' that itself contains a comma splits into more than three words, so that line is dropped.
    ''' </summary>
    Private Function ConvertToDataTable(Table As String, Data As List(Of String)) As DataTable
        Dim dt As New DataTable(Table)
        Dim T1 As Type = Nothing

        Select Case Table
            Case "ShortText", "LongText"
                T1 = Type.GetType("System.String")
            Case "Date"
                T1 = Type.GetType("System.DateTime")
            Case "Decimal"
                T1 = Type.GetType("System.Decimal")
            Case Else
                T1 = Type.GetType("System.Int32")
        End Select

        dt.Columns.Add(New DataColumn("object", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("field", Type.GetType("System.Int32")))
        dt.Columns.Add(New DataColumn("value", T1))

        For Each line In Data
            Dim words As String() = line.Split(","c)
            If words.Length = 3 Then
                Dim Row = dt.NewRow
                For Each co In dt.Columns
                    ' Strings are assigned to typed columns, and the DataRow converts them; text
                    ' that does not parse as the column's type throws.
                    Row(co.ordinal) = words(co.ordinal)
                Next
                dt.Rows.Add(Row)
            End If
        Next
        Return dt
    End Function

    Public Sub PopulateMemory(ByVal User As Objects.User)
        ' Reset first so that a license with no cached entry gets an empty DataSet rather than the
        ' previous user's data.
        _data.ds = New DataSet()
        If _data.cds.containskey(User.License) Then
            _data.ds = _data.cds(User.License)
        End If
    End Sub

    ''' <summary>
    ''' Flattens an object's public properties into Redis hash entries using each property's
    ''' ToString value. A property named ObjectValue is expanded in place, so its own properties
    ''' join the list under their own names, and a shared name produces duplicate fields.
    ''' </summary>
    Private Shared Function ConvertToHashEntryList(instance As Object) As List(Of HashEntry)
        ' Create a new List to store the HashEntry instances
        Dim hashEntryList As New List(Of HashEntry)()

        Dim pi = instance.GetType().GetProperties()
        For Each p In pi
            If Not p.Name.Equals("ObjectValue") Then
                ' Check if the property is not ObjectValue
                hashEntryList.Add(New HashEntry(p.Name, instance.GetType().GetProperty(p.Name).GetValue(instance).ToString()))
            Else
                ' If the property is ObjectValue, then process recursively
                Dim nestedList As List(Of HashEntry) = ConvertToHashEntryList(instance.GetType().GetProperty(p.Name).GetValue(instance))
                hashEntryList.AddRange(nestedList)
            End If
        Next


        ' Return the list of HashEntry instances
        Return hashEntryList
    End Function
    Public Function GetStructure() Implements IDataProvider.GetStructure
        Return _data._structure
    End Function
    ''' <summary>
    ''' Refuses when there is no license or when any Relation row already has the new id as its
    ''' value; for example, Changeid(10, 25) returns False if some relation points at 25. Otherwise
    ''' the id change is delegated and True is returned.
    ''' </summary>
    Public Function Changeid(oldid As Integer, id As Integer) As Boolean Implements IDataProvider.Changeid
        If Not IsNothing(_data.User.License) Then
            Dim idCheck = _data.ds.Tables("Relation").Select("value=" & id)

            If idCheck.Any = False Then
                _data.Change.ObjectId(oldid, id)
                Return (True)
            Else

                Return (False)

            End If
        End If

        Return (False)

    End Function


    Public Function Persons(ByVal info As Object) As List(Of Objects.Person) Implements IDataProvider.Persons
        Return _person.GetAll(info)
    End Function
    Public Function CreatePerson(Name As String) As Objects.Person Implements IDataProvider.CreatePerson
        Return _person.Create(Name)
    End Function

    Public Function Employees(info As Objects.EmployeeDto) As List(Of Objects.Employee) Implements IDataProvider.Employees
        Return _employee.GetAll(info)
    End Function

    ''' <summary>
    ''' Returns the system structure as XML only when a user with a license is set; otherwise it
    ''' returns Nothing.
    ''' </summary>
    Public Function SyStructure() As String Implements IDataProvider.SyStructure
        If Not IsNothing(_data.User) Then
            If Not IsNothing(_data.User.License) Then
                Return _system.AsXml.ToString
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The first language whose key matches wins, and its value becomes the user's language; with
    ''' no match the language is left unchanged and Nothing is returned.
    ''' </summary>
    Public Function SetLanguage(Language As String) As String Implements IDataProvider.SetLanguage
        For Each lang In _data._structure.languages
            If lang.key = Language Then
                _data.User.Language = lang.value
                Return lang.value
            End If
        Next
        Return Nothing
    End Function
    Public Function SideBar() As Dictionary(Of String, Object) Implements IDataProvider.SideBar
        If Not IsNothing(_data.User.License) Then
            Return _sidebar.GetSidebar()
        Else
            Return Nothing
        End If
    End Function
    Public Function ViewControls(objectid As Integer) As List(Of Objects.ViewControl) Implements IDataProvider.ViewControls
        If Not IsNothing(_data.User.License) Then
            Return _sidebar.GetViewControl(objectid)
        Else
            Return Nothing
        End If
    End Function
    Public Function Artwork(id As String) As Objects.Artwork Implements IDataProvider.Artwork
        Return _artwork.GetArtwork(id)
    End Function

    ''' <summary>
    ''' Drops the cached DataSets of every license but reloads only the current user's; Redis keys
    ''' are not deleted, and existing ones are kept by the KeyExists checks in PopulateCache.
    ''' </summary>
    Public Sub Refresh() Implements IDataProvider.Refresh
        _data.cds.clear()
        PopulateCache(_data.User)
    End Sub

    Public Function Events() As List(Of Objects.Event) Implements IDataProvider.Events
        Return _event.GetAll
    End Function

    Public Function EventsList(type As Integer, period As Objects.PeriodDto) As Dictionary(Of String, Dictionary(Of String, Date)) Implements IDataProvider.EventsList
        Return _event.GetFlat(type, period)

    End Function

    Public Function Companies(objectid As Integer) As List(Of Objects.Company) Implements IDataProvider.Companies
        Return _company.GetAll(objectid)

    End Function
    Public Function Company(objectid As Integer) As List(Of Objects.Company) Implements IDataProvider.Company
        Return _company.GetCompany(objectid)

    End Function
    Public Function Address(objectid As Integer) As String Implements IDataProvider.Address
        Return _address.GetAddress(objectid)

    End Function
    Public Function AddressItem(objectid As Integer, item As String) As String Implements IDataProvider.AddressItem
        Return _address.GetAddressItem(objectid, item)

    End Function


    Public Function AddressList(objectid As Integer, Persons As List(Of Objects.Person)) As List(Of Objects.Person) Implements IDataProvider.AddressList
        ' Personinfo combines the flags 16, 32 and 64 into 112.
        Return _address.GetCards(New Objects.PersonDto With {.personid = objectid, .Personinfo = 16 Or 32 Or 64}, Persons)

    End Function
    Public Function Settings_Defaults(name As String, group As String, item As String) As String Implements IDataProvider.Settings_Defaults
        Return _settings.GetDefaults(name, group, item)

    End Function

    Public Sub UploadXml(objectid As Integer, field As Integer, file As String) Implements IDataProvider.UploadXml
        _xml.Upload(objectid, field, file)

    End Sub
    Public Function Loan(ByVal info As Object) As List(Of Objects.Loan) Implements IDataProvider.Loan
        Return _loan.GetAll(info)

    End Function
    Public Function Contract(ByVal info As Objects.ContractDto) Implements IDataProvider.Contract
        Return _contract.GetAll(info)

    End Function
    Public Function Document(ByVal info As Objects.DocumentDto) Implements IDataProvider.Document
        Return _document.GetAll(info)

    End Function

    Public Function Payroll(ByVal info As Objects.PayrollDto) Implements IDataProvider.Payroll
        Return _payroll.GetAll(info)

    End Function
    Public Function User(UserDto As Objects.UserDto) As Objects.User Implements IDataProvider.User
        Return _user.GetUser(UserDto)

    End Function

    Public Function GetElementData(DataObject As Dictionary(Of Integer, Object), ObjectType As Integer, ObjectId As Integer) As Dictionary(Of Integer, Object)
        Return _data.GetElementData(DataObject, ObjectType, ObjectId)

    End Function


    Public Function Membership(info As Objects.ItemDto) As List(Of Objects.Item) Implements IDataProvider.Membership
        Return _membership.GetAll(info)

    End Function

    Public Function Arrears(info As Objects.ItemDto) As List(Of Objects.Arrears) Implements IDataProvider.Arrears
        Return _arrears.GetAll(info)

    End Function
    Public Function GetName(id As Integer) As String Implements IDataProvider.GetName
        Return _object.Name(id)

    End Function

    ''' <summary>
    ''' Wraps the single DTO in a list so that the list-based Save can be reused. The parameter name
    ''' hides the class-level _object within this method.
    ''' </summary>
    Public Function CreateObject(_object As Objects.SaveDto) Implements IDataProvider.CreateObject
        Dim saves As New List(Of Objects.SaveDto)
        saves.Add(_object)
        Return _data.Save(saves)


    End Function
    ''' <summary>
    ''' The parameter has no declared type, so it is passed to Selection as Object.
    ''' </summary>
    Public Function Selection(objectid) As List(Of Objects.Identity) Implements IDataProvider.Selection
        Return _menu.Selection(objectid)

    End Function
    Public Function Disciplinary(ByVal info As Objects.DocumentDto) Implements IDataProvider.Disciplinary
        Return _disciplinary.GetAll(info)

    End Function
    Public Function ReadBitmap() As List(Of String) Implements IDataProvider.ReadBitmap
        Return _bitmap.ReadBitMap()

    End Function
    Public Sub Save(SaveDtos As List(Of Objects.SaveDto)) Implements IDataProvider.Save
        _data.Save(SaveDtos)

    End Sub
    Public Sub SaveMany(SaveDtos As List(Of Objects.SaveDto)) Implements IDataProvider.SaveMany
        _data.SaveMany(SaveDtos)

    End Sub

    Public Function CntxMenu(objectid As Integer) As Dictionary(Of String, Object) Implements IDataProvider.CntxMenu
        Return _menu.GetMenus(objectid)

    End Function

    Public Function Login(LicenseDto As Objects.LicenseDto) Implements IDataProvider.Login
        Return _login.Login(LicenseDto)

    End Function


End Class
