' Part of the SQL Server stand-in: rewrites the T-SQL that GlobalSearch sends into SQLite's
' dialect, one statement at a time.
Imports System.Text
Imports System.Text.RegularExpressions

Module TSql
    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

    ''' <summary>
    ''' Splits a batch at its semicolons and rewrites each statement. Each string literal is masked
    ''' as ChrW(1) index ChrW(2) meanwhile, so no rule touches the text inside quotes.
    ''' </summary>
    Function ToSQLite(ByVal batch As String) As List(Of String)
        Dim literals As New List(Of String)
        Dim masked As New StringBuilder
        Dim i As Integer = 0
        While i < batch.Length
            If batch(i) = "'"c Then
                Dim j As Integer = i
                Do
                    j = batch.IndexOf("'"c, j + 1)
                    If j < 0 Then j = batch.Length - 1 : Exit Do
                    If j + 1 < batch.Length AndAlso batch(j + 1) = "'"c Then j += 1 Else Exit Do
                Loop
                literals.Add(batch.Substring(i, j + 1 - i))
                masked.Append(ChrW(1) & (literals.Count - 1) & ChrW(2))
                i = j + 1
            ElseIf batch(i) = "-"c AndAlso i + 1 < batch.Length AndAlso batch(i + 1) = "-"c Then
                i = batch.IndexOf(vbLf, i)
                If i < 0 Then i = batch.Length
            Else
                masked.Append(batch(i))
                i += 1
            End If
        End While

        Dim result As New List(Of String)
        For Each statement As String In masked.ToString().Split(";"c)
            If statement.Trim() = "" Then Continue For
            result.Add(Regex.Replace(Rewrite(statement), "\x01(\d+)\x02", Function(m) literals(CInt(m.Groups(1).Value))))
        Next
        Return result
    End Function

    Private Function Rewrite(ByVal s As String) As String
        ' N'…' is a plain literal, and + beside a literal joins text.
        s = Regex.Replace(s, "\bN(?=\x01)", "")
        s = Regex.Replace(s, "\+(?=\s*\x01)|(?<=\x02\s*)\+", "||")

        s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "(datetime('now','localtime'))", Opts)
        s = Regex.Replace(s, "\bSCOPE_IDENTITY\s*\(\s*\)", "last_insert_rowid()", Opts)
        s = Regex.Replace(s, "\bLEN\s*\(", "length(", Opts)
        s = Regex.Replace(s, "\bSUBSTRING\s*\(", "substr(", Opts)
        s = Calls(s, "CHARINDEX", Function(a) "instr(" & a(1) & "," & a(0) & ")")
        s = Calls(s, "DATEADD", Function(a)
                                    If Not Regex.IsMatch(a(0), "^\s*(dd|d|day)\s*$", Opts) Then Throw New NotSupportedException("DATEADD takes days only here")
                                    Return "datetime(" & a(2) & ",(" & a(1) & ")||' days')"
                                End Function)

        ' SELECT TOP n … becomes SELECT … LIMIT n at the end of that SELECT's parentheses.
        Dim top As Match = Regex.Match(s, "\bSELECT\s+TOP\s+(\d+)\s+", Opts)
        While top.Success
            Dim depth As Integer = 0, e As Integer = top.Index + top.Length
            While e < s.Length AndAlso Not (s(e) = ")"c AndAlso depth = 0)
                If s(e) = "("c Then depth += 1 Else If s(e) = ")"c Then depth -= 1
                e += 1
            End While
            s = s.Substring(0, top.Index) & "SELECT " & s.Substring(top.Index + top.Length, e - top.Index - top.Length) & " LIMIT " & top.Groups(1).Value & s.Substring(e)
            top = Regex.Match(s, "\bSELECT\s+TOP\s+(\d+)\s+", Opts)
        End While

        ' UPDATE t SET … FROM t INNER JOIN v ON c WHERE w: SQLite names only v after FROM.
        s = Regex.Replace(s, "^\s*UPDATE\s+(\S+)\s+SET\s+(.+?)\s+FROM\s+\1\s+INNER\s+JOIN\s+(.+?)\s+ON\s+(.+?)\s+WHERE\s+(.+)$", "UPDATE $1 SET $2 FROM $3 WHERE ($4) AND ($5)", Opts)

        Return Regex.Replace(s, "\bINT\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)(\s+PRIMARY\s+KEY)?", "INTEGER PRIMARY KEY AUTOINCREMENT", Opts)
    End Function

    ''' <summary>Puts Make(arguments) in place of each call of Name, the innermost first.</summary>
    Private Function Calls(ByVal s As String, ByVal Name As String, ByVal Make As Func(Of List(Of String), String)) As String
        Dim m As Match = Regex.Match(s, "\b" & Name & "\s*\(", Opts Or RegexOptions.RightToLeft)
        While m.Success
            Dim args As New List(Of String)
            Dim depth As Integer = 0, start As Integer = m.Index + m.Length, e As Integer = start
            Do
                Dim c As Char = s(e)
                If c = "("c Then depth += 1
                If (c = ","c OrElse c = ")"c) AndAlso depth = 0 Then
                    args.Add(s.Substring(start, e - start))
                    start = e + 1
                    If c = ")"c Then Exit Do
                End If
                If c = ")"c Then depth -= 1
                e += 1
            Loop
            s = s.Substring(0, m.Index) & Make(args) & s.Substring(e + 1)
            m = Regex.Match(s, "\b" & Name & "\s*\(", Opts Or RegexOptions.RightToLeft)
        End While
        Return s
    End Function
End Module
