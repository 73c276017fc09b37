' Builds nested menu dictionaries from the shared _data store and lists selectable items for an
' object. GetMenus checks that a user with a license is loaded, fetches the menu's data and passes
' it to Domenu. Domenu walks the item collections recursively and maps each display label to a
' nested dictionary (a submenu), an item key (a command) or the separator value. Labels come from
' the current user's language when an item has that entry, and otherwise from its identifying
' name. Selection queries the Relation and ShortText tables of _data.ds directly and returns
' id/name pairs as Identity objects.
Imports Objects

Public Class _menu
    Private Shared MenusOrder As Generic.Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Nothing means no user or license is loaded, while an empty dictionary means the menu
    ''' returned no data, so callers can tell the two cases apart.
    ''' </summary>
    Public Shared Function GetMenus(ByVal CntxtMenuId As Integer) As Generic.Dictionary(Of String, Object)
        If Not IsNothing(_data.User) Then
            If Not IsNothing(_data.User.License) Then

                Dim gm As Object = _data.FullData(CntxtMenuId, 11, True)

                If gm IsNot Nothing AndAlso gm.Count > 0 Then
                    Return Domenu(gm)
                Else
                    Return New Generic.Dictionary(Of String, Object)
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' At each level of recursion the node's value is a dictionary keyed by structure codes, and
    ''' each entry's code decides how it becomes labels. Entries are inserted with Add, so two
    ''' siblings that resolve to the same label raise an ArgumentException.
    ''' </summary>
    Public Shared Function Domenu(ByVal CntxtMenu As Object) As Generic.Dictionary(Of String, Object)
        Dim mnu As New Generic.Dictionary(Of String, Object)
        If Not CntxtMenu Is Nothing Then 'Determina si tiene elementos

            For Each idx As Generic.KeyValuePair(Of Integer, Object) In CType(_data.GetValue(CntxtMenu), Generic.Dictionary(Of Integer, Object)) 'Busca en la coleccion de items del elemento de menu.
                If CInt(_data.GetKey(idx)) = _data._structure.MenuElements.CntxtMenuElements.CntxMenuObject Then
                    ' A nested menu object is stored under the current node's own key as text,
                    ' which places the submenu one level deeper.
                    mnu.Add(_data.GetKey(CntxtMenu).ToString, Domenu(idx.Value))

                ElseIf CInt(_data.GetKey(idx)) = _data._structure.Element.Group Then
                    For Each grid As KeyValuePair(Of Integer, Object) In CType(idx.Value, Generic.Dictionary(Of Integer, Object))
                        Dim grp As Object = grid.Value
                        If grp.ContainsKey(_data.User.Language) Then
                            ' A group that contains its own groups or children becomes a submenu.
                            ' A group with neither becomes a leaf whose value is its key.
                            mnu.Add(grp(_data.User.Language).ToString, If(grp.ContainsKey(_data._structure.Element.Group) Or grp.ContainsKey(_data._structure.Element.Child), Domenu(grid), _data.GetKey(grid)))

                        Else
                            ' A group with no label in the user's language is shown by its name
                            ' and is always expanded recursively.
                            mnu.Add(grp(_data._structure.field.identif.name).ToString, Domenu(grid))

                        End If

                    Next

                ElseIf CInt(_data.GetKey(idx)) = _data._structure.Element.Child Then
                    For Each grid As KeyValuePair(Of Integer, Object) In CType(idx.Value, Generic.Dictionary(Of Integer, Object))
                        Dim child As Generic.Dictionary(Of Integer, Object) = grid.Value
                        If child.ContainsKey(_data._structure.MenuElements.CntxtMenuElements.CntxMenuAction) Then
                            ' A child whose action key equals the separator code is stored under
                            ' its name with the separator value, not a key.
                            If _data.GetKey(child.Item(_data._structure.MenuElements.CntxtMenuElements.CntxMenuAction)) = _data._structure.MenuElements.CntxtMenuElements.CntxMenuSeparator Then
                                mnu.Add(child.Item(_data._structure.Field.Identif.Name), _data._structure.MenuElements.CntxtMenuElements.CntxMenuSeparator)

                            Else
                                mnu.Add(child(_data.User.Language).ToString, Domenu(grid))
                            End If
                        Else
                            If child.ContainsKey(_data.User.Language) Then
                                ' A child without an action is a leaf that maps its label to its
                                ' key.
                                mnu.Add(child(_data.User.Language).ToString, _data.GetKey(grid))
                            Else
                                mnu.Add(child.Item(_data._structure.Field.Identif.Name), _data.GetKey(grid))
                            End If

                        End If

                    Next

                ElseIf CInt(_data.GetKey(idx)) = _data._structure.MenuElements.CntxtMenuElements.CntxMenuAction Then
                    Dim childx As Generic.Dictionary(Of Integer, Object) = _data.GetValue(idx.Value)

                    ' A direct action entry maps its name to its key.
                    mnu.Add(childx(_data._structure.Field.Identif.Name), _data.GetKey(idx.Value))

                End If
            Next

        End If

        Return mnu
    End Function

    ''' <summary>
    ''' An object inside the sidebar tree gets the objects related through its field, named by their
    ''' identifying name. Any other object gets members reached through group and child relations,
    ''' named in the user's language.
    ''' </summary>
    Public Shared Function Selection(ByVal _objectid As Integer)

        Dim groups = _group.AllOffsprings(_data._structure.root.sidebarelements, True)
        If groups.Contains(_objectid) Then
            ' These are the rows whose field is the object id. Their value column holds the
            ' related object's id, which is matched to the ShortText name rows below.
            Dim dr As Data.DataRow() = _data.ds.Tables("Relation").Select("field=" & _objectid)
            Dim names As Data.DataRow() = _data.ds.Tables("ShortText").Select("field=" & _data._structure.field.identif.name)

            Return (From r In dr Join n In names On r("value") Equals n("object") Select New Identity With {.id = r("value"), .Name = n("value")}).ToList


        Else
            Dim g As Data.DataRow() = _data.ds.Tables("Relation").Select("object=" & _objectid)
            Dim gr = _data.ds.Tables("Relation").Select("field=" & _data._structure.element.group & "or field=" & _data._structure.element.child)

            ' These are the object's relations whose target is itself the object of a group or
            ' child relation.
            Dim nm = (From r In g Join s In gr On r("value") Equals s("object"))
            Dim dr As Data.DataRow() = _data.ds.Tables("ShortText").Select("field=" & _data.User.Language)
            ' Each id is the value of that group or child relation, a member two steps away from
            ' the object. Its name is the ShortText row whose field is the user's language.
            Return (From a In nm Join n In dr On a.s("value") Equals n("object") Select New Identity With {.id = a.s("value"), .Name = n("value")}).ToList
        End If
    End Function


End Class
