Imports SQLDataProvider

''' <summary>
''' Companies, the calendar, settings and rates on the seed of 50-companies-calendar.sql.
''' </summary>
Public Class CompanyCalendarSettingsTests

    <Fact>
    Public Sub CompanyFindsWhatCompaniesFinds()
        SignIn()
        ' Company 0 stands for every company here.
        Dim all = Provider.Companies(0).Select(Function(c) c.id).ToList
        Assert.Contains(100020, all)
        Assert.Contains(100021, all)
        ' Company(0) must return the same ids in the same order as Companies(0).
        Assert.Equal(all, Provider.Company(0).Select(Function(c) c.id).ToList)
        Dim acme = Assert.Single(Provider.Company(100020))
        Assert.Equal("Acme Ltd", acme.Name)
        Assert.Contains("Samora Avenue", acme.Address)
        ' Setting and Rates come back as raw text: the test only checks substrings of them.
        Assert.Contains("<Currency>TZS", acme.Setting)
        Assert.Contains("Workingday", acme.Rates)
        ' A company without an address gives Nothing, not an empty string.
        Assert.Null(Assert.Single(Provider.Companies(100021)).Address)
    End Sub

    <Fact>
    Public Sub AsTableGivesEachLinkedObjectItsCompanies()
        SignIn()
        ' AsTable has one row per linked object: "key" is the object id and "Leafs" holds its list
        ' of companies.
        Dim rows = _company.AsTable.Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("key")), Function(r) r("Leafs"))
        Assert.Equal(100020, Assert.Single(rows(50011)).id)
        Assert.Equal("Beta Traders", CStr(Assert.Single(rows(50012)).Name))
    End Sub

    <Fact>
    Public Sub EventsCarryAccountColourDateAndRecurrence()
        SignIn()
        Dim events = Provider.Events.ToDictionary(Function(e) e.id)
        Assert.Equal(#6/17/2024#, events(50105).Date)
        Assert.Equal("Public holidays", events(50105).Account.Name)
        Assert.Equal("#2e7d32", events(50105).Color)
        ' The recurrence code is passed through exactly as stored.
        Assert.Equal("WK0101-10080", events(50106).Recurrence)
    End Sub

    <Theory>
    <InlineData("2024-03-29", "2024-04-26", "Good Friday 2024-03-29,Easter 2024-03-31,Union Day 2024-04-26", 4)>
    <InlineData("2025-04-19", "2025-04-20", "Easter 2025-04-20", 0)>
    <InlineData("2024-06-01", "2024-06-30", "Eid al-Adha 2024-06-17", 4)>
    Public Sub EventsListKeepsTheOccurrencesOfThePeriod(start As Date, [end] As Date, holidays As String, meetings As Integer)
        SignIn()
        Dim list = Provider.EventsList(0, New Objects.PeriodDto With {.DateStart = start, .DateEnd = [end]})
        ' The result is keyed by account name; each pair is an occurrence name and its date, and
        ' all three cases list them in date order.
        Assert.Equal(holidays, String.Join(",", list("Public holidays").Select(Function(e) e.Key & " " & e.Value.ToString("yyyy-MM-dd"))))
        ' The guard is needed because an account with no occurrence in the period, as in the
        ' one-day Easter 2025 case, may be missing from the dictionary.
        Assert.Equal(meetings, If(list.ContainsKey("Company events"), list("Company events").Count, 0))
    End Sub

    <Fact>
    Public Sub SettingsDefaultsUploadsTheSettingsFileAndReadsIt()
        SignIn()
        ' A fresh GUID as the stamp means a match can only come from the file this run writes.
        Dim file = "D:\AlviVio\Settings.xml", stamp = Guid.NewGuid.ToString
        ' The settings stored for 100010 serve as the base, so only the stamp differs from what is
        ' seeded.
        Dim settings = XElement.Parse(_settings.GetDBSettings(100010))
        settings.Element("Defaults").SetElementValue("Stamp", stamp)
        settings.Save(file)
        Try
            ' As in a new run, where nothing is parsed yet and GetDefaults uploads the file first.
            GetType(_settings).GetField("xdoc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, New XDocument)
            Assert.Equal(stamp, Provider.Settings_Defaults("Settings", "Defaults", "Stamp"))
            ' A later upload is read at once.
            settings.Element("Defaults").SetElementValue("Stamp", stamp & "-2")
            settings.Save(file)
            ' There is no reset before this read: Upload alone must make the new stamp visible.
            _settings.Upload(file)
            Assert.Equal(stamp & "-2", Provider.Settings_Defaults("Settings", "Defaults", "Stamp"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Theory>
    <InlineData("Office", "Standard", "2019-12-31", "{}")>
    <InlineData("Office", "Standard", "2024-06-30", "{""08:00"":31,""17:00"":31}")>
    <InlineData("Office", "Standard", "2024-07-01", "{""08:00"":63,""13:00"":32,""17:00"":31}")>
    <InlineData("Depot", "Shift", "1900-01-01", "{""06:00"":63,""14:00"":63}")>
    Public Sub TheLastSetOnOrBeforeTheDateIsInForce(name As String, group As String, dt As Date, expected As String)
        SignIn()
        ' The result maps each start time to a weekday mask. Before any set (2019) it is "{}".
        ' From 2024-07-01 a newer set adds 13:00 and widens 08:00 to mask 63. The Depot set is
        ' already in force on 1900-01-01.
        Assert.Equal(expected, CStr(_settings.GetAllSettings("WorkShedule", name, group, dt)))
    End Sub

    <Fact>
    Public Sub FlatSheduleJoinsTimesToTheWeekdaysOfTheMask()
        SignIn()
        Dim june As List(Of Date) = _settings.GetFlatShedule("WorkShedule", "Office", "Standard", #6/1/2024#, #6/30/2024#)
        ' The June set has mask 31 for both times, and June 2024 has 20 weekdays, so the count is
        ' 20 × 2 = 40. June 1 and 2 fall on a weekend, so the first entry is Monday June 3 at
        ' 08:00.
        Assert.Equal(40, june.Count)
        Assert.Equal(#6/3/2024 8:00:00 AM#, june(0))
        Dim week As List(Of Date) = _settings.GetFlatShedule("WorkShedule", "Office", "Standard", New Objects.PeriodDto With {.DateStart = #7/5/2024#, .DateEnd = #7/7/2024#})
        ' The July set: Friday 5th gets 08:00 and 17:00 (masks 63 and 31); Saturday 6th gets 08:00
        ' and 13:00 (masks 63 and 32, so bit 32 covers Saturday); Sunday 7th gets nothing.
        Assert.Equal({#7/5/2024 8:00:00 AM#, #7/5/2024 5:00:00 PM#, #7/6/2024 8:00:00 AM#, #7/6/2024 1:00:00 PM#}, week)
    End Sub

    <Theory>
    <InlineData("2019-06-30", 0)>
    <InlineData("2021-06-30", 130500)>
    <InlineData("2024-06-30", 128000)>
    Public Sub TheLastProclamationOnOrBeforeTheDateIsInForce(dt As Date, tax As Double)
        SignIn()
        ' The tax on a salary of 1,000,000 under the proclamation in force: none before the first
        ' (0), then 130500, then 128000.
        Assert.Equal(tax, CDbl(_rates.GetRate(1000000, "SalaryTax", dt, Nothing, True)))
    End Sub

    <Fact>
    Public Sub RatesOfTheSeededGroups()
        SignIn()
        ' With no key, the rate comes back as nested dictionaries: group, then member, then rate.
        Assert.Equal(0.05D, _rates.GetRate(0, "PSSSF", #6/30/2024#)("Employee")("Basic Salary"))
        Assert.Equal(1.5, CDbl(_rates.GetRate(0, "Overtime", #6/30/2024#, "Workingday")))
        Assert.Contains("value=""0.09""", _rates.GetAllRates("SalaryTax", #6/30/2021#))
        ' Before any proclamation there is no rate text at all, which matches the tax of 0 above.
        Assert.Null(_rates.GetAllRates("SalaryTax", #6/30/2019#))
    End Sub

    <Fact>
    Public Sub RatesUploadWritesWhereTheNextRunReads()
        SignIn()
        ' The seeded text is kept so the Finally block can restore it.
        Dim seeded As String = _rates.GetDBRates(100010), file = IO.Path.GetTempFileName()
        Dim rates = XElement.Parse(seeded)
        rates.Element("Overtime").Descendants("Range").First.SetAttributeValue("value", "1.75")
        rates.Save(file)
        Try
            _rates.Upload(file)
            ' GetDBRates reads back from the database, so this proves the upload was stored, not
            ' just cached.
            Assert.Equal("1.75", XElement.Parse(_rates.GetDBRates(100010)).Element("Overtime").Descendants("Range").First.Attribute("value").Value)
        Finally
            ' Restoring matters because other tests expect the seeded Overtime rate of 1.5.
            IO.File.WriteAllText(file, seeded)
            _rates.Upload(file)
            IO.File.Delete(file)
        End Try
    End Sub
End Class
