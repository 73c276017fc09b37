' Reads settings stored as XML in the Xml table and caches them in a shared document that is
' parsed on first use. Upload writes a file to the store through _xml.Upload and empties the
' cache, so the next lookup reparses the stored copy. GetSetting resolves an id, name and group to
' the name-to-integer pairs in force on a date. GetAllSettings serialises those pairs to JSON, the
' GetFlatShedule overloads expand them into date-times over a day range, and GetDefaults reads one
' nested element value.
Imports System.Xml.Linq
Partial Public Class _settings

    Private Shared xdoc As New XDocument

    Public Shared Sub Upload(ByVal file As String)
        _xml.Upload(_data.ds.Tables("Relation").Select("object=100010 and field=" & _data._structure.field.identif.settings)(0)("value"), _data._structure.field.identif.setup, file)
        ' Emptying the cache forces the next lookup to parse the freshly stored settings.
        xdoc = New XDocument
    End Sub

    Public Shared Function GetAllSettings(ByVal id As String, ByVal name As String, ByVal group As String, ByVal dt As Date) As Object
        Return System.Text.Json.JsonSerializer.Serialize(GetSetting(id, name, group, dt))
    End Function
    Public Shared Function GetDBSettings(ByVal objectid As Integer)
        Dim _relates As DataRow() = _data.ds.Tables("Relation").Select("object=" & objectid & " and field=" & _data._structure.field.identif.settings)
        Dim _xml As DataRow() = _data.ds.Tables("Xml").Select("field=" & _data._structure.field.identif.setup)
        Return (From r In _relates Join s In _xml On r("value") Equals s("object") Select s("value")).SingleOrDefault
    End Function

    Public Shared Function GetSetting(ByVal id As String, ByVal name As String, ByVal group As String, ByVal dt As Date) As Object
        If xdoc.Elements.Count = 0 Then
            xdoc = XDocument.Parse(GetDBSettings(100010))
        End If
        If dt = Nothing Then dt = Today
        ' Picks elements tagged id whose name attribute matches, then their children whose name
        ' matches group; the loop walks those children.
        Dim req = From d As XElement In (From x As XElement In xdoc.Descendants(id) Where x.Attribute("name") = name).Elements Where d.Attribute("name") = group
        Dim _buff As New Dictionary(Of String, Integer)
        For Each x As XElement In req.Elements
            If x.Name.LocalName = "Date" Then
                ' The literal FirstDate is rewritten in the cached document to the minimum date,
                ' so that entry always applies, and the rewrite lasts for later calls.
                If x.Value = "FirstDate" Then
                    x.Value = Format(Date.MinValue, "yyyy-MM-dd")
                End If
                ' Each Date on or before dt replaces the whole result with the Set under the same
                ' parent, so the last qualifying Date wins; values are converted to Integer.
                If dt >= Date.ParseExact(x.Value.Trim, "yyyy-MM-dd", Nothing) Then
                    _buff = New Dictionary(Of String, Integer)
                    For Each c As XElement In x.Parent.Element("Set").Elements
                        _buff.Add(c.Attribute("name").Value, c.Attribute("value").Value)
                    Next
                End If
            End If
        Next
        ' Empty when nothing matched.
        Return _buff
    End Function
    Public Shared Function GetFlatShedule(ByVal id As String, ByVal name As String, ByVal group As String, ByVal DateStart As Date, ByVal DateEnd As Date)

        Dim res As New List(Of Date)

        ' Both ends are included: DateStart Jan 1 and DateEnd Jan 3 give three days.
        For indx As Long = 0 To DateDiff(DateInterval.Day, DateStart, DateEnd)
            Dim newday As Date = DateAdd(DateInterval.Day, indx, DateStart)
            ' Settings are looked up once per day at DateStart, and a time is kept when the
            ' weekday code And the setting value is nonzero.
            For Each setting In GetSetting(id, name, group, DateStart)
                If _attendance._weekDaysCode(newday.DayOfWeek) And setting.Value Then
                    ' The setting key is read as a time and joined to the day's date.
                    res.Add(Date.ParseExact(Format(newday, "yyyy-MM-dd") & " " & Format(CDate(setting.Key), "HH:mm tt"), "yyyy-MM-dd HH:mm tt", Nothing))
                End If
            Next
        Next

        Return res
    End Function
    ''' <summary>
    ''' Same expansion as the overload above, with the bounds taken from a PeriodDto.
    ''' </summary>
    Public Shared Function GetFlatShedule(ByVal id As String, ByVal name As String, ByVal group As String, ByVal period As Objects.PeriodDto)

        Dim res As New List(Of Date)

        For indx As Long = 0 To DateDiff(DateInterval.Day, period.DateStart, period.DateEnd)
            Dim newday As Date = DateAdd(DateInterval.Day, indx, period.DateStart)
            For Each setting In GetSetting(id, name, group, period.DateStart)
                If _attendance._weekDaysCode(newday.DayOfWeek) And setting.Value Then
                    res.Add(Date.ParseExact(Format(newday, "yyyy-MM-dd") & " " & Format(CDate(setting.Key), "HH:mm tt"), "yyyy-MM-dd HH:mm tt", Nothing))
                End If
            Next
        Next

        Return res
    End Function
    Public Shared Function GetDefaults(ByVal name As String, ByVal group As String, ByVal item As String)
        If xdoc.Elements.Count = 0 Then
            ' With an empty cache, a fixed settings file is uploaded to the store first, then
            ' parsed back from it.
            Upload("D:\AlviVio\Settings.xml")
            xdoc = XDocument.Parse(GetDBSettings(100010))
        End If
        ' A missing element at any of the three levels makes this throw.
        Return xdoc.Element(name).Element(group).Element(item).Value
    End Function
End Class
