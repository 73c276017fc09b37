Imports SQLDataProvider

''' <summary>
''' Navigation through DataProvider on the seed 90-navigation.sql: the sidebar 90000, the context
''' menu 90400 and the sidebar groups under root.sidebarelements.
''' </summary>
Public Class NavigationTests

    <Fact>
    Public Sub SideBarWalksTheUsersSidebarWithLabelsInTheUsersLanguage()
        Dim user = SignIn()
        user.Sidebar = 90000
        Try
            Dim sb As Object = Provider.SideBar()
            Dim staff = sb("Staff")("Navigator")
            Assert.Equal(5013, staff("Panel")("Filter")("Employee"))
            Assert.Equal(90430, staff("Panel")("CntxMenu")("Refresh"))
            ' One parameter object keeps the plain name, several are numbered from 1.
            Assert.Equal(120, sb("Companies")("Navigator")("Panel")("Column")("Width"))
            Assert.Equal("Grey", CStr(staff("Grid")("Column2")("Color")))
            Assert.Equal(90122, sb("Group")("Regions")("North")("Leeds"))
            Assert.Equal(90113, sb("Group")("Departments")("Finance"))
            Assert.Equal(74, sb("Section")("Header")("Panel")("Filter")("Tree"))
            Assert.Empty(sb("Section")("Footer"))
        Finally
            user.Sidebar = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub CntxMenuFollowsTheMenuRules()
        SignIn()
        Dim m As Object = Provider.CntxMenu(90400)
        Assert.Equal(New String() {"Edit", "More", "Refresh", "90400"}, CType(m, Dictionary(Of String, Object)).Keys.ToArray)
        Assert.Equal(90411, m("Edit")("Copy"))
        Assert.Equal(5213, m("Edit")("Separator1"))
        Assert.Equal(90414, m("Edit")("Delete record")("DeleteRecord"))
        ' Without a label in the user's language: a child shows its name, a group its name and recurses.
        Assert.Equal(90415, m("Edit")("Print"))
        Assert.Equal(90421, m("More")("Export"))
        ' A labelled group without groups or children is a leaf; a nested menu object is a submenu.
        Assert.Equal(90430, m("Refresh"))
        Assert.Equal(90451, m("90400")("Properties"))
        Assert.Empty(Provider.CntxMenu(99999))
    End Sub

    <Fact>
    Public Sub SelectionListsTheMembersOfASidebarGroupOrTheLabelledGroupsAndChildrenOfAnObject()
        SignIn()
        Assert.Equal({"Ann Baker", "Carl Dunn"}, Provider.Selection(90110).Select(Function(i) i.Name).ToArray)
        Assert.Equal({90411, 90413, 90421, 90451}, Provider.Selection(90400).Select(Function(i) i.id).ToArray)
        Assert.Equal("Delete record", Provider.Selection(90400)(1).Name)
        ' A member whose relations lead back to it: its dossier's document names it as recipient.
        _data.Insert.Memory.Value(61, 90110, 40021, "Relation")
        Try
            Assert.Equal({"Ann Baker", "Carl Dunn", "John Doe"}, Provider.Selection(90110).Select(Function(i) i.Name).OrderBy(Function(n) n).ToArray)
        Finally
            _data.Edit.Memory.Delete(61, 90110, 40021, "Relation")
        End Try
    End Sub

    <Fact>
    Public Sub ViewControlsGivesAControlForEachPanel()
        SignIn()
        Dim controls = Provider.ViewControls(90011)
        Assert.Equal({90012, 90013}, controls.Select(Function(c) c.id).ToArray)
        Assert.Equal({"StaffPanel", "StaffGrid"}, controls.Select(Function(c) c.Name).ToArray)
        Assert.Equal({"Panel", "Grid"}, controls.Select(Function(c) c.Panel).ToArray)
    End Sub

    <Fact>
    Public Sub WithoutALicenseNavigationGivesNothing()
        SignIn()
        _data.User = New Objects.User With {.Sidebar = 90000}
        Try
            Assert.Null(Provider.SideBar())
            Assert.Null(Provider.CntxMenu(90400))
            Assert.Null(Provider.ViewControls(90011))
        Finally
            SignIn()
        End Try
    End Sub

End Class
