' Loads one domain's LDAP settings from a newline-separated key=value configuration text into
' shared class fields and checks them. It also provides an MD5 helper, a lookup from domain number
' to domain name, and a password change that runs with a timeout and fails over between two
' servers. remoteldap must run before changeuserpassword, because the change relies on the fields
' it fills: the servers, the active server, the timeout and sDomainNumber. Every method uses an On
' Error handler that logs the error and resumes at the statement after the one that failed.
#Region "Imports"

Imports System.Text
Imports System.Security.Cryptography

#End Region

Partial Friend Class seldap

  ''' <summary>
  ''' Returns True only when every required setting for the domain is present and the admin password
  ''' decrypts. Keys are the setting name prefixed with the domain number, so domain "2" reads lines
  ''' like "2LdapServer1=host". Missing search scope, mail and mobile attributes get defaults
  ''' instead of failing.
  ''' </summary>
  Public Function remoteldap(ByVal sMyDomainNumber As String) As Boolean
On Error GoTo merror

    ' The managed thread id in brackets prefixes every debug message, so output from concurrent
    ' threads can be told apart.
    Dim sDebugZone As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
    Dim sEncryptedPassword As String
    Dim sConfigs() As String
    Dim sConfig As String

    mydebug.message("a", sDebugZone & "seldap.remoteldap.getting config for domain " & sMyDomainNumber)

    ' The unmodified number is stored before domain "1" is blanked, so getdomainname and
    ' inifile.update later still see "1".
    sDomainNumber = sMyDomainNumber

    ' Domain 1 uses unprefixed keys such as "LdapServer1". Because matching is exact, a line
    ' "2LdapServer1" is never taken for domain 1.
    If sMyDomainNumber = "1" Then sMyDomainNumber = ""

    ' Reset every field so values from a previously loaded domain cannot leak into this one. The
    ' timeout defaults to 40, which changeuserpassword treats as seconds.
    sLdapAdminUser = ""
    sLdapAdminPassword = ""
    sLdapServer1 = ""
    sLdapServer2 = ""
    sLdapActiveServer = ""
    sLdapBase = ""
    dLdaptimeout = 40
    sLdapType = ""
    sLdapSearchScope = ""
    sLdapAttribute = ""
    sLdapAttribute2 = ""
    sLdapUserIDAttribute = ""
    sLdapMailAttribute = ""
    sLdapMobileAttribute = ""
    sLdapGroupAttribute = ""
    sLdapFilter = ""
    bLdapPasscodeOnly = False
    sLdapChangePasswordOnNextLogin = ""

    sEncryptedPassword = ""

    ' vbNewLine is CR+LF, so configuration lines must be separated by that pair to be split apart.
    sConfigs = Split(AppSettings.sConfigs, vbNewLine)
    For Each sConfig In sConfigs

      ' Skips comment lines starting with "#", section headers starting with "[", blank lines and
      ' lines without "=". InStr's nonzero position counts as true.
      If Left(sConfig, 1) <> "#" And Left(sConfig, 1) <> "[" And sConfig <> "" And InStr(sConfig, "=") Then

        ' The key is the text before the first "=" and the value is everything after it, so values
        ' may contain "=". For example, "2LdapBase=dc=a,dc=b" gives key "2LdapBase" and value
        ' "dc=a,dc=b". A later duplicate line overwrites an earlier one.
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapAdminUser" Then sLdapAdminUser = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapAdminPassword" Then sEncryptedPassword = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapServer1" Then sLdapServer1 = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapServer2" Then sLdapServer2 = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapActiveServer" Then sLdapActiveServer = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapBase" Then sLdapBase = Mid(sConfig, InStr(sConfig, "=") + 1)
        ' The text is converted implicitly to the timeout's type. If the conversion fails, the
        ' handler resumes past the assignment and the earlier value stays.
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapTimeout" Then dLdaptimeout = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapType" Then sLdapType = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapSearchScope" Then sLdapSearchScope = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapAttribute" Then sLdapAttribute = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapAttribute2" Then sLdapAttribute2 = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapUserIDAttribute" Then sLdapUserIDAttribute = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapMailAttribute" Then sLdapMailAttribute = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapMobileAttribute" Then sLdapMobileAttribute = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapGroupAttribute" Then sLdapGroupAttribute = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapFilter" Then sLdapFilter = Mid(sConfig, InStr(sConfig, "=") + 1)
        ' The text is converted implicitly to Boolean. If that fails, the field stays False.
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapPasscodeOnly" Then bLdapPasscodeOnly = Mid(sConfig, InStr(sConfig, "=") + 1)
        If Left(sConfig, InStr(sConfig, "=") - 1) = sMyDomainNumber & "LdapChangePasswordOnNextLogin" Then sLdapChangePasswordOnNextLogin = Mid(sConfig, InStr(sConfig, "=") + 1)

      End If

    Next sConfig

    ' Checks run in a fixed order, and the first failure logs a warning and returns False. Fields
    ' parsed so far stay set.
    If sLdapServer1 = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapServer1 is not configured check server.ini", AuditLogger.AlertType.None)
      Return False
    End If

    ' With no persisted active server, the first server is used.
    If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1
    If sLdapAdminUser = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAdminUser is not configured check advanced config setting", AuditLogger.AlertType.None)
      Return False
    End If
    If sEncryptedPassword = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAdminPassword is not configured check advanced config setting", AuditLogger.AlertType.None)
      Return False
    End If
    mydebug.message("a", sDebugZone & "seldap.remoteldap.Encrypted Password=********")
    ' An empty decryption result is treated the same as a failed decryption.
    sLdapAdminPassword = _cipher.DecryptStrStr(sEncryptedPassword, AppSettings.sKey)
    If sLdapAdminPassword = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAdminPassword could not be decrypted check advanced config setting", AuditLogger.AlertType.None)
      Return False
    End If

    If sLdapType = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapType is not configured check advanced config setting or server.ini", AuditLogger.AlertType.None)
      Return False
    End If
    ' Search scope, mail and mobile attributes fall back to "sub", "mail" and "mobile" and only
    ' produce debug messages. The other settings are required.
    If sLdapSearchScope = "" Then
      mydebug.message("a", sDebugZone & "seldap.remoteldap." & sMyDomainNumber & " LdapSearchScope not set, defaulting to sub")
      sLdapSearchScope = "sub"
    End If
    If sLdapAttribute = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAttribute is not configured check server.ini", AuditLogger.AlertType.None)
      Return False
    End If
    If sLdapAttribute2 = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapAttribute2 is not configured check server.ini", AuditLogger.AlertType.None)
      Return False
    End If
    If sLdapUserIDAttribute = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapUserIDAttribute is not configured check server.ini", AuditLogger.AlertType.None)
      Return False
    End If
    If sLdapMailAttribute = "" Then
      mydebug.message("a", sDebugZone & "seldap.remoteldap." & sMyDomainNumber & " LdapMailAttribute not set, defaulting to mail")
      sLdapMailAttribute = "mail"
    End If
    If sLdapMobileAttribute = "" Then
      mydebug.message("a", sDebugZone & "seldap.remoteldap." & sMyDomainNumber & " LdapMobileAttribute not set, defaulting to mobile")
      sLdapMobileAttribute = "mobile"
    End If
    If sLdapGroupAttribute = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapGroupAttribute is not configured check server.ini", AuditLogger.AlertType.None)
      Return False
    End If
    If sLdapFilter = "" Then
      log.Add(AuditLogger.MessageType.Warning, sUserID, "Remote Authentication Server " & sMyDomainNumber & " LdapFilter is not configured check server.ini", AuditLogger.AlertType.None)
      Return False
    End If

    ' Dumps the final settings with the password masked.
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapAdminUser=" & sLdapAdminUser)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapAdminPassword=********")
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapServer1=" & sLdapServer1)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapServer2=" & sLdapServer2)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapActiveServer=" & sLdapActiveServer)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapBase=" & sLdapBase)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.dLdaptimeout=" & dLdaptimeout)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapType=" & sLdapType)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapSearchScope=" & sLdapSearchScope)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapAttribute=" & sLdapAttribute)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapAttribute2=" & sLdapAttribute2)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapUserIDAttribute=" & sLdapUserIDAttribute)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapMailAttribute=" & sLdapMailAttribute)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapMobileAttribute=" & sLdapMobileAttribute)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapGroupAttribute=" & sLdapGroupAttribute)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapFilter=" & sLdapFilter)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.bLdapPasscodeOnly=" & bLdapPasscodeOnly)
    mydebug.message("a", sDebugZone & "seldap.remoteldap.sLdapChangePasswordOnNextLogin=" & sLdapChangePasswordOnNextLogin)

    Return True

