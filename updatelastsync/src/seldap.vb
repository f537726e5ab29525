Imports System.DirectoryServices
Imports System.Threading

Imports System.Web
Imports Renci.SshNet

Partial Friend Class seldap

    ''' <summary>
    ''' Helper objects created for each seldap instance: debug tracing, audit logging, writing
    ''' settings back, and decrypting the stored secret used by setuserpassword.
    ''' </summary>
    Private mydebug As New mydebug
    Private log As New AuditLogger
    Private inifile As New inifile
    Private _cipher As New AesCipher

    ''' <summary>
    ''' Callers set these public fields before a call and read results from them afterwards, as well
    ''' as from return values, so each instance carries the state of its latest lookup.
    ''' </summary>
    Public sUserID As String, sFirstName As String, sLastName As String, sFilter As String

    Public bCountOnly As Boolean
    Public sProperty As String, sProperty2 As String, sProperty3 As String
    ''' <summary>
    ''' getonepropertymulti leaves its result in LDAPValue; GetLocalAdmin0 and getoneproperty read
    ''' it right after that call and ignore the call's return value.
    ''' </summary>
    Public LDAPValue As Object, LDAPValue2 As Object, LDAPValue3 As Object, sLDAPSingleValue As String
    Public sDomainNumber As String, sDomainName As String, sInstallDir As String
    Public bEnterpriseLicense As Boolean

    Public sGroupToFind As String, bError As Boolean, sGroupMembers() As String, sGroupMembersDN() As String

    'GLOBALS
    Friend sLdapAdminUser As String, sLdapAdminPassword As String, sLdapServer1 As String, sLdapServer2 As String
    ''' <summary>
    ''' An empty sLdapActiveServer means no server has been picked yet, and setuserpassword and
    ''' getoneproperty then fall back to sLdapServer1. dLdaptimeout is in seconds and is multiplied
    ''' by 1000 for Thread.Join.
    ''' </summary>
    Friend sLdapActiveServer As String, sLdapBase As String, dLdaptimeout As Double
    Friend sLdapType As String, sLdapSearchScope As String, sLdapAttribute As String, sLdapAttribute2 As String
    Friend sLdapUserIDAttribute As String, sLdapMailAttribute As String, sLdapMobileAttribute As String
    Friend sLdapGroupAttribute As String, sLdapFilter As String, bLdapPasscodeOnly As Boolean
    ''' <summary>
    ''' setuserpassword checks only the first three characters of this setting: "Mac" selects the
    ''' SSH path for non-AD directories.
    ''' </summary>
    Friend sLdapChangePasswordOnNextLogin As String

    Public sReturn As String, sDecryptedUserData As String, sMobile As String
    ''' <summary>
    ''' bTryNextServer is written by the worker thread (or by getoneproperty on timeout) and read by
    ''' getoneproperty's retry loop to decide whether to switch servers.
    ''' </summary>
    Public bHiddenMobile As Boolean, DistinguishedName As String, bTryNextServer As Boolean

    ''' <summary>
    ''' oReturn carries the worker thread's result back to getoneproperty: either the attribute
    ''' value or an "ERR..." message.
    ''' </summary>
    Private sPassword As String, sPassword2 As String, oReturn As Object
    Private iLocation1 As Int16, iLocation2 As Int16, bDecrypt1 As Boolean, bDecrypt2 As Boolean, sWarning As String

    Public sUserList As String, sUserCount As String, sDNList() As String, bManagedUsersOnly As Boolean
    Public sGroupList As String, sGroupCount As String, sGroup As String, sGroupFilter As String
    Public sGroupDN As String
    Friend sReturnAll() As String

    ''' <summary>
    ''' Left-pads with zeros up to iNum characters. For ("42", 6) the loop runs for 3 to 6 and adds
    ''' four zeros, giving "000042". A string already at or over iNum is returned unchanged, never
    ''' cut down.
    ''' </summary>
    Private Function pad(sStringToPad As String, iNum As Integer) As String
        Dim i As Integer

        For i = sStringToPad.Length + 1 To iNum
            sStringToPad = "0" & sStringToPad
        Next
        Return sStringToPad

    End Function
    ''' <summary>
    ''' Wraps an argument in double quotes so it reaches the child process as a single argument
    ''' under Windows command-line parsing. For example, a"b becomes "a\"b" and c:\dir\ becomes
    ''' "c:\dir\\". Nothing becomes "".
    ''' </summary>
    Private Function quoteargument(sArgument As String) As String
        If sArgument Is Nothing Then sArgument = ""
        Dim sb As New System.Text.StringBuilder("""")
        Dim iSlashes As Integer = 0

        ' iSlashes counts a run of backslashes that has not been written yet. The count of
        ' backslashes to write depends on what follows the run.
        For Each ch As Char In sArgument
            If ch = "\"c Then
                iSlashes += 1
            Else
                If ch = """"c Then
                    ' A run before a quote is doubled, plus one more backslash to escape the quote
                    ' itself. Two backslashes followed by a quote become five backslashes and then
                    ' the quote.
                    sb.Append("\"c, iSlashes * 2 + 1)
                Else
                    ' Backslashes not followed by a quote are literal, so the run is copied as is.
                    sb.Append("\"c, iSlashes)
                End If
                sb.Append(ch)
                iSlashes = 0
            End If
        Next
        ' Trailing backslashes are doubled so that the closing quote appended next is not escaped
        ' by them.
        sb.Append("\"c, iSlashes * 2)
        sb.Append(""""c)
        Return sb.ToString()

    End Function
    ''' <summary>
    ''' Packed into one fixed-width string: one flag character, then three six-digit counts. sSecret
    ''' is neither read nor written by GetLocalAdmin0 or SetLocalAdmin0.
    ''' </summary>
    Structure LocalAdmin0
        Dim bIceEnabled As Boolean
        Dim iIceUsers As Integer
        Dim iAccessUsers As Integer
        Dim sSecret As String
        Dim lAccessUsed As Long
    End Structure
    ''' <summary>
    ''' Decodes value slot 0 of sLdapAttribute2 on the admin entry. "1000005000020000003" gives
    ''' enabled, 5 ice users, 20 access users and 3 used. An empty value or an "ERR" value returns
    ''' the zero defaults set below.
    ''' </summary>
    Public Function GetLocalAdmin0() As LocalAdmin0
        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]", sAdmin0 As String

        Dim Se0 As LocalAdmin0

        Se0.bIceEnabled = False
        Se0.iAccessUsers = 0
        Se0.iIceUsers = 0
        Se0.lAccessUsed = 0


        ' The lookup result is taken from LDAPValue on the next line, not from this call's return
        ' value.
        getonepropertymulti(sLdapAdminUser, sLdapAttribute2, 0, False)

        sAdmin0 = LDAPValue

        If sAdmin0 <> "" Then

            ' "ERR" at the start is the error convention of this class's lookups, as in the
            ' messages built by getonepropertythread.
            If Left(sAdmin0, 3) = "ERR" Then
                mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.error! returning defaults")
                Return Se0
            End If

            mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.admin0 data=" & sAdmin0)
            If sAdmin0.Substring(0, 1) = "1" Then
                Se0.bIceEnabled = True
            End If
            ' The substrings convert implicitly to numbers. Non-numeric text raises an error that
            ' the handler logs and skips, which leaves that field at its default of 0.
            Se0.iIceUsers = sAdmin0.Substring(1, 6)
            Se0.iAccessUsers = sAdmin0.Substring(7, 6)

            ' A 13-character value, which holds only the first two counts, leaves lAccessUsed at
            ' 0.
            If sAdmin0.Length > 13 Then
                Se0.lAccessUsed = sAdmin0.Substring(13, 6)
            End If

            Return Se0

        Else

            mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.no data set returning defaults")
            Return Se0

        End If

