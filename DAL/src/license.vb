' Maps each row of dbo.licenses to a LINQ to SQL entity and adds shared helpers that read and
' write those rows. Every mapped setter raises PropertyChanging before it stores a value and
' PropertyChanged after, so a DataContext can track edits and send only changed columns on
' SubmitChanges. The contract association and fk_contracts hold the same link in two forms, and
' the contract setter keeps them and the contract's licenses collection in step. Most helpers open
' their own DataClasses1DataContext per call. A new instance needs Init before it is inserted so
' that its NOT NULL columns are filled.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping

''' <summary>
''' Each Column attribute's Storage names the private field LINQ to SQL reads and writes directly
''' when it loads a row, so loading goes around the setters and raises no events.
''' </summary>
<TableAttribute(Name:="dbo.licenses")> _
Public Class license
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance is passed with every PropertyChanging event. Its property name is empty,
    ''' so listeners learn only that some value is about to change, not which one.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Integer

    Private _fk_contracts As Integer

    Private _ticket As String

    Private _status As String

    Private _hid As String

    Private _daterequested As Date

    Private _dategranted As Date

    Private _owner_first As String

    Private _owner_last As String

    Private _owner_email As String

    Private _owner_comment As String

    Private _filehash As String

    Private _mode As String

    Private _dateexpiry As DateTime

    Private _reactivation_code As String

    Private _version As Integer

    ''' <summary>
    ''' Holds the associated contract row, which is loaded on first access when the context allows
    ''' deferred loading. Both the contract property and the fk_contracts setter read it.
    ''' </summary>
    Private _contract As EntityRef(Of contract)

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        MyBase.New()
        ' Must be created here, because the fk_contracts setter and the contract getter use it
        ' before anything else could assign it.
        Me._contract = New EntityRef(Of contract)
    End Sub

    ''' <summary>
    ''' The database generates this identity value. AutoSync.OnInsert copies it back into _id after
    ''' SubmitChanges inserts the row, so the inserted instance then carries its new key.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=true, IsDbGenerated:=true)> _
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set
            ' Events fire only on a real change, with Changing before the store and Changed after.
            ' A DataContext uses the Changing notification to keep the original values it compares
            ' against when it submits.
            If ((Me._id = value) = false) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    <Column(Storage:="_fk_contracts", DbType:="Int NOT NULL")> _
    Public Property fk_contracts() As Integer
        Get
            Return Me._fk_contracts
        End Get
        Set
            If ((Me._fk_contracts = value) = false) Then
                ' Once the contract reference is loaded or assigned, the raw key can only change
                ' through the contract property. Otherwise key and reference could disagree, so
                ' LINQ to SQL's exception is thrown.
                If Me._contract.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException
                End If
                Me.SendPropertyChanging()
                Me._fk_contracts = value
                Me.SendPropertyChanged("fk_contracts")
            End If
        End Set
    End Property

    <Column(Storage:="_ticket", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property ticket() As String
        Get
            Return Me._ticket
        End Get
        Set
            ' The shared String.Equals accepts Nothing on either side, so assigning Nothing to an
            ' unset field raises no events.
            If (String.Equals(Me._ticket, value) = false) Then
                Me.SendPropertyChanging()
                Me._ticket = value
                Me.SendPropertyChanged("ticket")
            End If
        End Set
    End Property

    <Column(Storage:="_status", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property status() As String
        Get
            Return Me._status
        End Get
        Set
            If (String.Equals(Me._status, value) = false) Then
                Me.SendPropertyChanging()
                Me._status = value
                Me.SendPropertyChanged("status")
            End If
        End Set
    End Property

    <Column(Storage:="_hid", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property hid() As String
        Get
            Return Me._hid
        End Get
        Set
            If (String.Equals(Me._hid, value) = false) Then
                Me.SendPropertyChanging()
                Me._hid = value
                Me.SendPropertyChanged("hid")
            End If
        End Set
    End Property

    <Column(Storage:="_daterequested", DbType:="DateTime NOT NULL")> _
    Public Property daterequested() As Date
        Get
            Return Me._daterequested
        End Get
        Set
            If ((Me._daterequested = value) = false) Then
                Me.SendPropertyChanging()
                Me._daterequested = value
                Me.SendPropertyChanged("daterequested")
            End If
        End Set
    End Property

    <Column(Storage:="_dategranted", DbType:="DateTime NOT NULL")> _
    Public Property dategranted() As Date
        Get
            Return Me._dategranted
        End Get
        Set
            If ((Me._dategranted = value) = false) Then
                Me.SendPropertyChanging()
                Me._dategranted = value
                Me.SendPropertyChanged("dategranted")
            End If
        End Set
    End Property

    <Column(Storage:="_owner_first", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property owner_first() As String
        Get
            Return Me._owner_first
        End Get
        Set
            If (String.Equals(Me._owner_first, value) = false) Then
                Me.SendPropertyChanging()
                Me._owner_first = value
                Me.SendPropertyChanged("owner_first")
            End If
        End Set
    End Property

    <Column(Storage:="_owner_last", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property owner_last() As String
        Get
            Return Me._owner_last
        End Get
        Set
            If (String.Equals(Me._owner_last, value) = false) Then
                Me.SendPropertyChanging()
                Me._owner_last = value
                Me.SendPropertyChanged("owner_last")
            End If
        End Set
    End Property

    <Column(Storage:="_owner_email", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property owner_email() As String
        Get
            Return Me._owner_email
        End Get
        Set
            If (String.Equals(Me._owner_email, value) = false) Then
                Me.SendPropertyChanging()
                Me._owner_email = value
                Me.SendPropertyChanged("owner_email")
            End If
        End Set
    End Property

    <Column(Storage:="_owner_comment", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property owner_comment() As String
        Get
            Return Me._owner_comment
        End Get
        Set
            If (String.Equals(Me._owner_comment, value) = false) Then
                Me.SendPropertyChanging()
                Me._owner_comment = value
                Me.SendPropertyChanged("owner_comment")
            End If
        End Set
    End Property

    <Column(Storage:="_filehash", DbType:="NVarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property filehash() As String
        Get
            Return Me._filehash
        End Get
        Set
            If (String.Equals(Me._filehash, value) = false) Then
                Me.SendPropertyChanging()
                Me._filehash = value
                Me.SendPropertyChanged("filehash")
            End If
        End Set
    End Property

    <Column(Storage:="_mode", DbType:="VarChar(250) NOT NULL", CanBeNull:=false)> _
    Public Property mode() As String
        Get
            Return Me._mode
        End Get
        Set
            If (String.Equals(Me._mode, value) = false) Then
                Me.SendPropertyChanging()
                Me._mode = value
                Me.SendPropertyChanged("mode")
            End If
        End Set
    End Property

    <Column(Storage:="_dateexpiry", DbType:="DateTime NOT NULL")> _
    Public Property dateexpiry() As DateTime
        Get
            Return Me._dateexpiry
        End Get
        Set
            If ((Me._dateexpiry = value) = false) Then
                Me.SendPropertyChanging()
                Me._dateexpiry = value
                Me.SendPropertyChanged("dateexpiry")
            End If
        End Set
    End Property

    <Column(Storage:="_reactivation_code", DbType:="NVarChar(255) NOT NULL", CanBeNull:=false)> _
    Public Property reactivation_code() As String
        Get
            Return Me._reactivation_code
        End Get
        Set
            If (String.Equals(Me._reactivation_code, value) = false) Then
                Me.SendPropertyChanging()
                Me._reactivation_code = value
                Me.SendPropertyChanged("reactivation_code")
            End If
        End Set
    End Property

    <Column(Storage:="_version", DbType:="Int NOT NULL")> _
    Public Property version() As Integer
        Get
            Return Me._version
        End Get
        Set
            If ((Me._version = value) = false) Then
                Me.SendPropertyChanging()
                Me._version = value
                Me.SendPropertyChanged("version")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The many-to-one link to contract: this row's fk_contracts matches a contract's id.
    ''' </summary>
    <Association(Name:="contract_license", Storage:="_contract", ThisKey:="fk_contracts", OtherKey:="id", IsForeignKey:=true)> _
    Public Property contract() As contract
        Get
            Return Me._contract.Entity
        End Get
        Set
            Dim previousValue As contract = Me._contract.Entity
            ' Also runs when the reference has never been loaded or assigned, so the first
            ' assignment marks it assigned even if the value equals the current Entity.
            If ((Object.Equals(previousValue, value) = false) OrElse (Me._contract.HasLoadedOrAssignedValue = false)) Then
                Me.SendPropertyChanging()
                ' Detaches from the old contract on both sides, so the old contract's licenses
                ' collection no longer lists this license.
                If (Not (previousValue) Is Nothing) Then
                    Me._contract.Entity = Nothing
                    previousValue.licenses.Remove(Me)
                End If
                Me._contract.Entity = value
                If (Not (value) Is Nothing) Then
                    value.licenses.Add(Me)
                    ' Writes the field, not the fk_contracts property, because that setter would
                    ' throw now that the reference is assigned.
                    Me._fk_contracts = value.id
                Else
                    ' Nothing converted to Integer is 0, so clearing the contract leaves
                    ' fk_contracts at 0.
                    Me._fk_contracts = CType(Nothing, Integer)
                End If
                Me.SendPropertyChanged("contract")
            End If
        End Set
    End Property

    Protected Overridable Sub SendPropertyChanging()
        ' PropertyChangingEvent is the delegate field VB generates for the event. It is Nothing
        ' while no handler is attached, and then nothing is raised.
        If ((Me.PropertyChangingEvent Is Nothing) = false) Then
            RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
        End If
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
        If ((Me.PropertyChangedEvent Is Nothing) = false) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End If
    End Sub

    ''' <summary>
    ''' The product that a reactivation code is asked for; not a column.
    ''' </summary>
    Public Property productID As String

    ''' <summary>
    ''' Gives every NOT NULL column except id and fk_contracts a non-null value. String fields start
    ''' as Nothing, and the columns reject NULL, so call this after New and before inserting through
    ''' SaveOrUpdate.
    ''' </summary>
    Public Sub Init()
        Me.hid = ""
        Me.status = "<Not Set>"
        Me.reactivation_code = ""
        ' A new GUID, lowercased with its hyphens removed, gives 32 hex characters. This is a
        ' different format from GenerateTicket.
        Me.ticket = System.Guid.NewGuid.ToString.ToLower.Replace("-", "")
        Me.mode = ""
        Me.owner_first = ""
        Me.owner_last = ""
        Me.owner_email = ""
        ' SqlDateTime.MaxValue is the latest value a SQL Server datetime column can hold. A fresh
        ' license therefore reports HasExpired as False.
        Me.dateexpiry = SqlTypes.SqlDateTime.MaxValue.Value
        Me.dategranted = contract.EmptyDate
        Me.daterequested = contract.EmptyDate
        Me.filehash = ""
        Me.owner_comment = ""
        Me.version = 1
    End Sub

    Public Overrides Function ToString() As String
        ' Used as the log text in SaveOrUpdate and Delete.
        Return "License id=" & Me.id.ToString & " HID=" & Me.hid & " owner_email=" & Me.owner_email & " dategranted=" & Me.dategranted.ToShortDateString
    End Function

    Public ReadOnly Property HasExpired() As Boolean
        Get
            ' Compares the stored value with the local clock as it stands, without any time zone
            ' conversion.
            Return (Me.dateexpiry < Date.Now)
        End Get
    End Property

    ''' <summary>
    ''' The Using block disposes the context once the query has run. SingleOrDefault returns Nothing
    ''' when no row matches, and a failure is also logged and returns Nothing, so callers see the
    ''' same result for both.
    ''' </summary>
    Public Shared Function GetByID(ByVal id As Integer, ByVal logger As AdvancedLogger) As license
        Try
            Using db As New DataClasses1DataContext
                Return db.licenses.SingleOrDefault(Function(v) v.id = id)
            End Using
        Catch ex As Exception
            logger.LogException(ex, "notset")
            Return Nothing
        End Try
    End Function

    Public Shared Function GetByContractID(ByVal contractID As Integer) As List(Of license)
        Dim db As New DataClasses1DataContext
        ' ToList runs the query at once and returns an empty list when the contract has no
        ' licenses.
        Return (From o In db.licenses Where o.fk_contracts = contractID).ToList
    End Function

    ''' <summary>
    ''' Matches case-insensitively by substring, because both the trimmed search value and each
    ''' column are lowercased. An empty value matches every license of the contract. field must be
    ''' one of the exact labels below. An unknown label is logged and returns an empty list, and any
    ''' exception, including one from a Nothing value, also returns an empty list.
    ''' </summary>
    Public Shared Function Search(ByVal contractID As Integer, ByVal field As String, ByVal value As String, ByVal logger As AdvancedLogger) As List(Of license)
        Try
            value = value.ToLower.Trim

            Dim db As New DataClasses1DataContext
            Dim matches As IQueryable(Of license) = From o In db.licenses Where o.fk_contracts = contractID

            If (field = "(All)") Then
                ' "(All)" runs five queries on one context and unions them in memory. The context
                ' hands back the same instance for the same row, so Union's default equality drops
                ' repeats. For example, a license whose hid and email both contain the value comes
                ' back once.
                Dim results As IEnumerable(Of license) = New List(Of license)
                results = results.Union(matches.Where(Function(o) o.hid.ToLower.Contains(value)))
                results = results.Union(matches.Where(Function(o) o.status.ToLower.Contains(value)))
                ' First and last names are joined with one space, so "ann smi" matches owner_first
                ' "Ann" and owner_last "Smith".
                results = results.Union(matches.Where(Function(o) (o.owner_first & " " & o.owner_last).ToLower.Contains(value)))
                results = results.Union(matches.Where(Function(o) o.owner_email.ToLower.Contains(value)))
                results = results.Union(matches.Where(Function(o) o.owner_comment.ToLower.Contains(value)))
                Return results.ToList

            ElseIf (field = "HID") Then
                Return (matches.Where(Function(o) o.hid.ToLower.Contains(value))).ToList

            ElseIf (field = "Status") Then
                Return (matches.Where(Function(o) o.status.ToLower.Contains(value))).ToList

            ElseIf (field = "Owner Name") Then
                Return (matches.Where(Function(o) (o.owner_first & " " & o.owner_last).ToLower.Contains(value))).ToList

            ElseIf (field = "Owner Email") Then
                Return (matches.Where(Function(o) o.owner_email.ToLower.Contains(value))).ToList

            ElseIf (field = "Owner Comment") Then
                Return (matches.Where(Function(o) o.owner_comment.ToLower.Contains(value))).ToList
            Else
                logger.LogError("license.Search() Invalid Field")
                Return New List(Of license)
            End If
        Catch ex As Exception
            logger.LogException(ex, "license.GetByContractID()")
            Return New List(Of license)
        End Try
    End Function

    Public Shared Function GetByTicket(ByVal ticket As String, ByVal logger As AdvancedLogger) As license
        Try
            Dim db As New DataClasses1DataContext
            ' ticket is not a key, so two rows with one ticket make SingleOrDefault throw. That is
            ' logged and returns Nothing, the same as no match.
            Return db.licenses.SingleOrDefault(Function(o) o.ticket = ticket)
        Catch ex As Exception
            logger.LogException(ex, "license.GetByTicket()")
            Return Nothing
        End Try
    End Function

    Public Shared Function GetList() As List(Of license)
        Dim db As New DataClasses1DataContext
        ' Loads every row of the table into memory.
        Return db.licenses.ToList
    End Function

    Public Shared Function GetList(ByVal filter As SearchLicensesC, ByVal logger As AdvancedLogger) As List(Of license)
        Try
            logger.EnterMethod("[DAL] Ldaps GetList(" & filter.ToString & ")")

            Dim db As New DataClasses1DataContext
            Dim result As New List(Of license)

            If (filter.enabled = True) Then

            Else
                result = db.licenses.ToList
            End If

            logger.LeaveMethod()
            Return result
        Catch ex As Exception
            ' Unlike Search, this returns Nothing on failure rather than an empty list.
            logger.LogExceptionLeaveMethod(ex, "notset")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts or updates by id. When no row has _t.id, as with a new instance, _t itself is queued
    ''' for insert and afterwards carries the generated id. Otherwise the mapped fields are copied
    ''' onto the tracked copy t, so only changed columns are updated. The stored ticket is never
    ''' overwritten. Returns True on success and False on any exception.
    ''' </summary>
    Public Shared Function SaveOrUpdate(ByRef _t As license, ByVal logger As AdvancedLogger) As Boolean
        Try
            logger.LogString("license.SaveOrUpdate(" & _t.ToString & ")")
            Dim resp As String = ""
            Dim db As New DataClasses1DataContext
            Dim id As Integer = _t.id

            Dim t As license = db.licenses.SingleOrDefault(Function(v) v.id = id)
            If (t Is Nothing) Then
                resp = "License inserted"
                db.licenses.InsertOnSubmit(_t)
            Else
                ' This setter does not throw here, because nothing has loaded t's contract
                ' reference.
                t.fk_contracts = _t.fk_contracts
                t.hid = _t.hid
                t.status = _t.status
                t.mode = _t.mode
                t.reactivation_code = _t.reactivation_code
                t.daterequested = _t.daterequested
                t.dategranted = _t.dategranted
                t.dateexpiry = _t.dateexpiry
                t.filehash = _t.filehash
                t.owner_first = _t.owner_first
                t.owner_last = _t.owner_last
                t.owner_email = _t.owner_email
                t.owner_comment = _t.owner_comment
                t.version = _t.version
                resp = "License updated"
            End If
            db.SubmitChanges()
            logger.LogString(resp)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function Delete(ByVal id As Integer, ByVal logger As AdvancedLogger) As Boolean
        Try
            logger.EnterMethod("License.Delete id=" & id.ToString)
            Dim db As New DataClasses1DataContext
            Dim t As license = db.licenses.SingleOrDefault(Function(v) v.id = id)
            ' A missing row counts as success. SubmitChanges with nothing pending leaves the table
            ' as it is.
            If (t Is Nothing) Then
                ' success
            Else
                logger.Write("Deleting " & t.ToString)
                db.licenses.DeleteOnSubmit(t)
            End If
            db.SubmitChanges()
            logger.Write("Deleted")
            Return True

        Catch ex As Exception
            logger.LogException(ex, "notset")
            Return False
        Finally
            ' Runs on every path, so each EnterMethod above gets its matching LeaveMethod.
            logger.LeaveMethod()
        End Try
    End Function

#Region "License Generation"
    ''' <summary>
    ''' Takes the 32 hex characters of a new GUID and uppercases them in eight groups of four,
    ''' joined by hyphens, which gives 39 characters. i steps 0, 4, …, 28, and a hyphen follows each
    ''' group only while i &lt; 28, so none trails the last group.
    ''' </summary>
    Public Shared Function GenerateTicket() As String
        Dim g As String = Guid.NewGuid.ToString
        g = g.Replace("-", "")
        Dim strFinal As New System.Text.StringBuilder()
        For i As Integer = 0 To g.Length - 1 Step 4
            strFinal.Append(g.Substring(i, 4).ToUpper)
            If i < g.Length - 4 Then
                strFinal.Append("-")
            End If
        Next
        Return strFinal.ToString()
    End Function
#End Region

End Class
