' Builds company records from the shared dataset `_data.ds`, and passes uploads on to
' `_xml.Upload`. GetAll and GetCompany both inner-join Relation rows to ShortText names. They then
' left-join Xml rows through GroupJoin plus DefaultIfEmpty, so a company with no matching Xml row
' still appears, with Nothing in that property. AsTable builds on GetAll by grouping its companies
' under the objects that reference them.
Imports Objects
Public Class _company
    Private Shared xdoc As XDocument = New XDocument
  
    Public Shared Sub Upload(ByVal file As String)
        ' The address field identifier here matches the Xml field that GetAll reads back as
        ' Address.
        _xml.Upload(101300, _data._structure.field.identif.address, file)
    End Sub
    Public Shared Function GetAll(ByVal objectid As Integer) As List(Of Company)
        ' For objectid 0 or less the If yields Nothing, which adds nothing to the filter, so every
        ' company relation is kept; objectid 5 appends " and value=5". The relation value is the
        ' company id, joined to ShortText on object, so a company with no name row is dropped.
        Dim rln = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.identity & " and field=" & _data._structure.cluster.Identity.company & If(objectid > 0, " and value=" & objectid, Nothing)).Join( _
            _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name), Function(r) r.Item("value"), Function(s) s.Item("object"), Function(r, s) New With {.r = r, .s = s}).GroupJoin( _
            _data.ds.Tables("Xml").Select("field = " & _data._structure.field.identif.address), Function(a) a.r.Item("value"), Function(adr) adr.Item("object"), Function(a, ga) New With {Key .a = a, Key .ga = ga}).SelectMany(Function(m) m.ga.DefaultIfEmpty(), Function(a, gad) New Company With {.id = a.a.r.Item("value"), .Name = a.a.s.Item("value"), .Address = If(Not IsNothing(gad), gad.Item("value"), Nothing)})
       
        Return rln.ToList
    End Function
     
    Public Shared Function GetCompany(ByVal objectid As Integer) As List(Of Company)
        ' Unlike GetAll, this guards against an unloaded dataset.
        If Not IsNothing(_data.ds) Then
            
            ' Each SelectMany wraps the previous result in another .a, which is why the later keys
            ' reach the relation row through longer a.a chains.
            Dim rln = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.identity & " and field=" & _data._structure.cluster.Identity.company & If(objectid > 0, " and value=" & objectid, Nothing)).Join( _
                _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name), Function(r) r.Item("value"), Function(s) s.Item("object"), Function(r, s) New With {.r = r, .s = s}).GroupJoin( _
                _data.ds.Tables("Xml").Select("field = " & _data._structure.field.identif.address), Function(a) a.r.Item("value"), Function(adr) adr.Item("object"), Function(a, ga) New With {Key .a = a, Key .ga = ga}).SelectMany(Function(m) m.ga.DefaultIfEmpty(), Function(cre, gad) New With {Key .a = cre, Key .gad = gad}).GroupJoin( _
                _data.ds.Tables("Xml").Select("field = " & _data._structure.setup.settings), Function(a) a.a.a.r.Item("value"), Function(stg) stg.Item("object"), Function(a, gs) New With {Key .a = a, Key .gs = gs}).SelectMany(Function(m) m.gs.DefaultIfEmpty(), Function(crg, gsd) New With {Key .a = crg, Key .gsd = gsd}).GroupJoin( _
                _data.ds.Tables("Xml").Select("field = " & _data._structure.setup.rates), Function(a) a.a.a.a.a.r.Item("value"), Function(rts) rts.Item("object"), Function(a, gr) New With {Key .a = a, Key .gr = gr}).SelectMany(Function(m) m.gr.DefaultIfEmpty(), Function(crh, grd) New Company With {.id = crh.a.a.a.a.a.r.Item("value"), .Name = crh.a.a.a.a.a.s.Item("value"), .Address = If(Not IsNothing(crh.a.a.a.gad), crh.a.a.a.gad.Item("value"), Nothing), .Setting = If(Not IsNothing(crh.a.gsd), crh.a.gsd.Item("value"), Nothing), .Rates = If(Not IsNothing(grd), grd.Item("value"), Nothing)})
           
            Return rln.ToList
        Else
            ' Callers get Nothing rather than an empty list and must check for it.
            Return Nothing
        End If
      
    End Function
    Public Shared Function AsTable() As DataTable
        ' Nothing converts to 0 for Integer, so no id filter is applied.
        Dim data As List(Of Company) = GetAll(Nothing)
        ' Companies are matched to Relation rows whose value is their id and grouped by the
        ' referencing object. Each group lists its companies, and a company with no such relation
        ' is left out.
        Dim rln = data.Join( _
            _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.Company), Function(r) r.id, Function(e) e.Item("value"), Function(r, e) New With {.r = r, .e = e}).GroupBy( _
            Function(a) a.e.Item("object"), Function(key, c) New With {Key .key = key, Key .c = c}).Select(Function(a) New With {Key .key = a.key, Key .Leafs = a.c.Select(Function(g) g.r).ToList})
            Return CustomLINQtoDataSetMethods.CopyToDataTable(rln)
    End Function
End Class