' Resume Next continues after the failing statement, so one bad field does not stop decoding of
' the rest.
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.---------- WARNING ERROR " & Err.Number & " " & Err.Description)
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Writes the layout that GetLocalAdmin0 reads: "1" or "0", then each count zero-padded to six
    ''' digits. pad never shortens its input, so counts must stay at or below 999999 for the fixed
    ''' offsets to line up.
    ''' </summary>
    Public Sub SetLocalAdmin0(LocalAdmin0 As LocalAdmin0)

        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]", sSe0 As String

        If LocalAdmin0.bIceEnabled Then
            ' The number is implicitly converted to the string "1" (or "0" below), which forms the
            ' first character of the packed value.
            sSe0 = 1
        Else
            sSe0 = 0
        End If

        ' An iIceUsers of 5 appends "000005". With 20 and 3 for the other counts and the flag set,
        ' the result is "1000005000020000003".
        sSe0 = sSe0 & pad(LocalAdmin0.iIceUsers, 6)
        sSe0 = sSe0 & pad(LocalAdmin0.iAccessUsers, 6)
        sSe0 = sSe0 & pad(LocalAdmin0.lAccessUsed, 6)

        mydebug.message("a", sThreadID & "seldap.SetLocalAdmin0.New Data to Write to Admin SE0=" & sSe0)

        ' Writes value slot 0 of sLdapAttribute2 on the admin entry, the same slot that
        ' GetLocalAdmin0 decodes.
        setonepropertymulti(sLdapAdminUser, sLdapAttribute2, 0, sSe0, False)

        Exit Sub

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.SetLocalAdmin0.---------- WARNING ERROR " & Err.Number & " " & Err.Description)
            Resume Next
        End If


    End Sub

    ''' <summary>
    ''' Sets a user's password by one of three routes: an external program for AD types, an SSH
    ''' command for the "Mac" setting, or a direct userPassword write otherwise. It returns the
    ''' route's output or an error text. An optional second helper program then runs.
    ''' </summary>
    Public Function setuserpassword(sPassword As String, sDN As String) As String
        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim sProgram As String, sParameters As String, myStreamReader As System.IO.StreamReader
        Dim sReturn As String


        mydebug.message("a", sThreadID & "seldap.setuserpassword.Active Ldap Server=" & sLdapActiveServer)

        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If

        Dim firstProcess As Process

        If Left(sLdapType, 2) = "AD" Then

            Dim sDNEncode As String, sLdapAdminUserEncoded As String

            ' The DN and admin user are URL-encoded so that spaces and commas stay inside one
            ' argument. The passwords go through quoteargument instead.
            sDNEncode = HttpUtility.UrlEncode(sDN, System.Text.Encoding.UTF8)
            sLdapAdminUserEncoded = HttpUtility.UrlEncode(sLdapAdminUser, System.Text.Encoding.UTF8)

            sProgram = sInstallDir & "setntpassword\setntpassword.exe"
            sParameters = sDNEncode & " " & sLdapActiveServer & " " & sLdapAdminUserEncoded & " " & quoteargument(sLdapAdminPassword) & " " & quoteargument(sPassword)

            firstProcess = New Process
            Dim myProcessStartInfo As New ProcessStartInfo(sProgram, sParameters)
            myProcessStartInfo.UseShellExecute = False
            myProcessStartInfo.CreateNoWindow = True
            myProcessStartInfo.RedirectStandardOutput = True
            firstProcess.StartInfo = myProcessStartInfo
            mydebug.message("a", sThreadID & "seldap.setuserpassword.Starting process " & sProgram)
            ' Error trapping is switched to Resume Next only around Start, so that a launch
            ' failure returns a specific message instead of reaching the generic handler.
            On Error Resume Next
            firstProcess.Start()
            If Err.Number Then
                On Error GoTo ErrorHandler
                mydebug.message("a", sThreadID & "seldap.setuserpassword.Error Starting setuserpassword.exe Program, file not found")
                setuserpassword = "Error, setntpassword program not found"
                Exit Function
            Else
                On Error GoTo ErrorHandler
            End If

            ' Waits up to 8 seconds. The program's standard output then becomes this method's
            ' return value.
            firstProcess.WaitForExit(8000)
            myStreamReader = firstProcess.StandardOutput
            sReturn = myStreamReader.ReadToEnd
            firstProcess.Close()

            mydebug.message("a", sThreadID & "seldap.setuserpassword.setntpassword returned " & sReturn)

            setuserpassword = sReturn

        Else
            If Left(sLdapChangePasswordOnNextLogin, 3) = "Mac" Then

                ' The SSH login name is the admin entry's uid attribute, used together with the
                ' LDAP admin password.
                Dim sUsername As String = getoneproperty(sLdapAdminUser, "uid")
                Dim sPass As String = sLdapAdminPassword, sServer As String = sLdapActiveServer, iPort As Integer = 22
                Dim sLine As String

                ' Builds the remote command from a template file by filling its tokens: the admin
                ' password, the target user's uid, and the new password.
                sLine = getfile(AppSettings.sDirData & "\RESETPWTEMPLATE\ssh.txt")
                sLine = Replace(sLine, "$LORVILINLDAPPASSWORD$", sLdapAdminPassword)
                sLine = Replace(sLine, "$USERID$", getoneproperty(sDN, "uid"))
                ' The new password is single-quoted for a POSIX shell, with each embedded quote
                ' written as '\''. For example, it's becomes 'it'\''s'.
                sLine = Replace(sLine, "$PASSWORD$", "'" & Replace(sPassword, "'", "'\''") & "'")

                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh username=" & sUsername)
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh password=********")
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh host=" & sServer)
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh port=" & iPort)
                ' Both passwords are replaced by asterisks in the logged command text.
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh command from ssh.txt=" & Replace(Replace(sLine, sLdapAdminPassword, "********"), sPassword, "********"))

                setuserpassword = ssh(sServer, iPort, sUsername, sPass, {sLine})
            Else

                mydebug.message("a", sThreadID & "seldap.setuserpassword.Setting User " & sDN & " attribute userPassword to ********")

                ' Direct LDAP write through setoneproperty. Only the exact constraint-violation
                ' message is turned into a password-policy message; every other result is returned
                ' unchanged.
                sReturn = setoneproperty(sDN, "userPassword", sPassword)

                If sReturn = "ERR, Error writing to LDAP, A constraint violation occurred." Then
                    sReturn = "Error, Password does not meet your password policy"
                End If

                setuserpassword = sReturn

            End If
        End If

        ' Runs after whichever route was taken, whatever that route returned. Only a launch
        ' failure replaces the method's result; a non-OK reply is just logged.
        If AppSettings.bSophosSafeguardUpdate Then
            Dim sCN As String
            Dim sSophosPassword As String, myProcessStartInfo As ProcessStartInfo, secondProcess As Process
            Dim sErrorDesc As String

            sCN = getoneproperty(sDN, "cn")

            mydebug.message("a", sThreadID & "seldap.setuserpassword.user's CN=" & sCN)

            mydebug.message("a", sThreadID & "seldap.setuserpassword.Updating Sophos password on safeguard server")

            ' The helper's admin password is stored encrypted in the settings and decrypted here
            ' with the settings key.
            sSophosPassword = _cipher.DecryptStrStr(AppSettings.sSophosAdminPassword, AppSettings.sKey)
            sProgram = sInstallDir & "sophos\setsophospassword.exe"
            ' The user's cn is passed as UTF-8 Base64 so that any characters stay one argument.
            ' For example, "Test User" becomes "VGVzdCBVc2Vy".
            sParameters = Convert.ToBase64String(New System.Text.UTF8Encoding().GetBytes(sCN)) & " " &
                                    quoteargument(sPassword) & " " & AppSettings.sSophosAdminUser & " " & quoteargument(sSophosPassword)

            secondProcess = New Process
            myProcessStartInfo = New ProcessStartInfo(sProgram, sParameters)
            myProcessStartInfo.UseShellExecute = False
            ' The helper runs with its own folder as the working directory.
            myProcessStartInfo.WorkingDirectory = sInstallDir & "sophos"
            myProcessStartInfo.CreateNoWindow = True

            myProcessStartInfo.RedirectStandardOutput = True
            secondProcess.StartInfo = myProcessStartInfo

            mydebug.message("a", sThreadID & "seldap.setuserpassword.Starting process " & sProgram)
            On Error Resume Next
            secondProcess.Start()
            If Err.Number Then
                sErrorDesc = Err.Description
                On Error GoTo ErrorHandler
                mydebug.message("a", sThreadID & "seldap.setuserpassword.Error starting setsophospassword.exe error message=" & sErrorDesc)
                setuserpassword = "Error, starting setsophospassword.exe error message=" & sErrorDesc
                Exit Function
            Else
                On Error GoTo ErrorHandler
            End If

            secondProcess.WaitForExit(10000)
            myStreamReader = secondProcess.StandardOutput
            sReturn = myStreamReader.ReadToEnd
            secondProcess.Close()

            mydebug.message("a", sThreadID & "seldap.setuserpassword.setsophospassword returned " & sReturn)

            ' Any output other than exactly "OK" is recorded as an audit warning, and the password
            ' route's result is still returned.
            If sReturn <> "OK" Then
                mydebug.message("a", sThreadID & "DoRequest.Error Updating Sophos Safeguard Password for user " & sUserID)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error Updating Sophos Safeguard Password " & sReturn, AuditLogger.AlertType.None)
            End If

        End If


        Exit Function

