Imports System.Data.SqlClient
Imports Objects
Imports System.Text.Json
Imports StackExchange.Redis
Imports SystemData
Imports System.IO
Imports System.Security.Claims
Imports Microsoft.IdentityModel.Tokens
Imports System.IdentityModel.Tokens.Jwt

Public Module _data
    Friend _structure As Object

    Friend _connections As Object = New Generic.Dictionary(Of String, String)

    Friend cds As Object = New Generic.Dictionary(Of String, DataSet)

    Friend RedisDb As Object

    Friend User As New Objects.User
    Friend ds As DataSet
    Friend dss As DataSet
    Friend cn As New SqlConnection
    Friend lg As List(Of Integer)
    Friend DBTablesBoolValue As Generic.Dictionary(Of String, Integer)
    Friend names As Generic.Dictionary(Of Integer, String)

    ''' <summary>
    ''' Validates the JWT against the symmetric signing key, decrypts it with the encryption key and
    ''' checks its lifetime; audience and issuer are not checked. Any failure, such as a bad
    ''' signature, an expired token or malformed text, is written to the console and yields Nothing,
    ''' so callers must test for Nothing.
    ''' </summary>
    Friend Function GetPrincipalFromToken(token As String) As ClaimsPrincipal
        Dim SECRET_KEY As String = New _login.JwtSettings().key
        Dim validationResult As SecurityToken = Nothing
        Try
            Dim tokenValidationParameters As TokenValidationParameters = New TokenValidationParameters With {
                .ValidateAudience = False,
                .ValidateIssuer = False,
                .ValidateIssuerSigningKey = True,
                .IssuerSigningKey = New SymmetricSecurityKey(Text.Encoding.UTF8.GetBytes(SECRET_KEY)),
                .TokenDecryptionKey = New SymmetricSecurityKey(Text.Encoding.UTF8.GetBytes(New _login.JwtSettings().EncryptionKey)),
                .ValidateLifetime = True
            }
            Dim tokenHandler = New JwtSecurityTokenHandler()
            Dim principal As ClaimsPrincipal = tokenHandler.ValidateToken(token, tokenValidationParameters, validationResult)
            Return principal
        Catch ex As Exception
            Console.Write(ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the first claim whose type matches, or Nothing when the token fails
    ''' validation or carries no such claim.
    ''' </summary>
    Public Function GetClaimValue(token As String, claimtype As String) As String
        Dim principal As ClaimsPrincipal = GetPrincipalFromToken(token)
        If (principal IsNot Nothing) Then
            Dim claims = CType(principal.Identity, ClaimsIdentity).Claims
            Dim claimValue = claims.Where(Function(x) x.Type = claimtype).Select(Function(x) x.Value).FirstOrDefault()
            Return claimValue
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one object id per line and removes each object through Edit.Delete with ask set to
    ''' False, so no confirmation box appears. A non-numeric line makes CInt throw; the Using block
    ''' still closes the reader.
    ''' </summary>
    Public Sub DeleteList()
        Using reader As StreamReader = New StreamReader("D:\Cydaria\contractsold.csv")
            While reader.Peek <> -1
                Edit.Delete(CInt(reader.ReadLine), False)
            End While
        End Using
    End Sub

    ''' <summary>
    ''' Builds a DataSet that holds, for each source table, only this object's rows projected to
    ''' object, field and value. Ids of 9999 and above read ds; lower ids read dss. A table is
    ''' included only when it is listed in DBTablesBoolValue and either Extended is 0 or its flag
    ''' bit is set in Extended. Example: with a flag of 2, Extended 3 gives 3 And 2 = 2, so the
    ''' table is included; Extended 4 gives 0, so it is skipped. Returns Nothing when the user has
    ''' no license.
    ''' </summary>
    Public Function ObjectDataTable(objectid As Integer, Optional Extended As Integer = 0)
        If IsNothing(User.License) = False AndAlso
           IsNothing(User) = False Then
            ' When the object has an order list, the Relation and Integer tables below are sorted
            ' by positions stored as Integer rows of that order list.
            Dim InOrderList = _object.HasOrderList(objectid)
            Dim a As New System.Data.DataSet

            For Each mytbl As DataTable In If(objectid >= 9999, ds.Tables, dss.Tables)
                If DBTablesBoolValue.ContainsKey(mytbl.TableName) AndAlso (CBool(Extended And DBTablesBoolValue(mytbl.TableName)) OrElse Extended = 0) Then
                    Dim newtbl As New DataTable

                    If IsNothing(InOrderList) Then
                        Dim myRows = (From r As DataRow In mytbl.Select("object=" & objectid)
                            Select [object] = r("object"), field = r("field"), Value = r("Value")
                        ).OrderBy(Function(x) x.[object])
                        newtbl = myRows.CopyToDataTable
                    Else
                        If mytbl.TableName.ToLower = "relation" Then
                            ' rowchilds holds this object's relations apart from its order-list
                            ' link; rowfields holds every row that links an object to its order
                            ' list.
                            Dim rowchilds = mytbl.Select($"object={objectid} AND Field <> {_structure.Element.OrderList} ")
                            Dim rowfields = mytbl.Select($"Field = {_structure.Element.OrderList} ")

                            ' An inner join keeps only the object's relations when the object has
                            ' an order-list row. The group join then finds the Integer row of the
                            ' order list whose Field equals the related id; that row's Value is
                            ' the sort position. Unmatched rows sort as 0, so they come first.
                            ' Example: relations 500→101 and 500→102 with order-list rows
                            ' (list,101,2) and (list,102,1) come out as 102, then 101.
                            Dim myrows = (From r In rowchilds
                                 Join o In rowfields
                                     On r("Object") Equals o("Object")
                                 Group Join i In ds.Tables("Integer").Select($"object={InOrderList}")
                                     On o("value") Equals i("Object") And r("Value") Equals i("Field")
                                     Into gi = Group
                                 From gid In gi.DefaultIfEmpty()
                                 Order By r("Object"), If(IsNothing(gid), 0, gid("value"))
                                 Select [Object] = r("object"), Field = r("field"), Value = If(IsNothing(gid), r("Value"), gid("field"))
                                )
                            newtbl = myrows.CopyToDataTable
                        ElseIf mytbl.TableName.ToLower = "integer" Then
                            ' Here rowfields are the order list's own Integer rows; each row of
                            ' the object is placed by the position whose Field equals the row's
                            ' Value, and unmatched rows sort first.
                            Dim rowObj = mytbl.Select($"object={objectid}")
                            Dim rowfields = mytbl.Select($"object={InOrderList}")

                            Dim myrows = (From r In rowObj
                                Group Join i In rowfields
                                    On r("value") Equals i("Field")
                                    Into gi = Group
                                From gid In gi.DefaultIfEmpty()
                                Order By If(IsNothing(gid), 0, gid("value"))
                                Select [object] = r("object"), field = r("field"), Value = r("Value")
                                )

                            newtbl = myrows.CopyToDataTable

                        Else
                            Dim myRows = (From r As DataRow In mytbl.Select("object=" & objectid)
                                Select [object] = r("object"), field = r("field"), Value = r("Value")
                            ).OrderBy(Function(x) x.[object])
                            newtbl = myRows.CopyToDataTable
                        End If
                    End If

                    ' The source name is kept because LinqData branches on the table being named
                    ' "Relation".
                    newtbl.TableName = mytbl.TableName
                    a.Tables.Add(newtbl)
                End If
            Next
            Return a
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Flattens ObjectDataTable into a dictionary of object id to a dictionary of field to value. A
    ''' Relation row stores an inner dictionary of related id to "r", so a field can hold many
    ''' related ids. In other tables a second row with the same object and field makes Add throw,
    ''' the error is swallowed, and the first value is kept. Example: relations (500,7,101) and
    ''' (500,7,102) plus a text row (500,3,"abc") give {500: {7: {101:"r", 102:"r"}, 3:"abc"}}.
    ''' </summary>
    Public Function LinqData(_objectid As Integer, Optional extended As Integer = 0, Optional valueonly As Boolean = False)
        Dim a As DataSet = ObjectDataTable(_objectid, extended)
        If Not IsNothing(a) Then
            Dim b As New Generic.Dictionary(Of Integer, Object)

            For Each z As DataTable In a.Tables
                For Each x In z.Rows
                    If b.ContainsKey(x.Item("Object")) Then
                        ''''dupe
                        Dim d As New Generic.Dictionary(Of Integer, Object)
                        If z.TableName = "Relation" Then ''''faster when need to loop array before update 
                            d.Add(x.Item("value"), "r")
                            ' The first relation for a field creates its inner dictionary at 156;
                            ' later relations add their id to that dictionary.
                            If b(x.Item("Object")).containskey(x.Item("field")) Then
                                Try
                                    ' A related id that is already present raises a message box
                                    ' and is not added again.
                                    If b(x.Item("Object"))(x.Item("Field")).containskey(x.item("value")) Then
                                        MsgBox("duplicate " & x.Item("value"))
                                    Else
                                        b(x.Item("Object"))(x.Item("Field")).add(x.item("value"), "r")
                                    End If
                                Catch

                                End Try
                            Else
                                b(x.Item("Object")).add(x.Item("Field"), d)
                            End If

                        Else
                            Try
                                b(x.Item("Object")).add(x.Item("Field"), x.Item("value"))
                            Catch ex As Exception

                            End Try
                        End If
                    Else
                        ' This is the first row for this object. e becomes its field dictionary,
                        ' and for a Relation row f holds the related id.
                        Dim e As New Generic.Dictionary(Of Integer, Object)
                        Dim f As New Generic.Dictionary(Of Integer, Object)

                        If z.TableName = "Relation" Then ''''faster when need to loop array before update 
                            f.Add(x.item("value"), "r")
                            e.Add(x.item("field"), f)
                        Else
                            e.Add(x.item("field"), x.item("value"))
                        End If

                        b.Add(x.item("object"), e)
                    End If
                Next

            Next
            ' Every row comes from a single object, so b has at most one entry. GetValue returns
            ' that object's field dictionary, or Nothing when no rows matched.
            If valueonly Then
                Return GetValue(b)
            Else
                Return b
            End If

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds {objectid: {field: data}} and expands relations recursively. Collection, OrderList
    ''' and, when groups are excluded, Group fields are copied as their id-to-"r" maps. Every other
    ''' related id is replaced by that object's own FullData, or by its LinqData when FullData is
    ''' empty. Related ids are not expanded when this object is on a collection or, with groups
    ''' excluded, is a group.
    ''' </summary>
    Public Function FullData(_objectid As Integer, Optional extended As Integer = 0, Optional IncludeGroup As Boolean = False)
        Dim a As New Generic.Dictionary(Of Integer, Object), x As New Generic.Dictionary(Of Integer, Object), y As New Generic.Dictionary(Of Integer, Object)
        ' A group with IncludeGroup False leaves x empty, so the result is an empty dictionary.
        If Not IncludeGroup AndAlso _object.isGroup(_objectid) Then
        Else
            x = LinqData(_objectid, extended, True)
        End If

        If Not x Is Nothing Then
            For Each z In x
                If TypeOf z.Value Is IDictionary Then
                    ' A placeholder field entry holding an empty dictionary is created first, so
                    ' later adds have a dictionary to go into. The first field creates
                    ' a(_objectid) itself.
                    Dim newdictionary As New Generic.Dictionary(Of Integer, Object)
                    newdictionary.Add(z.Key, New Generic.Dictionary(Of Integer, Object))

                    If a.ContainsKey(_objectid) Then
                        a(_objectid).add(GetKey(newdictionary), GetValue(newdictionary))
                    Else
                        a.Add(_objectid, newdictionary)
                    End If

                    If z.Key = _structure.Element.Collection Or (IncludeGroup = False AndAlso z.Key = _structure.Element.Group) Or z.Key = _structure.Element.OrderList Then
                        a(_objectid).item(z.Key) = z.Value
                    Else
                        For Each i In z.Value
                            ' The entries come from a Dictionary(Of Integer, Object), so each is a
                            ' KeyValuePair, and "r" marks a related id set by LinqData.
                            If TypeOf i Is KeyValuePair(Of Integer, Object) AndAlso i.value = "r" Then
                                If Not (_object.isonCollection(_objectid) Or (IncludeGroup = False AndAlso _object.isGroup(_objectid))) Then
                                    ' FullData returns {relatedId: {...}}, so GetKey and GetValue
                                    ' take its single entry. With two related ids the field ends
                                    ' as {101: {...}, 102: {...}}.
                                    y = FullData(i.key, extended, IncludeGroup)

                                    If y.Count = 0 Then y = LinqData(i.key, extended, True)
                                    If Not IsNothing(y) Then
                                        If a(_objectid).ContainsKey(z.Key) Then
                                            a(_objectid)(z.Key).add(GetKey(y), GetValue(y))
                                        Else
                                            a(_objectid).Add(z.Key, y)
                                        End If
                                    End If
                                End If
                            Else
                                ' A non-"r" entry replaces the whole field value with a one-entry
                                ' dictionary, so only the last such entry is kept.
                                y = New Generic.Dictionary(Of Integer, Object)
                                y.Add(i.Key, i.Value)
                                a(_objectid).Item(z.Key) = y
                            End If
                        Next
                    End If
                Else
                    ' A scalar field is copied as field to value; the first scalar field creates
                    ' a(_objectid).
                    y = New Generic.Dictionary(Of Integer, Object)
                    y.Add(z.Key, z.Value)

                    If a.ContainsKey(_objectid) Then
                        a(_objectid).Add(GetKey(y), GetValue(y))
                    Else
                        a.Add(_objectid, y)
                    End If
                End If
            Next
        End If

        Return a
    End Function

    ''' <summary>
    ''' Builds a map of table name to flag bit, the shape that DBTablesBoolValue uses. Child
    ''' relations of the DataType system object give the data type ids. Their Integer rows under
    ''' DBTableBoolValue give the flags, and their ShortText Name rows give the table names.
    ''' ToDictionary throws if two data types share a name.
    ''' </summary>
    Public Function BoolValue()
        Dim rowbool As DataRow() = dss.Tables("Relation").Select($"object ={_structure.system.DataType} And field = {_structure.Element.child}")
        Dim rowValue As DataRow() = dss.Tables("Integer").Select($"field = {_structure.Property.DBTableBoolValue}")

        Dim myRows = (From r As DataRow In rowbool
            Join i As DataRow In rowValue
                On r("value") Equals i("object")
            Select r, i
            )

        Dim namevalue As DataRow() = dss.Tables("ShortText").Select($"field = {_structure.field.identif.Name}")

        Dim c = (From a In myRows
            Join s As DataRow In namevalue
                On a.r("value") Equals s("object")
            Select TableName = s("value").ToString, Value = CInt(a.i("value"))
            ).ToDictionary(Function(x) x.TableName, Function(x) x.Value)

        Return c
    End Function

    ''' <summary>
    ''' Returns the first key in the dictionary's enumeration order, or the key of a KeyValuePair.
    ''' Anything else, including an empty dictionary, gives Nothing.
    ''' </summary>
    Public Function GetKey(Hashdata As Object)
        If TypeOf Hashdata Is IDictionary Then
            For Each Key In Hashdata.keys
                Return Key
            Next
        Else
            If TypeOf Hashdata Is KeyValuePair(Of Integer, Object) Then
                Return Hashdata.key
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value of the first entry in the same order as GetKey, or the Value of a
    ''' KeyValuePair or DictionaryEntry; anything else gives Nothing.
    ''' </summary>
    Public Function GetValue(Hashdata As Object)
        If TypeOf Hashdata Is IDictionary Then
            For Each Key In Hashdata.keys
                Return Hashdata(Key)

            Next
        Else
            If TypeOf Hashdata Is KeyValuePair(Of Integer, Object) OrElse TypeOf Hashdata Is DictionaryEntry Then
                Return Hashdata.Value

            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks for an entry whose ObjectType field equals, or as a dictionary contains, ObjectId. A
    ''' contained match returns that entry's SubModules privilege; an equal scalar returns the entry
    ''' itself. Entries without the field trigger a recursive search through the nested
    ''' dictionaries, keeping the first non-empty result. An empty dictionary means no match.
    ''' </summary>
    Public Function GetElementData(DataObject As Dictionary(Of Integer, Object), ObjectType As Integer, ObjectId As Integer) As Object
        Dim a As New Dictionary(Of Integer, Object)
        For Each x In DataObject.Values
            If x.ContainsKey(ObjectType) Then
                If TypeOf x(ObjectType) Is IDictionary Then
                    If x(ObjectType).containskey(ObjectId) Then
                        Return x(_structure.privileges.SubModules)
                    End If
                Else
                    If x(ObjectType) = ObjectId Then
                        Return x
                    End If
                End If
            Else
                For Each z In DataObject.Values
                    If TypeOf z Is IDictionary Then
                        For Each y In z.values
                            If TypeOf y Is IDictionary Then
                                If a.Count = 0 Then a = GetElementData(y, ObjectType, ObjectId)
                            End If
                        Next
                    End If
                Next
            End If
        Next
        Return a
    End Function

    ''' <summary>
    ''' Groups the rows by field, maps each field to its data type and merges the fields that share
    ''' a type under that type's table name. Example: text fields 3 and 4 and relation field 7 give
    ''' {"ShortText": rows of 3 and 4, "Relation": rows of 7}.
    ''' </summary>
    Public Function SortTBL(_object As List(Of SaveDto))
        Dim grouped As Dictionary(Of Integer, List(Of SaveDto)) = _object.GroupBy(Function(x) x.Field).ToDictionary(Function(g) g.Key, Function(g) g.ToList())

        Dim dicofield As New Generic.Dictionary(Of Integer, Integer)
        For Each item In grouped
            dicofield.Add(item.Key, GetFieldType(item.Key))
        Next

        Dim result = (From n In grouped
                      Join t In dicofield On n.Key Equals t.Key
                      Group By key = t.Value Into c = Group
                      Select key, values = (From g In c Select g.n.Value).ToList()
                     ).ToDictionary(Function(x) SQLDataProvider._object.Name(x.key), Function(x) x.values.SelectMany(Function(y) y).ToList())

        Return result
    End Function

    ''' <summary>
    ''' Fills in Table from the field's data type when it is missing. A non-unique row matches on
    ''' object and field alone, so such a field holds one value per object. A unique row matches the
    ''' exact object, field and value triple, so a relation field can hold many values. Callers
    ''' treat Nothing as no existing row. CLng forces numeric text into the SQL.
    ''' </summary>
    Public Function RowExists(row As SaveDto)
        If IsNothing(row.Table) Then
            row.Table = _object.Name(GetFieldType(row.Field))
        End If
        If Not row.Unique Then
            Return DataAccess.ReadData("SELECT [Object], [Field], [Value] FROM [" & row.Table & "] WHERE [Object] = " & CLng(row.Object) & " AND [Field] = " & CLng(row.Field))
        Else
            Return DataAccess.ReadData("SELECT [Object], [Field], [Value] FROM [Relation] WHERE [Object] = " & CLng(row.Object) & " AND [Field] = " & CLng(row.Field) & " AND [Value] = " & CLng(row.Value))
        End If
    End Function

    ''' <summary>
    ''' Collections are typed as relations. Any other field's type is the value of its datatype
    ''' relation in dss. SingleOrDefault returns Nothing when there is none and throws when there
    ''' are several.
    ''' </summary>
    Public Function GetFieldType(Field As Integer)
        If _object.isCollection(Field) Then
            Return _structure.datatype.relation
        Else
            Dim rows As DataRow() = dss.Tables("Relation").Select("object =" & Field & " And field = " & _structure.system.datatype)
            Return rows.Select(Function(r) r.Item("value")).SingleOrDefault
        End If

    End Function

    ''' <summary>
    ''' Saves rows one by one: unique rows as relations, others by their field's type. The first
    ''' field without a type stops the loop with "Invalid Field type", and earlier rows are already
    ''' written. An exception returns its message.
    ''' </summary>
    Public Function Save(_object As List(Of SaveDto))
        Try
            For Each item In _object
                Dim f = item.Field
                If item.Unique = True Then
                    Insert.Relation(item.Object, f, item.Value)
                Else
                    Dim mytype = GetFieldType(f)
                    If Not IsNothing(mytype) Then
                        Insert.Value(item.Object, f, item.Value, mytype)
                    Else
                        Return "Invalid Field type"
                    End If

                End If
            Next
        Catch ex As Exception
            Return ex.Message
        End Try

        Return "ok"
    End Function

    ''' <summary>
    ''' Writes one multi-row INSERT per table. Rows with a zero object or field are skipped, and so
    ''' are rows that already exist; those are not updated. Each accepted row is also added to ds.
    ''' Example: two new text rows give INSERT INTO [ShortText]([Object], [Field], [Value]) VALUES
    ''' (500,3,'a'),(500,4,'b''s'), with single quotes doubled inside the literals.
    ''' </summary>
    Public Function SaveMany(_object As List(Of SaveDto))

        Dim b = SortTBL(_object)
        For Each row In b
            Dim items = ""
            For Each X In row.Value
                If Not (X.Object = 0 Or X.Field = 0) Then
                    X.Table = row.Key
                    If RowExists(X) Is Nothing Then
                        If items <> String.Empty Then
                            items += ","
                        End If
                        items += "(" & X.Object.ToString & "," & X.field.ToString & ",'" & X.value.ToString.Replace("'", "''") & "')"
                        Insert.Memory.Value(X.Object, X.Field, X.Value, row.Key)
                    End If
                End If
            Next

            Dim ct = "INSERT INTO [" + row.Key + "]([Object], [Field], [Value]) VALUES " + items
            If items <> String.Empty Then
                DataAccess.WriteDB(ct, User.License)
            End If
            ' The cache is refreshed for each table even when nothing was inserted.
            UpdateRedis(row.Key)
        Next
        Return "ok"
    End Function

    ''' <summary>
    ''' Stores the whole in-memory table as a JSON array of Object, Field and Value under the key
    ''' "&lt;License&gt;:&lt;table&gt;" with an 18-hour expiry, replacing the previous snapshot.
    ''' </summary>
    Friend Sub UpdateRedis(_table As String)
        Dim d = ds.Tables(_table).AsEnumerable.Select(Function(t) New With {.[Object] = t("object"), .Field = t("Field"), .Value = t("Value")}).ToList()
        RedisDb.StringSet(User.License & ":" & _table, System.Text.Json.JsonSerializer.Serialize(d), TimeSpan.FromHours(18))
    End Sub

    Public Class Change
        ''' <summary>
        ''' Renumbers an id in every non-file table: in the Object and Field columns, and also in
        ''' the Value columns of Relation and Integer, where values hold ids. The parameters are
        ''' ByVal, so CLng only turns the local copies into numbers for the SQL text; ds is not
        ''' touched.
        ''' </summary>
        Shared Sub ObjectId(oldId As Object, newId As Object)
            oldId = CLng(oldId)
            newId = CLng(newId)
            For Each tbl In DataAccess.ReadTable("SELECT name FROM sys.tables WHERE is_filetable = 0")
                DataAccess.WriteDB("UPDATE [" & tbl(0) & "] SET [" & tbl(0) & "].[Object] = " & newId & " WHERE ((([" & tbl(0) & "].Object)=" & oldId & "));", User.License)
                DataAccess.WriteDB("UPDATE [" & tbl(0) & "] SET [" & tbl(0) & "].[field] = " & newId & " WHERE ((([" & tbl(0) & "].field)=" & oldId & "));", User.License)

                If tbl(0) = "Relation" Then
                    DataAccess.WriteDB("UPDATE [" & tbl(0) & "] SET [" & tbl(0) & "].[field] = " & newId & " WHERE ((([" & tbl(0) & "].field)=" & oldId & "));", User.License)
                    DataAccess.WriteDB("UPDATE [" & tbl(0) & "] SET [" & tbl(0) & "].[value] = " & newId & " WHERE ((([" & tbl(0) & "].value)=" & oldId & "));", User.License)
                End If

                If tbl(0) = "Integer" Then DataAccess.WriteDB("UPDATE [" & tbl(0) & "]  SET [" & tbl(0) & "].value=" & newId & " WHERE ((([" & tbl(0) & "].value)=" & oldId & "));", User.License)
            Next
        End Sub
    End Class

    Public Class Insert
        ''' <summary>
        ''' Gives one more than the largest Relation value, with a floor of 100000. An empty table
        ''' (DBNull) or a small maximum gives 100001; a maximum of 100250 gives 100251.
        ''' </summary>
        Shared Function NewObject() As Long
            Dim MaxValue As Object = DataAccess.ReadData("SELECT max(value) FROM [Relation]")
            If IsDBNull(MaxValue) OrElse MaxValue < 100000 Then
                MaxValue = 100000
            End If
            Return (MaxValue + 1)
        End Function

        ''' <summary>
        ''' Returns the lowest unused id above the smallest distinct in-memory Relation value over
        ''' 100000. Example: 100001, 100002 and 100005 give 100003. With no gap the result is the
        ''' maximum plus one; with no such values it defers to NewObject.
        ''' </summary>
        Shared Function iNewObject() As Long
            Dim r() As DataRow = ds.Tables("Relation").Select("value>100000")
            Dim v = (From row In r Group By key = row("value") Into g = First() Order By key Select key).ToArray
            If v.Length = 0 Then Return NewObject()
            Dim n As Object = v(0)
            For i As Long = 1 To v.Length - 1
                If v(i) - n > 1 Then
                    Return n + 1
                Else
                    n = v(i)
                End If
            Next
            Return n + 1
        End Function

        ''' <summary>
        ''' Inserts the relation only when the object and field are non-zero and the exact triple is
        ''' absent. It then adds the row to ds and refreshes the Relation cache.
        ''' </summary>
        Shared Sub Relation(newobject As Long, newfield As Long, newvalue As Long)
            If (newobject = 0 Or newfield = 0) = False Then
                Dim ck As Object
                ck = RowExists(New SaveDto With {.Object = newobject, .Field = newfield, .Value = newvalue, .Unique = True})
                If ck Is Nothing Then
                    Dim ct As String = "INSERT INTO [Relation]([Object], [Field], [Value]) VALUES(" & newobject & "," & newfield & "," & newvalue & ")"
                    DataAccess.WriteDB(ct, User.License)
                    Memory.Value(newobject, newfield, newvalue, "Relation")
                    UpdateRedis("Relation")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Upserts the single value of an object and field in the table named by the type's
        ''' SysName. IsSystem allows zero ids. A Nothing value does nothing. Here the second
        ''' argument to WriteDB is the value bound to the ? placeholder.
        ''' </summary>
        Shared Sub Value(newobject As Integer, newfield As Integer, newvalue As Object, Optional mytype As Integer = 0, Optional IsSystem As Boolean = False)
            If IsSystem = False AndAlso (newobject = 0 Or newfield = 0) Then
                Exit Sub
            End If
            Dim d As String = String.Empty

            If Not IsNothing(newvalue) Then
                d = _object.SysName(mytype)
                Dim ck As Object = RowExists(New SaveDto With {
                                      .Object = newobject,
                                      .Field = newfield,
                                      .Value = newvalue,
                                      .Unique = False
                                      })
                If IsNothing(ck) Then
                    Dim ct As String = "INSERT INTO [" & d & "]([Object], [Field], [Value]) VALUES(" & newobject & "," & newfield & ",?)"
                    DataAccess.WriteDB(ct, newvalue)
                    Memory.Value(newobject, newfield, newvalue, d)
                    UpdateRedis(d)
                Else
                    ' In-memory rows for the field are removed before the UPDATE, and the new
                    ' value is re-added afterwards, so ds keeps one row per field.
                    For Each ct As DataRow In ds.Tables(d).Select("object=" & newobject & " and field=" & newfield)
                        ds.Tables(d).Rows.Remove(ct)
                    Next
                    Dim ct2 As String = "UPDATE [" & d & "] Set [Value] = ? WHERE [Object] = " & newobject & " And [Field] = " & newfield
                    DataAccess.WriteDB(ct2, newvalue)
                    Memory.Value(newobject, newfield, newvalue, d)
                    UpdateRedis(d)
                End If
            End If
        End Sub

        Public Class Memory
            ''' <summary>
            ''' Adds a row by column name, skipping a Nothing or empty-text value.
            ''' </summary>
            Shared Sub Relation(newobject As Integer, newfield As Integer, newvalue As Object, mytype As String)
                If IsNothing(newvalue) = False Then
                    If newvalue.ToString.Length > 0 Then
                        Dim dta = ds.Tables(mytype)
                        Dim ct As DataRow = dta.NewRow()
                        ct.Item("object") = newobject
                        ct.Item("field") = newfield
                        ct.Item("value") = newvalue
                        ds.Tables(mytype).Rows.Add(ct)
                    End If
                End If

                ds.Tables("Relation").GetChanges()
            End Sub

            ''' <summary>
            ''' Adds the row positionally, so the table's columns must be ordered Object, Field,
            ''' Value; no empty check is made.
            ''' </summary>
            Shared Sub Value(newobject As Integer, newfield As Integer, newvalue As Object, mytype As String)
                ds.Tables(mytype).Rows.Add({newobject, newfield, newvalue})
            End Sub
        End Class


    End Class

    Public Class Edit
        ''' <summary>
        ''' Removes every row of this object and field from memory and then from the database; ids
        ''' of 0 or less are ignored.
        ''' </summary>
        Shared Sub Remove(objectid As Integer, Field As Integer, Table As String)
            If objectid > 0 Then
                Dim a() As DataRow = ds.Tables(Table).Select("object=" & objectid & " and field=" & Field)
                For Each d In a
                    ds.Tables(Table).Rows.Remove(d)
                Next
                DataAccess.WriteDB("delete from [" & Table & "]  WHERE ((([" & Table & "].object)=" & objectid & ")) AND ((([" & Table & "].field)=" & Field & "));", User.License)
            End If
        End Sub
        ''' <summary>
        ''' Removes all of the object's rows from one table, in memory and in the database.
        ''' </summary>
        Shared Sub Delete(objectid As Integer, Table As String)
            If objectid > 0 Then
                Dim a() As DataRow = ds.Tables(Table).Select("object=" & objectid)
                For Each d In a
                    ds.Tables(Table).Rows.Remove(d)
                Next
                DataAccess.WriteDB("delete from [" & Table & "]  WHERE ((([" & Table & "].object)=" & objectid & "));", User.License)
            End If
        End Sub
        ''' <summary>
        ''' Deletes an object entirely after an optional yes/no prompt. The order is database, then
        ''' memory, then every table's cache. The prompt still appears for a non-positive id, but
        ''' nothing is deleted.
        ''' </summary>
        Shared Sub Delete(objectid As Integer, Optional ask As Boolean = True)
            Dim a As MsgBoxResult = MsgBoxResult.Yes

            If ask Then a = MsgBox("Are you sure you want to delete " & objectid & " - " & _object.SysName(objectid), MsgBoxStyle.YesNo)

            If objectid > 0 Then
                If a = MsgBoxResult.Yes Then
                    Dim _obj = (LinqData(objectid))
                    DeleteFromDB(objectid)
                    Memory.Delete(objectid)
                    For Each mytbl As DataTable In ds.Tables
                        UpdateRedis(mytbl.TableName)
                    Next
                End If
            End If
        End Sub
        ''' <summary>
        ''' Deletes the rows the object owns in every table, Integer rows that use it as a field,
        ''' and Relation rows that point to it as a value or a field.
        ''' </summary>
        Shared Sub DeleteFromDB(objectid)
            If objectid > 0 Then
                For Each mytbl In ds.Tables
                    DataAccess.WriteDB("delete from [" & mytbl.tablename & "]  WHERE ((([" & mytbl.tablename & "].Object)=" & objectid & "));", User.License)
                    If mytbl.TableName = "Integer" Then
                        DataAccess.WriteDB("delete from [" & mytbl.tablename & "]  WHERE ((([" & mytbl.tablename & "].field)=" & objectid & "));", User.License)
                    End If
                Next
                DataAccess.WriteDB("delete from [Relation]  WHERE ((([Relation].value)=" & objectid & "));", User.License)
                DataAccess.WriteDB("delete from [Relation]  WHERE ((([Relation].field)=" & objectid & "));", User.License)
            End If
        End Sub
        ''' <summary>
        ''' Removes relations of an object and field, all of them when Valueid is Nothing, or only
        ''' that one value. Both SQL branches close the parentheses: Unrelate(500,7) gives
        ''' ...((Relation.Field)=7) ), and with value 101 gives ...((Relation.Field)=7) AND
        ''' ((Relation.Value)=101)).
        ''' </summary>
        Shared Sub Unrelate(Objectid As Object, Fieldid As Object, Optional Valueid As Object = Nothing)
            Objectid = CLng(Objectid)
            Fieldid = CLng(Fieldid)
            If Valueid IsNot Nothing Then Valueid = CLng(Valueid)
            Dim rows() As DataRow = ds.Tables("Relation").Select("Object=" & Objectid & " and  Field=" & Fieldid & If(Valueid Is Nothing, "", " and value=" & Valueid))
            For Each row In rows
                ds.Tables("Relation").Rows.Remove(row)
            Next
            Dim strSQL As Object = "DELETE FROM Relation WHERE (((Relation.Object)=" & Objectid & ")" & " AND ((Relation.Field)=" & Fieldid & ") " & (If(Valueid Is Nothing, ")", "AND ((Relation.Value)=" & Valueid & "))"))
            DataAccess.WriteDB(strSQL, User.License)
        End Sub

        Public Class Memory
            ''' <summary>
            ''' Memory-only removal: Relation rows are matched on the full triple, other tables on
            ''' object and field.
            ''' </summary>
            Shared Sub Delete(newobject As Integer, newfield As Integer, newvalue As Object, mytype As String)

                Dim c() As DataRow
                If mytype = "Relation" Then
                    c = ds.Tables(mytype).Select("[Object] = " & newobject & " AND [Field] = " & newfield & " AND [Value] = " & CLng(newvalue))
                Else
                    c = ds.Tables(mytype).Select("[Object] = " & newobject & " AND [Field] = " & newfield)
                End If


                If c.Length > 0 Then
                    For Each row In c
                        ds.Tables(mytype).Rows.Remove(row)
                        ds.Tables(mytype).GetChanges(CType(0, DataRowState))
                    Next
                End If

            End Sub

            ''' <summary>
            ''' Memory counterpart of DeleteFromDB. It removes the object's rows from every table,
            ''' rows using it as a field in Integer and Relation, and rows using it as a value in
            ''' Relation.
            ''' </summary>
            Shared Sub Delete(objectid)
                If objectid > 0 Then
                    For Each mytbl As DataTable In ds.Tables
                        Dim a() As DataRow = mytbl.Select("object=" & objectid)
                        If a.Length > 0 Then
                            For Each d In a
                                mytbl.Rows.Remove(d)
                            Next
                        End If
                        If mytbl.TableName = "Integer" Or mytbl.TableName = "Relation" Then
                            a = mytbl.Select("field=" & objectid)
                            If a.Length > 0 Then
                                For Each d In a
                                    mytbl.Rows.Remove(d)
                                Next
                            End If
                            If mytbl.TableName = "Relation" Then
                                a = mytbl.Select("value=" & objectid)
                                If a.Length > 0 Then
                                    For Each d In a
                                        mytbl.Rows.Remove(d)
                                    Next
                                End If
                            End If
                        End If
                    Next

                End If
            End Sub
        End Class
    End Class
End Module
