' Stand-in for SQL Server that hands the app's T-SQL to PostgreSQL (for development and test on
' machines without SQL Server). This file rewrites the few T-SQL forms PostgreSQL lacks.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' Rewrites T-SQL for PostgreSQL. Patterns are matched on a mask of the statement (same length,
''' with the inside of '...' literals, "..." names and -- comments blanked), so nothing inside
''' them is touched and positions in the mask are positions in the statement.
''' </summary>
Friend Module TsqlRewriter
    Private Const Options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant
    Private ReadOnly SelectTop As New Regex("\bSELECT\s+(TOP\s+(?:100\s+PERCENT|(\d+))\s+)", Options)
    Private ReadOnly UpdateSet As New Regex("^\s*UPDATE\s+(\w+)\s+(SET)\s", Options)
    Private ReadOnly FromAlias As New Regex("\bFROM\s+(\w+)\s+(?:AS\s+)?(\w+)(?=\s+WHERE\b|\s*;?\s*$)", Options)
    Private ReadOnly ParameterName As New Regex("(?<![@\w])@[A-Za-z_][\w@#$]*", Options)
    Private ReadOnly FirstWord As New Regex("^[\s(]*(\w+)", Options)

    ''' <summary>
    ''' Drops TOP 100 PERCENT; SELECT TOP n loses TOP n and gets LIMIT n where its subquery (or
    ''' else the statement) ends; then UPDATE ... FROM is rewritten.
    ''' </summary>
    Public Function Rewrite(sql As String) As String
        Do
            Dim masked = Mask(sql)
            Dim match = SelectTop.Match(masked)
            If Not match.Success Then Return UpdateFrom(sql)
            Dim top = match.Groups(1)
            If Not match.Groups(2).Success Then
                sql = sql.Remove(top.Index, top.Length)
                Continue Do
            End If
            Dim closing = ClosingParenthesis(masked, match.Index)
            If closing < 0 Then
                closing = masked.Length
                While closing > 0 AndAlso (Char.IsWhiteSpace(masked(closing - 1)) OrElse masked(closing - 1) = ";"c)
                    closing -= 1
                End While
            End If
            sql = sql.Insert(closing, $" LIMIT {match.Groups(2).Value} ").Remove(top.Index, top.Length)
        Loop
    End Function

    ''' <summary>UPDATE T SET ... FROM T A WHERE ... (T bound to alias A) becomes UPDATE T A SET ... WHERE ...</summary>
    Private Function UpdateFrom(sql As String) As String
        Dim masked = Mask(sql)
        Dim update = UpdateSet.Match(masked)
        If Not update.Success Then Return sql
        Dim table = update.Groups(1), setWord = update.Groups(2)
        For Each from As Match In FromAlias.Matches(masked, setWord.Index)
            If Depth(masked, from.Index) = 0 AndAlso String.Equals(from.Groups(1).Value, table.Value, StringComparison.OrdinalIgnoreCase) Then
                Return sql.Substring(0, table.Index + table.Length) & " " & from.Groups(2).Value & " " &
                       sql.Substring(setWord.Index, from.Index - setWord.Index) & sql.Substring(from.Index + from.Length)
            End If
        Next
        Return sql
    End Function

    ''' <summary>
    ''' Replaces @name with $k for the names given (ignoring case; one name, one k) and lists the
    ''' parameters in k order. Names not given are left as they are.
    ''' </summary>
    Public Function BindParameters(sql As String, named As Dictionary(Of String, NpgsqlParameter), ordered As List(Of NpgsqlParameter)) As String
        Dim numbers As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim result As New StringBuilder()
        Dim copied = 0
        For Each match As Match In ParameterName.Matches(Mask(sql))
            Dim parameter As NpgsqlParameter = Nothing
            If Not named.TryGetValue(match.Value, parameter) Then Continue For
            Dim number As Integer
            If Not numbers.TryGetValue(match.Value, number) Then
                ordered.Add(parameter)
                number = ordered.Count
                numbers(match.Value) = number
            End If
            result.Append(sql, copied, match.Index - copied).Append("$"c).Append(number)
            copied = match.Index + match.Length
        Next
        Return result.Append(sql, copied, sql.Length - copied).ToString()
    End Function

    ''' <summary>TDS command code of the statement, for DONE: SELECT, INSERT, DELETE, UPDATE, else 0.</summary>
    Public Function CommandCode(sql As String) As UShort
        Select Case FirstWord.Match(Mask(sql)).Groups(1).Value.ToUpperInvariant()
            Case "SELECT" : Return &HC1
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
            Case Else : Return 0
        End Select
    End Function

    Private Function Mask(sql As String) As String
        Dim chars = sql.ToCharArray()
        Dim i = 0
        While i < chars.Length
            Dim c = chars(i)
            If c = "'"c OrElse c = """"c Then
                i += 1
                While i < chars.Length AndAlso chars(i) <> c
                    chars(i) = " "c
                    i += 1
                End While
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < chars.Length AndAlso chars(i + 1) = "-"c Then
                While i < chars.Length AndAlso chars(i) <> ControlChars.Lf
                    chars(i) = " "c
                    i += 1
                End While
            Else
                i += 1
            End If
        End While
        Return New String(chars)
    End Function

    ''' <summary>Position of the ")" closing the parenthesis that encloses start, or -1.</summary>
    Private Function ClosingParenthesis(masked As String, start As Integer) As Integer
        Dim level = 0
        For i = start To masked.Length - 1
            If masked(i) = "("c Then level += 1
            If masked(i) = ")"c Then
                If level = 0 Then Return i
                level -= 1
            End If
        Next
        Return -1
    End Function

    Private Function Depth(masked As String, position As Integer) As Integer
        Dim level = 0
        For i = 0 To position - 1
            If masked(i) = "("c Then level += 1
            If masked(i) = ")"c Then level -= 1
        Next
        Return level
    End Function
End Module
