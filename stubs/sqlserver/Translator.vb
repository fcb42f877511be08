' Part of the SQL Server stand-in: rewrites the T-SQL that the site sends into SQLite's dialect.
Imports System.Text

Public Class Tok
    ''' <summary>s string literal, w word, n number, " " space, p punctuation.</summary>
    Public Kind As Char
    Public Text As String

    Public Sub New(kind As Char, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function [Is](word As String) As Boolean
        Return Kind = "w"c AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Class Translator
    ''' <summary>Splits a batch into statements (at ; outside strings and brackets) of tokens.</summary>
    Public Shared Function Statements(sql As String) As List(Of List(Of Tok))
        Dim all As New List(Of List(Of Tok))
        Dim current As New List(Of Tok)
        Dim depth = 0
        For Each t In Tokenize(sql)
            If t.Kind = "p"c AndAlso t.Text = "(" Then depth += 1
            If t.Kind = "p"c AndAlso t.Text = ")" Then depth -= 1
            If t.Kind = "p"c AndAlso t.Text = ";" AndAlso depth = 0 Then
                all.Add(current)
                current = New List(Of Tok)
            Else
                current.Add(t)
            End If
        Next
        all.Add(current)
        Return all.Where(Function(s) s.Any(Function(t) t.Kind <> " "c)).ToList()
    End Function

    Private Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            Dim start = i
            If Char.IsWhiteSpace(c) Then
                While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                    i += 1
                End While
                toks.Add(New Tok(" "c, " "))
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c AndAlso (i = 0 OrElse Not IsWordChar(sql(i - 1)))) Then
                If c <> "'"c Then i += 1
                Dim text As New StringBuilder("'")
                i += 1
                While i < sql.Length
                    If sql(i) = "'"c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                            text.Append("''")
                            i += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    text.Append(sql(i))
                    i += 1
                End While
                i += 1
                toks.Add(New Tok("s"c, text.Append("'").ToString()))
            ElseIf c = "["c Then
                i = sql.IndexOf("]"c, i) + 1
                toks.Add(New Tok("w"c, sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                toks.Add(New Tok("n"c, sql.Substring(start, i - start)))
            ElseIf IsWordChar(c) Then
                While i < sql.Length AndAlso IsWordChar(sql(i))
                    i += 1
                End While
                toks.Add(New Tok("w"c, sql.Substring(start, i - start)))
            Else
                i += 1
                If i < sql.Length AndAlso {"<>", "<=", ">=", "!=", "||"}.Contains(sql.Substring(start, 2)) Then i += 1
                toks.Add(New Tok("p"c, sql.Substring(start, i - start)))
            End If
        End While
        Return toks
    End Function

    Private Shared Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
    End Function

    Public Shared Function Joined(toks As List(Of Tok)) As String
        Return String.Concat(toks.Select(Function(t) t.Text))
    End Function

    Private Shared Function NextIndex(toks As List(Of Tok), i As Integer) As Integer
        For j = i + 1 To toks.Count - 1
            If toks(j).Kind <> " "c Then Return j
        Next
        Return -1
    End Function

    Private Shared Function PreviousIndex(toks As List(Of Tok), i As Integer) As Integer
        For j = i - 1 To 0 Step -1
            If toks(j).Kind <> " "c Then Return j
        Next
        Return -1
    End Function

    Private Shared Function IsPunct(toks As List(Of Tok), i As Integer, text As String) As Boolean
        Return i >= 0 AndAlso toks(i).Kind = "p"c AndAlso toks(i).Text = text
    End Function

    Private Shared Function MatchingClose(toks As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To toks.Count - 1
            If IsPunct(toks, j, "(") Then depth += 1
            If IsPunct(toks, j, ")") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return toks.Count - 1
    End Function

    Private Shared Function MatchingOpen(toks As List(Of Tok), close As Integer) As Integer
        Dim depth = 0
        For j = close To 0 Step -1
            If IsPunct(toks, j, ")") Then depth += 1
            If IsPunct(toks, j, "(") Then
                depth -= 1
                If depth = 0 Then Return j
            End If
        Next
        Return 0
    End Function

    ''' <summary>Where the clause that starts at i ends: before the ) that closes its level, or the end.</summary>
    Private Shared Function LevelEnd(toks As List(Of Tok), i As Integer) As Integer
        Dim depth = 0
        For j = i To toks.Count - 1
            If IsPunct(toks, j, "(") Then depth += 1
            If IsPunct(toks, j, ")") Then
                depth -= 1
                If depth < 0 Then Return j
            End If
        Next
        Return toks.Count
    End Function

    ''' <summary>The statement in SQLite's dialect, or Nothing for a statement with nothing to do (SET ...).</summary>
    Public Shared Function Translate(statement As List(Of Tok), tableColumns As Func(Of String, Tuple(Of List(Of String), String, List(Of String)))) As String
        Dim toks = statement.ToList()
        Dim first = NextIndex(toks, -1)
        ' Every statement that begins with SET does nothing here. So SET DATEFORMAT has no effect,
        ' since DateText always reads dates day-first, and SET @variable assignments are lost,
        ' unlike in SQL Server.
        If toks(first).Is("SET") Then Return Nothing

        For i = toks.Count - 1 To 0 Step -1
            Dim t = toks(i)
            If t.Kind = "s"c Then
                ' Any string literal shaped like a day-first date is rewritten, even one bound for
                ' a text column. SQL Server would keep '01.02.2026' as written there rather than
                ' storing '2026-02-01 00:00:00'.
                Dim d = Database.DateText(t.Text.Trim("'"c))
                If d IsNot Nothing Then toks(i) = New Tok("s"c, "'" & d & "'")
            ElseIf t.Is("MAX") AndAlso IsPunct(toks, PreviousIndex(toks, i), "(") AndAlso IsPunct(toks, NextIndex(toks, i), ")") Then
                ' NVARCHAR(MAX)
                toks(i) = New Tok("n"c, "1073741823")
            ElseIf t.Is("ISNULL") Then
                ' ISNULL takes the type of its first argument: where that is a number, '' or '0' becomes the number 0.
                toks(i) = New Tok("w"c, "IFNULL")
                Dim open = NextIndex(toks, i)
                Dim comma = TopLevelComma(toks, open)
                ' ISNULL(SUM(...), ...) is cast to REAL even when an integer column is summed,
                ' where SQL Server's result stays int.
                Dim type = NumberType(toks, open, comma, tableColumns)
                If type IsNot Nothing Then
                    toks.Insert(MatchingClose(toks, open), New Tok("w"c, " AS " & type & ")"))
                    toks.Insert(comma + 1, New Tok("w"c, "CAST("))
                End If
            ElseIf t.Is("SCOPE_IDENTITY") Then
                toks(i) = New Tok("w"c, "last_insert_rowid")
            ElseIf t.Is("WITH") Then
                ' WITH(NOLOCK)
                Dim open = NextIndex(toks, i)
                If IsPunct(toks, open, "(") AndAlso toks(NextIndex(toks, open)).Is("NOLOCK") Then toks.RemoveRange(i, MatchingClose(toks, open) - i + 1)
            ElseIf t.Is("dbo") AndAlso IsPunct(toks, i + 1, ".") Then
                ' database.dbo.table and dbo.table
                Dim start = i
                If IsPunct(toks, i - 1, ".") AndAlso i >= 2 AndAlso toks(i - 2).Kind = "w"c Then start = i - 2
                toks.RemoveRange(start, i + 2 - start)
            ElseIf t.Is("IDENTITY") AndAlso IsPunct(toks, NextIndex(toks, i), "(") Then
                ' ID INT IDENTITY(1,1) PRIMARY KEY
                Dim close = MatchingClose(toks, NextIndex(toks, i))
                ' The seed and step of IDENTITY(seed, step) are dropped, so SQLite numbers rows
                ' from 1 in steps of 1 whatever SQL Server would have used.
                Dim after = NextIndex(toks, close)
                If after >= 0 AndAlso toks(after).Is("PRIMARY") Then close = NextIndex(toks, after)
                toks.RemoveRange(i, close - i + 1)
                toks(PreviousIndex(toks, i)) = New Tok("w"c, "INTEGER PRIMARY KEY AUTOINCREMENT")
            ElseIf t.Is("CONVERT") AndAlso IsPunct(toks, NextIndex(toks, i), "(") Then
                ' CONVERT(varchar(n), x) -> CAST(x AS TEXT)
                Dim open = NextIndex(toks, i)
                Dim close = MatchingClose(toks, open)
                Dim type = toks(NextIndex(toks, open)).Text.ToUpperInvariant()
                Dim comma = TopLevelComma(toks, open)
                toks.Insert(close, New Tok("w"c, If(type.Contains("CHAR"), " AS TEXT", If(type.Contains("INT"), " AS INTEGER", " AS REAL"))))
                toks.RemoveRange(open + 1, comma - open)
                toks(i) = New Tok("w"c, "CAST")
            End If
        Next

        ' + between strings joins them.
        For i = 0 To toks.Count - 1
            If Not IsPunct(toks, i, "+") Then Continue For
            Dim before = PreviousIndex(toks, i)
            Dim after = NextIndex(toks, i)
            Dim stringBefore = before >= 0 AndAlso (toks(before).Kind = "s"c OrElse (IsPunct(toks, before, ")") AndAlso MakesString(toks, PreviousIndex(toks, MatchingOpen(toks, before)))))
            Dim stringAfter = after >= 0 AndAlso (toks(after).Kind = "s"c OrElse MakesString(toks, after))
            ' Two string columns joined with + are added as numbers by SQLite, because only a
            ' literal string, a FORMAT or a CAST to TEXT beside the + turns it into ||. SQL Server
            ' concatenates them.
            If stringBefore OrElse stringAfter Then toks(i) = New Tok("p"c, "||")
        Next

        ' TOP n and alias=expr, innermost SELECT first.
        For i = toks.Count - 1 To 0 Step -1
            If Not toks(i).Is("SELECT") Then Continue For
            Dim top = NextIndex(toks, i)
            If toks(top).Is("TOP") Then
                Dim count = NextIndex(toks, top)
                ' The token after TOP is taken as the row count as it stands, so TOP (n) and TOP n
                ' PERCENT, which SQL Server accepts, do not become a matching LIMIT.
                Dim n = toks(count).Text
                toks.RemoveRange(top, count - top + 1)
                toks.Insert(LevelEnd(toks, i), New Tok("w"c, " LIMIT " & n & " "))
            End If
            Aliases(toks, i)
        Next

        ' INSERT INTO t VALUES(...) without the IDENTITY column.
        If toks(first).Is("INSERT") Then
            Dim into = NextIndex(toks, first)
            Dim table = NextIndex(toks, into)
            Dim values = NextIndex(toks, table)
            If values >= 0 AndAlso toks(values).Is("VALUES") Then
                Dim info = tableColumns(toks(table).Text)
                Dim open = NextIndex(toks, values)
                Dim count = 1
                Dim depth = 0
                For j = open + 1 To MatchingClose(toks, open) - 1
                    If IsPunct(toks, j, "(") Then depth += 1
                    If IsPunct(toks, j, ")") Then depth -= 1
                    If depth = 0 AndAlso IsPunct(toks, j, ",") Then count += 1
                Next
                If info.Item2 IsNot Nothing AndAlso count = info.Item1.Count - 1 Then
                    toks.Insert(values, New Tok("w"c, "(" & String.Join(",", info.Item1.Where(Function(c) c <> info.Item2)) & ") "))
                End If
            End If
        End If
        Return Joined(toks)
    End Function

    ''' <summary>The first comma inside the parentheses that open at open, not inside deeper ones.</summary>
    Private Shared Function TopLevelComma(toks As List(Of Tok), open As Integer) As Integer
        Dim close = MatchingClose(toks, open)
        Dim depth = 0
        For j = open + 1 To close - 1
            If IsPunct(toks, j, "(") Then depth += 1
            If IsPunct(toks, j, ")") Then depth -= 1
            If depth = 0 AndAlso IsPunct(toks, j, ",") Then Return j
        Next
        Return close
    End Function

    ''' <summary>SQLite's type for the first argument of the ISNULL whose ( is at open, where it is a number: a SUM, or an INT
    ''' or FLOAT column, alone or the column of a sub-select (SELECT [TOP n] column FROM table ...). Else Nothing.</summary>
    Private Shared Function NumberType(toks As List(Of Tok), open As Integer, comma As Integer, tableColumns As Func(Of String, Tuple(Of List(Of String), String, List(Of String)))) As String
        Dim arg = toks.Skip(open + 1).Take(comma - open - 1).Where(Function(x) x.Kind <> " "c).ToList()
        If arg.Any(Function(x) x.Is("SUM")) Then Return "REAL"
        Dim column As Tok
        Dim tables As New List(Of Tok)
        If arg.Count > 3 AndAlso arg(0).Text = "(" AndAlso arg(1).Is("SELECT") Then
            Dim c = If(arg(2).Is("TOP"), 4, 2)
            If c + 2 >= arg.Count OrElse Not arg(c + 1).Is("FROM") Then Return Nothing
            column = arg(c)
            tables.Add(arg(c + 2))
        ElseIf arg.Count = 1 OrElse (arg.Count = 3 AndAlso arg(1).Text = ".") Then
            ' A column of one of the statement's tables.
            column = arg.Last()
            For j = 0 To toks.Count - 1
                If (toks(j).Is("FROM") OrElse toks(j).Is("JOIN")) AndAlso NextIndex(toks, j) >= 0 Then tables.Add(toks(NextIndex(toks, j)))
            Next
        Else
            Return Nothing
        End If
        If column.Kind <> "w"c Then Return Nothing
        For Each table In tables.Where(Function(t) t.Kind = "w"c)
            Dim info = tableColumns(table.Text)
            Dim k = info.Item1.FindIndex(Function(n) String.Equals(n, column.Text, StringComparison.OrdinalIgnoreCase))
            If k < 0 Then Continue For
            Dim declared = info.Item3(k).ToUpperInvariant()
            If declared.Contains("INT") Then Return "INTEGER"
            If declared.Contains("FLOAT") OrElse declared.Contains("REAL") Then Return "REAL"
            Return Nothing
        Next
        Return Nothing
    End Function

    Private Shared Function MakesString(toks As List(Of Tok), i As Integer) As Boolean
        If i < 0 Then Return False
        If toks(i).Is("FORMAT") Then Return True
        If Not toks(i).Is("CAST") Then Return False
        Dim close = MatchingClose(toks, NextIndex(toks, i))
        Return toks(PreviousIndex(toks, close)).Text.Contains("TEXT")
    End Function

    ''' <summary>In the select list of the SELECT at i, name=expr becomes expr AS name.</summary>
    Private Shared Sub Aliases(toks As List(Of Tok), selectAt As Integer)
        Dim finish = LevelEnd(toks, selectAt + 1)
        Dim depth = 0
        Dim starts As New List(Of Integer) From {selectAt + 1}
        Dim listEnd = finish
        For j = selectAt + 1 To finish - 1
            If IsPunct(toks, j, "(") Then depth += 1
            If IsPunct(toks, j, ")") Then depth -= 1
            If depth = 0 AndAlso IsPunct(toks, j, ",") Then starts.Add(j + 1)
            If depth = 0 AndAlso toks(j).Is("FROM") Then
                listEnd = j
                Exit For
            End If
        Next
        For k = starts.Count - 1 To 0 Step -1
            Dim itemEnd = If(k = starts.Count - 1, listEnd, starts(k + 1) - 1)
            Dim name = NextIndex(toks, starts(k) - 1)
            If name < 0 OrElse name >= itemEnd OrElse toks(name).Kind <> "w"c OrElse toks(name).Text.StartsWith("@") Then Continue For
            Dim equals = NextIndex(toks, name)
            If Not IsPunct(toks, equals, "=") OrElse equals >= itemEnd Then Continue For
            toks.Insert(itemEnd, New Tok("w"c, " AS " & toks(name).Text & " "))
            toks.RemoveRange(name, equals - name + 1)
        Next
    End Sub
End Class
