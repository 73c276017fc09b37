''' <summary>
''' The objects the back end and the data provider exchange.
''' </summary>
Namespace Global.Objects

    ''' <summary>
    ''' Program fills all four properties from the command-line options. Guid here holds the
    ''' --license value, not a generated id.
    ''' </summary>
    Public Class License
        Public Property Server As String
        Public Property DataBase As String
        Public Property Password As String
        Public Property Guid As String
    End Class

    ''' <summary>
    ''' Login receives this. Program puts a new Guid in it on each run, beside the License.
    ''' </summary>
    Public Class LicenseDto
        Public Property License As License
        Public Property Guid As String
    End Class

    Public Class UserDto
        Public Property Token As String
        Public Property Language As Integer
        ''' <summary>
        ''' Being Nullable, Sidebar can say "none" apart from 0. Program sends Nothing when
        ''' --sidebar is empty.
        ''' </summary>
        Public Property Sidebar As Integer?
    End Class

    ''' <summary>
    ''' _user.GetUser builds this from a UserDto, taking License and Guid from the token's claims.
    ''' The result is what GetDB takes.
    ''' </summary>
    Public Class User
        Public Property Token As String
        Public Property License As String
        Public Property Guid As String
        Public Property Language As Integer
        Public Property Sidebar As Integer?
        ''' <summary>
        ''' The initializers give a new User an empty Period and an empty Settings list rather than
        ''' Nothing; Employee stays Nothing until set.
        ''' </summary>
        Public Property Period As New Period
        Public Property Settings As New List(Of Setting)
        Public Property Employee As Employee
    End Class

    ''' <summary>
    ''' This id and Name pair is the shape of Account, Branch, Recipient and Sender elsewhere, and
    ''' Selection returns a list of them.
    ''' </summary>
    Public Class Identity
        Public Property id As Integer
        Public Property Name As String
    End Class

    Public Class Period
        ''' <summary>
        ''' Dates are not Nullable, so a JSON argument without DateStart or DateEnd leaves Date's
        ''' default value, not Nothing.
        ''' </summary>
        Public Property DateStart As Date
        Public Property DateEnd As Date
    End Class

    ''' <summary>
    ''' It adds no members; a JSON object with DateStart and DateEnd fills the inherited properties.
    ''' </summary>
    Public Class PeriodDto
        Inherits Period
    End Class

    ''' <summary>
    ''' Save and SaveMany take lists of these. Program's Unwrap reaches each list item and replaces
    ''' a JsonElement in Value, so {"Object":5,"Field":3,"Value":12} gives Value the Integer 12.
    ''' </summary>
    Public Class SaveDto
        ''' <summary>
        ''' The brackets are needed because Object is a keyword; the JSON name is still "Object".
        ''' </summary>
        Public Property [Object] As Integer
        Public Property Field As Integer
        Public Property Value As Object
        Public Property Table As String
        Public Property Unique As Boolean
    End Class

    Public Class PersonDto
        Public Property personid As Integer
        Public Property Personinfo As Integer
    End Class

    ''' <summary>
    ''' Card, Contact and References have no initializer, so they are Nothing unless set.
    ''' </summary>
    Public Class Person
        Public Property id As Integer
        Public Property Name As String
        Public Property Address As String
        Public Property Card As List(Of Card)
        Public Property Contact As List(Of Contact)
        Public Property References As List(Of Contact)
    End Class

    Public Class Card
        ''' <summary>
        ''' Card and CardItem ids are Strings, unlike Person's Integer id.
        ''' </summary>
        Public Property id As String
        Public Property [Date] As Date
        Public Property Items As List(Of CardItem)
    End Class

    Public Class CardItem
        Public Property id As String
        Public Property Item As String
        Public Property Value As String
    End Class

    Public Class Contact
        Public Property id As String
        Public Property Name As String
        Public Property Title As String
        Public Property Account As Identity
        Public Property Cards As List(Of Card)
    End Class

    Public Class Company
        Public Property id As Integer
        Public Property Name As String
        Public Property Address As String
        Public Property Setting As String
        Public Property Rates As String
    End Class

    ''' <summary>
    ''' The nested DTOs are created by initializers, and System.Text.Json keeps them when the JSON
    ''' omits them. A JSON argument naming only Employeeid still gives non-Nothing Person, Contract
    ''' and Loan; the Period inside Contract, however, stays Nothing.
    ''' </summary>
    Public Class EmployeeDto
        Public Property Employeeid As Integer
        Public Property Companyid As Integer
        Public Property Info As Integer
        Public Property Person As New PersonDto
        Public Property Contract As New ContractDto
        Public Property Dossier As New DossierDto
        Public Property Loan As New LoanDto
        Public Property Membership As New ItemDto
        Public Property Arrears As New ItemDto
    End Class

    ''' <summary>
    ''' Each Contract in Contract can point back through its own Employee property. Program
    ''' serializes with IgnoreCycles, so that loop ends in null.
    ''' </summary>
    Public Class Employee
        Public Property id As Integer
        Public Property Name As String
        Public Property Account As Identity
        Public Property Company As Company
        Public Property Person As Person
        Public Property Contract As List(Of Contract)
        Public Property Dossier As List(Of Dossier)
        Public Property Loan As List(Of Loan)
        Public Property Membership As List(Of Item)
        Public Property Overtime As List(Of Arrears)
    End Class

    Public Class ContractDto
        Public Property Employeeid As Integer
        Public Property ContractInfo As Integer
        Public Property Account As String
        ''' <summary>
        ''' It has no initializer, so it is Nothing when the JSON omits it.
        ''' </summary>
        Public Property Period As PeriodDto
        Public Property Terminated As List(Of Integer)
    End Class

    Public Class Contract
        Public Property id As Integer
        Public Property Name As String
        Public Property Employee As Employee
        Public Property Salary As Decimal
        Public Property Allowances As List(Of Allowances)
        Public Property WorkShedule As String
        Public Property Branch As Identity
    End Class

    Public Class Welfare
        Public Property id As Integer
        Public Property Allowances As Allowances
    End Class

    Public Class Allowances
        Public Property id As Integer
        Public Property Account As Identity
        Public Property Name As String
        Public Property Value As Decimal
        Public Property Base As Integer
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' _disciplinary.GetAll builds this from a DocumentDto, copying Account and putting info.info
    ''' into DocumentInfo. Account is a string such as "5,-7", while Dossier.Account is an Identity.
    ''' </summary>
    Public Class DossierDto
        Public Property Employeeid As Integer
        Public Property Account As String
        Public Property DocumentInfo As Integer
    End Class

    Public Class Dossier
        Public Property id As Integer
        Public Property Account As Identity
        Public Property [Date] As Date
        Public Property Note As String
        Public Property Document As Document
    End Class

    Public Class DocumentDto
        Public Property info As Integer
        Public Property id As Integer
        Public Property Collection As Integer
        Public Property Account As String
        Public Property Recipient As Integer
        Public Property Sender As Integer
    End Class

    Public Class Document
        Public Property id As Integer
        Public Property Name As String
        Public Property Collection As Integer
        Public Property Account As Identity
        Public Property [Date] As Date
        Public Property Recipient As Identity
        Public Property Sender As Identity
        Public Property Subject As String
        Public Property Text As String
        Public Property Details As List(Of Details)
    End Class

    ''' <summary>
    ''' Value is Object. Unwrap converts it only when a Details is itself the argument or a list
    ''' item, not when it sits inside Document.Details.
    ''' </summary>
    Public Class Details
        Public Property Field As Integer
        Public Property Value As Object
    End Class

    Public Class LoanDto
        Public Property Employeeid As Integer
        Public Property Loanid As Integer
        Public Property LoanInfo As Integer
    End Class

    Public Class Loan
        Public Property id As Integer
        ''' <summary>
        ''' This is an Integer, unlike Contract.Employee, which holds a whole Employee.
        ''' </summary>
        Public Property Employee As Integer
        Public Property Name As String
        Public Property Account As Identity
        Public Property [Date] As Date
        Public Property Amount As Decimal
        Public Property Tenure As Integer
        Public Property Emi As Decimal
        Public Property Paid As Decimal
        Public Property Due As Decimal
        Public Property Remain As Integer
        Public Property Repayments As List(Of Payment)
    End Class

    Public Class Payment
        Public Property id As Integer
        Public Property [Date] As Date
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' Membership and Arrears both take this; it carries only Employeeid.
    ''' </summary>
    Public Class ItemDto
        Public Property Employeeid As Integer
    End Class

    ''' <summary>
    ''' PaySlip uses this one type for Earnings, Contributions and Deductions.
    ''' </summary>
    Public Class Item
        Public Property id As Integer
        Public Property Employeeid As Integer
        Public Property Name As String
        Public Property Base As Decimal
        Public Property Value As Decimal
        Public Property Amount As Decimal
        Public Property DateStart As Date
        Public Property DateEnd As Date
        Public Property Overtime As List(Of Arrears)
    End Class

    Public Class Arrears
        Public Property id As Integer
        Public Property Employeeid As Integer
        Public Property Name As String
        Public Property DateStart As Date
        Public Property DateEnd As Date
        Public Property [Date] As Date
        ''' <summary>
        ''' Minutes is Long, as are the ExpectedMinutes and Span Minutes counts.
        ''' </summary>
        Public Property Minutes As Long
        Public Property Rate As Decimal
        Public Property Amount As Decimal
    End Class

    ''' <summary>
    ''' Brackets are needed because Event is a keyword.
    ''' </summary>
    Public Class [Event]
        Public Property id As Integer
        Public Property Name As String
        Public Property Account As Identity
        Public Property [Date] As Date
        Public Property Color As String
        Public Property Recurrence As String
    End Class

    Public Class Setting
        ''' <summary>
        ''' Contributions starts as an empty list. User.Settings and PaySlipDto.Settings hold these
        ''' objects.
        ''' </summary>
        Public Property Contributions As New List(Of Rate)
    End Class

    Public Class Rate
        Public Property Name As String
        Public Property CalculateOn As String
        Public Property Value As Decimal
    End Class

    Public Class PayrollDto
        Public Property Period As PeriodDto
        Public Property Employeeid As Integer
        Public Property Companyid As Integer
        Public Property Account As String
        Public Property info As Integer
    End Class

    Public Class Payroll
        Public Property Id As Integer
        Public Property Period As Period
        Public Property PaySlips As List(Of PaySlip)
    End Class

    Public Class PaySlipDto
        Public Property id As Integer
        Public Property info As Integer
        Public Property Employee As Employee
        Public Property Period As PeriodDto
        Public Property WorkSchedule As List(Of Date)
        ''' <summary>
        ''' This has the same type as EventsList's result, so that result can be stored here
        ''' unchanged.
        ''' </summary>
        Public Property RestDays As Dictionary(Of String, Dictionary(Of String, Date))
        Public Property Settings As New List(Of Setting)
    End Class

    Public Class PaySlip
        Public Property id As Integer
        ''' <summary>
        ''' Period is initialised, so a new PaySlip never has Nothing here. Employee and the three
        ''' Item lists stay Nothing until set.
        ''' </summary>
        Public Property Period As New Period
        Public Property Employee As Employee
        Public Property Earnings As List(Of Item)
        Public Property Contributions As List(Of Item)
        Public Property Deductions As List(Of Item)
        Public Property Attendance As Attendance
        Public Property Earned As Decimal
        Public Property Taxable As Decimal
        Public Property Taxes As Decimal
        Public Property Deduction As Decimal
        Public Property NetPay As Decimal
    End Class

    Public Class Attendance
        Public Property xml As String
        Public Property ExpextedMinutes As Long
        ''' <summary>
        ''' TimeSheet starts empty.
        ''' </summary>
        Public Property TimeSheet As New List(Of TimeSheet)
    End Class

    Public Class TimeSheet
        Public Property [Date] As Date
        Public Property Daytype As String
        Public Property Description As String
        Public Property ExpectedMinutes As Long
        ''' <summary>
        ''' ESpans and ASpans are separate lists of the same Span shape and have no initializer.
        ''' </summary>
        Public Property ESpans As List(Of Span)
        Public Property ASpans As List(Of Span)
    End Class

    Public Class Span
        ''' <summary>
        ''' Brackets are needed because In is a keyword.
        ''' </summary>
        Public Property [In] As Punch
        Public Property Out As Punch
        Public Property Minutes As Long
    End Class

    Public Class Punch
        Public Property Scheduled As Date
    End Class

    Public Class ViewControl
        Public Property id As Integer
        Public Property Name As String
        Public Property Panel As String
    End Class

    Public Class Artwork
        ''' <summary>
        ''' Program's Plain leaves a Byte() whole, so the image prints as one Base64 string.
        ''' </summary>
        Public Property Image As Byte()
    End Class

    Public Class FileTable
        Public Property FileId As String
        Public Property Name As String
        Public Property Extension As String
        Public Property Path As String
        Public Property Parent As String
        ''' <summary>
        ''' isFolder is a plain Boolean, so it is False when omitted.
        ''' </summary>
        Public Property isFolder As Boolean
    End Class

End Namespace
