' Stands in for SQL Server's engine: keeps each database as a SQLite file and rewrites the T-SQL that the
' site sends (SET DATEFORMAT, WITH(NOLOCK), ISNULL, TOP, alias=expr, FORMAT, CONVERT, + on strings,
' SCOPE_IDENTITY, INSERT without the IDENTITY column, day-first dates, database.dbo.table) for SQLite.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Public Enum ColumnKind
    Int
    BigInt
    Float
    DateTime
    Numeric
    NVarChar
    NVarCharMax
End Enum

Public Class Column
    Public Name As String
    Public Kind As ColumnKind
End Class

''' <summary>What one statement gave: rows, a row count, or an error.</summary>
Public Class Result
    Public Columns As List(Of Column)
    Public Rows As New List(Of Object())
    Public Command As UShort
    Public Count As Long
    Public ErrorMessage As String
End Class

Public Class Databases
    Public Shared Folder As String
    Private Shared ReadOnly opened As New Dictionary(Of String, Database)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function Open(name As String) As Database
        SyncLock opened
            If Not opened.ContainsKey(name) Then opened(name) = New Database(Path.Combine(Folder, name & ".db"))
            Return opened(name)
        End SyncLock
    End Function
End Class

Public Class Database
    Private Shared ReadOnly DayFirst As New Regex("^(\d{1,2})[.\-/](\d{1,2})[.\-/](\d{4})(?: (\d{1,2}):(\d{1,2})(?::(\d{1,2}))?)?$")
    Private Shared ReadOnly English As CultureInfo = CultureInfo.GetCultureInfo("en-US")
    Private ReadOnly connection As SqliteConnection

    Public Sub New(file As String)
        connection = New SqliteConnection("Data Source=" & file)
        connection.Open()
        connection.CreateFunction(Of Object, String, Object)("FORMAT", AddressOf Format)
        connection.CreateFunction(Of Object, String, String, Object)("REPLACE", AddressOf Replace)
    End Sub

    ''' <summary>Dates are kept as 'yyyy-MM-dd HH:mm:ss' text, so that they compare and sort as dates.</summary>
    Public Shared Function Iso(d As Date) As String
        ' Fractions of a second are dropped here, so stored times are whole seconds, unlike SQL
        ' Server's datetime, which keeps them to about 3 ms.
        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A day-first date (as under SET DATEFORMAT dmy) in the stored form, else Nothing.</summary>
    Public Shared Function DateText(s As String) As String
        Dim m = DayFirst.Match(s)
        If Not m.Success Then Return Nothing
        Dim g = Function(i As Integer) If(m.Groups(i).Success, Integer.Parse(m.Groups(i).Value), 0)
        Try
            Return Iso(New Date(g(3), g(2), g(1), g(4), g(5), g(6)))
        Catch ex As ArgumentOutOfRangeException
            Return Nothing
        End Try
    End Function

    Private Shared Function StoredDate(v As Object) As Date?
        Dim d As Date
        If TypeOf v Is String AndAlso Date.TryParseExact(CStr(v), {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFF", "yyyy-MM-dd"}, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>SQL Server's FORMAT(value, format): .NET format strings, culture en-US.</summary>
    Private Shared Function Format(value As Object, pattern As String) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Dim d = StoredDate(value)
        If d.HasValue Then Return d.Value.ToString(pattern, English)
        If TypeOf value Is Long Then Return CLng(value).ToString(pattern, English)
        Dim number As Double
        ' A string holding a number is formatted as that number, and other text comes back
        ' unchanged, whereas SQL Server's FORMAT rejects a character argument with an error. The
        ' culture is always en-US here, while SQL Server uses the session's language when no
        ' culture is given.
        If Double.TryParse(CStr(value), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number.ToString(pattern, English)
        Return CStr(value)
    End Function

    ''' <summary>SQL Server's REPLACE: a float becomes text as SQL Server writes it (2, not 2.0).</summary>
    Private Shared Function Replace(value As Object, find As String, replacement As String) As Object
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
        Dim text = If(TypeOf value Is Double, CDbl(value).ToString(CultureInfo.InvariantCulture), value.ToString())
        Return text.Replace(find, replacement)
    End Function

    ''' <summary>Begins a client's transaction: the database is that client's alone until Finish.</summary>
    Public Sub Begin()
        ' Holding the connection's monitor keeps every other thread's Run, Begin and Finish on
        ' this database waiting until Finish, unlike SQL Server, which locks only what the
        ' transaction touches.
        Threading.Monitor.Enter(connection)
        Execute("BEGIN")
    End Sub

    Public Sub Finish(commit As Boolean)
        Execute(If(commit, "COMMIT", "ROLLBACK"))
        Threading.Monitor.Exit(connection)
    End Sub

    Private Sub Execute(sql As String)
        Using command = connection.CreateCommand()
            command.CommandText = sql
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs a batch; stops at the first failing statement.</summary>
    Public Function Run(sql As String, parameters As Dictionary(Of String, Object)) As List(Of Result)
        Dim results As New List(Of Result)
        SyncLock connection
            For Each statement In Translator.Statements(sql)
                Dim result As New Result()
                Try
                    Dim text = Translator.Translate(statement, AddressOf TableColumns)
                    If text Is Nothing Then
                        results.Add(result)
                        Continue For
                    End If
                    Using command = connection.CreateCommand()
                        command.CommandText = text
                        For Each p In parameters
                            If text.IndexOf(p.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then command.Parameters.AddWithValue(p.Key, Bind(p.Value))
                        Next
                        Dim verb = text.TrimStart().Split(" "c, "("c)(0).ToUpperInvariant()
                        If verb = "SELECT" Then
                            ' SQL Server's SCOPE_IDENTITY gives numeric(38,0). Here any
                            ' all-integer expression column of a SELECT whose text mentions
                            ' SCOPE_IDENTITY is typed Numeric, not only that one.
                            Read(command, result, Translator.Joined(statement).IndexOf("SCOPE_IDENTITY", StringComparison.OrdinalIgnoreCase) >= 0)
                        Else
                            result.Count = command.ExecuteNonQuery()
                            result.Command = If(verb = "INSERT", &HC3US, If(verb = "DELETE", &HC4US, If(verb = "UPDATE", &HC5US, 0US)))
                        End If
                    End Using
                Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is FormatException
                    result.ErrorMessage = ex.Message
                    results.Add(result)
                    ' Any failing statement ends the batch here, while SQL Server goes on after
                    ' many statement-level errors, such as a constraint violation, unless
                    ' XACT_ABORT is on.
                    Exit For
                End Try
                results.Add(result)
            Next
        End SyncLock
        Return results
    End Function

    Private Shared Function Bind(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Date Then Return Iso(CDate(v))
        If TypeOf v Is String Then Return If(DateText(CStr(v)), v)
        Return v
    End Function

    ''' <summary>Reads all rows, then types each column as SQL Server would.</summary>
    Private Sub Read(command As SqliteCommand, result As Result, identity As Boolean)
        Using reader = command.ExecuteReader()
            Dim declared(reader.FieldCount - 1) As String
            While reader.Read()
                Dim row(reader.FieldCount - 1) As Object
                For i = 0 To reader.FieldCount - 1
                    row(i) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
                    If result.Rows.Count = 0 Then declared(i) = reader.GetDataTypeName(i).ToUpperInvariant()
                Next
                result.Rows.Add(row)
            End While
            result.Columns = New List(Of Column)
            For i = 0 To reader.FieldCount - 1
                If declared(i) Is Nothing Then
                    Try
                        declared(i) = reader.GetDataTypeName(i).ToUpperInvariant()
                    Catch ex As InvalidOperationException
                        declared(i) = ""
                    End Try
                End If
                Dim ordinal = i
                Dim values = result.Rows.Select(Function(r) r(ordinal)).ToList()
                Dim kind = KindOf(declared(i), values, identity)
                result.Columns.Add(New Column With {.Name = reader.GetName(i), .Kind = kind})
                For Each row In result.Rows
                    row(i) = Convert(row(i), kind)
                Next
            Next
        End Using
    End Sub

    Private Shared Function IsNumber(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Double
    End Function

    Private Shared Function KindOf(declared As String, values As List(Of Object), identity As Boolean) As ColumnKind
        Dim present = values.Where(Function(v) v IsNot Nothing).ToList()
        Dim longest = present.Select(Function(v) CStr(If(TypeOf v Is Byte(), "", v.ToString())).Length).DefaultIfEmpty(0).Max()
        Dim text = If(longest > 4000, ColumnKind.NVarCharMax, ColumnKind.NVarChar)
        If declared.Contains("DATE") Then Return ColumnKind.DateTime
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") Then Return text
        If declared.Contains("FLOAT") OrElse declared.Contains("DOUBLE") OrElse declared.Contains("DECIMAL") OrElse declared.Contains("NUMERIC") Then Return ColumnKind.Float
        If declared = "INT" OrElse declared = "BIGINT" OrElse declared = "SMALLINT" Then Return IntKind(present)
        ' An expression: the type of its values, numbers before text as in SQL Server's precedence.
        If present.Count = 0 OrElse Not present.Any(AddressOf IsNumber) Then Return text
        Dim number As Double
        If present.Any(Function(v) TypeOf v Is String AndAlso CStr(v) <> "" AndAlso Not Double.TryParse(CStr(v), NumberStyles.Float, CultureInfo.InvariantCulture, number)) Then Return text
        If present.Any(Function(v) Not TypeOf v Is Long) Then Return ColumnKind.Float
        If identity Then Return ColumnKind.Numeric
        Return IntKind(present)
    End Function

    Private Shared Function IntKind(values As List(Of Object)) As ColumnKind
        Dim number As Long
        If values.Any(Function(v) Long.TryParse(v.ToString(), number) AndAlso (number > Integer.MaxValue OrElse number < Integer.MinValue)) Then Return ColumnKind.BigInt
        Return ColumnKind.Int
    End Function

    Private Shared Function Convert(v As Object, kind As ColumnKind) As Object
        If v Is Nothing Then Return Nothing
        Select Case kind
            Case ColumnKind.DateTime
                If TypeOf v Is String Then
                    Dim d = StoredDate(v)
                    If d.HasValue Then Return d.Value
                    Dim day = DateText(CStr(v))
                    Return If(day Is Nothing, Nothing, CObj(StoredDate(day).Value))
                End If
                Return Nothing
            Case ColumnKind.NVarChar, ColumnKind.NVarCharMax
                If TypeOf v Is Double Then Return CDbl(v).ToString(CultureInfo.InvariantCulture)
                Return v.ToString()
            Case ColumnKind.Float
                If TypeOf v Is String Then Return If(CStr(v) = "", 0.0, Double.Parse(CStr(v), CultureInfo.InvariantCulture))
                Return CDbl(v)
            Case Else
                If TypeOf v Is String Then Return If(CStr(v) = "", 0L, CLng(Double.Parse(CStr(v), CultureInfo.InvariantCulture)))
                Return CLng(v)
        End Select
    End Function

    ''' <summary>The table's columns, if it has one its IDENTITY (INTEGER PRIMARY KEY) column, and the columns' declared types.</summary>
    Private Function TableColumns(table As String) As Tuple(Of List(Of String), String, List(Of String))
        Dim names As New List(Of String)
        Dim types As New List(Of String)
        Dim identity As String = Nothing
        Using command = connection.CreateCommand()
            command.CommandText = "PRAGMA table_info(" & table & ")"
            Using reader = command.ExecuteReader()
                While reader.Read()
                    names.Add(reader.GetString(1))
                    types.Add(reader.GetString(2))
                    If reader.GetInt64(5) = 1 AndAlso reader.GetString(2).ToUpperInvariant() = "INTEGER" Then identity = reader.GetString(1)
                End While
            End Using
        End Using
        Return Tuple.Create(names, identity, types)
    End Function
End Class
