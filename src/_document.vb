' Reads documents from the in-memory dataset in _data, where each fact is a row keyed by object
' and field in a per-type table (Relation, ShortText, LongText, Date, Decimal). GetAll chains
' joins from document rows through account, date, recipient, sender and text rows, then attaches
' the leaves built by Details. AsTable regroups GetAll's result by id. Getdoc follows its own
' employee-to-document relation chain. Bit flags in DocumentDto.info select the parts that are
' built: 0x1 for headers and 0x2 for details.
Imports System.Runtime.CompilerServices

Imports System.Text.Json
Imports System.ComponentModel
Imports System.Runtime.CompilerServices.RuntimeHelpers

Public Class _document

  Public Shared Function Details(ByVal info As Objects.DocumentDto) As DataTable
    'account,field,value,decimal,long,string
    '0x01-список подразделений
    '0x02-детали
    If (info.info And &H2) = &H2 Then
      Dim o = _allowances.AsTable(New Objects.ContractDto())
      ' Each row links a document (object) to a details node (value); the node's facts are fetched
      ' by joining value to the object column of three tables.
      Dim oRows = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.details)
      Dim o_ = (From r In oRows Select [object] = r("object"), value = r("value")).ToList

      '1
      Dim addRel = (From r In o_
                  Join x In _data.ds.Tables("Relation") On r.value Equals x("object")
                  Select Key = r.object, Leaf = New Objects.Details() With {
                      .Field = x("field"), .Value = x("value")}).ToList

      '2Валоты
      Dim decRows = From r In o_
                  Join x In _data.ds.Tables("Decimal") On r.value Equals x("object")
                  Select Key = r.object, Leaf = New Objects.Details() With {
                      .Field = x("field"), .Value = x("value")}

      '3Даты
      Dim dateRows = From r In o_
                  Join x In _data.ds.Tables("Date") On r.value Equals x("object")
                  Select Key = r.object, Leaf = New Objects.Details() With {
                      .Field = x("field"), .Value = x("value")}

      Dim allRel = addRel.Union(decRows.ToList).Union(dateRows.ToList)

      ' One row per document key, with its merged Relation, Decimal and Date leaves as a list;
      ' GetAll matches on the key column and reads this list as column 1.
      Dim res = From r In allRel
                Group By key = r.Key Into Group
                Select key, Leafs = Group.Select(Function(g) g.Leaf).ToList
      Return res.CopyToDataTable
    End If
    ' Without flag 0x2 the table is empty, so GetAll's left join leaves Details as Nothing.
    Return New DataTable
  End Function

  Public Shared Function Getdoc(ByVal _employee As Integer) As DataTable
    ' When _employee is zero or less, the If yields Nothing, which concatenates as an empty
    ' string, so rows for every employee are taken.
    Dim d_Rows = _data.ds.Tables("Relation").Select("object=" & _data._structure.structure.identity & " and field=" & _data._structure.cluster.identity.employee & If(_employee > 0, " and value=" & _employee, Nothing))
    Dim t_Rows = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.dossier)

    Dim docs_ = From e In d_Rows
               Join x In t_Rows On e("value") Equals x("object")
               Select e, x

    ' Chain: employee value to dossier object, dossier value to document-link object, document
    ' value to a contracts value; inner joins drop a row missing any link.
    Dim f_Rows = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.document)

    Dim fcont_ = From a In docs_
             Join r In f_Rows On a.x("value") Equals r("object")
             Select a, r

    Dim c_Rows = _data.ds.Tables("Relation").Select("field=" & _data._structure.cluster.document.contracts)

    ' A document linked by two contracts rows appears twice for the same employee.
    Return (From a In fcont_
            Join c In c_Rows On a.r("value") Equals c("value")
            Select Employeeid = a.a.e("value"), Documentid = a.r("value")).CopyToDataTable

  End Function


  Public Shared Function GetAll(ByVal info As Objects.DocumentDto) As List(Of Objects.Document)
    'аккаунты
    Dim Account_i As New List(Of Integer) : Dim Account_e As New List(Of Integer)
    If Not IsNothing(info) Then
      If Not IsNothing(info.Account) Then
        ' Positive ids are required and others are excluded by absolute value; "5,-7" keeps
        ' account 5 and drops account 7. A zero goes to the exclude list, and a non-numeric item
        ' makes CInt throw.
        For Each item In info.Account.Split(",")
          If CInt(item) > 0 Then
            Account_i.Add(item)
          Else
            Account_e.Add(Math.Abs(CInt(item)))
          End If
        Next
      End If
    End If

    '0x01-заголовки
    If Not IsNothing(info) AndAlso (info.info And &H1) = &H1 Then

      ' Object is the document structure node, field is the collection and value is the document
      ' id; Collection and id narrow the select only when positive.
      Dim u_Rows = _data.ds.Tables("Relation").Select("object=" & _data._structure.Structure.Document &
                                                  If(info.Collection > 0, " and field=" & info.Collection, Nothing) &
                                                  If(info.id > 0, " and value=" & info.id, Nothing))
      Dim u2_Rows = _data.ds.Tables("ShortText").Select("field=" & _data._structure.field.identif.name)

      Dim u_ = From r In u_Rows
               Join n In u2_Rows On r("value") Equals n("object")
               Select r, n

      'аккаунт
      Dim a_Rows = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.account)

      ' An account row is kept when the include list is empty or contains its value, and the
      ' exclude list is empty or lacks it.
      Dim uAcc_ = (From b In u_
                   Join a In a_Rows On b.r("value") Equals a("Object")
                   Select b, a).Where(Function(a) If(Account_i.Count > 0, Account_i.Contains(a.a("value")), True) And If(Account_e.Count > 0, Not Account_e.Contains(a.a("value")), True))

      '1
      Dim uShort_3 = _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language)

      ' Account names come from ShortText under the user's language field; an account without a
      ' name in that language removes the document.
      Dim u3_ = From a In uAcc_
              Join an In uShort_3 On a.a("value") Equals an("object")
              Select a, an

      Dim d_Rows = _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.date)

      ' Each inner join wraps the previous pair as a, so the document row sits one .a deeper per
      ' step, reaching a.a.a.a.a.a.a.a.a.b.r in the final projection.
      Dim d_ = From a In u3_
               Join d In d_Rows On a.a.b.r("value") Equals d("object")
               Select a, d

      ' A document with several recipient or sender rows yields one result per combination.
      Dim b_Rows = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.recipient &
                                                    If(info.Recipient > 0, " and value=" & info.Recipient, Nothing))

      Dim br_ = From a In d_
                Join p In b_Rows On a.a.a.b.r("value") Equals p("object")
                Select a, p

      Dim s_Rows = _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name)

      Dim s_ = From a In br_
               Join pn In s_Rows On a.p("value") Equals pn("object")
               Select a, pn


      Dim s_Rows_ = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.sender &
                                                    If(info.Sender > 0, " and value=" & info.Sender, Nothing))

      Dim ss_ = From a In s_
               Join e In s_Rows_ On a.a.a.a.a.b.r("value") Equals e("object")
               Select a, e

      Dim s_Rows_name = _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.identif.name)

      Dim ss__ = From a In ss_
               Join en In s_Rows_name On a.e("value") Equals en("object")
               Select a, en

      Dim l_Rows = _data.ds.Tables("LongText").Select("Field=" & _data._structure.field.desc.description)

      ' The group join with DefaultIfEmpty makes description and text optional, so a missing row
      ' gives Nothing and the document is kept.
      Dim l_ = From a In ss__
               Group Join s In l_Rows On a.a.a.a.a.a.a.b.r("value") Equals s("object") Into gs = Group
               From gsd In gs.DefaultIfEmpty
               Select a, gsd
      Dim l2_Rows = _data.ds.Tables("LongText").Select("Field=" & _data._structure.field.desc.text)

      Dim l2_ = From a In l_
               Group Join k In l2_Rows On a.a.a.a.a.a.a.a.b.r("value") Equals k("object") Into gn = Group
               From gnd In gn.DefaultIfEmpty
               Select a, gnd

      ' Details gets the same info, so its own 0x2 flag decides whether leaves are attached.
      Dim det = Details(info)
      Dim res = From a In l2_
               Group Join x In det On a.a.a.a.a.a.a.a.a.b.r("value") Equals x("key") Into gx = Group
               From gxd In gx.DefaultIfEmpty
               Select New Objects.Document With {
                   .id = a.a.a.a.a.a.a.a.a.b.r("value"),
                   .Name = a.a.a.a.a.a.a.a.a.b.n("value"),
                   .Collection = a.a.a.a.a.a.a.a.a.b.r("field"),
                   .Recipient = New Objects.Identity() With {.id = a.a.a.a.a.a.p("value"), .Name = a.a.a.a.a.pn("value")},
                   .Sender = New Objects.Identity() With {.id = a.a.a.a.e("value"), .Name = a.a.a.en("value")},
                   .Account = New Objects.Identity() With {.id = a.a.a.a.a.a.a.a.a.a("value"), .Name = a.a.a.a.a.a.a.a.an("value")},
                   .Date = a.a.a.a.a.a.a.d("value"),
                   .Subject = If(IsNothing(a.a.gsd), Nothing, a.a.gsd("value")),
                   .Text = If(IsNothing(a.gnd), Nothing, a.gnd("value")),
                   .Details = If(IsNothing(gxd), Nothing, gxd(1))}


      Return res.ToList
    End If

    ' Nothing, not an empty list, is returned when info is Nothing or flag 0x1 is clear.
    Return Nothing
  End Function

  Public Shared Function AsTable(ByVal info As Objects.DocumentDto) As DataTable
    ' Copies of a document that multiple account, recipient or sender rows produce are gathered
    ' under one Key.
    Return (From r In GetAll(info)
            Group By Key = r.Id Into Group
      Select Key, Leafs = (From g In Group Select g).ToList).CopyToDataTable

  End Function

End Class
