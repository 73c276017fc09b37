' Keeps rate schedules as XML in a shared cached document and turns the schedule in effect on a
' date into a rate, an amount or a lookup table. Upload loads a file into the cache and saves its
' text to the Xml store, while GetRates parses the stored text only when the cache is still empty.
' The call path is GetRate to GetRates, which picks the Proclamation in force, then GetRange,
' which reads that element. GetRange returns different shapes depending on its first recognised
' child: a Double from Range bands, a dictionary from TRates, Rates or Rules, or the element's
' text.
Imports System.Xml.Linq
Imports Objects
Partial Public Class _rates

    ''' <summary>
    ''' Starts empty; the first Upload or GetRates fills it, and every later call reuses it.
    ''' </summary>
    Private Shared xdoc As New XDocument

    Public Shared Sub Upload(ByVal file As String)
        ' Replacing the cache here lets later GetRates calls use the new file without reparsing
        ' the stored copy.
        xdoc = XDocument.Load(file)
        Dim data As New List(Of SaveDto)
        ' The target object is the value in the first matching Relation row; if none matches,
        ' indexing the empty array throws.
        data.Add(New SaveDto With {.Object = _data.ds.Tables("Relation").Select("object=100010 and field=" & _data._structure.field.identif.settings)(0)("value"), .Field = _data._structure.field.identif.rate, .Value = xdoc.ToString, .Table = _data._structure.DataType.Xml})
        _data.Save(data)
    End Sub

    Public Shared Function GetDBRates(ByVal objectid As Integer)
        Dim _relates As DataRow() = _data.ds.Tables("Relation").Select("object=" & objectid & " and field=" & _data._structure.field.identif.settings)
        Dim _xml As DataRow() = _data.ds.Tables("Xml").Select("field=" & _data._structure.field.identif.rate)
        ' Joins Relation values to Xml object ids; SingleOrDefault gives Nothing when nothing
        ' joins and throws when more than one row joins.
        Return (From r In _relates Join s In _xml On r("value") Equals s("object") Select s("value")).SingleOrDefault
    End Function
    Public Shared Function GetAllRates(ByVal Rate As String, ByVal dt As Date) As Object
        ' An unset Date equals the default value, so callers can pass Nothing to mean today.
        If dt = Nothing Then dt = Today
        Dim rates = GetRates(Rate, dt)
        Return If(IsNothing(rates), Nothing, rates.ToString)
    End Function
    Public Shared Function GetRates(ByVal Rate As String, ByVal dt As Date) As XElement
        Dim schedule As Object = GetDBRates(100010)
        Dim _buff As XElement = Nothing
        If Not IsNothing(schedule) Then
            ' The stored schedule is parsed only into an empty cache, so a document loaded by
            ' Upload takes precedence.
            If xdoc.Elements.Count = 0 Then
                xdoc = XDocument.Parse(schedule)
            End If
            ' Later Proclamations in document order overwrite earlier ones, so with Dates
            ' 2020-01-01 and 2022-01-01 and dt 2021-06-01, the first one is kept.
            For Each x In xdoc.Elements.First.Elements(Rate).Elements
                If x.Name = "Proclamation" Then
                    For Each d As XElement In x.Elements
                        If d.Name = "Date" Then
                            ' ParseExact throws if a Date text is not in yyyy-MM-dd form.
                            If dt >= Date.ParseExact(d.Value.Trim, "yyyy-MM-dd", Nothing) Then
                                _buff = x
                            End If
                        End If
                    Next
                End If
            Next
        End If

        ' Nothing when no schedule is stored or no Proclamation has started by dt.
        Return _buff
    End Function
    Public Shared Function GetRate(ByVal amount As Decimal, ByVal Rate As String, ByVal dt As Date, Optional ByVal Category As String = Nothing, Optional ByVal Value As Boolean = False) As Object
        If dt = Nothing Then dt = Today
        Return GetRange(amount, GetRates(Rate, dt), dt, Category, Value)
    End Function
    Public Shared Function GetRange(ByVal amount As Decimal, ByVal RGroup As XElement, ByVal dt As Date, ByVal Category As String, ByVal Value As Boolean) As Object

        Dim res As Double = 0
        Dim mfrom As Decimal
        mfrom = 0
        Dim mto As Decimal
        mto = 0
        Dim mrate As Decimal
        mrate = 0
        If Not IsNothing(RGroup) Then
            Dim data As XElement = RGroup
            If RGroup.Elements("Category").Count > 0 Then
                If Not IsNothing(Category) Then
                    ' When no Category has a matching type attribute, data becomes Nothing.
                    data = (From c As XElement In RGroup.Elements Where c.Attribute("type") = Category).SingleOrDefault
                End If
            End If
            ' A leaf element carries a plain value, returned as its text.
            If data.Elements.Count = 0 Then Return data.ToString
            For Each x As XElement In data.Elements
                ' Range bands are tiered: with Value True each band adds its slice times its rate,
                ' otherwise the rate of the last band reached is kept. For bands max=100 at 0.1,
                ' max=500 at 0.2 and an open band at 0.3 with amount 300, the total is 100*0.1 +
                ' 200*0.2 = 50, and the rate is 0.2.
                If x.Name.LocalName = "Range" Then
                    Dim tmp As XAttribute
                    tmp = x.Attribute("max")
                    If Not IsNothing(tmp) Then
                        mto = tmp.Value.Trim
                    Else
                        ' A band without max is open-ended, so its top is the amount itself.
                        mto = amount
                    End If
                    mrate = x.Attribute("value").Value.Trim
                    If amount > 0 Then
                        If amount > mfrom Then
                            If mto > 0 Then
                                If mto > amount Then
                                    If Value = True Then
                                        res += (amount - mfrom) * mrate
                                    Else
                                        res = mrate
                                    End If
                                Else
                                    If Value = True Then
                                        res += (mto - mfrom) * mrate
                                    Else
                                        res = mrate
                                    End If
                                End If
                            Else
                                If Value = True Then
                                    res += (amount - mfrom) * mrate
                                Else
                                    res = mrate
                                End If
                            End If

                        End If
                        ' The top of this band becomes the floor of the next one.
                        mfrom = mto
                    Else
                        ' For a zero or negative amount, the rate of the last Range band is the
                        ' result.
                        res = mrate
                    End If
                ElseIf x.Name.LocalName = "TRates" Then
                    ' Returns at once with name to rate, taking for each child the last Date on or
                    ' before dt, or 0 if there is none, multiplied by amount unless amount is 0. A
                    ' repeated name makes Add throw.
                    Dim r As Decimal = Nothing
                    Dim s As New Dictionary(Of String, Decimal)
                    For Each c As XElement In x.Elements
                        r = Nothing
                        For Each d As XElement In c.Elements
                            If d.Name.LocalName = "Date" Then
                                If dt >= Date.ParseExact(d.Attribute("date").Value.Trim, "yyyy-MM-dd", Nothing) Then
                                    r = d.Attribute("value").Value
                                End If
                            End If
                        Next
                        If amount = 0 Then
                            s.Add(c.Attribute("name").Value, r)
                        Else
                            s.Add(c.Attribute("name").Value, r * amount)
                        End If
                    Next
                    Return s
                ElseIf x.Name.LocalName = "Rates" Then
                    ' Builds one table per child, keyed by element name. A leading Rate child
                    ' seeds it with its on attribute, and Range children add max to value, with
                    ' key 24 used only when a child's first Range has no max and no Rate seeded
                    ' the table.
                    Dim r As Decimal = Nothing
                    Dim s As New Dictionary(Of String, Object)
                    For Each c As XElement In x.Elements
                        Dim f As New Dictionary(Of Decimal, Decimal)
                        If c.Elements.First.Name.LocalName = "Rate" Then
                            Dim z As New Dictionary(Of String, Decimal)
                            z.Add(c.Elements.First.Attribute("on").Value, c.Elements.First.Attribute("value").Value)
                            s.Add(c.Name.LocalName, z)
                        End If

                        For Each d As XElement In c.Elements
                            If d.Name.LocalName = "Range" Then
                                r = d.Attribute("value").Value
                                If s.ContainsKey(c.Name.LocalName) Then
                                    s(c.Name.LocalName).Add(d.Attribute("max").Value, r)
                                Else
                                    If IsNothing(d.Attribute("max")) Then
                                        f.Add(24, r)
                                    Else
                                        f.Add(d.Attribute("max").Value, r)
                                    End If

                                    s.Add(c.Name.LocalName, f)
                                End If
                            End If
                        Next
                    Next
                    Return s
                ElseIf x.Name.LocalName = "Rules" Then
                    ' Rules map each name attribute to its value text.
                    Dim s As New Dictionary(Of String, String)
                    For Each c As XElement In x.Elements
                        s.Add(c.Attribute("name").Value, c.Attribute("value").Value)
                    Next
                    Return s
                End If

            Next
        End If
        ' Still 0 when RGroup is Nothing or no band applied.
        Return res
    End Function

End Class
