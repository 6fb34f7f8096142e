' Part of the SQL Server stand-in (see SqlCeConnection.vb): a command whose T-SQL runs on SQLite.
Imports System.Data.Common
Imports Mono.Data.Sqlite

Public Class SqlCeCommand
    Inherits DbCommand

    Private ReadOnly Inner As New SqliteCommand()
    Private _connection As SqlCeConnection
    Private _transaction As SqlCeTransaction
    Private _text As String = ""

    Public Overrides Property CommandText As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
            ' Unlike SQL Server Compact, which runs the text as given, the T-SQL is rewritten by
            ' TSql.ToSqlite and run by SQLite, so its results follow SQLite's behavior.
            Inner.CommandText = TSql.ToSqlite(value)
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Inner.CommandTimeout
        End Get
        Set(ByVal value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType
        Get
            Return Inner.CommandType
        End Get
        Set(ByVal value As CommandType)
            Inner.CommandType = value
        End Set
    End Property

    Public Overrides Property DesignTimeVisible As Boolean

    Public Overrides Property UpdatedRowSource As UpdateRowSource
        Get
            Return Inner.UpdatedRowSource
        End Get
        Set(ByVal value As UpdateRowSource)
            Inner.UpdatedRowSource = value
        End Set
    End Property

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return _connection
        End Get
        Set(ByVal value As DbConnection)
            _connection = CType(value, SqlCeConnection)
            Inner.Connection = If(_connection Is Nothing, Nothing, _connection.Inner)
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return _transaction
        End Get
        Set(ByVal value As DbTransaction)
            _transaction = CType(value, SqlCeTransaction)
            Inner.Transaction = If(_transaction Is Nothing, Nothing, CType(_transaction.Inner, SqliteTransaction))
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Inner.Parameters
        End Get
    End Property

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Inner.CreateParameter()
    End Function

    Public Overrides Sub Cancel()
        Inner.Cancel()
    End Sub

    Public Overrides Sub Prepare()
        Inner.Prepare()
    End Sub

    Protected Overrides Function ExecuteDbDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        Return New SqlCeDataReader(Inner.ExecuteReader(behavior))
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        Return Inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        Return Inner.ExecuteScalar()
    End Function
End Class
