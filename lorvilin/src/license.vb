''' <summary>
''' The licence: decodes the server.ini License key, tells its warnings, and keeps the list of
''' revoked licences (CONTROL\REVOKED, encrypted with the master key). The key seed is a
''' placeholder, so a licence that does not decrypt gives the built-in default
''' licence (a 10-user trial).
''' </summary>
Public Class license
    Private envm As EnvironmentConfig
    Private mydebug As New mydebug
    Private _aesCipher As New AesCrypto
    Private oCrypt As New scrypt

    Public sWarning As String = ""
    Public bTrial As Boolean
    Public bSAAS As Boolean

    ''' <summary>
    ''' Licences known to be revoked and the number of revocation checks that failed in a row.
    ''' </summary>
    Public Class RevokedLicences
        Public Licences As New List(Of String)
        Public FailedCheckCount As Integer
    End Class

    Public Sub New(ByRef envm As EnvironmentConfig)
        Me.envm = envm
    End Sub

    ''' <summary>
    ''' Returns the decrypted licence only when it has D at 0, P at 5, T at 8 and ends with END;
    ''' anything else yields the default licence D0100P00T1U10CunknownI0Z0END.
    ''' </summary>
    Public Function getlicinfo(ByVal sLicense As String, ByVal sDomainNumber As String) As String
        On Error GoTo vbErrorHandler
        Dim key As New secure
        Dim sKey As String = key.getkey("LICENSE_KEY_SEED_PLACEHOLDER")
        Dim sDecrypted As String = _aesCipher.DecryptASCII7(sLicense, sKey)
        mydebug.message("a", "GetLicInfo.Decrypted License=" & sDecrypted, "")
        If Len(sDecrypted) > 8 AndAlso sDecrypted.Substring(0, 1) = "D" AndAlso sDecrypted.Substring(5, 1) = "P" AndAlso sDecrypted.Substring(8, 1) = "T" AndAlso sDecrypted.EndsWith("END") Then
            getlicinfo = sDecrypted
        Else
            getlicinfo = "D0100P00T1U10CunknownI0Z0END"
        End If
        bTrial = (getlicinfo.Substring(9, 1) = "1")
        Exit Function
vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "GetLicInfo.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' The warning shown for a licence: "LICENCE HAS BEEN REVOKED" when the key stands in the
    ''' revoked list, "LICENSE CONTROL DECRYPT FAILED" when CONTROL\STATUS does not decrypt with
    ''' the master key, else "".
    ''' </summary>
    Public Function licwarning(ByVal sLic As String, ByVal sKey As String, ByVal sDomainNumber As String) As String
        sWarning = ""
        bTrial = (Mid(sLic, 10, 1) = "1")
        If AppSettings.sLicense <> "" AndAlso GetRevokedLicences().Licences.Contains(AppSettings.sLicense.ToUpper()) Then
            sWarning = "LICENCE HAS BEEN REVOKED"
        ElseIf IO.File.Exists(AppSettings.sDirData & "\CONTROL\STATUS") Then
            Dim sStatus As String = oCrypt.Decrypt(IO.File.ReadAllText(AppSettings.sDirData & "\CONTROL\STATUS"), sKey)
            If InStr(sStatus, "=") = 0 Then sWarning = "LICENSE CONTROL DECRYPT FAILED"
        End If
        mydebug.message("a", "license.licwarning=" & sWarning, "")
        Return sWarning
    End Function

    ''' <summary>
    ''' False, with the reason in sWarning, when the domain's licence may not be used.
    ''' </summary>
    Public Function checklic(ByVal sKey As String, ByVal sDomainNumber As String) As Boolean
        Return licwarning(getlicinfo(AppSettings.sLicense, sDomainNumber), sKey, sDomainNumber) = ""
    End Function

    ''' <summary>
    ''' The secret the revocation service mixes into its reply hash.
    ''' </summary>
    Public Function getrevocationkey() As String
        Dim key As New secure
        Return key.getkey2("REVOCATION_KEY_SEED_PLACEHOLDER")
    End Function

    Public Function GetRevokedLicences() As RevokedLicences
        Dim rl As New RevokedLicences
        Dim sFile As String = AppSettings.sDirData & "\CONTROL\REVOKED"
        If IO.File.Exists(sFile) Then
            Dim arrLines() As String = Split(oCrypt.Decrypt(IO.File.ReadAllText(sFile), AppSettings.sKey), vbCrLf)
            If IsNumeric(arrLines(0)) Then rl.FailedCheckCount = CInt(arrLines(0))
            For i As Integer = 1 To arrLines.Length - 1
                If arrLines(i) <> "" Then rl.Licences.Add(arrLines(i))
            Next
        End If
        Return rl
    End Function

    Public Sub WriteRevokedLicences(ByVal rl As RevokedLicences)
        Dim sData As String = CStr(rl.FailedCheckCount)
        For Each sLicence As String In rl.Licences
            sData &= vbCrLf & sLicence
        Next
        IO.File.WriteAllText(AppSettings.sDirData & "\CONTROL\REVOKED", oCrypt.Encrypt(sData, AppSettings.sKey))
    End Sub

    ''' <summary>
    ''' Asks the revocation service about the licence in server.ini and stores the answer.
    ''' </summary>
    Friend Function CheckLicencesForRevocation(ByVal service As ILicenceRevocationService, ByVal rl As RevokedLicences, ByVal sDomainNumber As String) As RevokedLicences
        Dim details As New LicenceDetails
        details.Licence = AppSettings.sLicense.ToUpper()
        details.DomainID = sDomainNumber
        details.Version = AppSettings.sVersion
        details.CustomerID = AppSettings.sCustomerName
        details.TextEncoding = AppSettings.sStringEncoding
        rl = service.CheckLicence(details, rl)
        WriteRevokedLicences(rl)
        Return rl
    End Function
End Class
