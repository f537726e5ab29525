' Loads and checks the directory (LDAP) connection settings for one domain into the shared fields
' of seldap, and also provides an MD5 helper. remoteldap reads "name=value" lines from a config
' text, where keys carry a domain-number prefix. In SaaS mode it first calls itself for domain 1
' to reach an internal directory. It then reads the tenant's key, license and unprefixed config
' from that directory. ClearDomainFields resets the per-domain fields before each load, so values
' from the last domain do not carry over. When remoteldap returns False, the fields may be only
' partly filled.
Imports System.DirectoryServices
Imports System.Web
Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Security.Cryptography

Partial Friend Class seldap
    ''' <summary>
    ''' Emptied on every remoteldap call, so entries stored under an earlier domain's settings are
    ''' not reused after the settings change.
    ''' </summary>
    Dim DirectoryEntries As Dictionary(Of String, DirectoryEntry)


    ''' <summary>
    ''' Read from the registry only in SaaS mode. It is joined directly to "server.ini", so it must
    ''' end with a path separator.
    ''' </summary>
    Public sInstallDir As String
    Friend sLdapServer1 As String
    Friend sLdapServerHostAuth As String
    Friend sLdapServer2 As String
    Friend sLdapUserIDAttribute2 As String
    Friend bLdapPasscodeOnly As Boolean
    Friend sLicense As String
    Friend sServerConfig As String
    ''' <summary>
    ''' Holds the tenant number across the nested remoteldap("1") call. That call loads domain 1's
    ''' settings and overwrites sDomainNumber.
    ''' </summary>
    Private sMyActualDomainNumber As String
    ''' <summary>
    ''' Works as the recursion guard. It is refreshed from AppEnvironment only for domains other
    ''' than "1" and is set False before the nested call, so the nested call skips the SaaS branch.
    ''' </summary>
    Private bLocalSAASEnabled As Boolean
 

    Public Function remoteldap(ByVal sMyDomainNumber As String) As Boolean
        On Error GoTo vbErrorHandler ' Set up error handler.

        mydebug.message("a", "seldap.remoteldap.getting config for domain " & sMyDomainNumber, "")
        ' Set here first, then set again further down for SaaS tenants, because the nested call
        ' replaces it with "1".
        sDomainNumber = sMyDomainNumber
        Dim sLdapAdminPasswordenc As String = ""
        Dim itemarray() As String
        Dim item As String

        ' The app config is the default source of settings; the SaaS branch below replaces it with
        ' server.ini.
        sServerConfig = AppEnvironment.sConfigs

        ' Without SaaS, the admin credentials come from the prefixed config below, with a 40
        ' second timeout by default. With SaaS, they come only from unprefixed server.ini keys,
        ' and the later loop ignores any per-domain values for them.
        If AppEnvironment.bSAASEnabled = False Then
            sLdapAdminUser = ""
            sLdapAdminPassword = ""
            dLdaptimeout = 40
        Else
            'Get SAAS Ldap Details
            Dim subKey As Object
            Dim arrValues() As String

            subKey = Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
            If Not (subKey Is Nothing) Then
                ' If the value is missing, GetValue returns 0, which becomes the string "0".
                sInstallDir = subKey.GetValue("InstallDir", 0)
                subKey.Close()
            End If

            mydebug.message("a", "seldap.remoteldap sInstallDir=" & sInstallDir, "")

            sServerConfig = getfile(sInstallDir & "server.ini")
            arrValues = Split(sServerConfig, vbCrLf)

            For Each line As String In arrValues
                ' A line is skipped if it is blank, has no "=", or starts with "#" or "[". The
                ' line is split at the first "=" only, so the value may itself contain "=".
                If Left(line, 1) <> "#" AndAlso Left(line, 1) <> "[" AndAlso line <> "" AndAlso InStr(line, "=") <> 0 Then
                    Dim sName As String = Left(line, InStr(line, "=") - 1)
                    Dim sValue As String = Mid(line, InStr(line, "=") + 1)
                    Select Case sName
                        Case "LdapAdminUser"
                            sLdapAdminUser = sValue
                        Case "LdapAdminPassword"
                            sLdapAdminPasswordenc = sValue
                        Case "LdapTimeout"
                            ' If CDbl fails, the error handler resumes at the next statement and
                            ' dLdaptimeout keeps its earlier value.
                            dLdaptimeout = CDbl(sValue)
                    End Select
                End If
            Next
            mydebug.message("a", "seldap.remoteldap.SaaS sLdapAdminUser=" & sLdapAdminUser, "")
            mydebug.message("a", "seldap.remoteldap.SaaS sLdapAdminPasswordenc=", sLdapAdminPasswordenc)
            sLdapAdminPassword = _cipher.DecryptStrStr(sLdapAdminPasswordenc, AppEnvironment.sKey, True)
            mydebug.message("a", "seldap.remoteldap.SaaS sLdapAdminPassword=", sLdapAdminPassword)

        End If


        ' Admin user, password and timeout are not reset here, so the values set above survive
        ' this clear.
        ClearDomainFields()
        sKey = ""
        DirectoryEntries.Clear()
        sKey = AppEnvironment.sKey
        mydebug.message("a", "seldap.remoteldap sMyDomainNumber =" & sMyDomainNumber, "")

        ' When called for domain "1", the guard flag is not refreshed. Inside the nested call it
        ' therefore stays False, which stops the recursion.
        If sMyDomainNumber <> "1" Then
            bLocalSAASEnabled = AppEnvironment.bSAASEnabled
        End If
        mydebug.message("a", "seldap.remoteldap blocalSAASEnabled =" & CStr(bLocalSAASEnabled), "")
        ' Domain "1" uses unprefixed keys. The empty prefix matches every name, and the letter
        ' check below then needs the name to start with a letter.
        If sMyDomainNumber = "1" Then
            sMyDomainNumber = ""
        End If

        Dim bTriedFromLocal As Boolean
        bTriedFromLocal = False

        If bLocalSAASEnabled Then
            mydebug.message("a", "seldap.remoteldap Saas Enabled, Getting Config From LDAP", "")

            sKey = ""
            sServerConfig = ""

            ' The check on the next line compares against "1", but domain "1" was already changed
            ' to "" above, so only the tenant path gets here.
            Dim mysecure As New secure
            If sMyDomainNumber <> "1" Then
                'Bug 4171 the custmer 0 key is used to decrypt the bbdd DN field so this config and license information needs to be saved to bbdd/CN=0,OU=USERS,O=INTERNAL and read even if the bbdd.nsf has a cutomer number <> 1
                mydebug.message("a", "seldap.remoteldap.switching to domain 1 to get config.db and license key from internal LDAP", "")
                sMyActualDomainNumber = sMyDomainNumber
                bLocalSAASEnabled = False
                ' This loads the internal directory's connection settings and re-reads server.ini
                ' into sServerConfig. The getoneproperty reads below depend on that connection, so
                ' this call must come first.
                remoteldap("1")
                mydebug.message("a", "seldap.remoteldap. Reading settings from Internal LDAP", "")
                ' The tenant record CN=<tenant>,OU=Users,O=internal holds the key source in
                ' "division", the license in "streetAddress" and the config text in "comment".
                mysecure.sKeyFromLdap = getoneproperty("CN=" & sMyActualDomainNumber & ",OU=Users,O=internal", "division")
                mydebug.message("a", "seldap.remoteldap sKeyFromLdap = " & mysecure.sKeyFromLdap, "")
                ' This replaces the AppEnvironment key that the nested call put in sKey with a key
                ' for this tenant.
                sKey = mysecure.getkey("YOUR_KEY_PASSPHRASE")
                mydebug.message("a", "customer key length=" & CStr(Len(sKey)), "")
                ' Any key shorter than 32 characters, including an empty one from a missing
                ' attribute, stops the load and writes an audit warning.
                If Len(sKey) < 32 Then
                    mydebug.message("a", "seldap.remoteldap.WARNING failed to get a masterkey of length 32 or higher for this domain", "")
                    ' 3102 added sUserID to the log so that we can audit who creates the error for that user in case it gets reported in the intune upload tool
                    log.Add(AuditLog.MessageType.Warning, sUserID, "failed to get a customer key of length 32 or higher for domain " & sMyActualDomainNumber, AuditLog.AlertType.None)
                    remoteldap = False
                    Exit Function
                End If
                Dim addressvalue As String = getoneproperty("CN=" & sMyActualDomainNumber & ",OU=Users,O=internal", "streetAddress")
                sLicense = addressvalue
                Dim commentvalue As String = getoneproperty("CN=" & sMyActualDomainNumber & ",OU=Users,O=internal", "comment")
                mydebug.message("a", "seldap.remoteldap.ServerConfig=" & commentvalue, "")
                ' In the stored attribute, "#" separates the entries. For example,
                ' "LdapType=ad#LdapBase=dc=x" becomes "LdapType=ad", a line break, then "
                ' LdapBase=dc=x". That second name has a leading space, which the parse loop
                ' trims.
                sServerConfig = Replace(commentvalue, "#", vbCrLf & " ")

                ' The nested call above loaded domain 1's settings, so they are cleared before the
                ' tenant config is read.
                ClearDomainFields()

                ' From here on, names are accepted without a domain prefix, because the tenant's
                ' own record holds only that tenant's settings.
                bTriedFromLocal = True
                ' Puts back the tenant number that the nested domain-1 load overwrote.
                sDomainNumber = sMyActualDomainNumber
            End If
        End If

        itemarray = Split(sServerConfig, vbCrLf)

        ' Loop through members of itemarray.
        For Each item In itemarray
            If Left(item, 1) <> "#" AndAlso Left(item, 1) <> "[" AndAlso item <> "" AndAlso InStr(item, "=") <> 0 Then
                Dim sName As String = Left(item, InStr(item, "=") - 1)
                Dim sValue As String = Mid(item, InStr(item, "=") + 1)
                ' The character after the prefix must be a letter, so prefixes that merely start
                ' the same way do not match. For domain "12", the name "12LdapServer1" matches and
                ' becomes "LdapServer1". The name "123LdapServer1" fails, because the character at
                ' index 2 is "3".
                If (sName.StartsWith(sMyDomainNumber) AndAlso Char.IsLetter(CChar(sName.Substring(sMyDomainNumber.Length, 1)))) Or bTriedFromLocal Then
                    If bTriedFromLocal Then
                        sName = sName.Trim()
                    Else
                        sName = sName.Substring(sMyDomainNumber.Length)
                    End If

                    Select Case sName
                        Case "LdapAdminUser"
                            If Not AppEnvironment.bSAASEnabled Then
                                sLdapAdminUser = sValue
                            End If
                        Case "LdapAdminPassword"
                            If Not AppEnvironment.bSAASEnabled Then
                                sLdapAdminPasswordenc = sValue
                            End If
                        Case "LdapTimeout"
                            If Not AppEnvironment.bSAASEnabled Then
                                dLdaptimeout = CDbl(sValue)
                            End If
                        Case "LdapServer1"
                            sLdapServer1 = sValue
                        Case "LdapServerHostAuth"
                            sLdapServerHostAuth = sValue
                        Case "LdapUseConnector"
                            ' CBool accepts "True", "False" or numeric text. If conversion fails,
                            ' the error handler resumes at the next statement and the flag stays
                            ' False.
                            bLdapUseConnector = CBool(sValue)
                        Case "LdapServer2"
                            sLdapServer2 = sValue
                        Case "LdapActiveServer"
                            sLdapActiveServer = sValue
                        Case "LdapBase"
                            sLdapBase = sValue
                        Case "LdapType"
                            sLdapType = sValue
                        Case "LdapSearchScope"
                            sLdapSearchScope = sValue
                        Case "LdapAttribute"
                            sLdapAttribute = sValue
                        Case "LdapAttribute2"
                            sLdapAttribute2 = sValue
                        Case "LdapUserIDAttribute"
                            'Bug 4678 Lowercase 
                            sLdapUserIDAttribute = sValue.ToLower
                        Case "LdapUserIDAttribute2"
                            'Bug 4678 Lowercase 
                            sLdapUserIDAttribute2 = sValue.ToLower
                        Case "LdapMailAttribute"
                            sLdapMailAttribute = sValue
                        Case "LdapMobileAttribute"
                            sLdapMobileAttribute = sValue
                        Case "LdapGroupAttribute"
                            sLdapGroupAttribute = sValue
                        Case "LdapFilter"
                            sLdapFilter = sValue
                        Case "LdapPasscodeOnly"
                            bLdapPasscodeOnly = CBool(sValue)
                        Case "LdapChangePasswordOnNextLogin"
                            sLdapChangePasswordOnNextLogin = sValue
                    End Select
                End If
            End If
        Next

        ' The checks below follow one pattern. A missing required setting writes an audit warning
        ' and returns False. A missing optional setting is given a default and logged only to
        ' debug.
        If sLdapServer1 = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapServer1 is not configured check server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        ' The stored active server is kept only if it equals LdapServer1 or a non-empty
        ' LdapServer2; otherwise LdapServer1 is used. For example, with server1 "a", server2 ""
        ' and active "b", the active server becomes "a".
        If sLdapActiveServer = "" Then
            ' haven't recorded an active ldap server for this domain
            ' so we will just start with server1
            mydebug.message("a", "seldap.remoteldap.Active server empty, using LdapServer1", "")
            sLdapActiveServer = sLdapServer1
        Else
            If sLdapActiveServer <> sLdapServer1 Then
                If sLdapServer2.Length > 0 Then
                    If sLdapActiveServer <> sLdapServer2 Then
                        mydebug.message("a", "seldap.remoteldap.Active server invalid, using LdapServer1", "")
                        sLdapActiveServer = sLdapServer1
                    End If
                Else
                    mydebug.message("a", "seldap.remoteldap.Active server invalid, using LdapServer1", "")
                    sLdapActiveServer = sLdapServer1
                End If
            End If
        End If

        If sLdapAdminUser = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAdminUser is not configured check advanced config setting", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        ' A missing password is fatal only for the unprefixed default domain. For other domains,
        ' an empty password is allowed through.
        If sLdapAdminPasswordenc = "" AndAlso sMyDomainNumber = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAdminPassword is not configured check advanced config setting", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        ' In SaaS mode the password was already decrypted from server.ini, so it is not decrypted
        ' again here.
        If Not AppEnvironment.bSAASEnabled Then
            mydebug.message("a", "seldap.remoteldap.Encrypted Password=" & sLdapAdminPasswordenc, "")
            'Decrypt master password
            sLdapAdminPassword = _cipher.DecryptStrStr(sLdapAdminPasswordenc, AppEnvironment.sKey, True)
        End If

        ' Decryption that turns non-empty input into an empty string is treated as a decryption
        ' failure.
        If sLdapAdminPasswordenc <> "" AndAlso sLdapAdminPassword = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAdminPassword could not be decrypted check advanced config setting", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        If sLdapType = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapType is not configured check advanced config setting or server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        If sLdapSearchScope = "" Then
            mydebug.message("a", "seldap.remoteldap." & sMyDomainNumber & " LdapSearchScope not set, defaulting to sub", "")
            sLdapSearchScope = "sub"
        End If

        If sLdapAttribute = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAttribute is not configured check server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        If sLdapAttribute2 = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAttribute2 is not configured check server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        If sLdapUserIDAttribute = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapUserIDAttribute is not configured check server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        If sLdapMailAttribute = "" Then
            mydebug.message("a", "seldap.remoteldap." & sMyDomainNumber & " LdapMailAttribute not set, defaulting to mail", "")
            sLdapMailAttribute = "mail"
        End If

        If sLdapMobileAttribute = "" Then
            mydebug.message("a", "seldap.remoteldap." & sMyDomainNumber & " LdapMobileAttribute not set, defaulting to mobile", "")
            sLdapMobileAttribute = "mobile"
        End If

        If sLdapGroupAttribute = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapGroupAttribute is not configured check server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        If sLdapFilter = "" Then
            log.Add(AuditLog.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapFilter is not configured check server.ini", AuditLog.AlertType.None)
            remoteldap = False
            Exit Function
        End If

        '3567 swap these attributes for AD because all the AD code uses attribute 1 for login and attribute 2 for backup logins principle name
        If (sLdapUserIDAttribute2.Length > 0) AndAlso (sLdapUserIDAttribute2 = "userprincipalname") Then
            mydebug.message("a", "seldap.remoteldap.Swapping user attributes", "")
            Dim sTempAtt As String = sLdapUserIDAttribute
            sLdapUserIDAttribute = sLdapUserIDAttribute2
            sLdapUserIDAttribute2 = sTempAtt
        End If

        mydebug.message("a", "seldap.remoteldap.sLdapAdminUser=" & sLdapAdminUser, "")
        mydebug.message("a", "seldap.remoteldap.sLdapAdminPassword=", sLdapAdminPassword)
        mydebug.message("a", "seldap.remoteldap.sLdapServer1=" & sLdapServer1, "")
        mydebug.message("a", "seldap.remoteldap.sLdapServerHostAuth=" & sLdapServerHostAuth, "")
        mydebug.message("a", "seldap.remoteldap.bLdapUseConnector=" & bLdapUseConnector, "")
        mydebug.message("a", "seldap.remoteldap.sLdapServer2=" & sLdapServer2, "")
        mydebug.message("a", "seldap.remoteldap.sLdapActiveServer=" & sLdapActiveServer, "")
        mydebug.message("a", "seldap.remoteldap.sLdapBase=" & sLdapBase, "")
        mydebug.message("a", "seldap.remoteldap.dLdaptimeout=" & dLdaptimeout, "")
        mydebug.message("a", "seldap.remoteldap.sLdapType=" & sLdapType, "")
        mydebug.message("a", "seldap.remoteldap.sLdapSearchScope=" & sLdapSearchScope, "")
        mydebug.message("a", "seldap.remoteldap.sLdapAttribute=" & sLdapAttribute, "")
        mydebug.message("a", "seldap.remoteldap.sLdapAttribute2=" & sLdapAttribute2, "")
        mydebug.message("a", "seldap.remoteldap.sLdapUserIDAttribute=" & sLdapUserIDAttribute, "")
        mydebug.message("a", "seldap.remoteldap.sLdapUserIDAttribute=" & sLdapUserIDAttribute2, "")
        mydebug.message("a", "seldap.remoteldap.sLdapMailAttribute=" & sLdapMailAttribute, "")
        mydebug.message("a", "seldap.remoteldap.sLdapMobileAttribute=" & sLdapMobileAttribute, "")
        mydebug.message("a", "seldap.remoteldap.sLdapGroupAttribute=" & sLdapGroupAttribute, "")
        mydebug.message("a", "seldap.remoteldap.sLdapFilter=" & sLdapFilter, "")
        mydebug.message("a", "seldap.remoteldap.bLdapPasscodeOnly=" & bLdapPasscodeOnly, "")
        mydebug.message("a", "seldap.remoteldap.sLdapChangePasswordOnNextLogin=" & sLdapChangePasswordOnNextLogin, "")

        ' Only reached when every required setting is present. All the earlier exits leave the
        ' result False.
        remoteldap = True
        Exit Function

' Every runtime error is logged and skipped with Resume Next. So a conversion failure or a failed
' directory read lets the function continue, and it can still return True.
vbErrorHandler:
        If (Err.Number <> 0) Then
            mydebug.message("a", "seldap.remoteldap.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' The input is hashed using Encoding.Default, so the hash depends on the platform's default
    ''' text encoding. The result is the 16-byte digest, either as Base64 (24 characters ending in
    ''' "==") or as 32 uppercase hex characters.
    ''' </summary>
    Friend Function getMd5Hash(ByVal input As String, ByVal returnbase64 As Boolean) As String
        On Error GoTo vbErrorHandler ' Set up error handler.
        Dim md5Hash As String = ""
        ' Create a new instance of the MD5 object.
        Dim md5Hasher As MD5 = MD5.Create()

        ' Convert the input string to a byte array and compute the hash.        
        Dim data As Byte() = md5Hasher.ComputeHash(System.Text.Encoding.Default.GetBytes(input))

        ' Create a new Stringbuilder to collect the bytes
        ' and create a string.
        If returnbase64 Then
            md5Hash = System.Convert.ToBase64String(data)
            Return md5Hash
        End If

        Dim sBuilder As New System.Text.StringBuilder()

        ' Loop through each byte of the hashed data 
        ' and format each one as a hexadecimal string.
        Dim i As Integer
        For i = 0 To data.Length - 1
            ' Each byte gives exactly two characters. For example, byte 10 gives "0A", so the hex
            ' string always has length 32.
            sBuilder.Append(data(i).ToString("x2").ToUpper())
        Next i

        ' Return the hexadecimal string.
        md5Hash = sBuilder.ToString()

        Return md5Hash

' An error is logged and skipped, so the caller may get an empty or partial string instead of an
' exception.
vbErrorHandler:
        If (Err.Number <> 0) Then
            mydebug.message("a", "seldap.getMd5Hash.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>Clears the per-domain directory settings that remoteldap reads from the config.</summary>
    Private Sub ClearDomainFields()
        ' Every field that the remoteldap parse loop can set is reset here. The admin user,
        ' password and timeout, sLicense and sServerConfig are left unchanged.
        sLdapServer1 = ""
        sLdapServerHostAuth = ""
        bLdapUseConnector = False
        sLdapServer2 = ""
        sLdapActiveServer = ""
        sLdapBase = ""
        sLdapType = ""
        sLdapSearchScope = ""
        sLdapAttribute = ""
        sLdapAttribute2 = ""
        sLdapUserIDAttribute = ""
        sLdapUserIDAttribute2 = ""
        sLdapMailAttribute = ""
        sLdapMobileAttribute = ""
        sLdapGroupAttribute = ""
        sLdapFilter = ""
        bLdapPasscodeOnly = False
        sLdapChangePasswordOnNextLogin = ""
    End Sub
End Class
