' SqlServerStandIn: a stand-in for Microsoft SQL Server for this project's development and tests,
' keeping data in SQLite. This part turns the T-SQL the project sends into SQLite's dialect
' (only what SQLite lacks: dbo prefixes, IDENTITY, TOP) and splits a batch into statements.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Module SqlText
    Private ReadOnly TopRe As New Regex("^\s*select\s+(distinct\s+)?top\s*(?:\(\s*(\d+)\s*\)|(\d+))\s*", RegexOptions.IgnoreCase)

    ' Drops [WGRData].[dbo]. and dbo. prefixes; IDENTITY(1,1) ... PRIMARY KEY becomes INTEGER PRIMARY KEY AUTOINCREMENT.
    Function Translate(sql As String) As String
        sql = Regex.Replace(sql, "(?<![\w\].])(\[?WGRData\]?\.)?\[?dbo\]?\.", "", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "\b\w*int\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)([^,]*?)PRIMARY\s+KEY",
                             "INTEGER$1PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
    End Function

    ' Splits on ';' outside quotes; each statement gets TOP turned into LIMIT.
    Function Statements(sql As String) As List(Of String)
        Dim list As New List(Of String)
        Dim start = 0, inQuote = False
        For i = 0 To sql.Length
            If i = sql.Length OrElse (sql(i) = ";"c AndAlso Not inQuote) Then
                Dim s = sql.Substring(start, i - start).Trim()
                If s <> "" Then list.Add(TopToLimit(s))
                start = i + 1
            ElseIf sql(i) = "'"c Then
                inQuote = Not inQuote
            End If
        Next
        Return list
    End Function

    ' SELECT [DISTINCT] TOP(n) ... becomes SELECT [DISTINCT] ... LIMIT n; in a UNION ALL each such
    ' part is wrapped as SELECT * FROM (... LIMIT n), since SQLite allows no LIMIT inside a compound part.
    Function TopToLimit(stmt As String) As String
        If Not Regex.IsMatch(stmt, "\btop\b", RegexOptions.IgnoreCase) Then Return stmt
        Dim parts = Regex.Split(stmt, "\bunion\s+all\b", RegexOptions.IgnoreCase)
        For i = 0 To parts.Length - 1
            Dim m = TopRe.Match(parts(i))
            If m.Success Then
                Dim body = "select " & m.Groups(1).Value & parts(i).Substring(m.Length).TrimEnd() &
                           " LIMIT " & m.Groups(2).Value & m.Groups(3).Value
                parts(i) = If(parts.Length > 1, " SELECT * FROM (" & body & ") ", body)
            End If
        Next
        Return String.Join("UNION ALL", parts)
    End Function
End Module
