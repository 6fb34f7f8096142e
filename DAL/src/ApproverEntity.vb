' Maps the dbo.approvers table to a LINQ to SQL entity and adds shared helpers that read, save and
' delete approver rows. Every mapped property setter compares the new value with the stored one
' and, only on a difference, raises PropertyChanging before storing and PropertyChanged after,
' which is how the DataContext learns of edits. The contract association keeps the fk_contract
' column and the parent contract's approvers collection in step. Each shared helper builds its own
' DataContext, so SaveOrUpdate copies values onto a freshly loaded row instead of attaching the
' instance it is given. SaveOrUpdate and Delete log any exception and report it by returning
' False.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.Data.SqlTypes
Imports Gurock.SmartInspect

''---------------------------------------------------------------------
''' <summary>
''' Approvers
''' </summary>
''---------------------------------------------------------------------
<Table(Name:="dbo.approvers")>
Partial Public Class approver
    Implements INotifyPropertyChanging, INotifyPropertyChanged

    ''' <summary>
    ''' One shared instance with an empty property name is reused for every PropertyChanging event,
    ''' so no new event args object is built per change.
    ''' </summary>
    Private Shared emptyChangingEventArgs As PropertyChangingEventArgs = New PropertyChangingEventArgs(String.Empty)

    Private _id As Integer

    Private _fk_contract As Integer

    Private _firstname As String

    Private _lastname As String

    Private _email As String

    Private _password_md5 As String

    Private _receivedcontractnotification As Boolean

    Private _random_password As String

    ''' <summary>
    ''' Holds the parent contract; its HasLoadedOrAssignedValue flag decides whether fk_contract may
    ''' still be set directly.
    ''' </summary>
    Private _contract As EntityRef(Of contract)

    ''-----------------------------
    ''' <summary>
    ''' SQL types for comparisons
    ''' </summary>
    ''-----------------------------
    Public ReadOnly UndefinedDate As System.DateTime = SqlDateTime.MinValue.Value()

    Public Sub New()
        MyBase.New()
        ' Starts with an empty reference (nothing loaded or assigned), so fk_contract can be set
        ' freely until the contract is read or assigned.
        Me._contract = CType(Nothing, EntityRef(Of contract))
    End Sub

    ''' <summary>
    ''' The database generates the id; AutoSync OnInsert copies the new identity back into _id after
    ''' an insert is submitted.
    ''' </summary>
    <Column(Storage:="_id", AutoSync:=AutoSync.OnInsert, DbType:="Int NOT NULL IDENTITY", IsPrimaryKey:=True, IsDbGenerated:=True)>
    Public Property id() As Integer
        Get
            Return Me._id
        End Get
        Set(ByVal value As Integer)
            ' Skips the change events when the same value is assigned again.
            If ((Me._id = value) = False) Then
                Me.SendPropertyChanging()
                Me._id = value
                Me.SendPropertyChanged("id")
            End If
        End Set
    End Property

    <Column(Storage:="_fk_contract", DbType:="Int NOT NULL")>
    Public Property fk_contract() As Integer
        Get
            Return Me._fk_contract
        End Get
        Set(ByVal value As Integer)
            If ((Me._fk_contract = value) = False) Then
                ' Once the parent contract has been loaded or assigned, the key may only change
                ' through the contract property, which keeps the key and the reference consistent;
                ' SaveOrUpdate can still set it on a freshly queried row because that row's
                ' contract has not been touched.
                If Me._contract.HasLoadedOrAssignedValue Then
                    Throw New ForeignKeyReferenceAlreadyHasValueException()
                End If
                Me.SendPropertyChanging()
                Me._fk_contract = value
                Me.SendPropertyChanged("fk_contract")
            End If
        End Set
    End Property

    <Column(Storage:="_firstname", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)>
    Public Property firstname() As String
        Get
            Return Me._firstname
        End Get
        Set(ByVal value As String)
            ' The shared String.Equals treats two Nothing values as equal and does not throw when
            ' either side is Nothing.
            If (String.Equals(Me._firstname, value) = False) Then
                Me.SendPropertyChanging()
                Me._firstname = value
                Me.SendPropertyChanged("firstname")
            End If
        End Set
    End Property

    <Column(Storage:="_lastname", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)>
    Public Property lastname() As String
        Get
            Return Me._lastname
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._lastname, value) = False) Then
                Me.SendPropertyChanging()
                Me._lastname = value
                Me.SendPropertyChanged("lastname")
            End If
        End Set
    End Property

    <Column(Storage:="_email", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)>
    Public Property email() As String
        Get
            Return Me._email
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._email, value) = False) Then
                Me.SendPropertyChanging()
                Me._email = value
                Me.SendPropertyChanged("email")
            End If
        End Set
    End Property

    <Column(Storage:="_password_md5", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)>
    Public Property password_md5() As String
        Get
            Return Me._password_md5
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._password_md5, value) = False) Then
                Me.SendPropertyChanging()
                Me._password_md5 = value
                Me.SendPropertyChanged("password_md5")
            End If
        End Set
    End Property

    <Column(Storage:="_receivedcontractnotification", DbType:="Bit NOT NULL")>
    Public Property receivedcontractnotification() As Boolean
        Get
            Return Me._receivedcontractnotification
        End Get
        Set(ByVal value As Boolean)
            If ((Me._receivedcontractnotification = value) = False) Then
                Me.SendPropertyChanging()
                Me._receivedcontractnotification = value
                Me.SendPropertyChanged("receivedcontractnotification")
            End If
        End Set
    End Property

    <Column(Storage:="_random_password", DbType:="NVarChar(250) NOT NULL", CanBeNull:=False)>
    Public Property random_password() As String
        Get
            Return Me._random_password
        End Get
        Set(ByVal value As String)
            If (String.Equals(Me._random_password, value) = False) Then
                Me.SendPropertyChanging()
                Me._random_password = value
                Me.SendPropertyChanged("random_password")
            End If
        End Set
    End Property

    <Association(Name:="contract_approver", Storage:="_contract", ThisKey:="fk_contract", OtherKey:="id", IsForeignKey:=True)>
    Public Property contract() As contract
        Get
            Return Me._contract.Entity
        End Get
        Set(ByVal value As contract)
            Dim previousValue As contract = Me._contract.Entity
            ' Also runs when nothing has been loaded or assigned yet, so even a first assignment
            ' equal to the current value is recorded.
            If ((Object.Equals(previousValue, value) = False) OrElse (Me._contract.HasLoadedOrAssignedValue = False)) Then
                Me.SendPropertyChanging()
                If ((previousValue Is Nothing) = False) Then
                    ' The old link is cleared before this approver is taken out of the old
                    ' contract's collection.
                    Me._contract.Entity = Nothing
                    previousValue.approvers.Remove(Me)
                End If
                Me._contract.Entity = value
                If ((value Is Nothing) = False) Then
                    value.approvers.Add(Me)
                    ' Written to the field rather than through the fk_contract setter, which would
                    ' throw now that _contract holds an assigned value; for example, assigning a
                    ' contract with id 7 sets fk_contract to 7.
                    Me._fk_contract = value.id
                Else
                    ' Clearing the contract resets the key to 0.
                    Me._fk_contract = CType(Nothing, Integer)
                End If
                Me.SendPropertyChanged("contract")
            End If
        End Set
    End Property

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub SendPropertyChanging()
        RaiseEvent PropertyChanging(Me, emptyChangingEventArgs)
    End Sub

    Protected Overridable Sub SendPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''-----------------------------
    ''' <summary> Init member</summary>
    ''------------------------------
    Public Sub Init()
        ' Only the notification flag is reset; the string columns stay Nothing and must be filled
        ' before saving, because they are mapped as NOT NULL.
        Me.receivedcontractnotification = False
    End Sub


    ''------------------------------------------------------------
    ''' <summary>Find by primary key</summary>
    ''' <param name="id"></param>
    ''' <returns>Found object (or nothing)</returns>
    ''------------------------------------------------------------    
    Public Shared Function GetByID(ByVal id As Integer) As DAL.approver
        Using DBX As New DAL.DataClasses1DataContext

            ' Returns Nothing when no row matches; the id is the primary key, so at most one row
            ' can match. The context is disposed when the Using block ends.
            Return DBX.approvers.SingleOrDefault(Function(v) v.id = id)

        End Using
    End Function

    ''--------------------------------------------------------------------------
    ''' <summary>
    ''' Return approvers by contract
    ''' </summary>
    ''' <param name="contractID">The parent contract</param>
    ''--------------------------------------------------------------------------
    Public Shared Function GetByContractID(ByVal contractID As Integer) As List(Of DAL.approver)
        Dim DBX As New DAL.DataClasses1DataContext
        ' ToList runs the query at once and returns an empty list when the contract has no
        ' approvers.
        Return (From o In DBX.approvers Where o.fk_contract = contractID).ToList
    End Function


    ''-----------------------------------------------------------------------------
    ''' <summary>
    ''' Return a string representation of the object instance
    ''' </summary>
    ''-----------------------------------------------------------------------------
    Public Overrides Function ToString() As String
        Return "Approver id=" + Me.id.ToString() + " name=" + Me.firstname + " " + Me.lastname + " email=" + Me.email
    End Function

    ''-----------------------------------------------------------------------------
    '''<summary>
    ''' Returns a string fully describing this record
    ''' </summary>
    ''-----------------------------------------------------------------------------
    Public ReadOnly Property Description() As String
        Get
            ' With firstname A, lastname B and email c the result is A.B(c).
            Return String.Format("{0}.{1}({2})", Me.firstname, Me.lastname, Me.email)
        End Get
    End Property

    ''--------------------------------------------------------------
    ''' <summary>
    ''' save or update (based on Primary Key)
    ''' Restriction: primary key assumed to be "id"
    ''' </summary>
    ''' <param name="_t">The object to save or update</param>
    ''-------------------------------------------------------------
    Public Shared Function SaveOrUpdate(ByRef _t As DAL.approver, ByVal logger As AdvancedLogger) As Boolean
        Try
            Dim DBX As New DAL.DataClasses1DataContext
            ' Copied into a local because a VB lambda cannot capture a ByRef parameter.
            Dim tId As Integer = _t.id
            Dim OldApprover As DAL.approver = DBX.approvers.SingleOrDefault(Function(v) v.id = tId)

            ' An unsaved instance with id 0 finds no row and is inserted. Any other id without a
            ' row is also inserted, but the database assigns a fresh identity in place of that id.
            If (OldApprover Is Nothing) Then
                DBX.approvers.InsertOnSubmit(_t)
            Else
                ' Copies every mapped column except id onto the tracked row, and change tracking
                ' then sends only the values that differ. The contract reference itself is not
                ' copied.
                OldApprover.fk_contract = _t.fk_contract
                OldApprover.firstname = _t.firstname
                OldApprover.lastname = _t.lastname
                OldApprover.email = _t.email
                OldApprover.password_md5 = _t.password_md5
                OldApprover.receivedcontractnotification = _t.receivedcontractnotification
                OldApprover.random_password = _t.random_password
            End If

            ' Sends the insert or the update in one call; after an insert, AutoSync writes the
            ' generated id back into _t.
            DBX.SubmitChanges()
            Return True
        Catch ex As Exception
            ' Any failure, whether from the query or from SubmitChanges, ends here and is reported
            ' as False.
            logger.LogException(ex, "Approver.SaveOrUpdate()")
            Return False
        End Try
    End Function

    ''---------------------------------------------------------
    ''' <summary>
    ''' Delete from database
    ''' </summary>
    ''' <param name="id">The id (PK) to delete</param>
    ''---------------------------------------------------------
    Public Shared Function Delete(ByVal id As Integer, ByVal logger As AdvancedLogger) As Boolean
        ' Paired with LeaveMethod in the Finally block, so the enter and leave calls match on
        ' success and on failure alike.
        logger.EnterMethod("Approver.delete id=" + id.ToString)
        Try
            Dim DBX As New DAL.DataClasses1DataContext
            Dim approver As DAL.approver = DBX.approvers.SingleOrDefault(Function(v) v.id = id)

            ' When no row has this id nothing is queued, SubmitChanges has nothing to send, and
            ' the method still logs Deleted and returns True.
            If (approver Is Nothing) Then
            Else
                logger.Write("Deleting " + approver.ToString())
                DBX.approvers.DeleteOnSubmit(approver)
            End If
            DBX.SubmitChanges()
            logger.Write("Deleted")
            Return True
        Catch ex As Exception
            logger.LogException(ex, "approver.Delete()")
            Return False
        Finally
            logger.LeaveMethod()
        End Try
    End Function

End Class