' Logs the error and resumes at the next statement, so later steps still run.
ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.setuserpassword.---------- WARNING ERROR " & Err.Number & " " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    Sub syncall(sServerToSyncFrom As String, sDN As String)

        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"


        Exit Sub

ErrorHandler:
        If Err.Number Then mydebug.message("a", sThreadID & "seldap.syncall.---------- WARNING ERROR " & Err.Description) : Resume Next
    End Sub
    ''' <summary>
    ''' Reads one attribute of a DN on a background thread bounded by dLdaptimeout. If the server
    ''' fails to respond, it switches to the other configured server at most once.
    ''' </summary>
    Function getoneproperty(sMyDN As String, sMyProperty As String) As Object

        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim iServer As Int16 = 1

        ' When both configured attributes equal the requested one, the read goes through
        ' getonepropertymulti (passing 7) and returns LDAPValue instead of starting the worker
        ' thread.
        If sLdapAttribute2 = sLdapAttribute And
            sLdapAttribute = sMyProperty Then
            oReturn = getonepropertymulti(sMyDN, sMyProperty, 7, False)
            Return LDAPValue
        End If

        ' The worker thread's entry point takes no parameters, so its inputs are passed in fields.
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        Dim searchThread As Thread


        mydebug.message("a", sThreadID & "seldap.getoneproperty.Active Ldap Server=" & sLdapActiveServer)

        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If

        ' iServer counts attempts. If server 1 times out, the loop switches to server 2, sets
        ' iServer to 2 and retries; a second failure returns an error. If server 2 is "none" or
        ' empty, the error comes after the first failure.
        Do
            mydebug.message("a", sThreadID & "seldap.getoneproperty.Starting LDAP Search Thread")
            searchThread = New Thread(AddressOf getonepropertythread)
            searchThread.IsBackground = True
            searchThread.Start()
            ' A timeout sets bTryNextServer and aborts the thread. Otherwise the flag keeps
            ' whatever value the worker set.
            If searchThread.Join(CInt(dLdaptimeout * 1000)) = False Then mydebug.message("a", sThreadID & "seldap.getoneproperty.### Thread Timed Out ###") : bTryNextServer = True : searchThread.Abort() Else mydebug.message("a", sThreadID & "seldap.getoneproperty.thread completed OK")

            searchThread = Nothing

            If bTryNextServer = True Then

                If iServer = 2 Then
                    mydebug.message("a", sThreadID & "seldap.getoneproperty.Tried both servers, none responding")

                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber),
                            AuditLogger.AlertType.LDAPTimeout)

                    Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Else
                    ' Switches to whichever server was not active, so failover works no matter
                    ' which server the loop started with.
                    If sLdapActiveServer = sLdapServer1 Then
                        If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                            mydebug.message("a", sThreadID & "seldap.getoneproperty.2nd Server is not set")
                            log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber),
                                   AuditLogger.AlertType.LDAPTimeout)

                            Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                        Else
                            mydebug.message("a", sThreadID & "seldap.getoneproperty.Trying server " & sLdapServer2)
                            sLdapActiveServer = sLdapServer2

                            ' The settings key is "LdapActiveServer" for domain 1 and is prefixed
                            ' with the domain number otherwise, so domain 3 uses
                            ' "3LdapActiveServer". This keeps the switched server beyond this
                            ' object.
                            If sDomainNumber <> "1" Then
                                inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                            Else
                                inifile.update("LdapActiveServer", sLdapActiveServer, "")
                            End If
                            iServer += 1
                        End If
                    Else
                        mydebug.message("a", sThreadID & "seldap.getoneproperty.Trying server " & sLdapServer1)
                        sLdapActiveServer = sLdapServer1

                        If sDomainNumber <> "1" Then
                            inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapActiveServer, "")
                        End If
                        iServer += 1
                    End If
                End If
            Else
                Exit Do
            End If
        Loop

        ' Returns the worker's oReturn: the attribute value, or an "ERR..." message from a
        ' non-timeout LDAP error.
        Return oReturn

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.getoneproperty.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    Private Sub getonepropertythread()

        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim AdminConnection As DirectoryServices.DirectoryEntry
        Dim SearchProperties() As String, bLDAPBind As Boolean = True, oValue As Object
        Dim iError As Integer, sError As String

        Dim as_types As AuthenticationTypes = AuthenticationTypes.ServerBind

        ' A server string ending in "636", such as host:636, replaces ServerBind with Encryption.
        If Right(sLdapActiveServer, 3) = "636" Then
            as_types = DirectoryServices.AuthenticationTypes.Encryption
        End If

        mydebug.message("a", sThreadID & "seldap.getonepropertythread.Bind Type=" & as_types.ToString)

        mydebug.message("a", sThreadID & "seldap.getonepropertythread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " With Admin User " & sLdapAdminUser & " and password ********")

        AdminConnection = New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & DistinguishedName, sLdapAdminUser, sLdapAdminPassword, as_types)
        ReDim SearchProperties(0)
        SearchProperties(0) = sProperty

        mydebug.message("a", sThreadID & "seldap.getonepropertythread.Retriving Property " & sProperty & " from LDAP server " & sLdapActiveServer)
        ' Errors are trapped inline so that the error number can decide between failing over and
        ' stopping with an LDAP error.
        On Error Resume Next
        AdminConnection.RefreshCache(SearchProperties)
        oValue = AdminConnection.Properties(sProperty).Value
        sError = Err.Description
        iError = Err.Number
        If Err.Number Then

            If iError = -2147016646 Or iError = -2147016689 Then    'LDAP Server is down or busy
                mydebug.message("a", sThreadID & "seldap.getonepropertythread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber),
                        AuditLogger.AlertType.LDAPTimeout)

                oReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                AdminConnection.Dispose()
                Exit Sub
            Else
                mydebug.message("a", sThreadID & "seldap.getonepropertythread.LDAP Error " & sError & " " & iError)
                oReturn = "ERR, LDAP Connect Returned " & sError
                ' Errors other than an unresponsive server set bError and clear bTryNextServer, so
                ' the caller returns this message without trying the other server.
                bError = True
                bTryNextServer = False
                AdminConnection.Dispose()
                Exit Sub
            End If
        End If
        On Error GoTo ErrorHandler
        ' If the entry has no such attribute, Properties(...).Value is Nothing, and that is what
        ' reaches the caller.
        oReturn = oValue
        bTryNextServer = False
        AdminConnection.Dispose()

        Exit Sub

ErrorHandler:
        If Err.Number Then mydebug.message("a", sThreadID & "seldap.getonepropertythread.---------- WARNING ERROR " & Err.Description) : Resume Next
    End Sub


End Class
