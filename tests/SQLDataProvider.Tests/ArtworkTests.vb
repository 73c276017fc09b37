Imports SQLDataProvider

''' <summary>
''' Artwork and branding on the GraphicDesign FileTable of seed 70-artwork.sql: top folder Brand
''' (Logos: logo-RGB.svg, logo-CMYK.svg, logo-RGB.png; Icons\Small: home.svg) and Other.
''' </summary>
Public Class ArtworkTests
    ''' <summary>
    ''' Each id here has one hex digit too few for a GUID, so appending a single digit n (1 to 9, or
    ''' F) gives the full stream id of the nth seeded row.
    ''' </summary>
    Const Id = "F0000000-0000-0000-0000-00000000000"

    ''' <summary>
    ''' Builds one hierarchy-query row as a Hashtable keyed 0 to 5, in the column order of the query
    ''' at the Toxml test: folder flag, id, full UNC path, name (last path segment), file type, and
    ''' parent id (DBNull for a top folder, given as parent 0).
    ''' </summary>
    Private Shared Function Row(dir As Boolean, n As Integer, path As String, type As Object, parent As Integer) As Hashtable
        Return New Hashtable From {{0, dir}, {1, Id & n}, {2, "\\H\I\Payroll\GraphicDesign\" & path},
            {3, path.Split("\").Last}, {4, type}, {5, If(parent = 0, CObj(DBNull.Value), Id & parent)}}
    End Function

    <Fact>
    Public Sub ArtworkGivesTheFileBytesAndNothingForAnUnknownId()
        SignIn()
        ' The lower-cased id still finds row 5, so the lookup does not depend on the case of the
        ' id. Array equality checks the whole image, so the seeded file must be exactly these
        ' eight bytes.
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47, 13, 10, 26, 10}, Provider.Artwork(LCase(Id) & "5").Image)
        ' An id with no row gives an Artwork whose Image is Nothing, not an exception.
        Assert.Null(Provider.Artwork(Id & "F").Image)
    End Sub

    <Fact>
    Public Sub NavMenuIsTheFolderTreeOfObject100003()
        Dim user = SignIn()
        Dim tree = _branding.GetNavMenu()
        ' The only top-level key is Brand; the Other folder does not appear in the tree.
        Assert.Equal({"Brand"}, CType(tree, Dictionary(Of String, Object)).Keys)
        Dim logos = CType(tree("Brand")("Logos"), IEnumerable(Of KeyValuePair(Of String, Dictionary(Of String, String)))).ToDictionary(Function(p) p.Key, Function(p) p.Value)
        ' The three Logos files group by name without extension into two entries, each mapping an
        ' extension to a file id.
        Assert.Equal({"logo-RGB", "logo-CMYK"}, logos.Keys)
        Assert.Equal(Id & "5", logos("logo-RGB")("png"))
        Assert.Equal(Id & "8", CStr(tree("Brand")("Icons")("Small")(0).Value("svg")))
        ' GetAll for company 100020 yields Nothing for this user.
        Assert.Null(_branding.GetAll(100020, user))
    End Sub

    <Fact>
    Public Sub GetChildrenListsFilesOnlyUnderLeafFolders()
        ' Icons holds both a file (top.svg, id 4) and a subfolder (Small), so it is not a leaf
        ' folder.
        Dim files = {Row(True, 1, "Brand", Nothing, 0), Row(True, 2, "Brand\Icons", Nothing, 1), Row(True, 3, "Brand\Icons\Small", Nothing, 2),
                     Row(False, 4, "Brand\Icons\top.svg", "svg", 2), Row(False, 5, "Brand\Icons\Small\home.svg", "svg", 3)}.
            Select(Function(r) New Objects.FileTable With {.isFolder = r(0), .FileId = r(1), .Path = r(2), .Name = r(3), .Extension = r(4)}).ToList
        ' Only Small appears under Icons: top.svg is dropped because its folder has a subfolder.
        Dim icons = _branding.GetChildren(files, 7, "Brand")("Icons")
        Assert.Equal({"Small"}, CType(icons, Dictionary(Of String, Object)).Keys)
        ' Entry keys are file names with the extension cut: home.svg lists as home.
        Assert.Equal("home", CStr(icons("Small")(0).Key))
    End Sub

    <Fact>
    Public Sub ToxmlNestsTheRowsOfTheHierarchyQuery()
        SignIn()
        Dim rows = DataAccess.ReadTable("Select c.is_directory, convert(varchar(64),c.stream_id), filetablerootpath()+c.file_stream.GetFileNamespacePath(), c.name, c.file_type, CONVERT(varchar(64), d.stream_id) FROM GraphicDesign As p INNER JOIN GraphicDesign AS c ON convert(char(64),p.stream_id) = '" & Id & "1' AND p.path_locator.GetLevel() = 1 AND c.path_locator.IsDescendantOf(p.path_locator) = 1 LEFT OUTER JOIN GraphicDesign AS d ON c.parent_path_locator = d.path_locator")
        Dim menu As XElement = _branding.Toxml(rows)
        Dim logos = menu.Element("id-" & Id & "1").Element("id-" & Id & "2")
        Assert.Equal("Logos", logos.Attribute("Name").Value)
        ' logo-RGB and logo-CMYK collapse into one element, logo, because the colour-model suffix
        ' is cut as well.
        Assert.Equal({"logo"}, logos.Elements.Select(Function(e) e.Attribute("Name").Value))
        Assert.Equal({".svg", ".svg", ".png"}, logos.Elements.Elements.Select(Function(e) e.Attribute("Name").Value))
        ' Ten descendants: Brand, Logos, logo with its three extension elements, then Icons,
        ' Small, home and its .svg.
        Assert.Equal(10, menu.Descendants.Count)
    End Sub

    <Fact>
    Public Sub ToxmlCutsTheExtensionAndOnlyAColourModelSuffix()
        Dim menu As XElement = _branding.Toxml({Row(True, 1, "Brand", DBNull.Value, 0), Row(False, 2, "Brand\v1.2-CMYK.svg", "svg", 1),
            Row(False, 3, "Brand\v1.2-RGB.png", "png", 1), Row(False, 4, "Brand\v1.2-BW.svg", "svg", 1), Row(False, 5, "Brand\README", DBNull.Value, 1)}.ToList)
        Dim brand = menu.Element("id-" & Id & "1")
        ' CMYK and RGB are cut, so both files group as v1.2. BW is not a colour model and stays.
        ' The dot in v1.2 is not read as an extension. README has no type and is not listed.
        Assert.Equal({"v1.2", "v1.2-BW"}, brand.Elements.Select(Function(e) e.Attribute("Name").Value))
        ' The group element takes the id of its first file (2) and holds one child per extension,
        ' in row order.
        Assert.Equal({".svg", ".png"}, brand.Element("id-" & Id & "2").Elements.Select(Function(e) e.Attribute("Name").Value))
    End Sub
End Class