' Reached only on a runtime error. Resume Next continues after the failing statement, so the scan
' and the checks carry on.
merror:
    If Err.Number <> 0 Then
      mydebug.message("a", sDebugZone & "seldap.remoteldap.---------- WARNING ERROR " & Err.Description)
      Resume Next
    End If
    Return False

  End Function

  ''' <summary>
  ''' Hashes the input's bytes in Encoding.Default, so the same text can hash differently where the
  ''' default encoding differs. Returns the 16-byte digest as Base64 (24 characters) or as uppercase
  ''' hex (32 characters).
  ''' </summary>
  Friend Function getMd5Hash(ByVal input As String, ByVal returnbase64 As Boolean) As String
On Error GoTo merror

    Dim sDebugZone As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
    Dim sHash As String = ""

    ' Create a new instance of the MD5CryptoServiceProvider object.
    Dim md5Hasher As MD5 = MD5.Create()

    ' Convert the input string to a byte array and compute the hash.
    Dim data() As Byte = md5Hasher.ComputeHash(Encoding.Default.GetBytes(input))

    If returnbase64 Then
      sHash = Convert.ToBase64String(data)
      Return sHash
    End If

    ' Create a new Stringbuilder to collect the bytes
    ' and create a string.
    Dim sBuilder As New StringBuilder()

    ' Loop through each byte of the hashed data 
    ' and format each one as a hexadecimal string.
    Dim i As Integer
    For i = 0 To data.Length - 1
      ' Each byte becomes two lowercase hex digits, which are then uppercased. For example, byte
      ' 10 gives "0a", then "0A".
      sBuilder.Append(data(i).ToString("x2").ToUpper)
    Next i

    ' Return the hexadecimal string.
    sHash = sBuilder.ToString()
    Return sHash

' On error, execution resumes after the failing statement, and this fallback returns whatever
' sHash holds.
merror:
    If Err.Number <> 0 Then
      mydebug.message("a", sDebugZone & "seldap.getMd5Hash.---------- WARNING ERROR " & Err.Description)
      Resume Next
    End If
    Return sHash

  End Function

  ''' <summary>
  ''' Domain "1" maps to the primary domain setting. Other numbers are looked up in a comma list
  ''' such as "2=sales,3=hr", where "3" returns "hr". No match returns the text "ERROR Domain Not
  ''' Found" rather than failing.
  ''' </summary>
  Friend Function getdomainname(ByVal sDomainNumber As String) As String
