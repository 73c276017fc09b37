''' <summary>
''' Builds a nested menu of branding artwork from a SQL Server FileTable. GetAll looks up the folder
''' id stored for an object in the cached ShortText table. It then queries that folder and
''' everything below it, and GetChildren recursively turns the folder paths into nested
''' dictionaries. A folder with no subfolders maps each base file name to its extensions and file
''' ids. Toxml turns rows of the same column layout into an XElement tree instead, and GetNavMenu
''' calls GetAll with fixed ids.
''' </summary>
Public Class _branding
    Shared SvgFiles As List(Of Hashtable)
    ''' <summary>
    ''' Returns GetAll's nested dictionary for object 100003, or Nothing when that object has no
    ''' folder value.
    ''' </summary>
    Public Shared Function GetNavMenu() As Object
        Dim b As New Objects.User
        b.Employee = New Objects.Employee With {
            .id = 111111,
            .Company = New Objects.Company With {
                .id = 100002
            }
        }
        Return GetAll(100003, b)
    End Function

    Public Shared Function GetAll(objectid As Integer, User As Objects.User, Optional _Objectid As Integer = 0) As Object
        Dim Filestable As String = "GraphicDesign"
        ' Each call replaces the shared SvgFiles list with every svg row of the file table, so it
        ' holds the latest call's read.
        SvgFiles = DataAccess.ReadTable("SELECT stream_id,file_stream FROM " + Filestable + " where file_type='svg'")

        Dim toreturn As New List(Of Objects.Artwork)
        Dim objectsdatarelation As DataRow() = _data.ds.Tables("ShortText").[Select]("object=" & objectid & " and field=" & _data._structure.field.identif.Folder)

        ' SingleOrDefault gives Nothing when the object has no folder row and throws when it has
        ' more than one.
        Dim folderid = objectsdatarelation.Select(Function(r) r("value")).SingleOrDefault()
        If Not IsNothing(folderid) Then
            ' Returns the level-one folder with this stream_id plus all its descendants, because
            ' IsDescendantOf counts a node as its own descendant; the columns are is_directory,
            ' stream_id, full path, name, file_type and parent stream_id, and single quotes in the
            ' id are doubled.
            Dim Rfiles As List(Of Hashtable) = DataAccess.ReadTable("Select c.is_directory , convert(varchar(64),c.stream_id), filetablerootpath()+c.file_stream.GetFileNamespacePath(), c.name, c.file_type,  CONVERT(varchar(64), d.stream_id) AS Parent FROM " + Filestable + " As p INNER JOIN " + Filestable + " AS c ON convert(char(64),p.stream_id) = '" & Replace(folderid.ToString(), "'", "''") & "' AND p.path_locator.GetLevel() = 1 AND c.path_locator.IsDescendantOf(p.path_locator) = 1  LEFT OUTER JOIN  " + Filestable + " AS d ON c.parent_path_locator = d.path_locator")
            If Not IsNothing(Rfiles) Then
                ' Maps columns by position from the query above; database nulls in file_type or
                ' parent become Nothing.
                Dim Files As List(Of Objects.FileTable) = Rfiles.Select(Function(r) New Objects.FileTable With {
                            .isFolder = r(0),
                            .FileId = r(1),
                            .Name = r(3),
                        .Extension = If(IsDBNull(r(4)), Nothing, r(4)),
                        .Path = r(2),
                            .Parent = If(IsDBNull(r(5)), Nothing, r(5))
                            }).ToList
                Dim Tree As New Dictionary(Of String, Object)
                Dim maxlengthdiff As Integer = 0
                For Each item In Files
                    ' The prefix length is taken from the first file only. It counts the path
                    ' segments up to and including the file table's own, so "a\b\GraphicDesign\x"
                    ' gives 3.
                    If maxlengthdiff = 0 Then
                        Dim Fullpath() As String = item.Path.Split("\")
                        For Each pi In Fullpath
                            maxlengthdiff += 1
                            If pi = Filestable Then Exit For
                        Next
                    End If
                Next
                ' Roots are folders with exactly one segment past the file table's name: with
                ' "a\b\GraphicDesign\Logos", maxlengthdiff is 3 and the path has 4 segments.
                ' Tree.Add throws on a repeated root name.
                For Each f In Files.Where(Function(x) x.isFolder = True And x.Path.Split("\").Length = maxlengthdiff + 1).ToList
                    Dim children = GetChildren(Files, maxlengthdiff + 1, f.Name)
                    Tree.Add(f.Name, children)
                Next
                Return Tree
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the folders one level below the folder Name, each mapped to its own subtree, or,
    ''' when it has no subfolders, to a list of pairs from base file name to a dictionary of
    ''' extension to file id.
    ''' </summary>
    Public Shared Function GetChildren(rsts As List(Of Objects.FileTable), pos As Integer, Name As String) As Object
        Dim Tree As New Dictionary(Of String, Object)
        'level+1
        Dim Files As List(Of Objects.FileTable) = rsts.Where(Function(x) x.isFolder = True And x.Path.Split("\").Length > pos And x.Path.Split("\").Length <= pos + 1).Where(Function(x) x.Path.Split("\")(pos - 1) = Name).ToList
        For Each f In Files
            Dim children = GetChildren(rsts, pos + 1, f.Name)
            If children.count = 0 Then 'If last level
                Dim filesinsamelevel = rsts.Where(Function(x) x.isFolder = False And x.Path.Split("\").Length > pos).Where(Function(x) x.Path.Split("\")(pos - 1) = Name And x.Path.Split("\")(pos) = f.Name)

                ' file_type holds the extension without a dot, so "logo.svg" and "logo.png" group
                ' under "logo" as svg and png mapped to their ids; a repeated extension in one
                ' group makes ToDictionary throw.
                children = filesinsamelevel.GroupBy(Function(x) x.Name.Replace("." & x.Extension, String.Empty)).ToDictionary(Function(x) x.Key, Function(x) x.ToDictionary(Function(z) z.Extension, Function(z) z.FileId)).ToList
            End If
            ' Among same-named folders at this depth only the first subtree is kept.
            If Not Tree.ContainsKey(f.Name) Then
                Tree.Add(f.Name, children)
            End If
        Next
        Return Tree
    End Function
    ''' <summary>
    ''' Rows must follow the query's column order with every parent before its children, since the
    ''' parent lookup uses First and throws when no id-&lt;parent&gt; element exists yet.
    ''' </summary>
    Public Shared Function Toxml(rst As Object)
        Dim tree As XElement = New XElement("Menu")
        Dim attr As XAttribute
        Dim NewNode As String
        Dim structureref = rst(0)(2)

        Dim foundparent As XElement
        Dim rootparts = structureref.split("\")
        For Each r As Object In rst
            Dim columnname = r(2).replace(structureref, String.Empty)
            Dim fullpath = columnname.split("\")
            fullpath(0) = rootparts(rootparts.length - 1)

            If Not IsDBNull(r(5)) Then
                foundparent = tree.Descendants("id-" + r(5).ToString()).First
            Else
                foundparent = tree
            End If

            If Not IsNothing(foundparent) Then
                Dim NewNodeId As Object = Nothing
                If CBool(r(0)) Then ' is a Folder ?
                    NewNode = "id-" + r(1).ToString()
                    attr = New XAttribute("Name", r(3).ToString)
                    NewNodeId = New XElement(NewNode)
                    NewNodeId.Add(attr)
                    foundparent.Add(NewNodeId)
                Else
                    If Not IsNothing(foundparent) Then


                        ' Rows without a file_type are skipped.
                        If Not IsDBNull(r(4)) Then
                            ' "logo-RGB.svg" has length 12 and extension length 3, so 4 characters
                            ' are removed at index 8, giving "logo-RGB", and then "logo".
                            Dim filenamewithoutextension As String = r(3).ToString.Remove(r(3).length - r(4).length - 1, r(4).length + 1)
                            Dim parts = filenamewithoutextension.Split("-", StringSplitOptions.None)
                            If parts(parts.Length - 1) = "RGB" Or parts(parts.Length - 1) = "CMYK" Then
                                filenamewithoutextension = filenamewithoutextension.Replace("-" + parts(parts.Length - 1), "")
                            End If


                            NewNode = "id-" + r(1).ToString
                            ' Files sharing a base name under one parent, such as logo-RGB.svg and
                            ' logo-CMYK.pdf, share one element, each adding a child for its
                            ' extension.
                            Dim fn = foundparent.Elements.Where(Function(x) x.Attribute("Name").Value = filenamewithoutextension).FirstOrDefault()
                            If Not IsNothing(fn) Then
                                'Attachements
                                GetFileType(r, fn)
                                fn.Add(NewNodeId)
                            Else
                                attr = New XAttribute("Name", filenamewithoutextension)
                                NewNodeId = New XElement(NewNode)
                                NewNodeId.Add(attr)
                                GetFileType(r, NewNodeId)
                                foundparent.Add(NewNodeId)

                            End If

                        End If
                    End If
                End If
            End If
        Next
        Return tree
    End Function
    ''' <summary>
    ''' Adds a child named id-&lt;stream_id&gt; whose Name attribute is the extension with a leading
    ''' dot, such as ".svg".
    ''' </summary>
    Public Shared Sub GetFileType(r As Hashtable, xl As XElement)
        Dim t As New XAttribute("Name", "." + r(4).ToString)
        Dim svgelement As New XElement("id-" + r(1).ToString)
        svgelement.Add(t)
        xl.Add(svgelement)



    End Sub
End Class
