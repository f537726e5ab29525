Module Module1
    ' Enrolment CGI: the soft-token phone app's requests (OneswipeOnline= / OneswipeNfc=) go to OneswipeHandler.

    Friend sUserID As String = ""
    Friend _userDn As String = ""
    Friend sDomainNumber As String = "1"
    Friend envm As New DomainConfig
    Friend seldap As New seldap

    Sub Main()
        OneswipeHandler.mydebug = New mydebug
        OneswipeHandler.env = New AppEnvironment
        OneswipeHandler.log = New AuditLog

        mydebug.sDebugFile = "enrol.txt"
        env.getconfig(AppEnvironment.DebugType.Debug_enrol, "", False)
        mydebug.bDebug = env.bDebug
        envm.getconfig("1")
        log.CallingProcess = "enrol"

        OneswipeHandler.secommon = New secommon(envm)
        OneswipeHandler.auth = New Authenticator(envm)
        OneswipeHandler.admin = New lorvilin.admin
        admin.bDebug = env.bDebug
        admin.sDebugFile = "enrol.txt"
        admin.sInstallDir = "..\"
        seldap.remoteldap("1")

        Dim sQueryString As String = Environ("QUERY_STRING")
        If sQueryString.StartsWith(OneswipeHandler.QueryStringPrefixOneswipeOnline) Or sQueryString.StartsWith(OneswipeHandler.QueryStringPrefixOneswipeNFC) Then
            OneswipeHandler.HandleRequest(sQueryString)
        End If
    End Sub

    ''' <summary>
    ''' Stores the soft token the phone app enrolled for sUserID (_userDn): the seed in the URL, completed
    ''' and checked by the app's check code (enrolcode), becomes the user's soft-token record.
    ''' </summary>
    Friend Function setinfo_softtoken(sSoftTokenURL As String, sCheckCode As String, bCalledByEnrol As Boolean) As String
        Dim softtoken As New softtoken(envm)
        softtoken.bytSeed = New secommon(envm).Base32Decode(softtoken.GetSeedFromSoftTokenURL(sSoftTokenURL))
        softtoken.b60seconds = InStr(sSoftTokenURL, "period=60") > 0

        Dim sResult As String = softtoken.enrolcode(sCheckCode)
        mydebug.message("a", "setinfo_softtoken.enrolcode returned " & sResult)
        If sResult <> "OK,Accepted" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Soft Token Enrolment Failed " & sResult, AuditLog.AlertType.None)
            Return sResult
        End If

        admin.sDomainNumber = sDomainNumber
        admin.listuser(_userDn)
        admin.bCalledByEnrol = bCalledByEnrol
        admin.Mode = lorvilin.admin.eMode.SOFTTOKEN
        admin.sSoftTokenEnrolURL = sSoftTokenURL
        admin.sPasscodeUpdate = softtoken.sPasscodes
        sResult = admin.edituser()
        mydebug.message("a", "setinfo_softtoken.edituser returned " & sResult)
        If sResult.StartsWith("OK") Then
            log.Add(AuditLog.MessageType.Information, sUserID, "Soft Token Enrolled", AuditLog.AlertType.None)
        End If
        Return sResult
    End Function

    ''' <summary>Slots of the user's second directory attribute (sLdapAttribute2), as admin auth.vb PushInit writes them.</summary>
    Enum Register
        ComOSBInformation = 11
        ComOSBChallengeResponse = 12
        ComEnterpriseServerInformation = 15
        ComEnrolmentSeed = 18 ' the first slot no other code uses
    End Enum

End Module
