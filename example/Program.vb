Imports System.Dynamic
Imports System.Reflection
Imports System.Text.Json.Serialization
Imports System.Xml.Linq

''' <summary>
''' Does the web service's part: creates the DataProvider, signs in, loads the data and calls one
''' member named on the command line with JSON arguments, then prints the result as JSON.
'''   Example [--server S] [--database D] [--password P] [--license L] [--language N] [--sidebar N] Member [json ...]
''' Member is an IDataProvider member (Persons, Employees, ...) or Type.Member for a public Shared
''' call of the library (_rates.GetRate, CatholicEaster.Gregorian, ...).
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 2 when no member is named and 0 after printing. A name that matches nothing makes
    ''' First throw InvalidOperationException, and the called member's own exceptions arrive wrapped
    ''' in TargetInvocationException; neither is caught here.
    ''' </summary>
    Function Main(args As String()) As Integer
        ' The keys are lower case because option names are lowercased when read, so --Server and
        ' --server both replace "server". The password default is used only when
        ' SQLSTANDIN_PASSWORD is unset.
        Dim options As New Dictionary(Of String, String) From {
            {"server", "127.0.0.1"}, {"database", "Payroll"},
            {"password", If(Environment.GetEnvironmentVariable("SQLSTANDIN_PASSWORD"), "Stand1n-Pass")},
            {"license", "PAYROLL-LICENSE"}, {"language", "50"}, {"sidebar", ""}}
        Dim rest As New List(Of String)
        Dim i = 0
        While i < args.Length
            ' An option takes the next argument as its value and may stand anywhere. A final "--x"
            ' with nothing after it fails the bounds test and becomes positional, so "Persons
            ' --server" passes "--server" as the first JSON argument.
            If args(i).StartsWith("--") AndAlso i + 1 < args.Length Then
                options(args(i).Substring(2).ToLower) = args(i + 1)
                i += 2
            Else
                rest.Add(args(i))
                i += 1
            End If
        End While
        If rest.Count = 0 Then
            Console.Error.WriteLine("usage: Example [--server S] [--database D] [--password P] [--license L] [--language N] [--sidebar N] Member [json ...]")
            Return 2
        End If

        ' Order matters: Login yields the token, User reads its claims, and GetDB takes that user.
        ' The DataSet that GetDB returns is not used here.
        Dim provider As New SQLDataProvider.DataProvider
        Dim token As String = provider.Login(New Objects.LicenseDto With {
            .Guid = Guid.NewGuid.ToString,
            .License = New Objects.License With {.Server = options("server"), .DataBase = options("database"), .Password = options("password"), .Guid = options("license")}})
        ' CType is needed because If(…, Nothing, CInt(…)) would infer Integer and turn Nothing
        ' into 0. A non-numeric --language or --sidebar makes CInt throw.
        Dim user = provider.User(New Objects.UserDto With {
            .Token = token, .Language = CInt(options("language")),
            .Sidebar = If(options("sidebar") = "", CType(Nothing, Integer?), CInt(options("sidebar")))})
        provider.GetDB(user)

        Dim name = rest(0)
        Dim target As Object = provider
        Dim type As Type = GetType(SQLDataProvider.DataProvider)
        ' The type is the first one in the library's assembly with that simple name. Only the
        ' first two parts are used, so "A.B.C" calls B on A. With no target, only Shared methods
        ' can run.
        If name.Contains("."c) Then
            type = GetType(SQLDataProvider.DataProvider).Assembly.GetTypes().First(Function(t) t.Name = name.Split("."c)(0))
            name = name.Split("."c)(1)
            target = Nothing
        End If
        Dim callArgs = rest.Skip(1).ToList
        ' This takes the first public method of that name whose parameters beyond the given
        ' arguments are all optional. For FullData with one argument, 3 >= 1 and the last two are
        ' optional, so it matches.
        Dim method = type.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static).
            First(Function(m) m.Name = name AndAlso m.GetParameters.Length >= callArgs.Count AndAlso
                      m.GetParameters.Skip(callArgs.Count).All(Function(p) p.IsOptional))
        ' Given arguments are parsed to each parameter's type, and the rest take their defaults,
        ' so FullData "5" becomes {5, 0, False}. Arguments are JSON, so a String needs quotes:
        ' '"Ann"'.
        Dim values = method.GetParameters.Select(Function(p, n) If(n < callArgs.Count, FromJson(callArgs(n), p.ParameterType), p.DefaultValue)).ToArray
        ' Invoke returns Nothing for a Sub, and that prints as null.
        Dim result = method.Invoke(target, values)
        ' IgnoreCycles writes null where a reference loops back. The relaxed encoder leaves
        ' non-ASCII text unescaped.
        Console.WriteLine(JsonSerializer.Serialize(Plain(result), New JsonSerializerOptions With {
            .WriteIndented = True, .ReferenceHandler = ReferenceHandler.IgnoreCycles,
            .Encoder = System.Text.Encodings.Web.JavaScriptEncoder.UnsafeRelaxedJsonEscaping}))
        Return 0
    End Function

    ''' <summary>A JSON argument as the parameter's type; an Object parameter gets plain values and ExpandoObjects.</summary>
    Function FromJson(text As String, type As Type) As Object
        ' An Object parameter, such as Persons' info, would otherwise receive a JsonElement.
        If type Is GetType(Object) Then Return Dynamic(JsonDocument.Parse(text).RootElement)
        ' Case-insensitive matching lets {"employeeid":1} fill Employeeid.
        Return Unwrap(JsonSerializer.Deserialize(text, type, New JsonSerializerOptions With {.PropertyNameCaseInsensitive = True}))
    End Function

    ''' <summary>An Object property of a DTO (SaveDto.Value) gets a plain value too, not a JsonElement.</summary>
    Function Unwrap(value As Object) As Object
        ' This works in place and only one level deep. Object properties of DTOs nested inside
        ' other properties keep their JsonElement.
        If TypeOf value Is IList Then
            For Each item In CType(value, IList) : Unwrap(item) : Next
        ElseIf value IsNot Nothing AndAlso value.GetType.Namespace = "Objects" Then
            For Each p In value.GetType.GetProperties.Where(Function(q) q.PropertyType Is GetType(Object))
                ' For example, {"Value":12} gives the Integer 12.
                If TypeOf p.GetValue(value) Is JsonElement Then p.SetValue(value, Dynamic(p.GetValue(value)))
            Next
        End If
        Return value
    End Function

    Function Dynamic(e As JsonElement) As Object
        Select Case e.ValueKind
            Case JsonValueKind.Object
                ' Using the ExpandoObject through IDictionary lets members be added by name. A
                ' repeated key keeps its last value.
                Dim o As IDictionary(Of String, Object) = New ExpandoObject
                For Each p In e.EnumerateObject
                    o(p.Name) = Dynamic(p.Value)
                Next
                Return o
            Case JsonValueKind.Array : Return e.EnumerateArray.Select(AddressOf Dynamic).ToList
            ' 42 gives an Integer; 3.5 and 3000000000 give Decimals. A number beyond Decimal's
            ' range makes GetDecimal throw.
            Case JsonValueKind.Number : Return If(e.TryGetInt32(Nothing), CObj(e.GetInt32), e.GetDecimal)
            Case JsonValueKind.String : Return e.GetString
            Case JsonValueKind.True, JsonValueKind.False : Return e.GetBoolean
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>What JSON can show: a DataSet as its tables' row counts, a DataTable as its rows, XML as text.</summary>
    Function Plain(value As Object) As Object
        ' Only row counts are written, e.g. {"Employee": 12}.
        If TypeOf value Is DataSet Then Return CType(value, DataSet).Tables.Cast(Of DataTable).ToDictionary(Function(t) t.TableName, Function(t) t.Rows.Count)
        If TypeOf value Is DataTable Then
            Dim table = CType(value, DataTable)
            ' DBNull cells become null through Plain.
            Return table.Rows.Cast(Of DataRow).Select(Function(r) table.Columns.Cast(Of DataColumn).ToDictionary(Function(c) c.ColumnName, Function(c) Plain(r(c)))).ToList
        End If
        If TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is XNode Then Return value.ToString
        ' These are tested before IEnumerable because a String would otherwise become a list of
        ' characters, and an ExpandoObject a list of pairs.
        If TypeOf value Is ExpandoObject OrElse TypeOf value Is String Then Return value
        ' Dictionary(Of Integer, Object) from FullData lands here, so key 7 is written as "7".
        If TypeOf value Is IDictionary Then
            Dim d As New Dictionary(Of String, Object)
            For Each entry As DictionaryEntry In CType(value, IDictionary)
                d(entry.Key.ToString) = Plain(entry.Value)
            Next
            Return d
        End If
        ' Byte arrays are kept whole, so the serializer writes them as one Base64 string.
        If TypeOf value Is IEnumerable AndAlso Not TypeOf value Is Byte() Then Return CType(value, IEnumerable).Cast(Of Object).Select(AddressOf Plain).ToList
        ' DTOs pass unchanged, so a DataTable inside a DTO property is not converted.
        Return value
    End Function
End Module
