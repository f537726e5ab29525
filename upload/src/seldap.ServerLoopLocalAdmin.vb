Imports System.DirectoryServices
Imports System.Threading
Imports System.Web
Imports System.IO
Imports System.Collections.Concurrent
Imports Renci.SshNet

''' <summary>
''' Part of seldap: the constructor, server_loop, getauthenticationtype, getdirectoryentry,
''' getuserquery, watcher, getnextConnectorOutID, sDN and ssh, with getoneproperty,
''' getonepropertybinary, LocalAdmin0 (Get/Set), setuserpassword, bEnterpriseLicense and
''' bManagedUsersOnly.
''' </summary>
Partial Friend Class seldap
    Public bEnterpriseLicense As Boolean
    Public bManagedUsersOnly As Boolean
    ''' <summary>
    ''' getonepropertythread sets this True when LDAP returns an error other than no response;
    ''' nothing in these methods sets it back to False.
    ''' </summary>
    Public bError As Boolean

    ''' <summary>
    ''' Creates the helpers used by both partial files. DirectoryEntries caches bound entries for
    ''' getdirectoryentry, and ldapAuthFileQueue carries connector replies from watcher to
    ''' changeuserpasswordthread.
    ''' </summary>
    Public Sub New()
        mydebug = New mydebug
        log = New AuditLog
        _cipher = New AesCrypto
        inifile = New inifile
        secommon = New secommon(New EnvironmentConfig)
        DirectoryEntries = New Dictionary(Of String, DirectoryEntry)
        ldapAuthFileQueue = New BlockingCollection(Of String)
    End Sub

    ''' <summary>
    ''' The user's distinguished name, as the programs call DistinguishedName.
    ''' </summary>
    Public Property sDN As String
        Get
            Return DistinguishedName
        End Get
        Set(value As String)
            DistinguishedName = value
        End Set
    End Property

    ''' <summary>
    ''' Runs a worker on its own thread for at most LdapTimeout seconds. A worker that sets
    ''' bTryNextServer (or does not finish) is run once more against the other server of the domain,
    ''' and the server tried is written to [n]LdapActiveServer. The worker leaves its result in
    ''' oReturn or sReturn; when no server answered both hold the "ERR,No LDAP servers..." text.
    ''' </summary>
    Friend Sub server_loop(ByVal worker As ThreadStart)
        Dim iServer As Integer = 1
        ' With no active server yet, the first attempt goes to sLdapServer1.
        If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1
        Do
            ' Reset before each run so that a True left by an earlier worker doesn't send this run
            ' to the other server.
            bTryNextServer = False
            Dim searchThread As New Thread(worker)
            searchThread.IsBackground = True
            searchThread.Start()
            ' dLdaptimeout is in seconds, so 2.5 waits 2500 ms; a thread still running after that
            ' counts as a failed server.
            If searchThread.Join(CInt(dLdaptimeout * 1000)) = False Then
                mydebug.message("a", "seldap.server_loop.### Thread Timed Out ###", "")
                bTryNextServer = True
                ' Abort can throw, for example on runtimes that don't support it, and that is
                ' ignored; IsBackground keeps a thread left running from holding the process open.
                Try
                    searchThread.Abort()
                Catch ex As Exception
                End Try
            End If
            If Not bTryNextServer Then Exit Sub
            ' Stops after the second attempt. It also stops after the first when no second server
            ' is configured (empty or "none") and server 1 was the one tried. For example, with
            ' sLdapServer2 = "none", a timeout on server 1 ends here with the ERR text.
            If iServer = 2 Or ((sLdapServer2 = "none" Or sLdapServer2 = "") And sLdapActiveServer = sLdapServer1) Then
                mydebug.message("a", "seldap.server_loop.Tried all servers, none responding", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                oReturn = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                sReturn = oReturn
                Exit Sub
            End If
            ' Toggles between the two servers. The new choice is written to the ini file under
            ' "LdapActiveServer" for domain 1, or under the domain number followed by that key
            ' otherwise, e.g. "2LdapActiveServer".
            sLdapActiveServer = If(sLdapActiveServer = sLdapServer1, sLdapServer2, sLdapServer1)
            mydebug.message("a", "seldap.server_loop.Trying server " & sLdapActiveServer, "")
            If sDomainNumber <> "1" Then
                inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
            Else
                inifile.update("LdapActiveServer", sLdapActiveServer, "")
            End If
            iServer += 1
        Loop
    End Sub

    ''' <summary>
    ''' SSL for a server on port 636, else a plain server bind.
    ''' </summary>
    Friend Function getauthenticationtype() As AuthenticationTypes
        If Right(sLdapActiveServer, 3) = "636" Then Return AuthenticationTypes.Encryption
        Return AuthenticationTypes.ServerBind
    End Function

    ''' <summary>
    ''' The entry of DistinguishedName on the active server, bound as the LDAP admin user; kept
    ''' until remoteldap loads another domain.
    ''' </summary>
    Friend Function getdirectoryentry() As DirectoryEntry
        Dim sPath As String = "LDAP://" & sLdapActiveServer & "/" & DistinguishedName
        ' The cache key is the full path, so each server and DN pair is bound once and later calls
        ' return the same DirectoryEntry object.
        If Not DirectoryEntries.ContainsKey(sPath) Then
            mydebug.message("a", "seldap.getdirectoryentry.Binding to LDAP with " & sPath & " With Admin User " & sLdapAdminUser, "")
            DirectoryEntries(sPath) = New DirectoryEntry(sPath, sLdapAdminUser, sLdapAdminPassword, getauthenticationtype())
        End If
        Return DirectoryEntries(sPath)
    End Function

    ''' <summary>
    ''' The LDAP filter finding sUserID among the domain's users: LdapFilter and the user ID
    ''' attribute (either of the two when LdapUserIDAttribute2 is set).
    ''' </summary>
    Friend Function getuserquery() As String
        ' sUserID is passed through EscapeLdapFilterValue before it goes into the filter. With
        ' filter "objectClass=user", attribute "uid" and user jdoe, the result is
        ' "(&(objectClass=user)(uid=jdoe))". With a second attribute "mail", it is
        ' "(&(objectClass=user)(|(uid=jdoe)(mail=jdoe)))".
        Dim sValue As String = EscapeLdapFilterValue(sUserID)
        If sLdapUserIDAttribute2 <> "" Then
            Return "(&(" & sLdapFilter & ")(|(" & sLdapUserIDAttribute & "=" & sValue & ")(" & sLdapUserIDAttribute2 & "=" & sValue & ")))"
        End If
        Return "(&(" & sLdapFilter & ")(" & sLdapUserIDAttribute & "=" & sValue & "))"
    End Function

    ''' <summary>
    ''' Waits for the connector agent's answer to the request writeConnectorOutData writes next:
    ''' the file named by its ticket in CONNECTORIN\<domain>\, decrypted into ldapAuthFileQueue.
    ''' </summary>
    Friend Sub watcher()
        ' Each domain has its own reply folder; CreateDirectory does nothing when the folder
        ' already exists.
        Dim sDir As String = AppEnvironment.sDirData & "\CONNECTORIN\" & sDomainNumber & "\"
        Directory.CreateDirectory(sDir)
        Dim fsw As New FileSystemWatcher(sDir)
        AddHandler fsw.Created, Sub(sender As Object, e As FileSystemEventArgs)
                                    ' Only the file named connectorTag is taken; other files in
                                    ' the folder are left alone.
                                    If e.Name <> connectorTag Then Exit Sub
                                    ' Events are switched off first so that one reply is queued
                                    ' once. The short sleep gives the writer time to finish the
                                    ' file before it is read.
                                    fsw.EnableRaisingEvents = False
                                    Thread.Sleep(100)
                                    ' The reply is decrypted with AppEnvironment.sKey and queued
                                    ' for the blocked Take. The file is then deleted and the
                                    ' watcher disposed, so each watcher call serves one request.
                                    ldapAuthFileQueue.Add(_cipher.DecryptStrStr(File.ReadAllText(e.FullPath), AppEnvironment.sKey, True))
                                    File.Delete(e.FullPath)
                                    fsw.Dispose()
                                End Sub
        fsw.EnableRaisingEvents = True
    End Sub

    ''' <summary>
    ''' The next request number for the connector, from the gateway request counter.
    ''' </summary>
    Friend Function getnextConnectorOutID() As String
        Return secommon.getnextsmsid()
    End Function

    ''' <summary>
    ''' Sets the shared DistinguishedName and sProperty that getonepropertybinarythread reads, so
    ''' the caller's DN stays changed after the call; the value comes back in oReturn.
    ''' </summary>
    Friend Function getonepropertybinary(ByVal sMyDN As String, ByVal sMyProperty As String) As Object
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        server_loop(AddressOf getonepropertybinarythread)
        Return oReturn
    End Function

    ''' <summary>
    ''' The value of one attribute (slot 7 when both configured attributes are this one), or an
    ''' "ERR,..." text.
    ''' </summary>
    Function getoneproperty(sMyDN As String, sMyProperty As String) As Object
        ' When both configured attributes are the one asked for, the value is read through
        ' getonepropertymulti slot 7 and taken from LDAPValue, without going through server_loop
        ' here.
        If sLdapAttribute2 = sLdapAttribute And sLdapAttribute = sMyProperty Then
            oReturn = getonepropertymulti(sMyDN, sMyProperty, 7, False)
            Return LDAPValue
        End If
        ' Like getonepropertybinary, this leaves DistinguishedName set to sMyDN. The result is
        ' whatever getonepropertythread put in oReturn: a value or an "ERR..." text.
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        server_loop(AddressOf getonepropertythread)
        Return oReturn
    End Function

    ''' <summary>
    ''' Runs the commands over SSH as user/password; "OK" or the error text.
    ''' </summary>
    Private Function ssh(sHost As String, iPort As Integer, sUser As String, sPassword As String, sCommands() As String) As String
        Try
            ' Commands run in order on one connection. The first non-zero exit status returns
            ' "Error, " with that command's error output, and Using closes the client on every
            ' path. An empty command list returns "OK" after connecting.
            Using client As New SshClient(sHost, iPort, sUser, sPassword)
                client.Connect()
                For Each sCommand In sCommands
                    Dim cmd = client.RunCommand(sCommand)
                    mydebug.message("a", "seldap.ssh.exit status " & cmd.ExitStatus & " " & cmd.Error, "")
                    If cmd.ExitStatus <> 0 Then Return "Error, " & cmd.Error
                Next
                client.Disconnect()
            End Using
            Return "OK"
        Catch ex As Exception
            Return "Error, ssh " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Left-pads with zeros up to iNum characters: ("42", 6) runs i from 3 to 6 and gives "000042".
    ''' A string already iNum characters or longer is unchanged.
    ''' </summary>
    Private Function pad(sStringToPad As String, iNum As Integer) As String
        Dim i As Integer

        For i = sStringToPad.Length + 1 To iNum
            sStringToPad = "0" & sStringToPad
        Next
        Return sStringToPad

    End Function
    ''' <summary>
    ''' Wraps an argument in double quotes for a Windows command line. Backslashes before a quote
    ''' are doubled and one more escapes the quote, trailing backslashes are doubled before the
    ''' closing quote, and other backslashes stay single. So a"b becomes "a\"b" and C:\dir\ becomes
    ''' "C:\dir\\", while Nothing becomes a bare pair of quotes.
    ''' </summary>
    Private Function quoteargument(sArgument As String) As String
        If sArgument Is Nothing Then sArgument = ""
        Dim sb As New System.Text.StringBuilder("""")
        Dim iSlashes As Integer = 0

        For Each ch As Char In sArgument
            If ch = "\"c Then
                iSlashes += 1
            Else
                If ch = """"c Then
                    sb.Append("\"c, iSlashes * 2 + 1)
                Else
                    sb.Append("\"c, iSlashes)
                End If
                sb.Append(ch)
                iSlashes = 0
            End If
        Next
        sb.Append("\"c, iSlashes * 2)
        sb.Append(""""c)
        Return sb.ToString()

    End Function
    ''' <summary>
    ''' Holds the local admin counters, stored as one string in slot 0 of sLdapAttribute2 on the
    ''' admin user: one flag character, then three six-digit numbers for iIceUsers, iAccessUsers and
    ''' lAccessUsed.
    ''' </summary>
    Structure LocalAdmin0
        Dim bIceEnabled As Boolean
        Dim iIceUsers As Integer
        Dim iAccessUsers As Integer
        Dim sSecret As String
        Dim lAccessUsed As Long
    End Structure
    ''' <summary>
    ''' Reads slot 0 into LDAPValue and parses it by position: "1000025000100000040" gives ICE
    ''' enabled, 25 ICE users, 100 access users and 40 used. An empty or "ERR" value returns the
    ''' zero defaults, and a 13-character value leaves lAccessUsed at 0.
    ''' </summary>
    Public Function GetLocalAdmin0() As LocalAdmin0
        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]", sAdmin0 As String

        Dim Se0 As LocalAdmin0

        Se0.bIceEnabled = False
        Se0.iAccessUsers = 0
        Se0.iIceUsers = 0
        Se0.lAccessUsed = 0


        getonepropertymulti(sLdapAdminUser, sLdapAttribute2, 0, False)

        sAdmin0 = LDAPValue

        If sAdmin0 <> "" Then

            If Left(sAdmin0, 3) = "ERR" Then
                mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.error! returning defaults")
                Return Se0
            End If

            mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.admin0 data=" & sAdmin0)
            If sAdmin0.Substring(0, 1) = "1" Then
                Se0.bIceEnabled = True
            End If
            ' The substrings convert implicitly to numbers. If the value is too short or a part is
            ' not numeric, the error handler logs it and resumes, leaving that field at its
            ' default.
            Se0.iIceUsers = sAdmin0.Substring(1, 6)
            Se0.iAccessUsers = sAdmin0.Substring(7, 6)

            If sAdmin0.Length > 13 Then
                Se0.lAccessUsed = sAdmin0.Substring(13, 6)
            End If

            Return Se0

        Else

            mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.no data set returning defaults")
            Return Se0

        End If

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.GetLocalAdmin0.---------- WARNING ERROR " & Err.Number & " " & Err.Description)
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Builds the layout that GetLocalAdmin0 parses and writes it to slot 0: enabled with 25, 100
    ''' and 40 gives "1000025000100000040". A count above 999999 is not cut to six digits, so the
    ''' fields after it shift.
    ''' </summary>
    Public Sub SetLocalAdmin0(LocalAdmin0 As LocalAdmin0)

        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]", sSe0 As String

        If LocalAdmin0.bIceEnabled Then
            sSe0 = 1
        Else
            sSe0 = 0
        End If

        sSe0 = sSe0 & pad(LocalAdmin0.iIceUsers, 6)
        sSe0 = sSe0 & pad(LocalAdmin0.iAccessUsers, 6)
        sSe0 = sSe0 & pad(LocalAdmin0.lAccessUsed, 6)

        mydebug.message("a", sThreadID & "seldap.SetLocalAdmin0.New Data to Write to Admin SE0=" & sSe0)

        setonepropertymulti(sLdapAdminUser, sLdapAttribute2, 0, sSe0, False)

        Exit Sub

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.SetLocalAdmin0.---------- WARNING ERROR " & Err.Number & " " & Err.Description)
            Resume Next
        End If


    End Sub

    ''' <summary>
    ''' Sets a user's password according to the directory type. AD runs setntpassword.exe, a "Mac"
    ''' sLdapChangePasswordOnNextLogin setting runs a templated command over SSH, and anything else
    ''' writes userPassword through setoneproperty. The local sReturn and the sPassword and sDN
    ''' parameters hide the class members of the same names. When bSophosSafeguardUpdate is set, the
    ''' Sophos password is updated afterwards.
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

            ' The DN and admin user are URL-encoded so that spaces and commas stay inside single
            ' arguments; the passwords are quoted with quoteargument instead.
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
            On Error Resume Next
            ' Errors are trapped inline only around Start, so a missing program returns a clear
            ' message; the handler is restored on both branches.
            firstProcess.Start()
            If Err.Number Then
                On Error GoTo ErrorHandler
                mydebug.message("a", sThreadID & "seldap.setuserpassword.Error Starting setuserpassword.exe Program, file not found")
                setuserpassword = "Error, setntpassword program not found"
                Exit Function
            Else
                On Error GoTo ErrorHandler
            End If

            ' WaitForExit is bounded to 8 seconds, but ReadToEnd still reads until the program
            ' closes its output, and that text is returned as is.
            firstProcess.WaitForExit(8000)
            myStreamReader = firstProcess.StandardOutput
            sReturn = myStreamReader.ReadToEnd
            firstProcess.Close()

            mydebug.message("a", sThreadID & "seldap.setuserpassword.setntpassword returned " & sReturn)

            setuserpassword = sReturn

        Else
            If Left(sLdapChangePasswordOnNextLogin, 3) = "Mac" Then

                ' The SSH login uses the admin user's uid attribute, port 22 of the active LDAP
                ' server, and the LDAP admin password.
                Dim sUsername As String = getoneproperty(sLdapAdminUser, "uid")
                Dim sPass As String = sLdapAdminPassword, sServer As String = sLdapActiveServer, iPort As Integer = 22
                Dim sLine As String

                sLine = getfile(AppSettings.sDirData & "\RESETPWTEMPLATE\ssh.txt")
                sLine = Replace(sLine, "$LORVILINLDAPPASSWORD$", sLdapAdminPassword)
                sLine = Replace(sLine, "$USERID$", getoneproperty(sDN, "uid"))
                ' The password goes into the template single-quoted for a POSIX shell, with each
                ' embedded quote written as '\'' to close, escape and reopen, so it's becomes
                ' 'it'\''s'.
                sLine = Replace(sLine, "$PASSWORD$", "'" & Replace(sPassword, "'", "'\''") & "'")

                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh username=" & sUsername)
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh password=********")
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh host=" & sServer)
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh port=" & iPort)
                ' Both passwords are masked before the command is logged.
                mydebug.message("a", sThreadID & "seldap.setuserpassword.ssh command from ssh.txt=" & Replace(Replace(sLine, sLdapAdminPassword, "********"), sPassword, "********"))

                setuserpassword = ssh(sServer, iPort, sUsername, sPass, {sLine})
            Else

                mydebug.message("a", sThreadID & "seldap.setuserpassword.Setting User " & sDN & " attribute userPassword to ********")

                sReturn = setoneproperty(sDN, "userPassword", sPassword)

                ' Only this exact constraint-violation text is turned into a password policy
                ' message; any other result passes through unchanged.
                If sReturn = "ERR, Error writing to LDAP, A constraint violation occurred." Then
                    sReturn = "Error, Password does not meet your password policy"
                End If

                setuserpassword = sReturn

            End If
        End If

        If AppSettings.bSophosSafeguardUpdate Then
            Dim sCN As String
            Dim sSophosPassword As String, myProcessStartInfo As ProcessStartInfo, secondProcess As Process
            Dim sErrorDesc As String

            sCN = getoneproperty(sDN, "cn")

            mydebug.message("a", sThreadID & "seldap.setuserpassword.user's CN=" & sCN)

            mydebug.message("a", sThreadID & "seldap.setuserpassword.Updating Sophos password on safeguard server")

            ' The Sophos admin password is stored encrypted and is decrypted with AppSettings.sKey
            ' just before use.
            sSophosPassword = _cipher.DecryptStrStr(AppSettings.sSophosAdminPassword, AppSettings.sKey)
            sProgram = sInstallDir & "sophos\setsophospassword.exe"
            ' The user's cn is sent Base64-encoded from UTF-8, so "Ann Lee" becomes
            ' "QW5uIExlZQ==", which keeps spaces and non-ASCII characters inside one argument.
            sParameters = Convert.ToBase64String(New System.Text.UTF8Encoding().GetBytes(sCN)) & " " &
                                    quoteargument(sPassword) & " " & AppSettings.sSophosAdminUser & " " & quoteargument(sSophosPassword)

            secondProcess = New Process
            myProcessStartInfo = New ProcessStartInfo(sProgram, sParameters)
            myProcessStartInfo.UseShellExecute = False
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

            ' A non-OK answer is only logged as a warning; setuserpassword still returns the
            ' result of the password change above.
            If sReturn <> "OK" Then
                mydebug.message("a", sThreadID & "DoRequest.Error Updating Sophos Safeguard Password for user " & sUserID)
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error Updating Sophos Safeguard Password " & sReturn, AuditLog.AlertType.None)
            End If

        End If


        Exit Function

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sThreadID & "seldap.setuserpassword.---------- WARNING ERROR " & Err.Number & " " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Worker run by server_loop for getoneproperty. It binds to DistinguishedName as the admin
    ''' user, loads only sProperty with RefreshCache, and leaves the value in oReturn. An attribute
    ''' with no value gives Nothing, one value gives the value itself, and several give an array.
    ''' </summary>
    Private Sub getonepropertythread()

        On Error GoTo ErrorHandler

        Dim sThreadID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim AdminConnection As DirectoryServices.DirectoryEntry
        Dim SearchProperties() As String, bLDAPBind As Boolean = True, oValue As Object
        Dim iError As Integer, sError As String

        Dim as_types As AuthenticationTypes = AuthenticationTypes.ServerBind

        If Right(sLdapActiveServer, 3) = "636" Then
            as_types = DirectoryServices.AuthenticationTypes.Encryption
        End If

        mydebug.message("a", sThreadID & "seldap.getonepropertythread.Bind Type=" & as_types.ToString)

        mydebug.message("a", sThreadID & "seldap.getonepropertythread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " With Admin User " & sLdapAdminUser & " and password ********")

        AdminConnection = New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & DistinguishedName, sLdapAdminUser, sLdapAdminPassword, as_types)
        ReDim SearchProperties(0)
        SearchProperties(0) = sProperty

        mydebug.message("a", sThreadID & "seldap.getonepropertythread.Retriving Property " & sProperty & " from LDAP server " & sLdapActiveServer)
        ' Errors from the bind and read are checked inline. The two no-response codes set
        ' bTryNextServer so that server_loop tries the other server; any other error sets bError
        ' and ends without a retry. Both cases leave an "ERR..." text in oReturn.
        On Error Resume Next
        AdminConnection.RefreshCache(SearchProperties)
        oValue = AdminConnection.Properties(sProperty).Value
        sError = Err.Description
        iError = Err.Number
        If Err.Number Then

            If iError = -2147016646 Or iError = -2147016689 Then    'LDAP Server is down or busy
                mydebug.message("a", sThreadID & "seldap.getonepropertythread.LDAP Server failed to respond")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber),
                        AuditLog.AlertType.LDAPTimeout)

                oReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else
                mydebug.message("a", sThreadID & "seldap.getonepropertythread.LDAP Error " & sError & " " & iError)
                oReturn = "ERR, LDAP Connect Returned " & sError
                bError = True
                bTryNextServer = False
                Exit Sub
            End If
        End If
        On Error GoTo ErrorHandler
        oReturn = oValue
        bTryNextServer = False

        Exit Sub

ErrorHandler:
        If Err.Number Then mydebug.message("a", sThreadID & "seldap.getonepropertythread.---------- WARNING ERROR " & Err.Description) : Resume Next
    End Sub

End Class
