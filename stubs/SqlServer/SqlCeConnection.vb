' Stand-in for SQL Server, which can't run here. LINQ to SQL reaches it as the provider
' "System.Data.SqlServerCe.3.5" when the connection string's Data Source ends in ".sdf" and the
' program's .config registers SqlCeProviderFactory under that name. The tables live in that file,
' a SQLite database (Mono.Data.Sqlite) attached as "dbo"; a new file gets its tables from the
' schema script License.sql beside the program. Commands keep their parameters; their T-SQL is
' turned into SQLite's by TSql.
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Public NotInheritable Class SqlCeProviderFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlCeProviderFactory()

    Public Overrides Function CreateConnection() As DbConnection
        Return New SqlCeConnection()
    End Function
End Class

Public Class SqlCeConnection
    Inherits DbConnection

    Friend ReadOnly Inner As New SqliteConnection()
    Private _connectionString As String = ""

    Public Overrides Property ConnectionString As String
        Get
            Return _connectionString
        End Get
        Set(ByVal value As String)
            _connectionString = value
        End Set
    End Property

    ''' <summary>
    ''' The database file: Data Source, taken from the program's folder when it is relative.
    ''' </summary>
    Public Overrides ReadOnly Property DataSource As String
        Get
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = _connectionString}
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CStr(builder("Data Source")))
        End Get
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return "dbo"
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Public Overrides Sub Open()
        Dim file As String = DataSource
        Dim isNew As Boolean = Not System.IO.File.Exists(file) OrElse New FileInfo(file).Length = 0
        Inner.ConnectionString = "Data Source=:memory:"
        Inner.Open()
        Execute("ATTACH DATABASE @file AS dbo", file)
        Execute("PRAGMA foreign_keys = ON")
        If isNew Then
            Dim script As String = System.IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "License.sql"))
            For Each batch As String In System.Text.RegularExpressions.Regex.Split(script, "^\s*GO\s*$", System.Text.RegularExpressions.RegexOptions.Multiline)
                If batch.Trim() <> "" Then Execute(TSql.ToSqlite(batch))
            Next
        End If
    End Sub

    Private Sub Execute(ByVal sql As String, Optional ByVal file As String = Nothing)
        Using command As SqliteCommand = Inner.CreateCommand()
            command.CommandText = sql
            If file IsNot Nothing Then command.Parameters.Add(New SqliteParameter("@file", file))
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
        Throw New NotSupportedException("The stand-in holds one database.")
    End Sub

    Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
        Return New SqlCeTransaction(Me, Inner.BeginTransaction())
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New SqlCeCommand() With {.Connection = Me}
    End Function
End Class

''' <summary>
''' Reports the wrapping connection, as LINQ to SQL checks.
''' </summary>
Public Class SqlCeTransaction
    Inherits DbTransaction

    Friend ReadOnly Inner As DbTransaction
    Private ReadOnly _connection As SqlCeConnection

    Friend Sub New(ByVal connection As SqlCeConnection, ByVal inner As DbTransaction)
        _connection = connection
        Me.Inner = inner
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return Inner.IsolationLevel
        End Get
    End Property

    Public Overrides Sub Commit()
        Inner.Commit()
    End Sub

    Public Overrides Sub Rollback()
        Inner.Rollback()
    End Sub
End Class
