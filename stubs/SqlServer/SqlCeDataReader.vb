' Part of the SQL Server stand-in (see SqlCeConnection.vb). LINQ to SQL compiles its reads against
' this type by name, so every reader the stand-in gives back is one of these, over SQLite's reader.
Imports System.Data.Common

''' <summary>
''' Wraps a SQLite reader and passes most calls straight to it, except for any column whose SQLite
''' type name is INTEGER, which is read as Int32. GetValue, both indexers and GetValues narrow such
''' a column's Int64 values with CInt, and GetFieldType and the schema table's DataType report
''' Integer for it. So an identity stored by SQLite as the Int64 7 comes back as the Int32 7, which
''' is what SQL Server Compact gives for an INT column.
''' </summary>
Public Class SqlCeDataReader
    Inherits DbDataReader

    Private ReadOnly Inner As DbDataReader

    Friend Sub New(ByVal inner As DbDataReader)
        Me.Inner = inner
    End Sub

    Public Overrides ReadOnly Property Depth As Integer
        Get
            Return Inner.Depth
        End Get
    End Property

    Public Overrides ReadOnly Property FieldCount As Integer
        Get
            Return Inner.FieldCount
        End Get
    End Property

    Public Overrides ReadOnly Property HasRows As Boolean
        Get
            Return Inner.HasRows
        End Get
    End Property

    Public Overrides ReadOnly Property IsClosed As Boolean
        Get
            Return Inner.IsClosed
        End Get
    End Property

    Public Overrides ReadOnly Property RecordsAffected As Integer
        Get
            Return Inner.RecordsAffected
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
        Get
            Return GetValue(ordinal)
        End Get
    End Property

    Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
        Get
            Return GetValue(GetOrdinal(name))
        End Get
    End Property

    Public Overrides Sub Close()
        Inner.Close()
    End Sub

    Public Overrides Function Read() As Boolean
        Return Inner.Read()
    End Function

    Public Overrides Function NextResult() As Boolean
        Return Inner.NextResult()
    End Function

    Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
        Return Inner.IsDBNull(ordinal)
    End Function

    ''' <summary>
    ''' An identity column: INT in License.sql, INTEGER in SQLite (see TSql), which reads it as Int64
    ''' where SQL Server gives Int32.
    ''' </summary>
    Private Function IsIdentity(ByVal ordinal As Integer) As Boolean
        Return String.Equals(Inner.GetDataTypeName(ordinal), "INTEGER", StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
        Dim value As Object = Inner.GetValue(ordinal)
        If IsIdentity(ordinal) AndAlso TypeOf value Is Long Then Return CInt(value)
        Return value
    End Function

    Public Overrides Function GetValues(ByVal values() As Object) As Integer
        Dim count As Integer = Math.Min(values.Length, FieldCount)
        For i As Integer = 0 To count - 1
            values(i) = GetValue(i)
        Next
        Return count
    End Function

    Public Overrides Function GetName(ByVal ordinal As Integer) As String
        Return Inner.GetName(ordinal)
    End Function

    Public Overrides Function GetOrdinal(ByVal name As String) As Integer
        Return Inner.GetOrdinal(name)
    End Function

    Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
        Return Inner.GetDataTypeName(ordinal)
    End Function

    Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
        Return If(IsIdentity(ordinal), GetType(Integer), Inner.GetFieldType(ordinal))
    End Function

    Public Overrides Function GetSchemaTable() As DataTable
        Dim table As DataTable = Inner.GetSchemaTable()
        For Each row As DataRow In table.Rows
            row(SchemaTableColumn.DataType) = GetFieldType(CInt(row(SchemaTableColumn.ColumnOrdinal)))
        Next
        Return table
    End Function

    Public Overrides Function GetEnumerator() As IEnumerator
        Return New DbEnumerator(Me)
    End Function

    ' SQLite keeps numbers as 64-bit integers or doubles, and the same column may come back as
    ' either, so the typed reads convert what is stored.
    Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
        Return Convert.ToBoolean(GetValue(ordinal))
    End Function

    Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
        Return Convert.ToByte(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
        Return Convert.ToInt16(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
        Return Convert.ToInt32(GetValue(ordinal))
    End Function

    Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
        Return Convert.ToInt64(GetValue(ordinal))
    End Function

    Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
        Return Convert.ToDecimal(GetValue(ordinal))
    End Function

    Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
        Return Convert.ToDouble(GetValue(ordinal))
    End Function

    Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
        Return Convert.ToSingle(GetValue(ordinal))
    End Function

    Public Overrides Function GetString(ByVal ordinal As Integer) As String
        Return Convert.ToString(GetValue(ordinal))
    End Function

    Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
        Return Inner.GetDateTime(ordinal)
    End Function

    Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
        Return Inner.GetGuid(ordinal)
    End Function

    Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
        Return Inner.GetChar(ordinal)
    End Function

    Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function

    Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
        Return Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
    End Function
End Class
