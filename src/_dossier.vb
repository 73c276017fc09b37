' Builds dossier views and lists of terminated objects by querying the in-memory tables in
' _data.ds. Each dossier is a "Relation" row whose value is the dossier id and whose object is its
' owner. The id is then joined to other rows: an account relation, a date, an optional note and an
' optional document. GetAll produces the full Dossier list and AsTable regroups that list by
' owner. Terminated and TerminatedList look only for dated dossiers whose account relation has the
' value 13105.
Imports System.Data
Imports Objects
Imports System.Data.SqlClient

Public Class _dossier

    ''' <summary>
    ''' The comma-separated Account string acts as a filter: positive ids must match, and negative
    ''' ids are excluded by their absolute value. Zero is added to exclude, and a non-numeric entry
    ''' makes CInt throw. For example, "5,-3" keeps accounts equal to 5 and drops account 3.
    ''' </summary>
    Public Shared Function GetAll(ByVal info As DossierDto) As List(Of Dossier)
        Dim include As New List(Of Integer)
        Dim exclude As New List(Of Integer)
        If Not IsNothing(info) Then
            If Not IsNothing(info.Account) Then
                Dim _spl = info.Account.Split(",")
                For Each _s As String In _spl
                    If CInt(_s) > 0 Then
                        include.Add(CInt(_s))
                    Else
                        exclude.Add(Math.Abs(CInt(_s)))
                    End If
                Next
            End If
        End If
        Dim doclist As New DataTable
        ' Documents are loaded only when bit 1 of DocumentInfo is set, so for even values doclist
        ' stays empty.
        If Not IsNothing(info) AndAlso (info.DocumentInfo And 1) Then
            Dim documentInfo As New DocumentDto : documentInfo.info = info.DocumentInfo
            doclist = _document.AsTable(documentInfo)
        End If
        Dim relation = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.dossier)
        Dim accounts = _data.ds.Tables("Relation").Select("Field=" & _data._structure.field.identif.account)
        ' An empty include list admits every account, and an empty exclude list removes none.
        Dim docdossier = From r In relation Join a In accounts On r("value") Equals a("Object") Select r, a Where (If(include.Count > 0, include.Contains(CInt(a("value"))), True) And If(exclude.Count > 0, Not exclude.Contains(CInt(a("value"))), True))
        ' Account names come from ShortText rows whose field is the current user's language.
        ' Accounts with no name in that language drop out of the inner join.
        Dim accountNames = _data.ds.Tables("ShortText").Select("Field=" & _data.User.Language)
        Dim namedDossiers = From a In docdossier Join an In accountNames On a.a("value") Equals an("object") Select a, an
        Dim date_Doc = _data.ds.Tables("Date").Select("Field=" & _data._structure.field.chrono.date)
        Dim datedDossiers = From a In namedDossiers Join d In date_Doc On a.a.r("value") Equals d("object") Select a, d
        Dim notes = _data.ds.Tables("ShortText").Select("Field=" & _data._structure.field.desc.note)
        Dim relDoc = _data.ds.Tables("Relation").Select("Field=" & _data._structure.field.identif.document)
        ' The group joins act as left joins, so a dossier missing a note, a document relation or a
        ' document row is still returned. Note is the document name followed by " - " and the note
        ' text. With no note, it is the document name plus the account name.
        Dim result = From a In datedDossiers
                     Group Join n In notes On a.a.a.r("value") Equals n("object") Into gn = Group
                     From gnd In gn.DefaultIfEmpty()
                     Group Join x In relDoc On a.a.a.r("value") Equals x("object") Into gx = Group
                     From gxd In gx.DefaultIfEmpty()
                     Group Join doc In doclist.AsEnumerable On If(IsNothing(gxd), Nothing, gxd("value")) Equals doc("key") Into gdc = Group
                     From gdcd In gdc.DefaultIfEmpty()
                     Select New Dossier With {
                                         .id = a.a.a.r("value"),
                                         .Document = If(IsNothing(gdcd), Nothing, gdcd(1)(0)),
                                         .Note = If(Not IsNothing(gnd), If(IsNothing(.Document), Nothing, .Document.Name & " - ") & gnd("value"), If(Not IsNothing(.Document), .Document.Name & If(IsNothing(.Document.Account), Nothing, " - " & .Document.Account.Name), Nothing)),
                                         .Account = New Identity With {.id = a.a.a.a("value"), .Name = a.a.an("value")},
                                         .Date = a.d("value")
                                    }
        ' Newest dates come first.
        Return result.OrderByDescending(Function(x) x.Date).ToList
    End Function

    ''' <summary>
    ''' Rows are grouped by the dossier relation's object. For example, dossiers 7 and 9 related
    ''' from object 42 give one row with key 42 and Leafs [7, 9].
    ''' </summary>
    Public Shared Function AsTable(ByVal info As DossierDto) As DataTable
        Dim dossiers = GetAll(info)
        Dim singleDossier = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.dossier)
        Dim lJoin = From r In dossiers Join e In singleDossier On r.id Equals e("value") Select r, e
        Dim dossierDocument = From a In lJoin Group By key = a.e("object") Into c = Group Select key, Leafs = c.Select(Function(g) g.r).ToList
        Return dossierDocument.CopyToDataTable
    End Function

    ''' <summary>
    ''' Results are keyed by the dossier's owner object. If one owner has two matching dossiers,
    ''' ToDictionary throws on the duplicate key.
    ''' </summary>
    Public Shared Function Terminated(ByVal info As ContractDto) As Dictionary(Of Integer, Date)
        Dim dossiers = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.dossier)
        Dim dates = _data.ds.Tables("Date").Select("field=" & _data._structure.field.chrono.date)
        Dim datedDossiers = From r In dossiers Join d In dates On r("value") Equals d("object") Select r, d Where If(IsNothing(info.Period.DateStart), Nothing, d("value") <= info.Period.DateEnd)
        Dim terminations = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.account & " and value=13105")
        Dim terminatedEmployees = From a In datedDossiers Join t In terminations On a.r("value") Equals t("object") Select key = CInt(a.r("object")), value = CDate(a.d("value"))
        Return terminatedEmployees.ToDictionary(Function(x) x.key, Function(x) x.value)
    End Function
    ''' <summary>
    ''' A dossier counts only if its date is on or before dt. An owner with several matching
    ''' dossiers appears once per dossier.
    ''' </summary>
    Public Shared Function TerminatedList(ByVal dt As Date) As List(Of Integer)
        Dim dossiers = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.document.dossier)
        Dim dates = _data.ds.Tables("Date").Select("field=" & _data._structure.field.chrono.date)
        Dim datedDossiers = From r In dossiers Join d In dates On r("value") Equals d("object") Select r, d Where d("value") <= dt
        Dim terminations = _data.ds.Tables("Relation").Select("field=" & _data._structure.field.identif.account & " and value=13105")
        Dim terminatedEmployees = From a In datedDossiers Join t In terminations On a.r("value") Equals t("object") Select CInt(a.r("object"))
        Return terminatedEmployees.ToList
    End Function

End Class
