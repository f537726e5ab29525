Imports System.DirectoryServices
Imports System.IO

''' <summary>
''' The directory domains (and SaaS customers) of server.ini: domain 1 is LdapDomain, the others
''' are "n=name" entries of LdapMultiDomain, whose settings carry the prefix n ("2LdapServer1=").
''' </summary>
Friend Class domainadmin
    ''' <summary>
    ''' Each member's name is what UpdateDomainSettings writes as the LdapType value through
    ''' ToString, so renaming a member changes the stored setting that readers of server.ini must
    ''' match.
    ''' </summary>
    Enum eLDAPType
        AD
        ADAM
        eDirectory
        Sun
        OpenLdap
        SAAS
    End Enum
    Enum eLDSInstallType
        FirstServer
        Replica
    End Enum

    Private mydebug As New mydebug
    ''' <summary>
    ''' Shared by every method here. Its iDomainNumber chooses which domain's key prefix update
    ''' applies, so each write sets it first, and successful writes leave it at 1.
    ''' </summary>
    Private inifile As New inifile
    Private _aesCipher As New AesCipher
    ''' <summary>
    ''' Written as the LdapType setting. SetupLDSDomain switches it to ADAM after a successful
    ''' install, so the settings it then writes describe the new instance.
    ''' </summary>
    Public LDAPTYPE As eLDAPType = eLDAPType.AD
    Public LDSInstallType As eLDSInstallType = eLDSInstallType.FirstServer
    ''' <summary>
    ''' When True, UpdateDomainSettings registers a non-primary number as a new domain, creating its
    ''' keys and its LdapMultiDomain entry, and SetupLDSDomain writes to the next free number
    ''' instead of domain 1.
    ''' </summary>
    Public bAdd_New_Domain As Boolean = False
    Public bLDSPasscodeOnly As Boolean = False
    Public bSAASLocalUsers As Boolean = False
    Public bServer1UseTLS As Boolean = False
    Public bServer2UseTLS As Boolean = False
    Public bUseConnector As Boolean = False
    Public sAdminUserID As String = ""
    ''' <summary>
    ''' Written only when non-empty, and then in encrypted form, so leaving it blank keeps whatever
    ''' password is already stored for the domain.
    ''' </summary>
    Public sAdminPassword As String = ""
    Public sConnectorAuth As String = ""
    Public sCustomerLicense As String = ""
    Public sCustomerKey As String = ""
    Public sDomainName As String = ""
    Public sErrorMessage As String = ""
    Public sLDSPort As String = ""
    Public sPort As String = ""
    Public sLDSServerToReplicateFrom As String = ""
    Public sLdapBase As String = ""
    Public sLdapServer1 As String = ""
    Public sLdapServer2 As String = ""
    Public sMicrosoftAdminUser As String = ""
    Public sMicrosoftAdminPassword As String = ""
    Public sNetBiosName As String = ""

    ''' <summary>Domain number to domain name, domain 1 first.</summary>
    Public Function GetDomains(ByVal bIncludeEmpty As Boolean) As SortedDictionary(Of String, String)
        ' Keys are strings, so the sorted order is textual: with domains 1, 2 and 10 the order is
        ' 1, 10, 2.
        Dim domains As New SortedDictionary(Of String, String)
        ' With bIncludeEmpty, key 1 is listed even when no primary domain is configured.
        If AppEnvironment.sLdapPrimaryDomain <> "" Or bIncludeEmpty Then domains.Add("1", AppEnvironment.sLdapPrimaryDomain)
        For Each sEntry As String In Split(AppEnvironment.sLdapMultiDomain, ",")
            ' Each entry is split at its first "=", entries without one are skipped, and the
            ' indexer overwrites, so a repeated number keeps its last name. For "2=east,3=west"
            ' this adds 2 to east and 3 to west.
            If InStr(sEntry, "=") > 0 Then domains(Left(sEntry, InStr(sEntry, "=") - 1)) = Mid(sEntry, InStr(sEntry, "=") + 1)
        Next
        Return domains
    End Function

    Public Function GetNextAvailableDomainNumber() As String
        ' Numbering starts at 2 because 1 is the primary domain, and the first number missing from
        ' the list is returned: "2=a,4=b" yields 3, and an empty list yields 2.
        Dim i As Integer = 2
        While GetDomains(True).ContainsKey(CStr(i))
            i += 1
        End While
        Return CStr(i)
    End Function

    ''' <summary>Writes this domain's directory settings to server.ini (a new domain gets its keys and its LdapMultiDomain entry first).</summary>
    Public Function UpdateDomainSettings(ByVal sDomainNumber As String) As Boolean
        Try
            ' An empty number means the primary domain.
            If sDomainNumber = "" Then sDomainNumber = "1"
            If sDomainName = "" Then
                sErrorMessage = "Error: No domain name specified"
                Return False
            End If
            ' Only a new non-primary domain gets its keys created and a list entry. An existing
            ' non-primary domain falls through both branches and just has its per-domain keys
            ' rewritten below.
            If bAdd_New_Domain AndAlso sDomainNumber <> "1" Then
                inifile.add_domain(sDomainNumber)
                ' Appends "n=name", adding a comma only when the list already had content: "2=a"
                ' plus domain 3 named b becomes "2=a,3=b".
                AppEnvironment.sLdapMultiDomain = AppEnvironment.sLdapMultiDomain.TrimEnd(","c) & If(AppEnvironment.sLdapMultiDomain = "", "", ",") & sDomainNumber & "=" & sDomainName
                ' LdapMultiDomain and LdapDomain are global keys, so the number is set to 1 before
                ' writing them. The per-domain keys below then use the real number.
                inifile.iDomainNumber = 1
                inifile.update("LdapMultiDomain", AppEnvironment.sLdapMultiDomain, "")
            ElseIf sDomainNumber = "1" Then
                inifile.iDomainNumber = 1
                inifile.update("LdapDomain", sDomainName, "")
            End If
            ' A non-numeric number makes CInt throw, which the Catch turns into False with the
            ' message in sErrorMessage.
            inifile.iDomainNumber = CInt(sDomainNumber)
            inifile.update("LdapType", LDAPTYPE.ToString, "")
            inifile.update("LdapServer1", sLdapServer1, "")
            inifile.update("LdapServer2", sLdapServer2, "")
            inifile.update("LdapBase", sLdapBase, "")
            inifile.update("LdapUseConnector", bUseConnector, "")
            inifile.update("LdapServerHostAuth", sConnectorAuth, "")
            inifile.update("LdapPasscodeOnly", bLDSPasscodeOnly, "")
            ' The NetBIOS name, admin user and password are written only when supplied, so empty
            ' values keep the existing settings.
            If sNetBiosName <> "" Then inifile.update("LdapNetBios", sNetBiosName, "")
            If sAdminUserID <> "" Then inifile.update("LdapAdminUser", sAdminUserID, "")
            ' The password is stored here only in encrypted form, using AppEnvironment.sKey.
            If sAdminPassword <> "" Then inifile.update("LdapAdminPassword", _aesCipher.EncryptStrStr(sAdminPassword, AppEnvironment.sKey, True), "")
            ' Restored to 1 on success so that later writes through this inifile instance address
            ' the global keys.
            inifile.iDomainNumber = 1
            Return True
        Catch ex As Exception
            sErrorMessage = "Error: " & ex.Message
            mydebug.message("a", "domainadmin.UpdateDomainSettings." & sErrorMessage, "")
            Return False
        End Try
    End Function

    Public Sub DeleteDomain(ByVal sDomainNumber As String)
        ' The primary domain cannot be deleted, and an empty number is ignored as well.
        If sDomainNumber = "" Or sDomainNumber = "1" Then Exit Sub
        inifile.delete_domain(sDomainNumber)
        ' Matching on "n=" keeps numbers that merely start with the same digits: deleting 2 from
        ' "2=a,12=b,3=c" leaves "12=b,3=c". Empty entries left by stray commas are dropped too.
        Dim entries = Split(AppEnvironment.sLdapMultiDomain, ",").Where(Function(x) x <> "" AndAlso Not x.StartsWith(sDomainNumber & "="))
        AppEnvironment.sLdapMultiDomain = String.Join(",", entries)
        inifile.iDomainNumber = 1
        inifile.update("LdapMultiDomain", AppEnvironment.sLdapMultiDomain, "")
    End Sub

    ''' <summary>Binds to the server with the given account and reads the base: "OK" or the error.</summary>
    Public Function TestLDAP(ByVal sServer As String, ByVal sUser As String, ByVal sPassword As String, ByVal sBase As String, ByVal bUseConnector As Boolean, ByVal sConnectorAuth As String, ByVal sDomain As String) As String
        Try
            Dim entry As New DirectoryEntry("LDAP://" & sServer & "/" & sBase, sUser, sPassword, AuthenticationTypes.Secure)
            ' RefreshCache forces the bind and a read of the base object, so bad credentials, an
            ' unreachable server or a wrong base all surface here as exceptions.
            entry.RefreshCache()
            Return "OK"
        Catch ex As Exception
            mydebug.message("a", "domainadmin.TestLDAP." & sServer & " " & ex.Message, "")
            ' Success is the exact string OK. Failures start with "ERROR " and carry the exception
            ' message.
            Return "ERROR " & ex.Message
        End Try
    End Function

    ''' <summary>Installs the AD LDS role (Windows Server feature).</summary>
    Public Function InstallLDS() As String
        Try
            ' Runs DISM against the running system to enable the AD LDS feature, and WaitForExit
            ' blocks the caller until it finishes.
            Dim p As Process = Process.Start(New ProcessStartInfo(Environ("windir") & "\System32\dism.exe", "/online /enable-feature /featurename:DirectoryServices-ADAM") With {.UseShellExecute = False})
            p.WaitForExit()
            ' Exit code 0 is success, and any other code is reported inside the message.
            Return If(p.ExitCode = 0, "OK", "Error: AD LDS installation failed (" & p.ExitCode & ")")
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>Creates the AD LDS instance for this domain with adaminstall and an answer file.</summary>
    Public Function SetupLDSDomain(ByVal bReplica As Boolean, ByVal bWriteSettings As Boolean) As Boolean
        Try
            ' The answer file has a fixed name in the temp folder, so each call overwrites the
            ' previous one.
            Dim sAnswer As String = Path.Combine(Path.GetTempPath(), "lds_answer.txt")
            ' A replica install adds the SourceServer line. The new partition is ou=users under o=
            ' plus the domain name, and the listen port comes from sPort, not sLDSPort.
            File.WriteAllText(sAnswer, "[ADAMInstall]" & vbCrLf & "InstallType=" & If(bReplica, "Replica", "Unique") & vbCrLf & "InstanceName=LorviLin" & vbCrLf &
                              "LocalLDAPPortToListenOn=" & sPort & vbCrLf & "NewApplicationPartitionToCreate=ou=users,o=" & sDomainName & vbCrLf &
                              If(bReplica, "SourceServer=" & sLDSServerToReplicateFrom & vbCrLf, ""))
            ' The answer file path is quoted so that a temp folder containing spaces still parses
            ' as one argument.
            Dim p As Process = Process.Start(New ProcessStartInfo(Environ("windir") & "\ADAM\adaminstall.exe", "/answer:""" & sAnswer & """") With {.UseShellExecute = False})
            p.WaitForExit()
            ' On failure nothing is written and LDAPTYPE keeps its previous value.
            If p.ExitCode <> 0 Then
                sErrorMessage = "AD LDS setup failed (" & p.ExitCode & ")"
                Return False
            End If
            ' Set before writing so that UpdateDomainSettings stores ADAM as this domain's
            ' LdapType.
            LDAPTYPE = eLDAPType.ADAM
            ' With bWriteSettings False this returns True without touching server.ini. Otherwise
            ' the number is computed before the write, so a new domain takes the first free
            ' number, for example 3 when 2 is in use.
            Return Not bWriteSettings OrElse UpdateDomainSettings(If(bAdd_New_Domain, GetNextAvailableDomainNumber(), "1"))
        Catch ex As Exception
            sErrorMessage = ex.Message
            Return False
        End Try
    End Function
End Class
