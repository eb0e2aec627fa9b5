' Stand-in for SQL Server: the few rewrites that T-SQL from the controls needs before SQLite runs it.
Imports System.Text
Imports System.Text.RegularExpressions

Public Module TdsSql
    Private ReadOnly LeadingTop As New Regex("^\s*SELECT\s+(DISTINCT\s+)?TOP\s*\(?\s*(\d+)\s*\)?\s+", RegexOptions.IgnoreCase)

    ''' <summary>N'...' becomes '...', and SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n.</summary>
    Public Function ToSqlite(sql As String) As String
        Dim out As New StringBuilder(sql.Length)
        Dim i As Integer = 0
        Do While i < sql.Length
            Dim ch As Char = sql(i)
            If ch = "'"c OrElse ch = "["c OrElse ch = """"c Then
                ' Copy a literal or quoted name whole; a doubled closing quote stays inside it.
                Dim close As Char = If(ch = "["c, "]"c, ch)
                Dim j As Integer = i + 1
                Do While j < sql.Length
                    If sql(j) = close Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = close Then j += 1 Else Exit Do
                    End If
                    j += 1
                Loop
                out.Append(sql, i, Math.Min(j + 1, sql.Length) - i)
                i = j + 1
            ElseIf (ch = "N"c OrElse ch = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso
                    (i = 0 OrElse Not (Char.IsLetterOrDigit(sql(i - 1)) OrElse sql(i - 1) = "_"c)) Then
                i += 1
            Else
                out.Append(ch)
                i += 1
            End If
        Loop
        Dim result As String = out.ToString()
        Dim top As Match = LeadingTop.Match(result)
        If top.Success Then
            result = "SELECT " & top.Groups(1).Value & result.Substring(top.Length).TrimEnd(" "c, ";"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab) & " LIMIT " & top.Groups(2).Value
        End If
        Return result
    End Function
End Module
