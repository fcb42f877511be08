' Stand-in for the ERP's objects API (UnityObjects), which is a COM host program that is not here.
' It holds only what the site calls: log in and out, and a material slip that checks and accepts
' the XML it is given. It writes nothing to any database.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Xml.Linq

Public Enum DataObjectType
    doMaterialSlip = 25
End Enum

Public Class UnityApplication
    Private lastError As String = ""

    Public Property Connected As Boolean

    Public Function Login(ByVal user As String, ByVal password As String, ByVal firm As Integer, ByVal period As Integer) As Boolean
        If String.IsNullOrEmpty(user) Then
            lastError = "User name is empty."
            Connected = False
        Else
            lastError = ""
            Connected = True
        End If
        Return Connected
    End Function

    Public Function GetLastErrorString() As String
        Return lastError
    End Function

    Public Sub CompanyLogout()
    End Sub

    Public Sub UserLogout()
        Connected = False
    End Sub

    Public Sub Disconnect()
        Connected = False
    End Sub

    Public Function NewDataObject(ByVal type As DataObjectType) As Data
        If Not Connected Then Throw New InvalidOperationException("Not logged in.")
        Return New Data()
    End Function
End Class

Public Class ValidateError
    Public Property ID As Integer
    Public Property [Error] As String
End Class

Public Class Data
    Private document As XDocument
    Private rootName As String = ""

    Public Property ErrorCode As Integer
    Public Property ErrorDesc As String = ""
    Public Property DBErrorDesc As String = ""
    Public ReadOnly Property ValidateErrors As New List(Of ValidateError)

    ''' <summary>Parses the XML; malformed XML throws.</summary>
    Public Sub ImportFromXmlStr(ByVal name As String, ByVal xml As String)
        rootName = name
        document = XDocument.Parse(xml)
    End Sub

    ''' <summary>True when the root holds a SLIP with a TRANSACTION that has ITEM_CODE and QUANTITY.</summary>
    Public Function Post() As Boolean
        ValidateErrors.Clear()
        If document Is Nothing OrElse document.Root.Name.LocalName <> rootName Then
            ValidateErrors.Add(New ValidateError With {.ID = 1, .Error = "Root " & rootName & " is missing."})
            Return False
        End If
        Dim slips = document.Root.Elements("SLIP").ToList()
        If slips.Count = 0 Then
            ValidateErrors.Add(New ValidateError With {.ID = 2, .Error = "No SLIP."})
            Return False
        End If
        For Each slip In slips
            Dim lines = slip.Descendants("TRANSACTION").Where(Function(t) t.Element("ITEM_CODE") IsNot Nothing AndAlso t.Element("QUANTITY") IsNot Nothing)
            If Not lines.Any() Then
                ValidateErrors.Add(New ValidateError With {.ID = 3, .Error = "SLIP has no TRANSACTION with ITEM_CODE and QUANTITY."})
            End If
        Next
        Return ValidateErrors.Count = 0
    End Function
End Class
