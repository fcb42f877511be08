Imports System
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Web
Imports System.Web.Services
Imports System.Linq
Imports System.Web.Script.Services
Imports System.Web.Services.Protocols
Imports System.Web.Script.Serialization
Imports System.Xml.Serialization
Imports System.Net.Mail
Partial Public Class _Default
    Inherits System.Web.UI.Page

#Region "TRANSFER İŞLEMLERİ"
    ''' <summary>
    ''' Replaces the lot/serial allocation of one transfer line. Every DEPOSERILOT row of DTRANSREF
    ''' is deleted, then one row is inserted per record of datatex, all in one transaction. Returns
    ''' "ok" after the commit, or "&lt;err&gt;" plus the exception message after a rollback.
    ''' </summary>
    <WebMethod()>
    Public Shared Function serilotkaydet(ByVal DTRANSREF As String, ByVal datatex As String) As String
        Dim baglan As New SqlConnection
        Dim komut As New SqlCommand
        baglan.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        baglan.Open()
        ' The old rows go only if all the new ones are stored.
        Dim islem As SqlTransaction = baglan.BeginTransaction()
        Try
            komut.Connection = baglan
            komut.Transaction = islem
            komut.CommandText = ("DELETE FROM DEPOSERILOT WHERE DTRANSREF=@DTRANSREF")
            komut.Parameters.Clear()
            komut.Parameters.AddWithValue("@DTRANSREF", DTRANSREF)
            komut.ExecuteNonQuery()
            ' datatex holds comma-separated records of seven "<>"-separated fields: item, unit,
            ' amount, lot, ref, ref line, lot service. Because commas split records, amounts must
            ' arrive with "." as the decimal point. An empty datatex still yields one empty
            ' record; its missing fields throw, so the delete is rolled back.
            Dim sgr As String() = datatex.Split(",")
            Dim lst As List(Of String) = sgr.ToList
            Dim ITEMREF As String = ""
            Dim UOMREF As String = ""
            Dim AMOUNT As String = "0"
            Dim LOT As String = ""
            Dim REF As String = ""
            Dim REFLINE As String = ""
            Dim LOTSERVICE As String = ""
            For i = 0 To lst.Count - 1


                ITEMREF = Split(lst(i), "<>")(0)
                UOMREF = Split(lst(i), "<>")(1)
                ' The "." becomes "," here and rakamvn turns it back, so "2.5" becomes "2,5" and
                ' reaches the INSERT as "2.5".
                AMOUNT = Replace(Split(lst(i), "<>")(2), ".", ",")
                LOT = Split(lst(i), "<>")(3)
                REF = Split(lst(i), "<>")(4)
                REFLINE = Split(lst(i), "<>")(5)
                LOTSERVICE = Split(lst(i), "<>")(6)
                ' Records whose amount is not above zero are skipped, so zero lines are never
                ' stored. Amount text that cannot be converted makes this comparison throw, which
                ' rolls back the whole batch.
                If AMOUNT > 0 Then
                    komut.Connection = baglan
                    ' This insert is positional, so the value order must follow the column order
                    ' of DEPOSERILOT.
                    komut.CommandText = ("INSERT INTO DEPOSERILOT VALUES(@ITEMREF,@UOMREF,@LOT,@LOTSERVICE,@AMOUNT,@REF,@REFLINE,'0','0')")
                    komut.Parameters.Clear()
                    komut.Parameters.AddWithValue("@ITEMREF", ITEMREF)
                    komut.Parameters.AddWithValue("@UOMREF", UOMREF)
                    komut.Parameters.AddWithValue("@LOT", LOT)
                    komut.Parameters.AddWithValue("@LOTSERVICE", LOTSERVICE)
                    komut.Parameters.AddWithValue("@AMOUNT", rakamvn(AMOUNT))
                    komut.Parameters.AddWithValue("@REF", REF)
                    komut.Parameters.AddWithValue("@REFLINE", REFLINE)
                    komut.ExecuteNonQuery()
                End If
            Next

        Catch ex As Exception
            ' The rollback also restores the rows deleted above, so a failed save leaves the
            ' previous allocation in place.
            islem.Rollback()
            baglan.Close()
            Return "<err>" & Err.Description
        End Try
        islem.Commit()
        baglan.Close()
        Return "ok"
    End Function

    ''' <summary>
    ''' Deletes one DEPOTRANS line by ID. The Finally closes the connection even when the delete
    ''' throws; the exception then reaches the caller instead of "ok".
    ''' </summary>
    <WebMethod()>
    Public Shared Function secilenurunsil(ByVal secilenid As String) As String
        Dim baglan As New SqlConnection
        Dim komut As New SqlCommand
        baglan.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        baglan.Open()
        komut.Connection = baglan
        komut.CommandText = ("DELETE FROM DEPOTRANS WHERE ID=@ID")
        komut.Parameters.AddWithValue("@ID", secilenid)
        Try
            komut.ExecuteNonQuery()
        Finally
            baglan.Close()
        End Try

        ' Calling Close on an already closed SqlConnection does nothing, so this second call has
        ' no effect.
        baglan.Close()
        Return "ok"

    End Function
    ''' <summary>
    ''' Removes only the still-open lines (DRM=0) of the session. Lines already posted by
    ''' objectTransferYap carry DRM=1 and are kept.
    ''' </summary>
    <WebMethod()>
    Public Shared Function tumurunsil(ByVal sesref As String) As String
        Dim baglan As New SqlConnection
        Dim komut As New SqlCommand
        baglan.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        baglan.Open()
        komut.Connection = baglan
        komut.CommandText = ("DELETE FROM DEPOTRANS WHERE DRM=0 AND SESREF=@SESREF")
        komut.Parameters.AddWithValue("@SESREF", sesref)
        Try
            komut.ExecuteNonQuery()
        Finally
            baglan.Close()
        End Try

        baglan.Close()
        Return "ok"

    End Function
    ''' <summary>
    ''' Stores the quantity text exactly as sent; an empty value returns "" without touching the
    ''' database. girisyukleme turns "," into "." when it reads MIKTAR back.
    ''' </summary>
    <WebMethod()>
    Public Shared Function miktarguncelle(ByVal secilenid As String, ByVal miktar As String) As String
        If miktar = "" Then Return ""
        Dim baglan As New SqlConnection
        Dim komut As New SqlCommand
        baglan.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        baglan.Open()
        komut.Connection = baglan
        komut.CommandText = ("UPDATE DEPOTRANS SET MIKTAR=@MIKTAR  WHERE ID=@ID")
        komut.Parameters.AddWithValue("@MIKTAR", miktar)
        komut.Parameters.AddWithValue("@ID", secilenid)
        Try
            komut.ExecuteNonQuery()
        Finally
            baglan.Close()
        End Try
        baglan.Close()
        Return "ok"

    End Function
    ''' <summary>
    ''' Sets the unit text and its reference on one line together; an empty unit text returns "" and
    ''' changes nothing.
    ''' </summary>
    <WebMethod()>
    Public Shared Function birimguncelle(ByVal secilenid As String, ByVal birim As String, ByVal birimref As String) As String
        If birim = "" Then Return ""
        Dim baglan As New SqlConnection
        Dim komut As New SqlCommand
        baglan.ConnectionString = "Data Source=" & sqlserveradial & "; Initial Catalog=" & sqlrstveritabanial & ";User ID=" & sqlserverkulal & "; Password=" & sqlserversifreal & ""
        baglan.Open()
        komut.Connection = baglan
        komut.CommandText = ("UPDATE DEPOTRANS SET BIRIM=@BIRIM,BIRIMREF=@BIRIMREF  WHERE ID=@ID")
        komut.Parameters.AddWithValue("@BIRIM", birim)
        komut.Parameters.AddWithValue("@BIRIMREF", birimref)
        komut.Parameters.AddWithValue("@ID", secilenid)
        Try
            komut.ExecuteNonQuery()
        Finally
            baglan.Close()
        End Try
        baglan.Close()
        Return "ok"

    End Function


    ''' <summary>
    ''' Makes text fit inside a single-quoted SQL literal by doubling each quote and dropping CR+LF
    ''' pairs, so 5'li becomes 5''li. secilenurunyukleme uses it for the item name it embeds in its
    ''' INSERT.
    ''' </summary>
    Public Shared Function sqltirnak(ByVal data As String) As String
        Return Replace(Replace(data, "'", "''"), vbNewLine, "")
    End Function
    ''' <summary>
    ''' Turns "1.234,5" style text into "1234.5" style: "." group marks are removed first, then ","
    ''' becomes the decimal point. When the result cannot be read as a Double, "0" is returned.
    ''' </summary>
    Public Shared Function rakamvn(ByVal rakam As String) As String
        Dim fiyat As String = "0"
        Try
            fiyat = rakam
        Catch
        End Try
        Try
            fiyat = Replace(fiyat, ".", "")
            fiyat = Replace(fiyat, ",", ".")
        Catch
            fiyat = "0"
        End Try
        Try
            ' The string-to-Double conversion in this test is what throws for non-numeric text,
            ' which sends control to the Catch.
            If Double.IsNaN(fiyat) Or Double.IsInfinity(fiyat) Then
                fiyat = 0
            End If
        Catch
            fiyat = "0"
        End Try
        Return fiyat
    End Function
    ''' <summary>
    ''' Packs a time of day into one integer as hour·2^24 + minute·2^16 + second·256. For example,
    ''' 14:30:15 gives 234881024 + 1966080 + 3840 = 236850944. objectTransferYap writes this as the
    ''' slip TIME, and "0" is returned when the value cannot be read as a time.
    ''' </summary>
    Public Shared Function saathesaplama(ByVal saatdegeri As Object) As String
        Try
            Dim saat As Integer = Hour(saatdegeri)
            Dim dakika As Integer = Minute(saatdegeri)
            Dim saniye As Integer = Second(saatdegeri)

            saat = saat * 16777216
            dakika = dakika * 65536
            saniye = saniye * 256

            Dim sonuc As Integer = saat + dakika + saniye
            Return sonuc
        Catch ex As Exception
            Return "0"
        End Try
    End Function
#End Region

End Class
