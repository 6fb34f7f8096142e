' A LINQ to SQL context for the License database, built on DataContextExtended, with one typed
' table property per entity class. Every constructor passes a connection, either a string or an
' IDbConnection, and a mapping source to the base class. Queries built on the table properties run
' through that connection.
Option Explicit On
Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports System.ComponentModel

<Database(Name:="License")> _
Public Class DataClasses1DataContext
    Inherits DataContextExtended

    ''' <summary>
    ''' Shared, so every context reuses one mapping read from the attributes on the entity classes
    ''' instead of building it again for each instance.
    ''' </summary>
    Private Shared mappingSource As MappingSource = New AttributeMappingSource()

    ''' <summary>
    ''' Takes the connection string from the application settings.
    ''' </summary>
    Public Sub New()
        MyBase.New( _
            My.MySettings.Default.LicenseConnectionString1, mappingSource)
    End Sub

    Public Sub New(ByVal connection As String)
        MyBase.New(connection, mappingSource)
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection)
        MyBase.New(connection, mappingSource)
    End Sub

    ''' <summary>
    ''' This parameter hides the shared mappingSource, so the caller's mapping is used in its place.
    ''' </summary>
    Public Sub New(ByVal connection As String, ByVal mappingSource As MappingSource)
        MyBase.New(connection, mappingSource)
    End Sub

    Public Sub New(ByVal connection As System.Data.IDbConnection, ByVal mappingSource As MappingSource)
        MyBase.New(connection, mappingSource)
    End Sub

    ''' <summary>
    ''' Each property returns the context's table for one entity type through GetTable, and queries
    ''' on it run only when they are enumerated.
    ''' </summary>
    Public ReadOnly Property logs() As Table(Of log)
        Get
            Return Me.GetTable(Of log)()
        End Get
    End Property

    Public ReadOnly Property MailServers() As Table(Of MailServer)
        Get
            Return Me.GetTable(Of MailServer)()
        End Get
    End Property

    Public ReadOnly Property globals() As Table(Of [global])
        Get
            Return Me.GetTable(Of [global])()
        End Get
    End Property

    Public ReadOnly Property approvers() As Table(Of approver)
        Get
            Return Me.GetTable(Of approver)()
        End Get
    End Property

    Public ReadOnly Property licenses() As Table(Of license)
        Get
            Return Me.GetTable(Of license)()
        End Get
    End Property

    Public ReadOnly Property contracts() As Table(Of contract)
        Get
            Return Me.GetTable(Of contract)()
        End Get
    End Property
End Class
