''' <summary>
''' Maps the dbo.contracts table as a LINQ to SQL entity and adds the contract logic the DAL builds
''' on: defaults, a printable ID of six or more characters, expiry computation and display, approver
''' authentication, and load, save, delete and search helpers. Column properties raise
''' PropertyChanging before and PropertyChanged after each real change, which is how a DataContext's
''' change tracker learns what to write. The three EntitySet fields keep child rows in step through
''' attach and detach callbacks that point each child's contract reference at this object. Expiry
''' lives in dateexpiry, with EmptyDate and MaxDate as special values; ComputeExpiry fills it, and
''' GetByID, GetAll and ExpiresBefore mark a contract Expired in memory once that date has passed.
''' Callers load with those methods or Search, change the object, then pass it to SaveOrUpdate,
''' which copies it onto a freshly loaded row.
''' </summary>
<Global.System.Data.Linq.Mapping.TableAttribute(Name:="dbo.contracts")> _
Public Class contract
    Implements Global.System.ComponentModel.INotifyPropertyChanging, Global.System.ComponentModel.INotifyPropertyChanged

#Region " MAPPING "

    Private Shared emptyChangingEventArgs As Global.System.ComponentModel.PropertyChangingEventArgs = New Global.System.ComponentModel.PropertyChangingEventArgs(String.Empty)

    ''' <summary>
    ''' Primary key generated by the database; it is 0 on a new object until an insert writes the
    ''' generated value back (AutoSync.OnInsert), and ComplexID and GetRealID are both built on it.
    ''' </summary>
    Private _id As Integer
    Private _soldchannel As String
    Private _product As String
    Private _lictype As String
    Private _ccm_ip As String
    Private _versions As String
    Private _licmax As Integer
    Private _paid As String
    Private _currency As String
    Private _dateregistered As Date
    Private _datepurchased As Date
    ''' <summary>
    ''' While this equals EmptyDate, HasExpired returns False, updateExpiryStatus leaves status
    ''' alone, ExpiryStr skips the formatted date and ComputeExpiry sets dateexpiry to EmptyDate for
    ''' term-based licenses.
    ''' </summary>
    Private _dategrantedfirstlicense As Date
    ''' <summary>
    ''' Whole years that ComputeExpiry adds to dategrantedfirstlicense, and that ExpiryStr shows as
    ''' "1 year" or "N years".
    ''' </summary>
    Private _subscriptionperiod As Integer
    Private _emailpurchaser As String
    Private _company As String
    Private _address1 As String
    Private _address2 As String
    Private _country As String
    Private _emaildomain As String
    Private _password As String
    Private _billinginfo As String
    Private _contractnotificationsent As Boolean
    Private _worldwide As Boolean
    Private _renewed As Boolean
    ''' <summary>
    ''' MaxDate marks a contract that never expires and EmptyDate one whose expiry is not computed;
    ''' ExpiryStr formats neither, and ExpiresBefore matches neither.
    ''' </summary>
    Private _dateexpiry As Date
    ''' <summary>
    ''' Holds a SysaviaContractStatus value as a plain Integer; IsActive, IsInternal and HasExpired
    ''' read it, and updateExpiryStatus may overwrite it with Expired in memory.
    ''' </summary>
    Private _status As Integer
    Private _datelastnotified As Date
    Private _remarks As String
    ''' <summary>
    ''' Each set is created in New with attach and detach handlers; the child-side key is
    ''' fk_contracts for logs and licenses but fk_contract for approvers.
    ''' </summary>
    Private _logs As Global.System.Data.Linq.EntitySet(Of log)
    Private _licenses As Global.System.Data.Linq.EntitySet(Of license)
    Private _approvers As Global.System.Data.Linq.EntitySet(Of approver)

    Public Sub New()
        MyBase.New()
        ' The callbacks run when an entity is added to or removed from a set; they point the
        ' child's contract reference at this contract or clear it, so both ends of the association
        ' agree.
        Me._logs = New Global.System.Data.Linq.EntitySet(Of log)(AddressOf Me.attach_logs, AddressOf Me.detach_logs)
        Me._licenses = New Global.System.Data.Linq.EntitySet(Of license)(AddressOf Me.attach_licenses, AddressOf Me.detach_licenses)
        Me._approvers = New Global.System.Data.Linq.EntitySet(Of approver)(AddressOf Me.attach_approvers, AddressOf Me.detach_approvers)
    End Sub

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_id", AutoSync:=Global.System.Data.Linq.Mapping.AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)> _
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            ' The change tracker relies on PropertyChanging to note the entity before its field
            ' changes; writing a backing field without these calls would go unnoticed by
            ' SubmitChanges, and setting the current value raises nothing.
            If ((Me._id = value) = False) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_soldchannel", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property soldchannel() As String
        Get
            Return Me._soldchannel
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._soldchannel, value) = False) Then
                Me.SendPropertyChanging()
                Me._soldchannel = value
                Me.SendPropertyChanged("soldchannel")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_product", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property product() As String
        Get
            Return Me._product
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._product, value) = False) Then
                Me.SendPropertyChanging()
                Me._product = value
                Me.SendPropertyChanged("product")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_lictype", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property lictype() As String
        Get
            Return Me._lictype
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._lictype, value) = False) Then
                Me.SendPropertyChanging()
                Me._lictype = value
                Me.SendPropertyChanged("lictype")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_ccm_ip", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property ccm_ip() As String
        Get
            Return Me._ccm_ip
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._ccm_ip, value) = False) Then
                Me.SendPropertyChanging()
                Me._ccm_ip = value
                Me.SendPropertyChanged("ccm_ip")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_versions", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property versions() As String
        Get
            Return Me._versions
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._versions, value) = False) Then
                Me.SendPropertyChanging()
                Me._versions = value
                Me.SendPropertyChanged("versions")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_licmax", DbType:="Int NOT NULL")> _
    Public Property licmax() As Integer
        Get
            Return Me._licmax
        End Get
        Set(ByVal value As Integer)
            If ((Me._licmax = value) = False) Then
                Me.SendPropertyChanging()
                Me._licmax = value
                Me.SendPropertyChanged("licmax")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_paid", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property paid() As String
        Get
            Return Me._paid
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._paid, value) = False) Then
                Me.SendPropertyChanging()
                Me._paid = value
                Me.SendPropertyChanged("paid")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_currency", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property currency() As String
        Get
            Return Me._currency
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._currency, value) = False) Then
                Me.SendPropertyChanging()
                Me._currency = value
                Me.SendPropertyChanged("currency")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_dateregistered", DbType:="DateTime NOT NULL")> _
    Public Property dateregistered() As Date
        Get
            Return Me._dateregistered
        End Get
        Set(ByVal value As Date)
            If ((Me._dateregistered = value) = False) Then
                Me.SendPropertyChanging()
                Me._dateregistered = value
                Me.SendPropertyChanged("dateregistered")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_datepurchased", DbType:="DateTime NOT NULL")> _
    Public Property datepurchased() As Date
        Get
            Return Me._datepurchased
        End Get
        Set(ByVal value As Date)
            If ((Me._datepurchased = value) = False) Then
                Me.SendPropertyChanging()
                Me._datepurchased = value
                Me.SendPropertyChanged("datepurchased")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_dategrantedfirstlicense", DbType:="DateTime NOT NULL")> _
    Public Property dategrantedfirstlicense() As Date
        Get
            Return Me._dategrantedfirstlicense
        End Get
        Set(ByVal value As Date)
            If ((Me._dategrantedfirstlicense = value) = False) Then
                Me.SendPropertyChanging()
                Me._dategrantedfirstlicense = value
                Me.SendPropertyChanged("dategrantedfirstlicense")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_subscriptionperiod", DbType:="Int NOT NULL")> _
    Public Property subscriptionperiod() As Integer
        Get
            Return Me._subscriptionperiod
        End Get
        Set(ByVal value As Integer)
            If ((Me._subscriptionperiod = value) = False) Then
                Me.SendPropertyChanging()
                Me._subscriptionperiod = value
                Me.SendPropertyChanged("subscriptionperiod")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_emailpurchaser", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property emailpurchaser() As String
        Get
            Return Me._emailpurchaser
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._emailpurchaser, value) = False) Then
                Me.SendPropertyChanging()
                Me._emailpurchaser = value
                Me.SendPropertyChanged("emailpurchaser")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_company", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property company() As String
        Get
            Return Me._company
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._company, value) = False) Then
                Me.SendPropertyChanging()
                Me._company = value
                Me.SendPropertyChanged("company")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_address1", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property address1() As String
        Get
            Return Me._address1
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._address1, value) = False) Then
                Me.SendPropertyChanging()
                Me._address1 = value
                Me.SendPropertyChanged("address1")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_address2", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property address2() As String
        Get
            Return Me._address2
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._address2, value) = False) Then
                Me.SendPropertyChanging()
                Me._address2 = value
                Me.SendPropertyChanged("address2")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_country", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property country() As String
        Get
            Return Me._country
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._country, value) = False) Then
                Me.SendPropertyChanging()
                Me._country = value
                Me.SendPropertyChanged("country")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_emaildomain", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property emaildomain() As String
        Get
            Return Me._emaildomain
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._emaildomain, value) = False) Then
                Me.SendPropertyChanging()
                Me._emaildomain = value
                Me.SendPropertyChanged("emaildomain")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_password", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)> _
    Public Property password() As String
        Get
            Return Me._password
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._password, value) = False) Then
                Me.SendPropertyChanging()
                Me._password = value
                Me.SendPropertyChanged("password")
            End If
        End Set
    End Property

    ''' <summary>
    ''' UpdateCheck.Never leaves this column out of the optimistic-concurrency check that LINQ to
    ''' SQL adds to UPDATE and DELETE statements; a SQL Server Text value cannot be compared there
    ''' with equals.
    ''' </summary>
    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_billinginfo", DbType:="Text NOT NULL", CanBeNull:=False, UpdateCheck:=Global.System.Data.Linq.Mapping.UpdateCheck.Never)> _
    Public Property billinginfo() As String
        Get
            Return Me._billinginfo
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._billinginfo, value) = False) Then
                Me.SendPropertyChanging()
                Me._billinginfo = value
                Me.SendPropertyChanged("billinginfo")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_contractnotificationsent", DbType:="Bit NOT NULL")> _
    Public Property contractnotificationsent() As Boolean
        Get
            Return Me._contractnotificationsent
        End Get
        Set(ByVal value As Boolean)
            If ((Me._contractnotificationsent = value) = False) Then
                Me.SendPropertyChanging()
                Me._contractnotificationsent = value
                Me.SendPropertyChanged("contractnotificationsent")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_worldwide", DbType:="Bit NOT NULL")> _
    Public Property worldwide() As Boolean
        Get
            Return Me._worldwide
        End Get
        Set(ByVal value As Boolean)
            If ((Me._worldwide = value) = False) Then
                Me.SendPropertyChanging()
                Me._worldwide = value
                Me.SendPropertyChanged("worldwide")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_renewed", DbType:="Bit NOT NULL")> _
    Public Property renewed() As Boolean
        Get
            Return Me._renewed
        End Get
        Set(ByVal value As Boolean)
            If ((Me._renewed = value) = False) Then
                Me.SendPropertyChanging()
                Me._renewed = value
                Me.SendPropertyChanged("renewed")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_dateexpiry", DbType:="DateTime NOT NULL")> _
    Public Property dateexpiry() As Date
        Get
            Return Me._dateexpiry
        End Get
        Set(ByVal value As Date)
            If ((Me._dateexpiry = value) = False) Then
                Me.SendPropertyChanging()
                Me._dateexpiry = value
                Me.SendPropertyChanged("dateexpiry")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_status", DbType:="Int NOT NULL")> _
    Public Property status() As Integer
        Get
            Return Me._status
        End Get
        Set(ByVal value As Integer)
            If ((Me._status = value) = False) Then
                Me.SendPropertyChanging()
                Me._status = value
                Me.SendPropertyChanged("status")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_datelastnotified", DbType:="DateTime NOT NULL")> _
    Public Property datelastnotified() As Date
        Get
            Return Me._datelastnotified
        End Get
        Set(ByVal value As Date)
            If ((Me._datelastnotified = value) = False) Then
                Me.SendPropertyChanging()
                Me._datelastnotified = value
                Me.SendPropertyChanged("datelastnotified")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.ColumnAttribute(Storage:="_remarks", DbType:="NVarChar(MAX) NOT NULL", CanBeNull:=False)> _
    Public Property remarks() As String
        Get
            Return Me._remarks
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._remarks, value) = False) Then
                Me.SendPropertyChanging()
                Me._remarks = value
                Me.SendPropertyChanged("remarks")
            End If
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.AssociationAttribute(Name:="contract_log", Storage:="_logs", ThisKey:="id", OtherKey:="fk_contracts")> _
    Public Property logs() As Global.System.Data.Linq.EntitySet(Of log)
        Get
            Return Me._logs
        End Get
        Set(ByVal value As Global.System.Data.Linq.EntitySet(Of log))
            ' The set object itself is kept and only its contents are replaced, so the attach and
            ' detach handlers registered in New stay in place.
            Me._logs.Assign(value)
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.AssociationAttribute(Name:="contract_license", Storage:="_licenses", ThisKey:="id", OtherKey:="fk_contracts")> _
    Public Property licenses() As Global.System.Data.Linq.EntitySet(Of license)
        Get
            Return Me._licenses
        End Get
        Set(ByVal value As Global.System.Data.Linq.EntitySet(Of license))
            Me._licenses.Assign(value)
        End Set
    End Property

    <Global.System.Data.Linq.Mapping.AssociationAttribute(Name:="contract_approver", Storage:="_approvers", ThisKey:="id", OtherKey:="fk_contract")> _
    Public Property approvers() As Global.System.Data.Linq.EntitySet(Of approver)
        Get
            Return Me._approvers
        End Get
        Set(ByVal value As Global.System.Data.Linq.EntitySet(Of approver))
            Me._approvers.Assign(value)
        End Set
    End Property

    Public Event PropertyChanging As Global.System.ComponentModel.PropertyChangingEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As Global.System.ComponentModel.PropertyChangedEventHandler Implements Global.System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New Global.System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Private Sub attach_logs(ByVal entity As log)
        ' The contract raises PropertyChanging before the child is re-pointed, the same notice its
        ' own setters give before a change.
        Me.SendPropertyChanging()
        entity.contract = Me
    End Sub

    Private Sub detach_logs(ByVal entity As log)
        Me.SendPropertyChanging()
        entity.contract = Nothing
    End Sub

    Private Sub attach_licenses(ByVal entity As license)
        Me.SendPropertyChanging()
        entity.contract = Me
    End Sub

    Private Sub detach_licenses(ByVal entity As license)
        Me.SendPropertyChanging()
        entity.contract = Nothing
    End Sub

    Private Sub attach_approvers(ByVal entity As approver)
        Me.SendPropertyChanging()
        ' This runs the approver's contract setter, which also writes this contract's id into the
        ' approver's fk_contract.
        entity.contract = Me
    End Sub

    Private Sub detach_approvers(ByVal entity As approver)
        Me.SendPropertyChanging()
        ' Clearing the reference goes through the approver's setter, which sets its fk_contract to
        ' 0.
        entity.contract = Nothing
    End Sub
