' Part of the SQL Server stand-in (see SqlCeConnection.vb): turns the T-SQL that the DAL's schema
' script and LINQ to SQL's queries hold into SQLite's. Text in quotes is left as it is.
Imports System.Text.RegularExpressions

Friend Module TSql

    Public Function ToSqlite(ByVal sql As String) As String
        sql = ReplaceOuterApply(sql)
        sql = ReplaceConvert(sql)
        Dim parts() As String = sql.Split("'"c)
        For i As Integer = 0 To parts.Length - 1 Step 2
            Dim p As String = parts(i)
            ' An identity, like SQLite's AUTOINCREMENT, never gives an id twice; it is the table's key.
            Dim identity As String = "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)"
            If Regex.IsMatch(p, identity, RegexOptions.IgnoreCase) Then
                p = Regex.Replace(p, ",\s*CONSTRAINT\s+\[\w+\]\s+PRIMARY\s+KEY\s*\([^)]*\)", "", RegexOptions.IgnoreCase)
                p = Regex.Replace(p, identity, "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
            End If
            p = Regex.Replace(p, "\(\s*MAX\s*\)", "", RegexOptions.IgnoreCase)
            p = Regex.Replace(p, "\bREFERENCES\s+\[dbo\]\.", "REFERENCES ", RegexOptions.IgnoreCase)
            p = Regex.Replace(p, "\bCOUNT_BIG\s*\(", "COUNT(", RegexOptions.IgnoreCase)
            ' The DAL adds strings with +, which SQLite writes as ||.
            p = Regex.Replace(p, "(?<=\s)\+(?=\s)", "||")
            parts(i) = p
        Next
        Return String.Join("'", parts)
    End Function

    ''' <summary>
    ''' The index of the parenthesis that closes the one at open.
    ''' </summary>
    Private Function Closing(ByVal sql As String, ByVal open As Integer) As Integer
        Dim depth As Integer = 0
        For i As Integer = open To sql.Length - 1
            If sql(i) = "("c Then depth += 1
            If sql(i) = ")"c Then depth -= 1
            If depth = 0 Then Return i
        Next
        Throw New ArgumentException("Unbalanced parentheses: " & sql)
    End Function

    ''' <summary>
    ''' CONVERT(Int,@@IDENTITY) is the last identity inserted; CONVERT(type,x) is a CAST, text types
    ''' becoming TEXT.
    ''' </summary>
    Private Function ReplaceConvert(ByVal sql As String) As String
        Dim m As Match = Regex.Match(sql, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
        While m.Success
            Dim open As Integer = m.Index + m.Length - 1
            Dim close As Integer = Closing(sql, open)
            Dim inner As String = ReplaceConvert(sql.Substring(open + 1, close - open - 1))
            Dim comma As Integer = inner.IndexOf(","c)
            Dim type As String = inner.Substring(0, comma).Trim()
            Dim value As String = inner.Substring(comma + 1).Trim()
            If Regex.IsMatch(type, "^N?(VAR)?CHAR", RegexOptions.IgnoreCase) Then type = "TEXT"
            Dim replacement As String = If(value.ToUpperInvariant() = "@@IDENTITY", "last_insert_rowid()", "CAST(" & value & " AS " & type & ")")
            sql = sql.Substring(0, m.Index) & replacement & sql.Substring(close + 1)
            m = Regex.Match(sql, "\bCONVERT\s*\(", RegexOptions.IgnoreCase)
        End While
        Return sql
    End Function

    ''' <summary>
    ''' OUTER APPLY (SELECT ... AS [value] ...) AS [tN] goes, and each [tN].[value] becomes that
    ''' SELECT as a scalar subquery.
    ''' </summary>
    Private Function ReplaceOuterApply(ByVal sql As String) As String
        Dim m As Match = Regex.Match(sql, "\bOUTER\s+APPLY\s*\(", RegexOptions.IgnoreCase)
        While m.Success
            Dim open As Integer = m.Index + m.Length - 1
            Dim close As Integer = Closing(sql, open)
            Dim subquery As String = sql.Substring(open, close - open + 1)
            Dim tableAlias As Match = Regex.Match(sql.Substring(close + 1), "^\s*AS\s+(\[\w+\])")
            sql = sql.Substring(0, m.Index) & sql.Substring(close + 1 + tableAlias.Length)
            sql = sql.Replace(tableAlias.Groups(1).Value & ".[value]", subquery)
            m = Regex.Match(sql, "\bOUTER\s+APPLY\s*\(", RegexOptions.IgnoreCase)
        End While
        Return sql
    End Function
End Module
