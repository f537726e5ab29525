' Checks an incoming login request and works out which configured directory domain, by number, the
' user belongs to, driving the shared seldap object to select and query domains. Initialize
' resolves sDefaultDomainNumber by matching sDefaultDomain against the comma-separated
' "number=name" list in AppEnvironment.sLdapMultiDomain, points seldap at that domain, sets the
' ini path and SMS template folder, and rejects bad user IDs or passcodes by setting sStatus to
' "OK,DENIED". getusersdomain picks a domain number from a domain written into the user ID, from a
' count search across the configured domains, or from a default, and fills sUserData when it loads
' a user record. State passes between the methods and the caller through the class fields, many of
' which the caller sets before either method runs. Both methods trap runtime errors, write them to
' the debug log and carry on with the next statement.
Partial Friend Class Authenticator
    Dim mydebug As New mydebug
    Dim log As New AuditLog
    Dim _cipher As New AesCipher
    Dim oCrypt As New scrypt
    Friend seldap As New seldap
    Dim inifile As New inifile
    Dim _yubikeyClient As New YubiKeyAuthenticator
    Private license As license

    Friend sInstallDir As String            'SENT TO SERVICE FROM NFC
    Friend sPinSource As String             'SENT TO SERVICE FROM NFC
    Friend sUserID As String                'SENT TO SERVICE FROM NFC & WEB
    Friend sPasscode As String              'SENT TO SERVICE FROM NFC & WEB
    Friend bDebug As Boolean                'SENT TO SERVICE FROM NFC
    Friend log_CallingProcess As String     'SENT TO SERVICE FROM NFC
    Friend sDirInstall As String            'SENT TO SERVICE FROM NFC
    Friend lSessionID As Long               'SENT TO SERVICE FROM WEB
    Friend bPinMustBeBlank As Boolean       'SENT TO SERVICE FROM NFC & WEB
    Friend bCalledByEnrol As Boolean = False        'SENT TO SERVICE FROM WEB
    Friend bCalledBySecurPassword As Boolean = False 'SENT TO SERVICE FROM WEB
    Friend bHelpDeskEnrol As Boolean                'SENT TO SERVICE FROM WEB ONLY
    Friend bMobileNumberEnrol As Boolean      'SENT TO SERVICE FROM WEB ONLY
    Friend bSoftTokenEnrol As Boolean         'SENT TO SERVICE FROM WEB ONLY
    Friend bVoiceCallEnrol As Boolean         'SENT TO SERVICE FROM WEB ONLY??
    Friend bPinBlank As Boolean
    ''' <summary>
    ''' Set by getusersdomain. It is not cleared when that method starts, so a value left from an
    ''' earlier call survives its final default-number fallback.
    ''' </summary>
    Friend sDomainNumber As String
    Friend sLdapPasscodes As String
    Friend bOfflineLaptop As Boolean
    Friend sDefaultDomain As String
    Friend bRealTimePostChallenge As Boolean
    Friend sLdapType As String
    ''' <summary>
    ''' When True, getusersdomain skips all user ID parsing and domain searching and goes straight
    ''' to the default-number fallback.
    ''' </summary>
    Friend bOnlyAllowThisDomain As Boolean = False
    Friend sTheseDomainsOnly As String
    Friend sSessionKey As String
    Friend sCustomer As String
    Friend sReplyMessage As String
    Friend sPassState As String
    Friend bUseTwoStepAuthentication As Boolean
    Friend bHideEntryBox As Boolean
    ''' <summary>
    ''' Rebuilt by Initialize each time it runs and falls back to "1" when sDefaultDomain names no
    ''' configured domain.
    ''' </summary>
    Friend sDefaultDomainNumber As String = ""
    Friend bPushTimedOut As Boolean
    Friend bytRadiusAttOther(0) As Byte
    Friend sCustomMessage As String = ""

    ''' <summary>
    ''' Filled from seldap.getldapuser once getusersdomain settles on a domain, either by a
    ''' primary-domain match or by a successful search.
    ''' </summary>
    Private sUserData As String
    Private iPinLength As Short
    Private sMobile As String
    Private sLdapserver As String
    Private sSMSTemplateDir As String
    Private sDecryptedUserData As String
    Private bTryNextServer As Boolean
    Private bPasscode1Used As Boolean
    Private bIceEnabled As Boolean
    Private bUpgrade As Boolean
    Private bPinEnrol As Boolean
    Private bHelpdesk_Enrol As Boolean
    Private bOneTimePasscodeMode As Boolean = False
    Private sMultiPasscode1 As String
    Private sMultiPasscode2 As String
    Private sMultiPasscode3 As String
    Private iFailedAuth As Integer
    Private sNewSessionKey As String
    Private bSimpleSMS As Boolean
    Private bNextTokenRequied As Boolean
    Private bDoingEnrol As Boolean


    Enum eAuthMode
        Authentication
        Enrol
    End Enum
    Private Mode As eMode
    Private bPasswordWarning As Boolean
    Private bYubikeyOK As Boolean = False
    Private sStatus As String = ""
    ''' <summary>
    ''' Keeps the supplied environment config and builds the license, softtoken and secommon helpers
    ''' from that same config object.
    ''' </summary>
    Public Sub New(ByRef envm As EnvironmentConfig)
        Me.envm = envm
        Me.license = New license(envm)
        Me.softtoken = New softtoken(envm)
        Me.secommon = New secommon(envm)
    End Sub


    ''' <summary>
    ''' Returns a domain number as a string, or a string starting with "ERROR" when the user ID
    ''' names a domain that is not configured and unknown domains may not fall back to the default.
    ''' The parameters share names with the sUserID and sDefaultDomainNumber fields and hide them,
    ''' so rewrites of sUserID here change only the local copy; seldap.sUserID is what carries the
    ''' stripped value onward.
    ''' </summary>
    Friend Function getusersdomain(ByVal sUserID As String, ByVal sDefaultDomainNumber As String) As String
        ' Any runtime error jumps to PROC_ERR, which logs it and resumes at the next statement, so
        ' the method keeps going with whatever values were already set.
        On Error GoTo PROC_ERR

        mydebug.message("a", "auth.getusersdomain.sDefaultDomainNumber=" & sDefaultDomainNumber & "", "")
        mydebug.message("a", "auth.getusersdomain.Checking For Multi-Domains", "")
        Dim aUserIDSplit() As String
        Dim sMatch As String
        Dim bUnKnownDomain As Boolean = False
        Dim sDomainName As String = ""
        Dim bDontCheckDefaultDomain As Boolean = False
        If bOnlyAllowThisDomain = False Then
            If AppEnvironment.sLdapMultiDomain <> "" Then 'multidomains are setup
                ' The setting holds entries such as "1=CORP,2=LabAD". Without a comma, the whole
                ' value becomes the single entry.
                If InStr(AppEnvironment.sLdapMultiDomain, ",") > 0 Then
                    aUserIDSplit = Split(AppEnvironment.sLdapMultiDomain, ",")
                Else
                    ReDim aUserIDSplit(0)
                    aUserIDSplit(0) = AppEnvironment.sLdapMultiDomain
                End If
                ' With userPrincipalName lookups or multi-domain disabled, the default number is
                ' taken outright and no parsing is done. sDomainName stays empty, so the
                ' all-domain search below still runs when sDefaultDomain is "Search".
                If seldap.sLdapUserIDAttribute = "userprincipalname" OrElse AppEnvironment.bDisableMultiDomain = True Then

                    mydebug.message("a", "auth.getusersdomain.using default domain as DisableMultiDomain= True or sLdapUserIDAttribute is set to userPrincipalName", "")
                    'work out userid
                    'which of the multidomains applies
                    'the format is number=netbios like 2=LabAD
                    'the userid entered can be in the format of user@domain or domain\user
                    'domain is not entered ie not in @domain or \domain format, use the default domain.
                    sDomainNumber = sDefaultDomainNumber
                Else
                    If InStr(sUserID, "@") > 0 Then
                        'If its in @domain format
                        sDomainName = Mid(sUserID, InStr(sUserID, "@") + 1)
                        mydebug.message("a", "auth.getusersdomain.domain name after @=" & sDomainName & "", "")
                    ElseIf (InStr(AppEnvironment.sConfigs, "LdapType=AD") > 0 OrElse InStr(AppEnvironment.sConfigs, "LdapType=OpenLDAP") > 0) AndAlso InStr(sUserID, "\") > 0 Then
                        'or \domain format
                        sDomainName = Left(sUserID, InStr(sUserID, "\") - 1)
                        mydebug.message("a", "auth.getusersdomain.domain name before \=" & sDomainName & "", "")
                        sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                        mydebug.message("a", "auth.getusersdomain.UserID updated to " & sUserID & "", "")
                    ElseIf InStr(AppEnvironment.sConfigs, "LdapType=eDirectory") > 0 AndAlso InStr(sUserID, ".") > 0 Then
                        sDomainName = Mid(sUserID, InStr(sUserID, ".") + 1)
                        mydebug.message("a", "auth.getusersdomain.domain name after .=" & sDomainName & "", "")
                    Else
                        bDontCheckDefaultDomain = True
                    End If
                    mydebug.message("a", "auth.getusersdomain.sDomain=" & sDomainName & "", "")
                    If sDomainName <> "" Then
                        ' Matches the primary domain by either its full name or its NetBIOS name,
                        ' ignoring case. It then loads the user record and returns "1" at once,
                        ' skipping the fallback and the closing debug message.
                        If sDomainName.ToLower = AppEnvironment.sLdapPrimaryDomain.ToLower Or sDomainName.ToLower = AppEnvironment.sLdapPrimaryNetBios.ToLower Then
                            'If  its the first domain
                            mydebug.message("a", "auth.getusersdomain.primary domain matched", "")
                            sDomainNumber = "1"
                            seldap.sDomainNumber = sDomainNumber
                            mydebug.message("a", "auth.getusersdomain.domain number=" & sDomainNumber & "", "")

                            seldap.remoteldap("1")
                            sLdapType = seldap.sLdapType
                            If sLdapType = "OpenLDAP" Then
                                ' Removes any "domain\" prefix still left in the user ID, for
                                ' example one that came in with the "@" form.
                                If InStr(sUserID, "\") > 0 Then
                                    sUserID = Mid(sUserID, InStr(sUserID, "\") + 1)
                                    mydebug.message("a", "auth.getusersdomain.UserID updated to " & sUserID & "", "")
                                End If
                            End If
                            seldap.sUserID = sUserID
                            sUserData = seldap.getldapuser()
                            Return sDomainNumber 'exit
                        End If
                    End If
                    If sDomainName <> "" Then
                        'loop though the multidomains
                        'and work out which domainnumber to use

                        'If its not matched to the primary domain above
                        'loop though the other domains to find a match of netbios against user id entered
                        'if matched, set the domain number accordingly
                        Dim bDomainMatched As Boolean = False
                        For Each sMatch In aUserIDSplit
                            If sMatch <> "" Then
                                mydebug.message("a", "auth.getusersdomain.checking if " & sDomainName & " matches the right hand side of " & sMatch, "")
                                ' Compares the name after "=" case-insensitively and takes the
                                ' text before "=" as the number, so "3=LabAD" matched by "labad"
                                ' gives "3". Unlike the primary-domain branch, no user record is
                                ' fetched here. seldap is only switched when the number is not
                                ' "1".
                                If sDomainName.ToLower = Mid(sMatch, InStr(sMatch, "=") + 1).ToLower Then
                                    mydebug.message("a", "auth.getusersdomain.remote domain found", "")
                                    sDomainNumber = Left(sMatch, InStr(sMatch, "=") - 1).ToLower
                                    mydebug.message("a", "auth.getusersdomain.Domain Number=" & sDomainNumber & "", "")
                                    seldap.sDomainNumber = sDomainNumber
                                    If sDomainNumber <> "1" Then
                                        seldap.remoteldap(sDomainNumber)
                                        sLdapType = seldap.sLdapType
                                    End If
                                    seldap.sUserID = sUserID
                                    bDomainMatched = True
                                    Exit For
                                End If
                            End If
                        Next
                        If bDomainMatched = False Then
                            'if there is no match to a domain name, the domain is not one of the configured domains
                            If AppEnvironment.bUnknownDomainSetToDefaultDomain = False AndAlso bDontCheckDefaultDomain = False Then
                                mydebug.message("a", "auth.getusersdomain.no configured domain found in userid and bUnknownDomainSetToDefaultDomain = False, Exitting", "")
                                'return error
                                Return "ERROR no configured domain found in userid's domain space and UnknownDomainSetToDefaultDomain = False"
                            End If
                        End If
                    End If
                End If
                'a domain given in the userid needs no multi-domain search
                If sDomainName = "" Then
                    ' Search mode counts matching users, first in domain 1 and then in each
                    ' configured entry in list order. A domain is accepted only when the count is
                    ' exactly "1", so zero or several matches move on to the next domain.
                    If sDefaultDomain = "Search" Then
                        'if the Multi-Domain search is turned on
                        'try the first domain, then
                        'loop though all the other domains to find the user
                        'once the user is found, exit
                        mydebug.message("a", "auth.getusersdomain.searching all domains for userID " & sUserID, "")
                        Dim sSearchDomainName As String
                        Dim sSearchDomainNumber As String = ""
                        ' sTheseDomainsOnly is a comma-separated list matched by whole names.
                        If sTheseDomainsOnly = "" Or InStr("," & sTheseDomainsOnly & ",", "," & seldap.getdomainname(CStr(1)) & ",") > 0 Then
                            seldap.sUserID = sUserID
                            seldap.remoteldap("1")
                            sLdapType = seldap.sLdapType
                            seldap.sFilter = seldap.getuserquery()
                            ' Runs a count-only search with the filter built for this domain and
                            ' reads the result from sUserCount. The full record is fetched only
                            ' after a single match.
                            seldap.bCountOnly = True
                            seldap.searchldapuser()
                            If seldap.sUserCount = "1" Then
                                mydebug.message("a", "auth.getusersdomain.user found In first domain", "")
                                sDomainNumber = CStr(1)
                                mydebug.message("a", "auth.getusersdomain.Domain Number=" & sDomainNumber, "")
                                sUserData = seldap.getldapuser()
                                sUserID = sUserID & "@" & seldap.getdomainname(seldap.sDomainNumber)
                                ' Jumps past the default-number fallback so the domain just found
                                ' is returned.
                                GoTo skiptryfirstdomain
                            End If
                            mydebug.message("a", "auth.getusersdomain.user doesn't exist in first domain", "")
                        End If
                        mydebug.message("a", "auth.getusersdomain.try other domains", "")
                        Dim sCheckedDomainNumber As String = ""
                        For Each sMatch In aUserIDSplit
                            If sMatch <> "" Then
                                mydebug.message("a", "auth.getusersdomain.checking domain " & sMatch, "")
                                sSearchDomainName = Mid(sMatch, InStr(sMatch, "=") + 1)
                                sSearchDomainNumber = Left(sMatch, InStr(sMatch, "=") - 1)
                                If sCheckedDomainNumber = sSearchDomainNumber Then
                                    mydebug.message("a", "auth.getusersdomain.skipping domain " & sMatch & " already checked", "")
                                Else
                                    ' Each allowed candidate gets the same switch-and-count
                                    ' sequence as domain 1. The first domain with exactly one
                                    ' match wins and later entries are not tried.
                                    If sTheseDomainsOnly = "" Or InStr("," & sTheseDomainsOnly & ",", "," & sSearchDomainName & ",") > 0 Then
                                        mydebug.message("a", "auth.getusersdomain.checking to see if user exists in " & sSearchDomainName, "")
                                        seldap.remoteldap(sSearchDomainNumber)
                                        sLdapType = seldap.sLdapType
                                        seldap.sFilter = seldap.getuserquery()
                                        seldap.bCountOnly = True
                                        seldap.searchldapuser()
                                        If seldap.sUserCount = "1" Then
                                            mydebug.message("a", "auth.getusersdomain.user found in this remote domain", "")
                                            sDomainNumber = sSearchDomainNumber
                                            mydebug.message("a", "auth.getusersdomain.Domain Number=" & sDomainNumber, "")
                                            sUserData = seldap.getldapuser()
                                            mydebug.message("a", "auth.getusersdomain.userdata=" & sUserData, "")
                                            sUserID = sUserID & "@" & seldap.getdomainname(seldap.sDomainNumber)
                                            GoTo skiptryfirstdomain
                                        End If
                                    Else
                                        mydebug.message("a", "auth.getusersdomain.skipping domain " & sMatch & " as its not in TheseDomainsOnly list", "")
                                    End If
                                End If
                            End If
                        Next
                    Else
                        mydebug.message("a", "auth.getusersdomain.search option is not set, skipping userid multi-domain search", "")
                    End If
                End If
            Else
                'No Multi-Domains configured
                mydebug.message("a", "auth.getusersdomain.No Multi-Domains setup", "")
            End If
        Else
            mydebug.message("a", "auth.getusersdomain.OnlyAllowThisDomain is set to True, using DefaultDomain " & sDefaultDomain & "", "")
        End If

        'even if no multidomains are setup, or the user is not found, 
        'this is the default domainnumber if undefined at this point

        If sDomainNumber = "" Then
            If sDefaultDomainNumber <> "" Then
                sDomainNumber = sDefaultDomainNumber
            Else
                sDomainNumber = "1"
            End If
        End If
    skiptryfirstdomain:
        mydebug.message("a", "auth.getusersdomain.returning " & sDomainNumber & "", "")
        Return sDomainNumber
' Reached only through On Error. Resume Next continues right after the failing statement, so a
' failed directory call can still lead to a returned number.
PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.getusersdomain.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Returns True when the request passes every check. On a rejection it returns False with
    ''' sStatus "OK,DENIED", and for most rejections it clears the offending user ID or passcode.
    ''' </summary>
    Friend Function Initialize() As Boolean
        On Error GoTo PROC_ERR
        bHideEntryBox = False
        If sInstallDir = "" Then
            ' With no install folder supplied, the parent of the working folder is used as a
            ' relative path.
            sInstallDir = "..\"
        End If
        sReplyMessage = envm.sRealTimeChallenge
        Dim i As Char
        Dim aSplitDomain() As String
        Dim sDomain As String
        seldap.sInstallDir = sInstallDir


        seldap.sUserID = sUserID
        ' Reset before the lookup so a number from an earlier request cannot carry over.
        sDefaultDomainNumber = ""
        'work out domain number from netbios name
        aSplitDomain = Split(AppEnvironment.sLdapMultiDomain, ",")
        For Each sDomain In aSplitDomain
            If sDomain <> "" Then
                ' Exact, case-sensitive comparison with the name after "=". With "1=CORP,2=LabAD"
                ' and sDefaultDomain "LabAD" the number becomes "2", while "labad" falls back to
                ' "1".
                If sDefaultDomain = Mid(sDomain, InStr(sDomain, "=") + 1) Then
                    sDefaultDomainNumber = Left(sDomain, InStr(sDomain, "=") - 1)
                    Exit For
                End If
            End If
        Next
        If sDefaultDomainNumber = "" Then
            sDefaultDomainNumber = "1"
        End If
        mydebug.message("a", "auth.init.Default Domain Number=" & sDefaultDomainNumber & "", "")

        ' seldap is switched to the default domain before the user ID is checked, so this happens
        ' even for requests that are then denied.
        seldap.remoteldap(sDefaultDomainNumber)
        sLdapType = seldap.sLdapType
        ' sDirInstall is joined directly to "server.ini", so it needs a trailing path separator.
        If sDirInstall = "" Then
            inifile.sInifile = "..\server.ini"
        Else
            inifile.sInifile = sDirInstall & "server.ini"
        End If

        sSMSTemplateDir = AppEnvironment.sDirData & "\SMSTEMPLATE\"

        ' An empty user ID is denied without an audit log entry. The length and character checks
        ' below do write one.
        If sUserID = "" Then
            mydebug.message("a", "auth.init.No UserID Entered, sending Error", "")
            sStatus = "OK,DENIED"
            Return False
        Else
            mydebug.message("a", "auth.init.Entered UserID=" & sUserID, "")
        End If
        ' The length check runs on the user ID as entered, before any left trim, so 51 or more
        ' characters are refused.
        If sUserID.Length > 50 Then
            mydebug.message("a", "auth.init.userID too long, max is 50", "")
            log.Add(AuditLog.MessageType.AccessDeniad, "", "UserID is too long maximum is 50 ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
            sUserID = ""
            sStatus = "OK,DENIED"
            Return False
        End If
        ' Walks the configured string one character at a time. Any occurrence of any of those
        ' characters denies the request, and an empty setting checks nothing.
        For Each i In AppEnvironment.sUserIDMustNotInclude
            If InStr(sUserID, i) > 0 Then
                mydebug.message("a", "auth.init.userID must not contain " & i, "")
                log.Add(AuditLog.MessageType.AccessDeniad, "", "UserID must not contain " & i & " ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
                sUserID = ""
                sStatus = "OK,DENIED"
                Return False
            End If
        Next
        Dim sOriginalUserID As String
        sOriginalUserID = sUserID
        ' Keeps only the text before the first occurrence of the trim marker. With a marker of
        ' "@", "user@corp" becomes "user".
        If AppEnvironment.sTrimUserIDLeft <> "" And InStr(sUserID, AppEnvironment.sTrimUserIDLeft) > 0 Then
            sUserID = Left(sUserID, InStr(sUserID, AppEnvironment.sTrimUserIDLeft) - 1)
            mydebug.message("a", "auth.init.UserID trimmed left to " & sUserID & "", "")
        End If

        ' Surrounding spaces are removed first, so a passcode of only spaces counts as empty and
        ' becomes "#".
        sPasscode = sPasscode.Trim
        If sPasscode = "" Then
            mydebug.message("a", "auth.init.No Passcode Entered, setting Passcode to #", "")
            sPasscode = "#"
        Else
            ' Only asterisks of the passcode's length reach the debug log, never the passcode
            ' itself.
            mydebug.message("a", "auth.init.Entered Passcode=", New String("*"c, sPasscode.Length))
        End If

        'if the passcode is too long, it must be an encrypted or code49 string for a static string
        'if so, if its length is below 128, do not return error
        Dim iMaxPasscodeLength As Integer = 32 'LENGTH OF INBOUND PASSCODE MAX IS 32 CHARACTERS

        ' The allowance grows with the suffix. The base is 32, "-nopush" raises it to 39, and
        ' "-nfconly" raises it to 46, adding 14 although the suffix is 8 characters.
        If Right(sPasscode.ToLower, 7) = "-nopush" Then iMaxPasscodeLength += 7
        If Right(sPasscode.ToLower, 8) = "-nfconly" Then iMaxPasscodeLength += 14

        ' When YubiKeys are allowed, passcodes of 44 characters or more get 38 more. A
        ' 44-character passcode then passes against a limit of 70 but is refused against 32
        ' without this setting.
        If sPasscode.Length >= 44 And envm.bAllowYubikey = True Then iMaxPasscodeLength += 38
        If sPasscode.Length > iMaxPasscodeLength Then
            mydebug.message("a", "auth.init.passcode too long, max is 32", "")
            log.Add(AuditLog.MessageType.AccessDeniad, sUserID, "Passcode is too long maximum is 32 ClientIP=" & sRemoteIPAddress & " RemoteID=" & sRemoteID, AuditLog.AlertType.None)
            sPasscode = ""
            sStatus = "OK,DENIED"
            Return False
        End If

        ' Passing these checks does not resolve the user's domain; that is left to getusersdomain.
        Return True
' A runtime error is logged and execution resumes after the failing statement, so a check that
' throws does not deny the request by itself.
PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", "auth.init.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function
End Class
