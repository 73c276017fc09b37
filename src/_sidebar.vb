''' <summary>
''' Builds a nested, name-keyed dictionary tree for the current user's sidebar, and a flat list of
''' panel view controls for an object. GetSidebar first fills the shared id-to-name tables from the
''' "Structure" XML, and only then walks the data through the recursive Sidebar function. Sidebar
''' relies on those tables to rename integer keys, on SDAdd to merge child results, and on DoGroup
''' for component groups. GetViewControl reloads only the panels table, so it does not depend on
''' GetSidebar having run.
''' </summary>
Public Class _sidebar
    Private Shared sidebarComponents As Dictionary(Of Integer, String)
    Private Shared sidebarElements As Dictionary(Of Integer, String)
    Private Shared sidebarSections As Dictionary(Of Integer, String)
    Private Shared uiComponents As Dictionary(Of Integer, String)
    Private Shared parameters As Dictionary(Of Integer, String)
    Private Shared panels As Dictionary(Of Integer, String)
    Private Shared properties As Dictionary(Of Integer, String)
    Private Shared llc As Object


    Private Shared struct As XDocument = _system.AsXml

    ''' <summary>
    ''' Maps each child element of the named section to its local name, keyed by its "id" attribute
    ''' converted to Integer. A repeated id makes Add throw. A section missing from the XML makes
    ''' Element return Nothing, and the loop then fails.
    ''' </summary>
    Public Shared Function GetElements(section As String) As Dictionary(Of Integer, String)
        Dim elements As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
        For Each a In struct.Element("Structure").Element(section).Elements
            elements.Add(a.Attribute("id").Value, a.Name.LocalName)
        Next
        Return elements
    End Function

    Public Shared Function GetSidebar()

        sidebarComponents = GetElements("SideBarComponents")
        sidebarElements = GetElements("SideBarElements")
        sidebarSections = GetElements("SideBarSections")
        uiComponents = GetElements("UiComponents")
        parameters = GetElements("Parameters")
        panels = GetElements("Panels")
        ' Both property sections are merged into one table. An id present in both with different
        ' names passes Union and then makes ToDictionary throw on the duplicate key.
        properties = GetElements("Properties").Union(GetElements("ColumnProperties")).ToDictionary(Function(p) p.Key, Function(p) p.Value)

        ' Every table above must be loaded before this call, because Sidebar looks names up in
        ' them at each level of recursion.
        Return Sidebar(_data.FullData(_data.User.Sidebar.Value, 11, True))

    End Function

    ''' <summary>
    ''' Recursively turns one key/value node into a dictionary. The branch is chosen from the node's
    ''' key and from whether its value carries the identifier field.
    ''' </summary>
    Public Shared Function Sidebar(_object)

        'value is a Dictionary
        Dim l As New Dictionary(Of String, Object)
        Dim p As New Dictionary(Of String, Object)
        Dim l_sp As New Dictionary(Of String, Object)

        Dim data As Object = _data.GetValue(_object)

        ' A value holding the identifier field is an object node. Its members are dispatched one
        ' by one as group, panel, component group or section.
        If data.containskey(_data._structure.field.identif.name) Then

            For Each item In data
                p = New Dictionary(Of String, Object)

                If item.key = _data._structure.element.group Then

                    For Each o In _data.GetValue(item)
                        p = Sidebar(o)
                        l.Add(_data.GetKey(p), _data.GetValue(p))
                    Next

                ElseIf panels.ContainsKey(item.key) Then
                    ' p is added before it is filled. Because l holds the same dictionary, the
                    ' SDAdd calls below still appear under the panel name.
                    l.Add(panels(item.key), p)

                    For Each obj In _data.GetValue(item.value)
                        If Not obj.key = _data._structure.field.identif.name Then
                            SDAdd(p, Sidebar(obj))
                        End If
                    Next

                ElseIf item.key = _data._structure.sidebarcomponents.group Then
                    l.Add(sidebarComponents(item.key), DoGroup(item.value))

                ElseIf sidebarSections.ContainsKey(item.key) Then
                    For Each obj In _data.GetValue(item.value)
                        If Not obj.key = _data._structure.field.identif.name Then
                            p.Add(sidebarSections(obj.key), Sidebar(obj.value))
                            ' The section's dictionary is added only once, on its first
                            ' non-identifier member. Later members reach it through the shared p
                            ' reference.
                            If Not l.ContainsKey(sidebarSections(item.key)) Then
                                l.Add(sidebarSections(item.key), p)
                            End If
                        End If
                    Next

                End If

            Next

        ElseIf _object.Key = _data._structure.sidebarcomponents.CntxMenu Then
            l.Add(sidebarComponents(_object.key), _menu.Domenu(_object.value))

        ElseIf SQLDataProvider._object.isCollection(_data.GetKey(data)) Or uiComponents.ContainsKey(_data.GetKey(data)) Then

            ' Collections and UI components become a single entry: the parameter name maps to
            ' {identifier value → node key}.
            l.Add(parameters(_object.key), p)
            p.Add(_data.GetValue(data)(_data._structure.field.identif.name), _data.GetKey(data))

        Else

            If parameters.ContainsKey(_object.key) Then
                Dim qp As New Dictionary(Of String, Object)
                Dim c As Integer = 1

                For Each da In _object.value
                    qp = New Dictionary(Of String, Object)
                    p = New Dictionary(Of String, Object)
                    ' With several entries the names get a counter suffix starting at 1, so two
                    ' entries for "Filter" give "Filter1" and "Filter2". Each of these wraps its
                    ' own p through qp.
                    If _object.value.count > 1 Then
                        l.Add(parameters(_object.key) + c.ToString, qp)
                    Else
                        l.Add(parameters(_object.key), p)
                    End If

                    For Each o In _data.GetValue(da)
                        If Not o.key = _data._structure.field.identif.name Then
                            ' Keys listed in properties are passed to SDAdd as plain pairs, which
                            ' renames them. All other keys are expanded by recursion first.
                            If properties.ContainsKey(o.key) Then
                                SDAdd(p, o)
                            Else
                                SDAdd(p, Sidebar(o))
                            End If
                        End If
                    Next

                    SDAdd(qp, p)
                    c += 1
                Next
            End If

            If data.containskey(_data.User.Language) Then
                ' p here is the dictionary left over from the last parameter entry, or a fresh
                ' empty one if there was none.
                l.Add(data(_data.User.Language), p)
            End If

            For Each item In data
                If sidebarElements.ContainsKey(item.key) Then
                    p = (Sidebar(item.value))
                    ' Sidebar elements are not placed in l itself but added into whatever
                    ' _data.GetValue returns for l.
                    _data.GetValue(l).Add(sidebarElements(item.key), p)
                End If
            Next

        End If

        Return l
    End Function

    ''' <summary>
    ''' Merges ssd into sd. When a key already exists, the new item is added inside the existing
    ''' value, so that value must support Add, and a repeated inner key throws. An empty dictionary
    ''' adds nothing.
    ''' </summary>
    Public Shared Sub SDAdd(sd, ssd)

        If TypeOf ssd Is IDictionary Then

            If ssd.Count > 0 Then
                For Each item In ssd
                    If sd.ContainsKey(item.key) Then
                        sd(item.key).add(item.Key, item.Value)
                    Else
                        sd.Add(item.key, item.Value)
                    End If
                Next
            End If


        Else
            ' A plain pair must have its key in properties, otherwise the lookup throws.
            sd.add(properties(ssd.key), ssd.value)
        End If

    End Sub

    ''' <summary>
    ''' Builds {group name → {child name → child key}} from four nested levels. Nested groups are
    ''' built by recursing on a one-entry map that holds just that subgroup.
    ''' </summary>
    Public Shared Function DoGroup(data As Object) As Dictionary(Of String, Object)

        Dim s As New Dictionary(Of String, Object)

        For Each o In data
            For Each c In o.Value
                If Not c.Key = _data._structure.field.identif.name Then
                    For Each sc In c.value
                        For Each x In sc.value
                            Dim p As New Dictionary(Of String, Object)
                            Dim sel As New Dictionary(Of Integer, Object)
                            ' sel wraps the current subgroup so that the recursive DoGroup sees
                            ' the same outer shape it expects from data.
                            sel.Add(sc.key, sc.value)

                            If x.key = _data._structure.element.group Then
                                s.Add(sc.value(_data._structure.field.identif.name), DoGroup(sel))
                            End If

                            If x.key = _data._structure.element.child Then
                                For Each y In x.value
                                    ' Children merge into an existing entry for the same group
                                    ' name. For example, a group named "Tools" with child key 7
                                    ' named "Open" gives s("Tools")("Open") = 7.
                                    If s.ContainsKey(sc.value(_data._structure.field.identif.name)) Then
                                        s(sc.value(_data._structure.field.identif.name)).add(y.value(_data._structure.field.identif.name), y.key)
                                    Else
                                        p.Add(y.value(_data._structure.field.identif.name), y.key)
                                        s.Add(sc.value(_data._structure.field.identif.name), p)
                                    End If
                                Next
                            End If

                        Next
                    Next
                End If
            Next
        Next

        Return s

    End Function


    Public Shared Function GetViewControl(objectid As Integer)

        ' Reloaded here so that this function works even when GetSidebar has not filled the shared
        ' tables.
        panels = GetElements("Panels")

        Dim viewdata As Object

        viewdata = _data.FullData(objectid, 11, True)

        Dim viewcontrol As New List(Of Objects.ViewControl)

        For Each fields In viewdata.values
            For Each item In fields
                If panels.ContainsKey(item.key) Then
                    For Each panel In item.value
                        ' One ViewControl is made per panel entry, using the entry's key as id,
                        ' its identifier field as Name, and the mapped panel name as Panel.
                        viewcontrol.Add(New Objects.ViewControl With {.id = panel.key, .Name = panel.value(_data._structure.field.identif.name), .Panel = panels(item.key)})
                    Next
                End If
            Next
        Next

        Return viewcontrol

    End Function

End Class
