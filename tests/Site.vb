Imports System.Diagnostics
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Data.Sqlite
Imports Xunit

''' <summary>Starts a copy of the site with start.sh, as a user would, and calls it over HTTP.</summary>
Public Class Site
    Implements IDisposable

    Public ReadOnly Root As String
    Private ReadOnly process As Process
    Private ReadOnly client As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(3)}
    Private ReadOnly url As String
    Private mode As String = "1"

    Public Sub New()
        Dim repo = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
        Root = Path.Combine(Path.GetTempPath(), "logodepo-site-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Root)
        For Each f In Directory.GetFiles(Path.Combine(repo, "src"))
            If f.EndsWith(".aspx") OrElse f.EndsWith(".config") OrElse f.EndsWith(".ini") Then File.Copy(f, Path.Combine(Root, Path.GetFileName(f)))
        Next
        For Each folder In {"bin", "App_Data"}
            Dim source = Path.Combine(repo, "src", folder)
            If Not Directory.Exists(source) Then Continue For
            Directory.CreateDirectory(Path.Combine(Root, folder))
            For Each f In Directory.GetFiles(source)
                File.Copy(f, Path.Combine(Root, folder, Path.GetFileName(f)))
            Next
        Next
        ' Its own SQL port, so that a site started by hand does not get in the way.
        Dim ini = Path.Combine(Root, "ayar.ini")
        File.WriteAllText(ini, File.ReadAllText(ini).Replace("sqlport=14330", "sqlport=14331"))

        Dim start As New ProcessStartInfo("bash", Path.Combine(repo, "start.sh")) With {.RedirectStandardOutput = True, .RedirectStandardError = True}
        start.Environment("SITE") = Root
        start.Environment("SKIP_BUILD") = "1"
        start.Environment("DATA_DIR") = Path.Combine(Root, "data")
        start.Environment("WEB_PORT") = "18080"
        start.Environment("FCGI_PORT") = "19009"
        process = Process.Start(start)
        process.BeginErrorReadLine()
        Try
            Dim line = process.StandardOutput.ReadLine()
            If line Is Nothing OrElse Not line.StartsWith("http://") Then Throw New InvalidOperationException("start.sh printed no URL")
            url = line
            Assert.Equal("ok", [Call]("parametre.aspx", "mastergiris", New With {.password = "gizli"}))
            SaveUsers(Administrator)
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Function [Get](page As String) As String
        Return client.GetStringAsync(url & page).Result
    End Function

    ''' <summary>Calls a page method as the page's script does and returns its answer, "d"; alone: from a new browser, without this one's logins.</summary>
    Public Function [Call](page As String, method As String, Optional args As Object = Nothing, Optional alone As Boolean = False) As String
        Dim body As New StringContent(If(args Is Nothing, "{}", JsonSerializer.Serialize(args)), Encoding.UTF8, "application/json")
        Dim answer = If(alone, New HttpClient(), client).PostAsync(url & page & "/" & method, body).Result
        Dim text = answer.Content.ReadAsStringAsync().Result
        Assert.True(answer.IsSuccessStatusCode, text)
        Dim d = JsonDocument.Parse(text).RootElement.GetProperty("d")
        Return If(d.ValueKind = JsonValueKind.Null, Nothing, d.GetString())
    End Function

    ''' <summary>The demo administrator: every right, all three warehouses, approval mode off.</summary>
    Public Const Administrator = "1<1>YÖNETİCİ<1>1234<1>111111<1>001, MERKEZ_001, ANA DEPO<1>001, MERKEZ_002, YEDEK DEPO<1>-1_1--1_2--2_3-<1>-1_1--1_2--2_3-<1>-1_1--1_2--2_3-<1>-1_1--1_2--2_3-<1>-1_1--1_2--2_3-<1>1"

    ''' <summary>Stores users and rights as the parametre page does.</summary>
    Public Sub SaveUsers(ParamArray rows As String())
        Assert.Equal("ok", [Call]("parametre.aspx", "kaydet", New With {.datatex = rows}))
    End Sub

    ''' <summary>Adds "itemref&lt;&gt;unitref&lt;&gt;amount" entries to a session as the Default page does; the lines' IDs by item code.</summary>
    Public Function AddLines(sesref As String, entries As String) As Dictionary(Of String, String)
        Rows([Call]("Default.aspx", "secilenurunyukleme", New With {.sesref = sesref, .user = "1-YÖNETİCİ", .secilenyukletex = entries}))
        Return Rows([Call]("Default.aspx", "girisyukleme", New With {.sesref = sesref})).ToDictionary(Function(l) l.GetProperty("CODE").GetString(), Function(l) l.GetProperty("ID").GetString())
    End Function

    ''' <summary>Stores the administrator with these rights, in the approval mode in force, and logs him in on Default.</summary>
    Public Sub LogIn(rights As String)
        SaveUsers(Administrator.Replace("<1>111111<1>", "<1>" & rights & "<1>").Replace("-2_3-<1>1", "-2_3-<1>" & mode))
        Assert.Equal("ok", [Call]("Default.aspx", "Satelyukleme", New With {.userid = "1", .pass = "1234"}).Split("-#-")(5))
    End Sub

    ''' <summary>Posts a session's lines from 001, ANA DEPO to 002, YEDEK DEPO as the Default page does, logged in with these rights.</summary>
    Public Function PostTransfer(sesref As String, kulyet As String) As String
        LogIn(kulyet)
        Return [Call]("Default.aspx", "TransferYap", New With {.sesref = sesref, .isyeri1 = "001, MERKEZ", .ambar1 = "001, ANA DEPO", .isyeri2 = "001, MERKEZ",
            .ambar2 = "002, YEDEK DEPO", .transfertarihi = Date.Today.ToString("dd.MM.yyyy"), .aciklama = "deneme [1]", .cariref = "1", .cari = "C001- ABC LTD.",
            .ted = "1-YÖNETİCİ", .tal = "ALAN", .kulyet = "111111"})
    End Function

    ''' <summary>Runs an action with another approval mode (onayparam) in force.</summary>
    Public Sub WithApprovalMode(mode As String, action As Action)
        Try
            Me.mode = mode
            SaveUsers(Administrator.Replace("-2_3-<1>1", "-2_3-<1>" & mode))
            [Get]("Default.aspx")
            action()
        Finally
            Me.mode = "1"
            SaveUsers(Administrator)
            [Get]("Default.aspx")
        End Try
    End Sub

    ''' <summary>Runs an action with the ERP objects switched on (objcek True in ayar.ini).</summary>
    Public Sub WithObjects(action As Action)
        Dim ini = Path.Combine(Root, "ayar.ini")
        Dim settings = File.ReadAllText(ini)
        Try
            File.WriteAllText(ini, settings.Replace("objcek=False", "objcek=True"))
            [Get]("Default.aspx")
            action()
        Finally
            File.WriteAllText(ini, settings)
            [Get]("Default.aspx")
        End Try
    End Sub

    ''' <summary>Reads a database of the SQL Server stand-in: the rows, each an array of its values.</summary>
    Public Function Query(database As String, sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(Root, "data", database & ".db") & ";Mode=ReadOnly;Pooling=False")
            connection.Open()
            Using command = connection.CreateCommand()
                command.CommandText = sql
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>The rows of a "&lt;cok&gt;" answer, whose JSON objects come without their brackets.</summary>
    Public Shared Function Rows(answer As String) As List(Of JsonElement)
        Assert.StartsWith("<cok>", answer)
        Return JsonSerializer.Deserialize(Of List(Of JsonElement))("[" & answer.Substring(5) & "]")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Diagnostics.Process.Start("kill", "-TERM " & process.Id).WaitForExit()
            process.WaitForExit(20000)
        Catch
        End Try
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class