On Error GoTo merror

    Dim sDebugZone As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
    Dim sDomainNames() As String
    Dim sDomainName As String

    'domain 1
    If sDomainNumber = "1" Then
      getdomainname = AppSettings.sLdapPrimaryDomain
      Exit Function
    End If

    'domain 2+
    sDomainNames = Split(AppSettings.sLdapMultiDomain, ",")
    For Each sDomainName In sDomainNames
      ' Entries that are empty or lack "=" are skipped. Spaces are not trimmed, so in "2=a, 3=b"
      ' the key " 3" never matches "3".
      If sDomainName <> "" AndAlso InStr(sDomainName, "=") > 0 Then
        If Left(sDomainName, InStr(sDomainName, "=") - 1) = sDomainNumber Then
          getdomainname = Mid(sDomainName, InStr(sDomainName, "=") + 1)
          Exit Function
        End If
      End If
    Next sDomainName
    getdomainname = "ERROR Domain Not Found"
    Exit Function

merror:
    If Err.Number <> 0 Then
      mydebug.message("a", sDebugZone & "seldap.getdomainname.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
      Resume Next
    End If
    Exit Function

  End Function

  ''' <summary>
  ''' Runs changeuserpasswordthread on a background thread at most twice, waiting dLdaptimeout
  ''' seconds each time. It returns sReturn once no retry is flagged, or an "ERR,..." string when
  ''' neither server responds.
  ''' </summary>
  Public Function changeuserpassword(ByVal sOldPassword As String, ByVal sNewPassword As String) As String
On Error GoTo merror

    Dim sDebugZone As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
    Dim iServerAttempt As Int16
    Dim thrU As System.Threading.Thread

    ' The worker thread takes no arguments, so the passwords are passed through shared fields.
    sPassword = sOldPassword
    sPassword2 = sNewPassword

    ' Covers a caller that skipped remoteldap's fallback or cleared the active server.
    If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1

    iServerAttempt = 1
    Do

      mydebug.message("a", sDebugZone & "seldap.changeuserpassword.Starting change user password thread")
      ' A fresh thread is created for each attempt. IsBackground keeps it from holding the process
      ' open.
      thrU = New System.Threading.Thread(AddressOf changeuserpasswordthread)
      thrU.IsBackground = True
      thrU.Start()
      ' Join takes milliseconds, so the default timeout of 40 waits 40000 ms. On timeout, a retry
      ' is flagged and the thread is aborted.
      If thrU.Join(dLdaptimeout * 1000) = True Then
        mydebug.message("a", sDebugZone & "seldap.changeuserpassword.thread completed OK")
      Else
        mydebug.message("a", sDebugZone & "seldap.changeuserpassword.### Thread Timed Out ###")
        bTryNextServer = True
        thrU.Abort()
      End If

      thrU = Nothing

      ' The retry decision reads bTryNextServer whether or not the timeout branch above set it.
      If bTryNextServer Then
        ' At most two attempts are made: first the active server, then the other one. A second
        ' failure gives up.
        If iServerAttempt = 2 Then
          mydebug.message("a", sDebugZone & "seldap.changeuserpassword.Tried both servers, none responding")
          log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
          Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
        End If
        ' From server 1, failover needs a second server. A value of "none" or empty means give up
        ' immediately.
        If sLdapActiveServer = sLdapServer1 Then
          If sLdapServer2 = "none" Or sLdapServer2 = "" Then
            mydebug.message("a", sDebugZone & "seldap.changeuserpassword.2nd Server is not set")
            log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
            Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
          Else
            mydebug.message("a", sDebugZone & "seldap.changeuserpassword.Trying server " & sLdapServer2)
            ' The new active server is written to the ini file under the domain-prefixed key, for
            ' example "3LdapActiveServer", or unprefixed for domain 1. Later runs of remoteldap
            ' then start from it.
            sLdapActiveServer = sLdapServer2
            If sDomainNumber <> "1" Then
              inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
            Else
              inifile.update("LdapActiveServer", sLdapActiveServer, "")
            End If
            iServerAttempt = iServerAttempt + 1
          End If
        Else
          ' Any active server other than server 1 switches back to server 1 and persists that
          ' choice the same way.
          mydebug.message("a", sDebugZone & "seldap.changeuserpassword.Trying server " & sLdapServer1)
          sLdapActiveServer = sLdapServer1
          If sDomainNumber <> "1" Then
            inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
          Else
            inifile.update("LdapActiveServer", sLdapActiveServer, "")
          End If
          iServerAttempt = iServerAttempt + 1
        End If
      Else
        ' No retry was requested, so the worker's result in sReturn is returned.
        Exit Do
      End If
    Loop

    Return sReturn

' On error, execution resumes after the failing statement. This fallback exits with an empty
' result.
merror:
    If Err.Number <> 0 Then
      mydebug.message("a", sDebugZone & "seldap.changeuserpassword.---------- WARNING ERROR " & Err.Description)
      Resume Next
    End If
    Exit Function

  End Function

End Class
