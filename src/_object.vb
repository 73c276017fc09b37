' Answers questions about stored objects from the Relation, ShortText and Integer tables of ds and
' dss, where a Relation row ties an Object to a value under a field id. Type checks look for
' relations that point at an object, and name lookups pick text rows. ToHashEntries turns any
' object into Redis hash entries.
Imports System.Data
Imports System.Reflection
Imports SQLDataProvider._data
Imports StackExchange.Redis

Module _object

    ''' <summary>
    ''' Matches rows that point at the object through field OType. These rows share one value, so at
    ''' most one group forms, and an empty match gives False. Id 0 gives False because CBool(0) is
    ''' False.
    ''' </summary>
    Function ObjectType(_objectid As Integer, OType As Integer) As Boolean
        Dim b As DataRow()
        b = ds.Tables("Relation").Select("field =" & OType & " And value =" & _objectid)

        Return b.GroupBy(
                        Function(r) r("value"),
                        Function(value, a)
                            Return New With {Key .value = value, Key .c = a.Count(Function(r) CBool(r("value")))}
                        End Function).
                        Select(Function(a) a.c > 0).
                        SingleOrDefault

    End Function

    Function isCollection(_objectid As Integer)
        Dim b As DataRow()
        b = dss.Tables("Relation").Select("value =" & _objectid)

        Dim c As DataRow() = dss.Tables("Relation").Select("Object =" & _structure.root.cluster)

        ' True when an object that points at this id is itself a value under the cluster root. No
        ' match gives False, and two or more make SingleOrDefault throw.
        Return b.Join(c,
          Function(r) r("Object"),
          Function(p) p("value"),
          Function(r, p) p("value") > 0).SingleOrDefault

    End Function

    Function isGroup(_objectid As Integer)

        Return ObjectType(_objectid, _structure.Element.Group)

    End Function

    Function isonCollection(_objectid As Integer)

        Return (_objectid = _structure.Element.Collection)

    End Function

    Function isDetail(_objectid As Integer)

        Return ObjectType(_objectid, _structure.Element.Detail)

    End Function

    Function isChild(_objectid As Integer)

        Return ObjectType(_objectid, _structure.Element.Child)

    End Function

    ''' <summary>
    ''' Returns the related value itself, not a Boolean, or Nothing when there is none.
    ''' </summary>
    Function HasOrderList(_objectid)
        Return ds.Tables("Relation").Select("Object=" & _objectid & " And Field = " & _structure.Element.OrderList).
                               Select(Function(r) r("value")).
                               SingleOrDefault
    End Function

    Function Serial(_objectid As Integer)

        Dim b As DataRow()
        Dim c As DataRow()

        b = ds.Tables("Relation").Select("Object=" & _objectid & " And Field = " & _structure.Field.Account)
        c = ds.Tables("Integer").Select("field=" & _structure.Account.AccountsOrder)

        Return b.Join(c, Function(r) r("value"), Function(i) i("field"), Function(r, i) i("value")).SingleOrDefault

    End Function

    Function DataType(_objectid As Integer)

        Dim b As DataRow()
        Dim c As DataRow()

        b = ds.Tables("Relation").Select("Object=" & _objectid & " And Field = " & _structure.Property.Kind)
        c = ds.Tables("ShortText").Select("field=" & _structure.identif.Field.Name)

        ' Follows the Kind relation to its target object and returns that object's name text, or
        ' Nothing.
        Return b.Join(c, Function(r) r("value"), Function(i) i("object"), Function(r, i) i("value")).SingleOrDefault

    End Function

    Function SysName(_objectid As Integer)
        ' Takes the first dss text row for the object, whatever its field.
        Return dss.Tables("ShortText").Select("Object=" & _objectid).
                             Select(Function(r) r("value")).
                             FirstOrDefault
    End Function

    Function Name(_objectid As Integer)
        Dim oname As Object

        ' ds is checked before dss, and the first table with a match wins. A table holding both a
        ' name row and a language row for the object gives the language row.
        For Each y In New List(Of DataTable) From {
            ds.Tables("ShortText"),
            dss.Tables("ShortText")
            }

            Dim ar = y.Select("object=" & _objectid & " and (field=" & _structure.field.identif.name & " or field=" & User.Language & ")").
                                     OrderBy(Function(r) If(r("field") = User.Language, 0, 1)).
                                     Select(Function(r) r("value")).
                                     FirstOrDefault


            If Not IsNothing(ar) Then
                oname = ar
                Exit For
            End If
        Next

        ' An object named in neither table is shown as a dash.
        If IsNothing(oname) Then
            oname = "-"
        End If

        Return oname
    End Function

    Function Name(role As Dictionary(Of Integer, Object)) As Object

        Return GetValue(role)(_structure.field.identif.name)

    End Function

    Public Function ToHashEntries(ByVal obj As Object) As HashEntry()
        ' GetProperties returns only public properties. Those that are Nothing are dropped and the
        ' rest are stored as text, so Id = 5 with Tag = Nothing gives one entry, Id → 5.
        Dim properties As PropertyInfo() = obj.GetType().GetProperties()
        Return properties _
            .Where(Function(x) x.GetValue(obj) IsNot Nothing) _
            .Select(Function([property]) New HashEntry([property].Name, [property].GetValue(obj).ToString())) _
            .ToArray()
    End Function

End Module
