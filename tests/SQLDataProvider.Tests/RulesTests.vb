Imports SQLDataProvider

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Rules that need no server: the token claims, Easter, rate tiers, business days and Pivot.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub LoginTokenCarriesTheLicenseClaims()
        ' Login needs no server; the claims are read back from the token by GetClaimValue.
        Dim token As String = New DataProvider().Login(New Objects.LicenseDto With {
            .Guid = "client-1",
            .License = New Objects.License With {.Server = "127.0.0.1", .DataBase = "Payroll", .Password = "Pass-of-LIC-9", .Guid = "LIC-9"}})
        Assert.Equal("127.0.0.1", _data.GetClaimValue(token, "Server"))
        Assert.Equal("Payroll", _data.GetClaimValue(token, "DataBase"))
        Assert.Equal("Pass-of-LIC-9", _data.GetClaimValue(token, "Password"))
        Assert.Equal("LIC-9", _data.GetClaimValue(token, "License"))
        Assert.Equal("client-1", _data.GetClaimValue(token, "Guid"))
        ' The Redis claim is formed from the server address with port 5002, although the license
        ' names no Redis address.
        Assert.Equal("127.0.0.1:5002", _data.GetClaimValue(token, "Redis"))
        ' A token signed with another key gives no claims.
        Dim forged = token.Substring(0, token.LastIndexOf("."c) + 1) & "AAAA"
        ' The token keeps its first parts, but the text after its last dot becomes AAAA, so it no
        ' longer checks and gives no claims.
        Assert.Null(_data.GetClaimValue(forged, "License"))
        ' The token is encrypted: none of its parts shows the password or the server.
        For Each part In token.Split("."c)
            ' Each dot-separated part is base64url-decoded and read as Latin1, which maps every
            ' byte to a character, so no plain value can hide.
            Dim decoded = System.Text.Encoding.Latin1.GetString(Microsoft.IdentityModel.Tokens.Base64UrlEncoder.DecodeBytes(part))
            Assert.DoesNotContain("Pass-of-LIC-9", decoded)
            Assert.DoesNotContain("127.0.0.1", decoded)
        Next
        ' A token with the same keys whose lifetime has run out gives no claims.
        Dim settings As New _login.JwtSettings()
        Dim handler As New System.IdentityModel.Tokens.Jwt.JwtSecurityTokenHandler()
        ' The token is built with the same JwtSettings key and EncryptionKey and the same HS256
        ' and A256KW/A128CBC-HS256 algorithms, but it expired an hour ago. Only its lifetime can
        ' make it fail.
        Dim expired = handler.WriteToken(handler.CreateJwtSecurityToken(
            issuer:=Nothing, audience:=Nothing, subject:=New Security.Claims.ClaimsIdentity({New Security.Claims.Claim("License", "LIC-9")}),
            notBefore:=Date.UtcNow.AddHours(-2), expires:=Date.UtcNow.AddHours(-1), issuedAt:=Date.UtcNow.AddHours(-2),
            signingCredentials:=New Microsoft.IdentityModel.Tokens.SigningCredentials(New Microsoft.IdentityModel.Tokens.SymmetricSecurityKey(Text.Encoding.UTF8.GetBytes(settings.key)), "HS256"),
            encryptingCredentials:=New Microsoft.IdentityModel.Tokens.EncryptingCredentials(New Microsoft.IdentityModel.Tokens.SymmetricSecurityKey(Text.Encoding.UTF8.GetBytes(settings.EncryptionKey)), "A256KW", "A128CBC-HS256")))
        Assert.Null(_data.GetClaimValue(expired, "License"))
    End Sub

    <Theory>
    <InlineData(2024, 3, 31, 5, 5)>
    <InlineData(2025, 4, 20, 4, 20)>
    <InlineData(2000, 4, 23, 4, 30)>
    Public Sub EasterDates(year As Integer, cMonth As Integer, cDay As Integer, oMonth As Integer, oDay As Integer)
        ' 2024 gives Western 31 March and Orthodox 5 May; 2025 gives 20 April for both; 2000 gives
        ' 23 April and 30 April. FromYear returns year, month and day as one array.
        Assert.Equal(New Date(year, cMonth, cDay), CDate(CatholicEaster.Gregorian(year)))
        Assert.Equal({year, oMonth, oDay}, OrthodoxEaster.FromYear(year))
    End Sub

    <Fact>
    Public Sub RangeTiersAreProgressiveOrGiveTheRateOfTheBand()
        ' The rate is 0.1 up to 100, 0.2 up to 200 and 0.3 above that, because the last Range has
        ' no max.
        Dim tiers = XElement.Parse("<Proclamation><Date>2020-01-01</Date><Range max=""100"" value=""0.1""/><Range max=""200"" value=""0.2""/><Range value=""0.3""/></Proclamation>")
        ' Progressive: 100 × 0.1 + 50 × 0.2 = 20.
        Assert.Equal(20.0, _rates.GetRange(150, tiers, #1/1/2024#, Nothing, True))
        ' With False, the rate of the band that holds 150 is returned instead of an amount.
        Assert.Equal(0.2, _rates.GetRange(150, tiers, #1/1/2024#, Nothing, False))
        ' Open top tier: 10 + 20 + 100 * 0.3.
        Assert.Equal(60.0, _rates.GetRange(300, tiers, #1/1/2024#, Nothing, True))
        ' Zero or less gives the value of the last tier.
        Assert.Equal(0.3, _rates.GetRange(0, tiers, #1/1/2024#, Nothing, True))
    End Sub

    <Fact>
    Public Sub CategoriesTRatesRatesAndRules()
        Dim overtime = XElement.Parse("<Overtime><Category type=""Workingday""><Range value=""1.5""/></Category><Category type=""Holiday""><Range value=""2""/></Category></Overtime>")
        ' The category argument picks the Category whose type matches, so Holiday gives 2.
        Assert.Equal(2.0, _rates.GetRange(10, overtime, #1/1/2024#, "Holiday", False))

        Dim trates = XElement.Parse("<P><TRates><Item name=""Fuel""><Date date=""2020-01-01"" value=""0.05""/><Date date=""2024-01-01"" value=""0.07""/></Item></TRates></P>")
        ' With an amount of 0 the rate itself comes back. On 1 June 2023 the 2020 entry applies,
        ' since the 2024 entry is not yet in force.
        Assert.Equal(0.05D, _rates.GetRange(0, trates, #6/1/2023#, Nothing, False)("Fuel"))
        ' From 2024 the rate is 0.07, and 200 × 0.07 = 14.
        Assert.Equal(14D, CDec(_rates.GetRange(200, trates, #6/1/2024#, Nothing, False)("Fuel")))

        Dim rates = XElement.Parse("<P><Rates><Employee><Rate on=""Basic Salary"" value=""0.05""/></Employee><Employer><Range max=""10"" value=""0.1""/><Range max=""20"" value=""0.2""/></Employer></Rates></P>")
        ' Employee rates are keyed by their on attribute. Employer ranges are keyed by their max
        ' as a Decimal, so 20D gives 0.2.
        Dim r = _rates.GetRange(0, rates, #1/1/2024#, Nothing, False)
        Assert.Equal(0.05D, r("Employee")("Basic Salary"))
        Assert.Equal(0.2D, r("Employer")(20D))

        Dim rules = XElement.Parse("<P><Rules><Rule name=""Rounding"" value=""2""/></Rules></P>")
        ' Rules come back by name, with the value attribute as given.
        Assert.Equal("2", CStr(_rates.GetRange(0, rules, #1/1/2024#, Nothing, False)("Rounding")))
    End Sub

    <Fact>
    Public Sub BusinessDaysCountWeekdaysUpToTheEnd()
        ' Monday 1 to Monday 8 January: the weekdays 1–5 count, and the end day itself does not.
        Assert.Equal(5, _date.BusinessDays(New Objects.Period With {.DateStart = #1/1/2024#, .DateEnd = #1/8/2024#}))
        ' Saturday, Sunday and the excluded end day leave 0.
        Assert.Equal(0, _date.BusinessDays(New Objects.Period With {.DateStart = #1/6/2024#, .DateEnd = #1/8/2024#}))
    End Sub

    <Theory>
    <InlineData(Extensions.PivotAction.Sum, 17, 37)>
    <InlineData(Extensions.PivotAction.Count, 2, 3)>
    <InlineData(Extensions.PivotAction.Max, 10, 30)>
    Public Sub PivotMergesRowsOfOneKey(action As Extensions.PivotAction, cell As Integer, total As Integer)
        ' Object 1 has 10 and 7 under field 5181 and 20 under 5182; object 2 has 5 under 5181. Sum
        ' gives 17 and a row total of 37. Count gives 2 and 3. Max gives 10 and a total of 30,
        ' because the total adds the cells after the action.
        Dim source As New DataTable
        source.Columns.Add("object", GetType(Integer))
        source.Columns.Add("field", GetType(Integer))
        source.Columns.Add("value", GetType(Integer))
        ' Field ids as pivot names, as the Relation table holds them: not column numbers.
        For Each row In {({1, 5181, 10}), ({1, 5182, 20}), ({2, 5181, 5}), ({1, 5181, 7})}
            source.Rows.Add(row(0), row(1), row(2))
        Next
        Dim pivot = Extensions.Pivot(source, {}, "object", "field", "value", action, True)
        ' DataRowCollection.Find works only with a primary key, so this also shows that the pivot
        ' is keyed on the object column.
        Dim first = pivot.Rows.Find(1)
        Assert.Equal(cell, first("5181"))
        Assert.Equal(total, CInt(first("Sum")))
        Assert.Equal(2, pivot.Rows.Count)
    End Sub

End Class
