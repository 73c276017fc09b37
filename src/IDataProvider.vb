''' <summary>
''' The members the back end calls on a data provider; DataProvider implements them.
''' </summary>
Public Interface IDataProvider
    Function IsServerAlive() As Boolean
    ''' <summary>
    ''' The optional parameters let a caller give only objectid. The Integer keys are printed as
    ''' strings by the example.
    ''' </summary>
    Function FullData(objectid As Integer, Optional extended As Integer = 0, Optional IncludeGroup As Boolean = False) As Dictionary(Of Integer, Object)
    ''' <summary>
    ''' Functions declared without As, such as this one, Contract, Payroll, CreateObject and Login,
    ''' return Object.
    ''' </summary>
    Function RedisConnect()
    Function GetDB(_user As Objects.User) As System.Data.DataSet
    Function GetStructure()
    Function Changeid(oldid As Integer, id As Integer) As Boolean
    ''' <summary>
    ''' Because info is Object, any value is accepted. The example passes Integers, Decimals,
    ''' Strings, lists or ExpandoObjects parsed from JSON; Loan works the same way.
    ''' </summary>
    Function Persons(ByVal info As Object) As List(Of Objects.Person)
    Function CreatePerson(Name As String) As Objects.Person
    Function Employees(info As Objects.EmployeeDto) As List(Of Objects.Employee)
    Function SyStructure() As String
    Function SetLanguage(Language As String) As String
    Function SideBar() As Dictionary(Of String, Object)
    Function ViewControls(objectid As Integer) As List(Of Objects.ViewControl)
    Function Artwork(id As String) As Objects.Artwork
    Sub Refresh()
    Function Events() As List(Of Objects.Event)
    ''' <summary>
    ''' The example returns this as nested string-keyed dictionaries of dates; PaySlipDto.RestDays
    ''' has the same type.
    ''' </summary>
    Function EventsList(type As Integer, period As Objects.PeriodDto) As Dictionary(Of String, Dictionary(Of String, Date))
    Function Companies(objectid As Integer) As List(Of Objects.Company)
    Function Company(objectid As Integer) As List(Of Objects.Company)
    Function Address(objectid As Integer) As String
    Function AddressItem(objectid As Integer, item As String) As String
    Function AddressList(objectid As Integer, Persons As List(Of Objects.Person)) As List(Of Objects.Person)
    Function Settings_Defaults(name As String, group As String, item As String) As String
    Sub UploadXml(objectid As Integer, field As Integer, file As String)
    Function Loan(ByVal info As Object) As List(Of Objects.Loan)
    Function Contract(ByVal info As Objects.ContractDto)
    Function Document(ByVal info As Objects.DocumentDto)
    Function Payroll(ByVal info As Objects.PayrollDto)
    ''' <summary>
    ''' User reads the claims of the token Login returned, and GetDB takes the resulting User, so
    ''' the calls go Login, User, GetDB.
    ''' </summary>
    Function User(UserDto As Objects.UserDto) As Objects.User
    Function Membership(info As Objects.ItemDto) As List(Of Objects.Item)
    Function Arrears(info As Objects.ItemDto) As List(Of Objects.Arrears)
    Function GetName(id As Integer) As String
    Function CreateObject(_object As Objects.SaveDto)
    ''' <summary>
    ''' objectid has no declared type, so it is Object.
    ''' </summary>
    Function Selection(objectid) As List(Of Objects.Identity)
    Function Disciplinary(ByVal info As Objects.DocumentDto)
    Function ReadBitmap() As List(Of String)
    ''' <summary>
    ''' Save and SaveMany return nothing, so invoking them through the example prints null.
    ''' </summary>
    Sub Save(SaveDtos As List(Of Objects.SaveDto))
    Sub SaveMany(SaveDtos As List(Of Objects.SaveDto))
    Function CntxMenu(objectid As Integer) As Dictionary(Of String, Object)
    Function Login(LicenseDto As Objects.LicenseDto)
End Interface
