' Keeps the ICE and ordinary access-user licence counts and per-domain quotas, and adds URL encode
' and decode helpers that use the configured text encoding. iceusercount and noniceusercount each
' take a signed delta. Each first checks and saves the local admin quota record, then reads the
' admin control string, splices a new six-digit count into it and checks the count against limits
' parsed from the licence. The result is encrypted and written back through the admin user's LDAP
' entry. On the success path both restore the seldap domain and sDN they change, and both return
' "OK" or a message starting "ERROR".
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class admin


    ''' <summary>
    ''' MobileNumber and SMS are aliases of MOBILE, so all three compare equal and a stored 0 can be
    ''' written with any of them.
    ''' </summary>
    Public Enum eSendMode
        MOBILE = 0
        EMAIL = 1
        BOTH = 2
        'names the portal and helpdesk use
        MobileNumber = 0
        SMS = 0
    End Enum


    ''' <summary>
    ''' eDisabled and eEnabled repeat DISABLED and ENABLED; ICE is the only extra state.
    ''' </summary>
    Public Enum eEnabled
        DISABLED = 0
        ENABLED = 1
        ICE = 2
        eDisabled = 0
        eEnabled = 1
    End Enum


    ''' <summary>
    ''' Several names share a value: dayCodes with DAYCODE; TMPPW, TempPass and TmpCode with
    ''' TemporaryPassword; YUBIKEY and YubikeyOnly with NONE at 8. A comparison against any of these
    ''' names is true for all of its aliases.
    ''' </summary>
    Public Enum eMode
        ONETIME = 0
        THREECODES = 1
        DAYCODE = 2
        TemporaryPassword = 3
        STATICPW = 4
        REALTIME = 5
        SOFTTOKEN = 6
        VOICECALL = 7
        NONE = 8
        dayCodes = 2
        TMPPW = 3
        TempPass = 3
        TmpCode = 3
        YUBIKEY = 8
        YubikeyOnly = 8
    End Enum


    ''' <summary>
    ''' The mixed-case names alias the upper-case levels; UNCHANGED (4) has no alias, and LOG,
    ''' Logging and LogAdmin are all 5.
    ''' </summary>
    Public Enum eAdmin
        NONE = 0
        HELPDESK = 1
        CONFIG = 2
        FULL = 3
        UNCHANGED = 4
        LOG = 5
        NonAdmin = 0
        HelpDeskAdmin = 1
        ConfigAdmin = 2
        AllAdmin = 3
        Logging = 5
        LogAdmin = 5
    End Enum

    ''' <summary>
    ''' The user's distinguished name, as the portal and deploy call DistinguishedName.
    ''' </summary>
    Public Property sDN As String
        Get
            ' The property holds no value of its own; reads and writes go straight through to
            ' DistinguishedName.
            Return DistinguishedName
        End Get
        Set(value As String)
            DistinguishedName = value
        End Set
    End Property

#Region "quota"

    ''' <summary>
    ''' Adds a signed delta to the ICE user count and returns "OK" or an error text; a negative
    ''' delta releases users, and only positive deltas are checked against the limits.
    ''' </summary>
    Private Function iceusercount(ByVal iNumberToAdd As Long) As String
        ' Any runtime error is logged by the handler below and execution resumes at the next
        ' statement, so a failing step is skipped rather than ending the call.
        On Error GoTo ErrorHandler
        Dim sResult As String

        Dim sResponse As String
        Dim iExistingUsers As Long
        Dim iMaxLic As Long
        Dim i As Integer
        ' Captured before any domain switch so the caller's domain and DN can be put back at the
        ' end.
        Dim sOriginaldomain As String = seldap.sDomainNumber
        Dim sOrigDN As String = seldap.sDN

        Dim bSwitchedDomain As Boolean = False
        Dim oamp As seldap.LocalAdmin0
        Dim sAdminData As String

        If AppSettings.bQuotaEnabled = True Then
            ' A maximum of zero means no per-domain ICE quota, so the local record is left
            ' untouched.
            If envm.sQuotaICEMax = 0 Then
                'do nothing
            Else
                oamp = seldap.GetLocalAdmin0
                oamp.iIceUsers = oamp.iIceUsers + iNumberToAdd
                If iNumberToAdd > 0 Then
                    ' Exceeding the quota returns before SetLocalAdmin0, so the incremented count
                    ' is discarded; a negative or within-quota delta is saved.
                    If envm.sQuotaICEMax < oamp.iIceUsers Then
                        sResult = "ERROR Maximum ICE License Quota Reached For This Domain, Try Increasing it in Config - Licence"
                        iceusercount = sResult
                        Exit Function
                    End If
                End If
                seldap.SetLocalAdmin0(oamp)
            End If
        End If

        Dim sNewAdminControlData As String
        Dim sEncryptedAdminControlData As String
        mydebug.Message("a", "iceusercount.Getting Admin Control Data", "")
        ' The admin control data is read from domain 1, so any other domain switches there first
        ' and bSwitchedDomain records that it must switch back.
        If seldap.sDomainNumber <> "1" Then
            mydebug.Message("a", "iceusercount.switching back to primary domain", "")
            seldap.remoteldap("1")
            bSwitchedDomain = True
        End If


        sAdminData = seldap.GetAdminData
        mydebug.Message("a", "iceusercount.Existing Admin User Data=" & sAdminData, "")
        ' Only data starting with SE is treated as control data; otherwise the count is not
        ' touched but the call still reports OK.
        If Left(sAdminData, 2) = "SE" Then
            'extract the usercount from the control data
            'add sNumberToAdd
            iExistingUsers = CLng(sAdminData.Substring(28, 6))
            mydebug.Message("a", "iceusercount.Existing User Count=" & iExistingUsers & " Number To Add=" & iNumberToAdd, "")

            iExistingUsers = iExistingUsers + iNumberToAdd
            ' Releasing more than the stored count clamps to zero rather than saving a negative
            ' value.
            If iExistingUsers < 0 Then
                iExistingUsers = 0
            End If
            Dim sExistingLicInfo As String = getlicinfo(AppSettings.sLicense)
            Dim sremmerlic As String = Mid(sExistingLicInfo, InStr(sExistingLicInfo, "I") + 1)
            Dim scountries As String = Left(sremmerlic, InStr(sremmerlic, "Z") - 1)
            iMaxLic = CDbl(scountries) * 100
            mydebug.Message("a", "iceusercount.licensed max ICE users=" & iMaxLic, "")
            If iNumberToAdd > 0 Then
                ' A limit of zero means no licence limit, and the limit only blocks additions.
                If iMaxLic < iExistingUsers And iMaxLic > "0" Then
                    'reached limit
                    sResult = "ERROR Licensed ICE User Limit Reached"
                    iceusercount = sResult
                    Exit Function
                End If
            End If


            'save back the user count.
            Dim sSaveCount As String = iExistingUsers
            'pad out to 6 digits
            For i = sSaveCount.Length + 1 To 6
                ' Left-pads with zeros to six characters, e.g. 45 becomes 000045.
                sSaveCount = "0" & sSaveCount
            Next
            mydebug.Message("a", "iceusercount.New User Count=" & sSaveCount, "")
            ' Rebuilds the 45-character record from the first 28 characters, the new count, then
            ' the 11 characters at offsets 34 to 44.
            sNewAdminControlData = sAdminData.Substring(0, 28) & sSaveCount & sAdminData.Substring(34, 11)
            mydebug.Message("a", "iceusercount.Admin Control LDAP data=" & sNewAdminControlData, "")
            sEncryptedAdminControlData = _aesCipher.EncryptASCII7(sNewAdminControlData, seldap.sKey)
            ' Only the first 64 characters of the ciphertext become the value written to LDAP.
            sEncryptedAdminControlData = Left(sEncryptedAdminControlData, 64)
            mydebug.Message("a", "iceusercount.Encryped LDAP data=" & sEncryptedAdminControlData, "")
            ' setldap writes to the entry named by seldap.sDN, so sDN is pointed at the admin user
            ' here and restored to sOrigDN afterwards.
            seldap.sDN = seldap.sLdapAdminUser

            sResponse = seldap.setldap(sEncryptedAdminControlData)

            If Left(sResponse, 3) = "ERR" Then
                sResult = "ERROR, Failed to write to Admin User Control " & sResponse
                mydebug.Message("a", "iceusercount.Failed to write to Admin LDAP User", "")

                Return sResult
            End If
            bAdminDataUpdate = True

        End If
        ' Set whenever the function gets this far, including when the control data did not start
        ' with SE.
        bLicAddedice = True
        If bSwitchedDomain = True Then
            seldap.remoteldap(sOriginaldomain)
        End If
        seldap.sDN = sOrigDN
        sResult = "OK"

        iceusercount = sResult
        Exit Function

ErrorHandler:  ' User-defined error handler.
        If Err.Number <> 0 Then
            mydebug.Message("a", "iceusercount.---------- WARNING ERROR " & Err.Description, "")

            Resume Next
        End If
        Exit Function

    End Function
#End Region

#Region "ice partner"

    ''' <summary>
    ''' Follows the same path as iceusercount for ordinary access users, but reads a different count
    ''' position and licence field and allows a grace margin on larger licences.
    ''' </summary>
    Private Function noniceusercount(ByVal iNumberToAdd As Long) As String
        On Error GoTo ErrorHandler

        Dim sResult As String

        Dim sResponse As String
        Dim iExistingUsers As Long
        Dim i As Integer
        Dim sOriginaldomain As String
        Dim sOrigDN As String
        Dim bSwitchedDomain As Boolean
        Dim sAdminData As String
        Dim sNewAdminControlData As String

        If AppSettings.bQuotaEnabled = True Then
            ' A zero sQuotaMax disables the per-domain check; going over quota returns before the
            ' record is saved.
            If envm.sQuotaMax = 0 Then
                'do nothing
            Else
                Dim oamp As seldap.LocalAdmin0
                oamp = seldap.GetLocalAdmin0
                oamp.iAccessUsers = oamp.iAccessUsers + iNumberToAdd
                If iNumberToAdd > 0 Then
                    If envm.sQuotaMax < oamp.iAccessUsers Then
                        sResult = "ERROR Maximum User License Quota Reached For This Domain, Try Increasing it in Config - Licence"
                        noniceusercount = sResult
                        Exit Function
                    End If
                End If
                seldap.SetLocalAdmin0(oamp)
            End If
        End If

        sOriginaldomain = seldap.sDomainNumber
        sOrigDN = seldap.sDN
        bSwitchedDomain = False
        mydebug.Message("a", "noniceusercount.Getting Admin Control Data", "")
        ' With SaaS enabled the current domain is used as it is, so no switch happens and nothing
        ' is restored later.
        If seldap.sDomainNumber <> "1" Then
            If AppSettings.bSAASEnabled = True Then
            Else
                mydebug.Message("a", "noniceusercount.switching back to primary domain", "")
                seldap.remoteldap("1")
                bSwitchedDomain = True
            End If
        End If

        sAdminData = seldap.GetAdminData
        mydebug.Message("a", "noniceusercount.Existing Admin User Data=" & sAdminData, "")
        If Left(sAdminData, 2) = "SE" Then
            'extract the usercount from the control data
            'add sNumberToAdd
            iExistingUsers = CLng(sAdminData.Substring(39, 6))
            mydebug.Message("a", "noniceusercount.Existing User Count=" & iExistingUsers & " Number To Add=" & iNumberToAdd, "")

            iExistingUsers = iExistingUsers + iNumberToAdd

            'save back the user count.
            Dim sSaveCount As String = iExistingUsers
            'pad out to 6 digits
            For i = sSaveCount.Length + 1 To 6
                sSaveCount = "0" & sSaveCount
            Next
            mydebug.Message("a", "noniceusercount.New User Count=" & sSaveCount, "")
            ' The record is rebuilt from the first 39 characters and the new count only, and this
            ' happens before the limit checks, so the saved count is the value before any grace
            ' adjustment.
            sNewAdminControlData = sAdminData.Substring(0, 39) & sSaveCount
            Dim sExistingLicInfo As String = getlicinfo(AppSettings.sLicense)
            ' The user limit is the licence info from offset 11 up to the first C, e.g. 300C gives
            ' 300; it stays a string and is compared numerically through implicit conversion.
            Dim sremmerlic As String = sExistingLicInfo.Substring(11)
            sremmerlic = Left(sremmerlic, InStr(sremmerlic, "C") - 1)
            mydebug.Message("a", "noniceusercount.licensed max ICE users=" & sremmerlic, "")

            If iNumberToAdd > 0 Then
                ' Licences above 249 users get ten users of grace: passing the limit only sets
                ' sWarning, and an error comes only when the count minus 10 still exceeds it. With
                ' a limit of 300, a count of 305 warns and is saved as 305, while 311 gives 301
                ' and fails.
                If sremmerlic > 249 Then
                    If iExistingUsers > sremmerlic And iNumberToAdd > 0 Then
                        mydebug.Message("a", "noniceusercount.user license limit reached!", "")
                        sWarning = " Licensed Max Users Reached Allowing Extra 10 Users"
                    End If
                    ' This reduction only feeds the comparison below; the record was already built
                    ' with the unreduced count.
                    iExistingUsers = iExistingUsers - 10
                    If iExistingUsers > sremmerlic And iNumberToAdd > 0 Then
                        mydebug.Message("a", "noniceusercount.user license limit reached!", "")
                        sResult = "ERROR Maximum User License Exceeded"
                        noniceusercount = sResult
                        Exit Function
                    End If

                Else
                    ' Smaller licences allow no margin, so one user over the limit fails.
                    If iExistingUsers > sremmerlic And iNumberToAdd > 0 Then
                        mydebug.Message("a", "noniceusercount.user license limit reached!", "")
                        sResult = "ERROR Maximum User License Exceeded"
                        noniceusercount = sResult
                        Exit Function
                    End If
                End If
            End If
        End If
        mydebug.Message("a", "noniceusercount.Admin Control LDAP data=" & sNewAdminControlData, "")

        ' As in iceusercount, the ciphertext is cut to 64 characters and written to the admin
        ' user's entry.
        Dim sEncryptedAdminControlData As String = _aesCipher.EncryptASCII7(sNewAdminControlData, seldap.sKey)
        sEncryptedAdminControlData = Left(sEncryptedAdminControlData, 64)
        mydebug.Message("a", "noniceusercount.Encryped LDAP data=" & sEncryptedAdminControlData, "")
        seldap.sDN = seldap.sLdapAdminUser

        sResponse = seldap.setldap(sEncryptedAdminControlData)

        If Left(sResponse, 3) = "ERR" Then
            sResult = "ERROR, Failed to write to Admin User Control " & sResponse
            mydebug.Message("a", "noniceusercount.Failed to write to Admin LDAP User", "")

            noniceusercount = sResult
            Exit Function
        End If
        bAdminDataUpdate = True
        If bSwitchedDomain = True Then
            seldap.remoteldap(sOriginaldomain)
        End If
        bLicAdded = True
        seldap.sDN = sOrigDN

        sResult = "OK"

        noniceusercount = sResult
        Exit Function

ErrorHandler:  ' User-defined error handler.
        If Err.Number <> 0 Then
            mydebug.Message("a", "noniceusercount.---------- WARNING ERROR " & Err.Description, "")

            Resume Next
        End If
        Exit Function
    End Function

#End Region


    ''' <summary>
    ''' Decodes using the encoding named in AppSettings.sStringEncoding, so percent-escaped bytes
    ''' map back to characters in that encoding; errors are logged and execution resumes at the next
    ''' statement.
    ''' </summary>
    Public Function seURLDecode(ByRef StringToDecode As String) As String
        On Error GoTo ErrorHandler
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
        seURLDecode = System.Web.HttpUtility.UrlDecode(StringToDecode, enc)
        Exit Function

ErrorHandler:  ' User-defined error handler.
        If Err.Number <> 0 Then
            mydebug.Message("a", "seURLDecode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function


    ''' <summary>
    ''' Uses the same configured encoding as seURLDecode, so a string round-trips when both sides
    ''' read the same setting.
    ''' </summary>
    Public Function seURLEncode(ByRef StringToEncode As String) As String

        On Error GoTo ErrorHandler
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
        seURLEncode = System.Web.HttpUtility.UrlEncode(StringToEncode, enc)
        Exit Function

ErrorHandler:  ' User-defined error handler.
        If Err.Number <> 0 Then
            mydebug.Message("a", "seURLEncode.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

End Class