#End Region

#Region " Init() "
    ''' <summary>
    ''' Defaults go through the property setters, so change events fire only for values that differ;
    ''' every NOT NULL string column it touches gets "" instead of Nothing, which a first save
    ''' needs.
    ''' </summary>
    Public Sub Init()
        ' EmptyDate is used instead of Date.MinValue because the DateTime NOT NULL columns reject
        ' anything below SqlDateTime.MinValue.
        datepurchased = EmptyDate
        dateregistered = EmptyDate
        dategrantedfirstlicense = EmptyDate
        datelastnotified = EmptyDate
        ' MaxDate makes a new contract never expire until ComputeExpiry sets a real date.
        dateexpiry = MaxDate

        product = ""
        lictype = ""
        licmax = 1
        ccm_ip = "255.255.255.255"
        versions = "467890"
        company = ""
        address1 = ""
        address2 = ""
        country = ""
        emaildomain = ""
        soldchannel = ""
        paid = ""
        currency = ""
        emailpurchaser = ""
        password = ""
        worldwide = False
        status = 0              ' Active contract
        remarks = ""
        billinginfo = ""
        renewed = False

    End Sub
#End Region

#Region " PROPERTIES "

    ''' <summary>
    ''' The smallest and largest values a SQL Server datetime column accepts; being Shared, every
    ''' contract compares against the same two values.
    ''' </summary>
    Public Shared ReadOnly EmptyDate As DateTime = System.Data.SqlTypes.SqlDateTime.MinValue.Value
    Public Shared ReadOnly MaxDate As DateTime = System.Data.SqlTypes.SqlDateTime.MaxValue.Value


    Public ReadOnly Property ComplexID() As String
        Get
            ' The id is padded to at least four digits: id 7 gives "120007", while id 12345 gives
            ' "1212345" with no padding.
            Return "12" & id.ToString("0000")
        End Get
    End Property


    'Active or Inactive - Finished Contracts are Inactive.
    Public ReadOnly Property IsActive() As Boolean
        Get
            ' Or evaluates both comparisons; only OK (0) and NewContract (1) count as active, so
            ' Internal, Expired and any other stored number give False.
            Return (status = SysaviaContractStatus.OK) Or (status = SysaviaContractStatus.NewContract)
        End Get
    End Property


    Public ReadOnly Property IsInternal() As Boolean
        Get
            Return (status = SysaviaContractStatus.Internal)
        End Get
    End Property


    Public ReadOnly Property HasExpired() As Boolean
        Get
            ' A contract with no first-grant date is never reported as expired, even when status
            ' already says Expired.
            If dategrantedfirstlicense = EmptyDate Then Return False
            ' Otherwise a past expiry date or an Expired status is enough; MaxDate is never in the
            ' past, so a never-expiring contract counts as expired only through its status.
            Return (dateexpiry < DateTime.Now) Or (status = SysaviaContractStatus.Expired)
        End Get
    End Property

#End Region

#Region " STATIC FUNCTIONS "
    Public Shared Function GetRealID(ByVal complexID As String) As Integer
        ' Inputs shorter than six characters or not starting with "12" return -1; "1207" and
        ' "12007" are rejected by length alone.
        If String.IsNullOrEmpty(complexID) OrElse complexID.Length < 6 OrElse complexID.Substring(0, 2) <> "12" Then Return -1
        Dim id As String = complexID.Substring(2)

        Dim intID As Integer = 0
        ' The digits must round-trip through the same "0000" format ComplexID uses: "120007" gives
        ' 7, "1212345" gives 12345, but "1200007" parses to 7, formats back as "0007" instead of
        ' "00007" and returns -1.
        If Int32.TryParse(id, intID) = False OrElse intID.ToString("0000") <> id Then Return -1
        Return intID
    End Function
    Public Shared Function Prefix(ByVal licType As String) As String
        ' The match is exact and case-sensitive, so "standard" or "Standard " falls to Case Else.
        Select Case licType
            Case "Basic"
                Return "Basic"
            Case "Standard"
                Return "Std"
            Case "Professional"
                Return "Prof"
            Case "Enterprise"
                Return "Ent"
            Case Else
                Return "" 'Error
        End Select
    End Function
#End Region

#Region " INSTANCE FUNCTIONS "

    Public Sub ComputeExpiry(ByVal logger As AdvancedLogger)

        ' Product is compared with SysaviaProducts constants and license types with literal
        ' strings, so both must match exactly.
        If product = SysaviaProducts.ReportTool Then
            If lictype = "Basic" Or lictype = "Standard" Then
                ' For this product, Basic and Standard licenses never expire.
                dateexpiry = MaxDate
            Else
                If dategrantedfirstlicense <> EmptyDate Then
                    ' With subscriptionperiod 3 the expiry is the same day three years after the
                    ' grant; AddYears turns a leap day into the 28th when the target year has
                    ' none, and a period of 0 makes expiry equal to the grant date.
                    dateexpiry = dategrantedfirstlicense.AddYears(subscriptionperiod)
                Else
                    ' Without a grant date the expiry falls back to EmptyDate, which ExpiresBefore
                    ' excludes and which HasExpired never reaches, since it returns False first.
                    dateexpiry = EmptyDate
                End If
            End If
        ElseIf product = SysaviaProducts.PhoneControlTool_Desktop Then
            If dategrantedfirstlicense <> EmptyDate Then
                dateexpiry = dategrantedfirstlicense.AddYears(subscriptionperiod)
            Else
                dateexpiry = EmptyDate
            End If
        Else
            ' Any other product only logs an error; dateexpiry keeps whatever value it had.
            logger.LogError("contract.ComputeExpiry() --> Unhandled Product: " & product)
        End If


    End Sub

    Public Function ExpiryStr() As String
        ' Comparisons chain left to right, so each "x = EmptyDate = False" means (x = EmptyDate) =
        ' False, that is x is not EmptyDate; a real date shows as day, abbreviated month and year
        ' in the current culture.
        If ((dategrantedfirstlicense = EmptyDate = False) And (dateexpiry = EmptyDate = False) And (dateexpiry = MaxDate = False)) Then Return dateexpiry.ToString("d MMM yyyy")
        Select Case product
            Case SysaviaProducts.ReportTool
                ' Basic and Standard ReportTool licenses show "Never", matching the MaxDate that
                ' ComputeExpiry gives them.
                If lictype = SysaviaLicenses.Basic Or lictype = SysaviaLicenses.Standard Then Return "Never"
                ' Otherwise the term is shown: 1 gives "1 year", 3 gives "3 years" and 0 gives "0
                ' years".
                If subscriptionperiod <> 1 Then Return subscriptionperiod.ToString & " years" Else Return "1 year"
            Case SysaviaProducts.PhoneControlTool_Desktop
                If subscriptionperiod <> 1 Then Return subscriptionperiod.ToString & " years" Else Return "1 year"
            Case Else
                ' An unknown product returns this marker text instead of throwing.
                Return "contract.ExpiryStr --> [Unknown Product: " & product & "]"
        End Select

    End Function

#End Region

#Region " Get "

    Public Shared Function GetByID(ByVal id As Integer) As contract
        ' The context is disposed before the caller sees the contract, so the object is no longer
        ' tracked by it.
        Using dc As New DataClasses1DataContext()
            ' Returns Nothing when no row has this id; updateExpiryStatus accepts Nothing.
            Dim c As contract = dc.contracts.SingleOrDefault(Function(v) v.id = id)
            ' The Expired status set here stays in memory; nothing in this method submits it, so
            ' the row keeps its stored status until SaveOrUpdate copies it.
            updateExpiryStatus(c)
            Return c
        End Using
    End Function

    Public Shared Function GetAll() As List(Of contract)
        Using dc As New DataClasses1DataContext()

            ' All rows are loaded first because updateExpiryStatus works on objects in memory.
            Dim contracts As List(Of contract) = dc.contracts.ToList

            contracts.ForEach(Sub(x) updateExpiryStatus(x))

            Return contracts
        End Using

    End Function

    Private Shared Sub updateExpiryStatus(ByVal c As contract)
        If c Is Nothing Then Exit Sub
        ' Contracts without a first-grant date are never marked, matching HasExpired.
        If c.dategrantedfirstlicense = EmptyDate Then Exit Sub
        ' Only ever sets Expired; a contract whose expiry is still ahead keeps its stored status,
        ' whatever it is.
        If c.dateexpiry < DateTime.Now Then
            c.status = SysaviaContractStatus.Expired
        End If
    End Sub

    ' Return a List of contracts that will expire before "d".
    Public Shared Function ExpiresBefore(ByVal d As Date) As List(Of contract)

        Using dc As New DataClasses1DataContext()
            ' This filter runs in SQL and keeps contracts whose expiry is set and lies strictly
            ' after now and strictly before d, so MaxDate contracts never match and a d earlier
            ' than now gives an empty list.
            Dim contracts As List(Of contract) = (From o In dc.contracts Where (o.dateexpiry <> EmptyDate) AndAlso (o.dateexpiry < d) AndAlso (o.dateexpiry > Date.Now)).ToList
            contracts.ForEach(Sub(x) updateExpiryStatus(x))
            Return contracts
        End Using

    End Function

#End Region

#Region " Approver Authentication "
    Public Shared Function Authenticate(ByVal complexID As String, ByVal email As String, ByVal password As String, ByVal logger As AdvancedLogger) As Boolean
        Try
            ' EnterMethod runs inside the Try and the Finally pairs it with LeaveMethod on every
            ' return, the early ones included; the password is masked in the log.
            logger.EnterMethod("contract.Authenticate() --> Authenticate approver " & email & ", password = ***")
            ' Extract Contract ID from complexID
            Dim contractID As Integer = GetRealID(complexID)
            ' A malformed ID is rejected quietly, with no error entry.
            If contractID < 0 Then Return False

            Dim c As contract = GetByID(contractID)
            If c Is Nothing Then
                logger.LogError("Can't find Contract ID = " & contractID)
                Return False
            End If

            ' Get this contract's approvers
            Dim approvers As List(Of approver) = approver.GetByContractID(c.id)
            ' Approvers come from approver.GetByContractID, a query of its own, not from
            ' c.approvers.
            For Each ap As approver In approvers
                ' The email match ignores case but the hash match is exact: Encryption.MD5 yields
                ' lowercase hex, so a hash stored in uppercase never matches. And evaluates both
                ' sides, so the hash is computed for each approver checked.
                If (ap.email.ToLower = email.ToLower) And (ap.password_md5 = Encryption.Encryption.MD5(password)) Then
                    logger.LogString("Approver authenticated (" & ap.email & ") [Contract ID = " & contractID & "]")
                    Return True
                End If
            Next

            ' Reached when no approver matched, including when the contract has none.
            logger.LogString("Failed to authenticate [ContractID = " & contractID & ", Email = " & email & "]")
            Return False

        Catch ex As Exception
            ' Any exception counts as a failed authentication.
            logger.LogException(ex, "notset")
            Return False

        Finally
            logger.LeaveMethod()
        End Try

    End Function
#End Region

#Region " SaveOrUpdate "

    Public Shared Function SaveOrUpdate(ByRef _t As contract, ByVal logger As AdvancedLogger) As Boolean

        Try
            ' EnterMethod is inside the Try, and with no Finally each path calls LeaveMethod
            ' itself.
            logger.EnterMethod("contract.SaveOrUpdate(" & _t.ToString & ")")

            Dim msg As String = ""
            ' The context is not disposed, and on insert _t becomes attached to it.
            Dim dc As New DataClasses1DataContext()
            Dim id As Integer = _t.id
            Dim v As contract = dc.contracts.SingleOrDefault(Function(o) o.id = id)
            ' An id with no row takes the insert path; the database then generates a new id and
            ' AutoSync writes it into _t, so the caller's object learns its key.
            If v Is Nothing Then
                msg = "Contract Inserted. Details: " & _t.ToString
                dc.contracts.InsertOnSubmit(_t)
            Else
                ' All mapped columns other than id are copied; the logs, licenses and approvers
                ' sets are not, and a column left off this list would keep its stored value.
                v.product = _t.product
                v.soldchannel = _t.soldchannel
                v.lictype = _t.lictype
                v.licmax = _t.licmax
                v.ccm_ip = _t.ccm_ip
                v.versions = _t.versions
                v.worldwide = _t.worldwide
                v.paid = _t.paid
                v.currency = _t.currency
                v.datepurchased = _t.datepurchased
                v.dateregistered = _t.dateregistered
                v.dategrantedfirstlicense = _t.dategrantedfirstlicense
                v.subscriptionperiod = _t.subscriptionperiod
                v.dateexpiry = _t.dateexpiry
                v.company = _t.company
                v.address1 = _t.address1
                v.address2 = _t.address2
                v.country = _t.country
                v.emaildomain = _t.emaildomain
                v.emailpurchaser = _t.emailpurchaser
                v.password = _t.password
                v.billinginfo = _t.billinginfo
                v.contractnotificationsent = _t.contractnotificationsent
                v.status = _t.status
                v.datelastnotified = _t.datelastnotified
                v.remarks = _t.remarks
                v.renewed = _t.renewed

                msg = "Contract Updated. Details: " & _t.ToString
            End If
            ' On update only columns whose setters saw a different value are written; if nothing
            ' differs, no UPDATE is sent.
            dc.SubmitChanges()
            logger.Write(msg)
            logger.LeaveMethod()

            Return True

        Catch ex As Exception
            ' Errors are logged and reported only through the False result.
            logger.LogException(ex, "contract.SaveOrUpdate()")
            logger.LeaveMethod()
            Return False

        End Try

    End Function

#End Region

#Region " Delete "
    Public Shared Function Delete(ByVal id As Integer, ByVal logger As AdvancedLogger) As Boolean
        Try
            ' EnterMethod runs inside the Try and the Finally always pairs it with LeaveMethod.
            logger.EnterMethod("Contract.Delete(id=" & id.ToString & ")")

            ' Remove its licenses
            Dim licenses As List(Of license) = license.GetByContractID(id)
            ' Each license is deleted through license.Delete by its id; a failure is logged and
            ' the loop goes on, and the contract delete below is still attempted.
            For Each l As license In licenses
                If license.Delete(l.id, logger) Then
                    logger.LogString("Deleted license (id=" & l.id.ToString & ")")
                Else
                    logger.LogError("Failed to delete license (id=" & l.id.ToString & ")")
                End If
            Next

            ' Remove its approvers
            Dim approvers As List(Of approver) = approver.GetByContractID(id)
            ' approver.Delete opens its own context for each row and returns True even when the
            ' row is already gone.
            For Each ap As approver In approvers
                If approver.Delete(ap.id, logger) Then
                    logger.LogString("Deleted approver (id=" & ap.id.ToString & ")")
                Else
                    logger.LogError("Failed to delete approver (id=" & ap.id.ToString & ")")
                End If
            Next

            ' Children are removed first, so no license or approver row should still refer to this
            ' id when the contract row goes.
            Dim dc As New DataClasses1DataContext
            Dim v As contract = dc.contracts.SingleOrDefault(Function(o) o.id = id)
            ' A missing contract is not an error; SubmitChanges runs with nothing pending and True
            ' is returned.
            If v Is Nothing Then
            Else
                logger.Write("Deleting " & v.ToString)
                dc.contracts.DeleteOnSubmit(v)
            End If

            dc.SubmitChanges()
            logger.Write("Deleted")
            Return True

        Catch ex As Exception
            ' Any failure in the child deletes or the contract delete ends here and returns False.
            logger.LogException(ex, "notset")
            Return False

        Finally
            logger.LeaveMethod()
        End Try

    End Function
#End Region

#Region " TOSTRING "
    Public Overrides Function ToString() As String
        ' Used in the log messages of SaveOrUpdate and Delete, e.g. "Contract id=7 company=X
        ' product=Y".
        Return "Contract id=" & id.ToString & " company=" & company & " product=" & product
    End Function
#End Region


    Public Shared Function Search(ByVal field As String, ByVal value As String, ByVal logger As AdvancedLogger) As List(Of contract)

        Try
            ' The value is trimmed and lowercased once for every branch; a Nothing value throws
            ' here and the Catch returns an empty list.
            value = value.Trim.ToLower
            ' The context is not disposed, so the returned contracts stay attached to it.
            Dim dc As New DataClasses1DataContext()
            Dim result As List(Of contract) 'result of search

            ' Field names are matched exactly; "(All)" combines every search below, and each other
            ' name runs one search and returns at once.
            If field = "(All)" Then
                ' Each Union drops duplicates by reference; within one context LINQ to SQL returns
                ' the same object for the same row, so a contract found by several searches
                ' appears once, in the order first found.
                result = New List(Of contract)

                ' SEARCH ID
                result = result.Union(dc.contracts.ToArray.Where(Function(o As contract) o.ComplexID.Contains(value))).ToList

                ' SEARCH product
                result = result.Union(From o In dc.contracts Where o.product.ToLower.Contains(value)).ToList

                ' SEARCH licensetype
                result = result.Union(From o In dc.contracts Where o.lictype.ToLower.Contains(value)).ToList

                ' SEARCH licensesmax
                result = result.Union(From o In dc.contracts Where o.licmax.ToString = value).ToList

                ' SEARCH company
                result = result.Union(From o In dc.contracts Where ((o.company.ToLower.Contains(value)) Or (o.address1 & " " & o.address2).ToLower.Contains(value) Or (o.country.ToLower.Contains(value)))).ToList

                ' SEARCH approvers
                result = result.Union(From o In dc.contracts Where o.approvers.LongCount(Function(x) (x.firstname.ToLower.Contains(value) Or x.lastname.ToLower.Contains(value) Or x.email.ToLower.Contains(value))) > 0).ToList

            ElseIf field = "ID" Then
                ' ComplexID is computed in .NET and has no column, so all contracts are loaded
                ' before filtering; the value "0007" matches "120007", and "12" matches every
                ' contract.
                Return dc.contracts.ToList.Where(Function(o As contract) o.ComplexID.Contains(value)).ToList

            ElseIf field = "Product" Then
                ' This and the other Where branches on mapped columns are translated to SQL.
                Return dc.contracts.Where(Function(o) o.product.ToLower.Contains(value)).ToList

            ElseIf field = "License Type" Then
                Return dc.contracts.Where(Function(o) o.lictype.ToLower.Contains(value)).ToList

            ElseIf field = "Licenses Max" Then
                ' The number must match exactly as text: "5" finds licmax 5 but not 15.
                Return dc.contracts.Where(Function(o) o.licmax.ToString = value).ToList

            ElseIf field = "Licensed User" Then
                ' Find the appropriate licensed_users, then the corresponding contract IDs.
                Dim found As New List(Of contract)
                ' Every contract and its licenses are read one by one; owner names become
                ' "first.last" in lowercase, so Ann Lee gives "ann.lee", which "n.l" matches.
                For Each c As contract In dc.contracts
                    For Each l As license In c.licenses
                        Dim lu As String = String.Format("{0}.{1}", l.owner_first.ToLower, l.owner_last.ToLower)
                        If lu.Contains(value.ToLower) Then
                            ' That contract
                            found.Add(c)
                        End If
                    Next
                Next
                ' A contract is added once per matching license, so duplicates are removed with
                ' ContractComparer before returning.
                Return found.Distinct(New ContractComparer).ToList

            ElseIf field = "Email Domain" Then
                Return dc.contracts.Where(Function(o) o.emaildomain.ToLower.Contains(value)).ToList

            ElseIf field = "Company" Then
                Return dc.contracts.Where(Function(o) o.company.ToLower.Contains(value)).ToList

            ElseIf field = "Address" Then
                ' The searched text is "address1 address2, country", so a value can span both
                ' address lines or reach into the country.
                Return dc.contracts.Where(Function(o) String.Concat(o.address1, " ", o.address2, ", ", o.country).ToLower.Contains(value)).ToList

            ElseIf field = "Approvers" Then
                ' Unlike the "(All)" branch, which counts matching approvers in SQL, this loads
                ' every contract and checks its approvers in memory; any approver whose first
                ' name, last name or email contains the value selects the contract.
                Return dc.contracts.ToList.Where(Function(o As contract) o.approvers.LongCount(Function(x) (x.firstname.ToLower.Contains(value) Or x.lastname.ToLower.Contains(value) Or x.email.ToLower.Contains(value))) > 0).ToList

            Else
                ' An unknown field name is logged and gives an empty list, not an exception.
                logger.LogError("Unrecognized search field: " & field)
                Return New List(Of contract)
            End If

            ' Only the "(All)" branch reaches here.
            Return result

        Catch ex As Exception
            ' Any failure gives an empty list, so callers cannot tell an error from no matches.
            logger.LogException(ex, "notset")
            logger.LeaveMethod()
            Return New List(Of contract)

        End Try

    End Function

End Class
