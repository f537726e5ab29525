' Stand-in for the SafeGuard scripting API (Utimaco.SafeGuard.AdministrationConsole.Scripting) that
' setsophospassword, testlogin and updatelastsync call. Only the members they call.
' It keeps its officers, users, their computers (inventory values such as LastServerContact) and
' certificates in one XML file: %SAFEGUARD_STORE%, else safeguard.xml in the working directory
' (the callers start the tools in InstallDir\sophos):
'   <safeguard><officer name="" password=""/>
'     <user name="" path=""><computer name="" path="" LastServerContact="2026-03-07T09:05:00"/>
'       <certificate id="" subject="" issuer="" serial="" password=""/></user></safeguard>
' Every call answers 0 on success; otherwise non-zero, and GetLastError gives the reason.
Namespace Utimaco.SafeGuard.AdministrationConsole.Scripting

    Friend Module Store
        Friend Doc As XDocument
        Friend Officer As String
        Friend LastError As String = ""

        Friend Function FileName() As String
            Dim s = Environ("SAFEGUARD_STORE")
            Return If(s <> "", s, "safeguard.xml")
        End Function

        Friend Function Fail(sMessage As String) As Integer
            LastError = sMessage
            Return 1
        End Function

        Friend Function Ready() As Boolean
            If Officer Is Nothing Then LastError = "No security officer authenticated"
            Return Officer IsNot Nothing
        End Function

        Friend Function Find(sKind As String, sPath As Object) As XElement
            Return Doc.Descendants(sKind).FirstOrDefault(Function(e) String.Compare(e.@path, CStr(sPath), True) = 0)
        End Function
    End Module

    Public Class Base
        Public Function Initialize() As Integer
            Try
                Doc = XDocument.Load(FileName())
                Return 0
            Catch ex As Exception
                Return Fail("SafeGuard store not available: " & ex.Message)
            End Try
        End Function

        Public Function AuthenticateOfficer(sName As String, sPassword As String, sCertificate As String) As Integer
            If Doc Is Nothing Then Return Fail("Scripting not initialized")
            If Doc.Root.Elements("officer").Any(Function(e) e.@name = sName AndAlso e.@password = sPassword) Then
                Officer = sName
                Return 0
            End If
            Officer = Nothing
            Return Fail("Authentication of security officer " & sName & " failed")
        End Function

        Public Function GetLastError(ByRef sError As String) As Integer
            sError = LastError
            Return 0
        End Function

        Public Function CreateDirectoryClassInstance() As Directory
            Return New Directory
        End Function

        Public Function CreateCertificatesClassInstance() As Certificates
            Return New Certificates
        End Function

        Public Function CreateInventoryClassInstance() As Inventory
            Return New Inventory
        End Function

        Public Function CreateUMAClassInstance() As UMA
            Return New UMA
        End Function
    End Class

    Public Class Directory
        Public Function Initialize() As Integer
            Return If(Ready(), 0, 1)
        End Function

        ' Finds a user (type 1) or computer (type 2) by name, below sStartPath when one is given;
        ' iFilter 0 takes either type.
        Public Function GetOneObject(sName As String, sStartPath As String, iFilter As Integer, ByRef oObject As Object, ByRef oType As Object) As Integer
            If Not Ready() Then Return 1
            For Each e In Doc.Descendants().Where(Function(x) x.@name = sName AndAlso x.@path IsNot Nothing)
                Dim iType = If(e.Name = "user", 1, 2)
                If (iFilter = 0 OrElse iFilter = iType) AndAlso (sStartPath = "" OrElse e.@path.EndsWith(sStartPath, StringComparison.OrdinalIgnoreCase)) Then
                    oObject = e.@path
                    oType = iType
                    Return 0
                End If
            Next
            Return Fail("Object " & sName & " not found")
        End Function
    End Class

    Public Class Inventory
        Public Function Initialize() As Integer
            Return If(Ready(), 0, 1)
        End Function

        Public Function GetComputerInventory(oMachine As Object, sProperty As String, ByRef oValue As Object, ByRef sText As String) As Integer
            If Not Ready() Then Return 1
            Dim e = Find("computer", oMachine)
            If e Is Nothing OrElse e.Attribute(sProperty) Is Nothing Then Return Fail("No inventory " & sProperty & " for " & CStr(oMachine))
            sText = e.Attribute(sProperty).Value
            oValue = If(IsDate(sText), CObj(Date.Parse(sText, Globalization.CultureInfo.InvariantCulture)), sText)
            Return 0
        End Function
    End Class

    ' User-machine assignments: the computers under a user.
    Public Class UMA
        Private machines As New List(Of String)

        Public Function Initialize() As Integer
            Return If(Ready(), 0, 1)
        End Function

        Public Function GetUMAOfUserInitialize(sUser As Object, ByRef iCount As Object) As Integer
            If Not Ready() Then Return 1
            Dim e = Find("user", sUser)
            If e Is Nothing Then Return Fail("User " & CStr(sUser) & " not found")
            machines = e.Elements("computer").Select(Function(c) c.@path).ToList()
            iCount = machines.Count
            Return 0
        End Function

        Public Function GetUMAOfUserByIndex(iIndex As Integer, ByRef oMachine As Object) As Integer
            If iIndex < 0 OrElse iIndex >= machines.Count Then Return Fail("Index " & iIndex & " out of range")
            oMachine = machines(iIndex)
            Return 0
        End Function

        Public Function GetUMAOfUserFinalize() As Integer
            machines.Clear()
            Return 0
        End Function
    End Class

    Public Class Certificates
        Private certs As New List(Of String)

        Public Function Initialize() As Integer
            Return If(Ready(), 0, 1)
        End Function

        Private Function Cert(sId As String) As XElement
            Return Doc.Descendants("certificate").FirstOrDefault(Function(e) e.@id = sId AndAlso sId <> "")
        End Function

        Public Function GetCertOfUserInitialize(sUser As String, ByRef iCount As Integer) As Integer
            If Not Ready() Then Return 1
            Dim e = Find("user", sUser)
            If e Is Nothing Then Return Fail("User " & sUser & " not found")
            certs = e.Elements("certificate").Select(Function(c) c.@id).ToList()
            iCount = certs.Count
            Return 0
        End Function

        Public Function GetCertOfUserByIndex(iIndex As Integer, ByRef sCert As String) As Integer
            If iIndex < 0 OrElse iIndex >= certs.Count Then Return Fail("Index " & iIndex & " out of range")
            sCert = certs(iIndex)
            Return 0
        End Function

        Public Function GetCertInfo(sCert As String, ByRef sSubject As String, ByRef sIssuer As String, ByRef sSerial As String, ByRef sState As String, ByRef sKeys As String) As Integer
            Dim e = Cert(sCert)
            If e Is Nothing Then Return Fail("Certificate " & sCert & " not found")
            sSubject = e.@subject : sIssuer = e.@issuer : sSerial = e.@serial
            sState = If(e.Parent.Name = "user", "assigned", "detached")
            sKeys = "1"
            Return 0
        End Function

        Public Function GetCertOfUserFinalize() As Integer
            certs.Clear()
            Return 0
        End Function

        Public Function DetachCertFromUser(sUser As String, sCert As String) As Integer
            Dim e = Cert(sCert)
            If e Is Nothing OrElse e.Parent Is Nothing OrElse String.Compare(e.Parent.@path, sUser, True) <> 0 Then Return Fail("Certificate " & sCert & " is not assigned to " & sUser)
            e.Remove()
            Doc.Root.Add(e)
            Doc.Save(FileName())
            Return 0
        End Function

        Public Function DeleteCertFromDB(sCert As String) As Integer
            Dim e = Cert(sCert)
            If e Is Nothing Then Return Fail("Certificate " & sCert & " not found")
            e.Remove()
            Doc.Save(FileName())
            Return 0
        End Function

        Public Function CreateAndAssignCertForUser(sUser As String, sPassword As String) As Integer
            If Not Ready() Then Return 1
            Dim e = Find("user", sUser)
            If e Is Nothing Then Return Fail("User " & sUser & " not found")
            Dim iSerial = Doc.Descendants("certificate").Select(Function(c) Val(c.@serial)).DefaultIfEmpty(0).Max() + 1
            e.Add(New XElement("certificate", New XAttribute("id", Guid.NewGuid().ToString()), New XAttribute("subject", "CN=" & e.@name),
                New XAttribute("issuer", "CN=" & Officer), New XAttribute("serial", iSerial), New XAttribute("password", sPassword)))
            Doc.Save(FileName())
            Return 0
        End Function
    End Class
End Namespace
