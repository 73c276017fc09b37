' Reads a parent–child hierarchy from two tables of the shared data set into nested dynamic maps,
' and writes a nested map held in _data._structure out as an XML document. MyStructure links each
' text row to its relation and then to the parent's text row, and groups child names with their
' integer object ids under each parent's name. AsXml walks up to three levels of maps, turning
' maps into elements and plain values into elements with an id attribute.
Imports System.Collections.Generic
Imports System.Security.Cryptography

Public Class _system

    Public Shared Function MyStructure()
        Dim obj = _data.dss.Tables("ShortText")
        Dim rel = _data.dss.Tables("Relation")
        ' A text row is paired with every relation whose value is that row's object, and the
        ' relation's object is then looked up again as the parent's text; rows without a match on
        ' either side are dropped, and a child with two parents appears under both.
        Dim Query = From data In obj
                    Join Relation In rel On data.Item("object") Equals Relation.Item("value")
                    Select data, Relation

        Dim out = From Result In Query
                  Join X In obj On Result.Relation.Item("object") Equals X.Item("object")
                  Order By Result.data.Item("object")
                  Select Parent = X.Item("value"),
                         child = Result.data.Item("value"),
                         value = Result.data.Item("object")

        Dim l = out.ToList
        Dim ret = New System.Dynamic.ExpandoObject
        Dim obj2 = New System.Dynamic.ExpandoObject
        ' For example, rows (Company, Sales, 12) and (Company, Support, 15) give ret.Company =
        ' {Sales: 12, Support: 15}.
        For Each item In l
            ' Only the first row for a parent name adds that parent's map, and later rows for
            ' the same name add to it.
            If CType(ret, IDictionary(Of String, Object)).ContainsKey(item.Parent.ToString) Then
                obj2 = CType(ret, IDictionary(Of String, Object))(item.Parent.ToString)
            Else
                obj2 = New System.Dynamic.ExpandoObject
                ret.TryAdd(item.Parent.ToString(), obj2)
            End If
            ' TryAdd keeps the first id when one parent has two children with the same name, so
            ' later rows for that name are silently ignored.
            obj2.TryAdd(item.child.ToString(), CInt(item.value))

        Next

        MyStructure = ret
    End Function

    ''' <summary>
    ''' Keys become element names, so each key must be a valid XML name or building its XElement
    ''' throws.
    ''' </summary>
    Public Shared Function AsXml() As Object
        If IsNothing(_data._structure) Then Return Nothing
        Dim xml As System.Xml.Linq.XDocument = New System.Xml.Linq.XDocument()
        Dim root As System.Xml.Linq.XElement = New System.Xml.Linq.XElement("Structure")
        xml.Add(root)

        Dim current As System.Xml.Linq.XElement = Nothing
        Dim child As System.Xml.Linq.XElement = Nothing
        Dim sub_child As System.Xml.Linq.XElement = Nothing

        For Each item In _data._structure
            If Not IsNothing(current) AndAlso root.Elements(item.key.ToString()).Count > 0 Then
                current = root.Descendants(item.key.ToString()).First()
            Else
                current = root.Element(item.key.ToString())
                If IsNothing(current) Then
                    current = New System.Xml.Linq.XElement(item.key.ToString())
                    root.Add(current)
                End If
            End If

            For Each key In item.value
                If TypeOf key.value Is System.Dynamic.ExpandoObject Then
                    child = current.Element(key.key.ToString())
                    If IsNothing(child) AndAlso current.Elements(key.key.ToString()).Count > 0 Then
                        child = current.Elements(key.key.ToString()).First()
                    Else
                        child = current.Element(key.key.ToString())
                        If IsNothing(child) Then
                            child = New System.Xml.Linq.XElement(key.key.ToString())
                            current.Add(child)
                        End If
                    End If

                    For Each subkey In key.value
                        ' A map found at this third level becomes an empty element, and its own
                        ' entries are not written.
                        If TypeOf subkey.value Is System.Dynamic.ExpandoObject Then
                            sub_child = child.Element(subkey.key.ToString())
                            If IsNothing(sub_child) AndAlso child.Elements(subkey.key.ToString()).Count > 0 Then
                                sub_child = child.Elements(subkey.key.ToString()).First()
                            Else
                                sub_child = child.Element(subkey.key.ToString())
                                If IsNothing(sub_child) Then
                                    sub_child = New System.Xml.Linq.XElement(subkey.key.ToString())
                                    child.Add(sub_child)
                                End If
                            End If
                        Else
                            ' Plain values always add a new element rather than reuse one, so
                            ' Sales = 12 becomes <Sales id="12"/>.
                            Dim att = New System.Xml.Linq.XAttribute("id", subkey.value)
                            sub_child = New System.Xml.Linq.XElement(subkey.key.ToString())
                            sub_child.Add(att)
                            child.Add(sub_child)
                        End If

                    Next
                Else
                    Dim att = New System.Xml.Linq.XAttribute("id", key.value)
                    child = New System.Xml.Linq.XElement(key.key.ToString())
                    child.Add(att)
                    current.Add(child)
                End If


            Next
        Next

        AsXml = xml
    End Function

End Class
