' Runs as a console batch job that finds one domain's day-code users and copies the last server
' contact time of each user's registered computer into a stamp at the front of a stored LDAP
' record. Main loads settings through config, sets up the remote domain through seldap and
' decrypts the admin password. It then initializes the scripting Base object, authenticates the
' officer and initializes the directory, inventory and UMA instances, stopping at the first
' failure. It searches LDAP, failing over once to the second server, and for each user resolves a
' path through getObjectsADPfad, reads the UMA and inventory data and rewrites the record. The
' outcome goes to the console as "OK" or an "ERROR" line, and the details go to the mydebug log.
Imports System.DirectoryServices
Imports System.Threading

Module Module1

    ''' <summary>
    ''' Filled by config from the InstallDir registry value and passed to env.getconfig.
    ''' </summary>
    Dim sInstallDir As String
    ''' <summary>
    ''' Shared logger whose debug flag config sets first from the registry and then from
    ''' AppSettings.
    ''' </summary>
    Dim mydebug As New mydebug
    Dim oCrypt As New scrypt()
    Dim aes As New AesCipher()
    Dim seldap As New seldap()
    Dim env As New AppSettings()
    Dim inifile As New inifile

    ''' <summary>
    ''' Audit log that receives the warning written when a user has more than one computer
    ''' registered.
    ''' </summary>
    Private log As New AuditLogger

    ''' <summary>
    ''' Scripting engine created when the module loads; Main must initialize it and authenticate the
    ''' officer before the three class instances below are initialized and used.
    ''' </summary>
    Private Scripting As New Utimaco.SafeGuard.AdministrationConsole.Scripting.Base()
    ''' <summary>
    ''' The inventory, directory and UMA instances are made from the Base object above and are only
    ''' usable after their own Initialize calls in Main succeed.
    ''' </summary>
    Private ScriptingInventory = Scripting.CreateInventoryClassInstance()
    Private ScriptingDirectory = Scripting.CreateDirectoryClassInstance()
    Private ScriptingUMA = Scripting.CreateUMAClassInstance()

    ''' <summary>
    ''' Out-parameter of GetOneObject in getObjectsADPfad, held at module level so it persists
    ''' between calls.
    ''' </summary>
    Private adsType

    ''' <summary>
    ''' Each early Return writes a single "ERROR ..." line to the console, and a full run writes
    ''' "OK", so a calling process can read the result from standard output.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        ' Errors outside the LDAP search go to Errorhandler, which logs them, flags bUserError and
        ' resumes at the next statement, so one faulting user neither ends the run nor gets a
        ' record written.
        On Error GoTo Errorhandler
        Dim sTitle As String
        Dim sLogText As String
        Dim sSophosLastError As String

        Dim adsUMA
        Dim adsUMATotal As Integer
        Dim iUMACount As Integer

        Dim dLdapTimeout As Double
        Dim myAuthStyle As AuthenticationTypes

        Dim sDomain As String
        Dim dTokenLasttime As Date

        Dim bNoUMA As Boolean
        Dim bUserError As Boolean
        Dim sCN As String
        Dim iActiveServer As Short
        Dim iError As Integer
        Dim iErrNumber As Integer
        Dim sErrDescription As String

        Dim sRecordTail As String
        Dim sHour As String
        Dim sMobileToken As String
        Dim sLdapserver As String
        Dim sLdapServer1 As String
        Dim sLdapServer2 As String
        Dim sLdapUser As String
        Dim sLdapPassword As String
        Dim sLdapBase As String
        Dim sDecryptedUsernumber As String
        Dim ssophosadpass As String
        Dim sResults As String
        Dim sLdapFilter As String
        Dim objDirectoryEntry As DirectoryEntry
        Dim objDirectorySearcher As DirectorySearcher
        Dim colProperties As SearchResult
        Dim objSearchResultCollection As SearchResultCollection
        Dim sCurrentLastSyncTime As String
        Dim sNewLastSyncTime As String
        Dim sNewOfflineIniFileRecord As String
        Dim sMonth As String
        Dim sDay As String
        Dim sParentDN As String  'pathname
        Dim adsMachine
        Dim sThisUser As String
        Dim sComputer As String
        Dim sSetupGUID As String

        ' Prefixes every log line with the managed thread id, e.g. "[7]".
        sTitle = "[" & Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        'call this process Batch Server
        AuditLogger.CallingProcess = "Batch Server"

        mydebug.sDebugFile = "batch.txt"

        ' Assigning the number 1 to a String gives "1", the default domain; later code treats "1"
        ' as the case that uses the unprefixed ini key.
        Dim sRemoteDomain As String = 1
        sSophosLastError = ""

        'get info passed on command line
        If UBound(args) = 1 Then
            sRemoteDomain = args(0)

        End If
        sComputer = ""
        sSetupGUID = ""

        seldap.sUserID = "System"

        mydebug.message("a", sTitle & "updatelastsync.Main.dynamiclly updating config")

        ' config must run first because it loads the install directory and AppSettings that
        ' seldap, aes and the scripting login read below.
        If config() Then
            mydebug.message("a", sTitle & "updatelastsync.Main.config setup OK")
        Else
            mydebug.message("a", sTitle & "updatelastsync.Main.config setup failed!")
            Console.Write("ERROR,Config setup failed!")
            Return
        End If

        If Not seldap.remoteldap(sRemoteDomain) Then
            mydebug.message("a", sTitle & "updatelastsync.Main.Error Setting Up Remote Domain " & sRemoteDomain & " Exitting DoRequest")
            Console.Write("ERROR Setting Up Remote Domain " & sRemoteDomain)
            Return
        End If

        sLdapUser = seldap.sLdapAdminUser
        sLdapPassword = seldap.sLdapAdminPassword
        sLdapServer1 = seldap.sLdapServer1
        sLdapServer2 = seldap.sLdapServer2
        sLdapserver = seldap.sLdapActiveServer
        sLdapBase = seldap.sLdapBase
        dLdapTimeout = seldap.dLdaptimeout
        ' The admin password is stored encrypted in AppSettings and is decrypted with
        ' AppSettings.sKey only when it is passed to AuthenticateOfficer.
        sDomain = seldap.getdomainname(sRemoteDomain)
        ssophosadpass = aes.DecryptStrStr(AppSettings.sSophosAdminPassword, AppSettings.sKey)

        'open the sophos engine
        iError = Scripting.Initialize()
        ' Each scripting call returns a nonzero code on failure; GetLastError then fills the text
        ' that is logged and written to the console.
        If iError Then
            mydebug.message("a", sTitle & "updatelastsync.Error Initializing Sophos Scripting")
            Console.Write("ERROR Initializing Sophos Scripting, the LorviLin server must be installed on the same host as Sophos Enterprise Server version 5.4 or higher")
            Return
        End If

        'open the user security office

        iError = Scripting.AuthenticateOfficer(AppSettings.sSophosAdminUser, ssophosadpass, "")
        If iError Then
            iError = Scripting.GetLastError(sSophosLastError)
            mydebug.message("a", sTitle & "updatelastsync.ERROR Security Office Authentication Failed, " & sSophosLastError)
            Console.Write("ERROR Security Office Authentication Failed, " & sSophosLastError)
            Return
        End If

        'initialize directory,inventory and uma classes
        iError = ScriptingDirectory.Initialize
        If iError Then
            iError = Scripting.GetLastError(sSophosLastError)
            mydebug.message("a", sTitle & "updatelastsync.ERROR Initializing Sophos Directory, " & sSophosLastError)
            Console.Write("ERROR Initializing Sophos Directory, " & sSophosLastError)
            Return

        End If
        iError = ScriptingInventory.Initialize
        If iError Then
            iError = Scripting.GetLastError(sSophosLastError)
            mydebug.message("a", sTitle & "updatelastsync.ERROR Initializing Sophos Inventory, " & sSophosLastError)
            Console.Write("ERROR Initializing Sophos Inventory, " & sSophosLastError)
            Return

        End If
        iError = ScriptingUMA.Initialize
        If iError Then
            iError = Scripting.GetLastError(sSophosLastError)
            mydebug.message("a", sTitle & "updatelastsync.ERROR Initializing Sophos UMA, " & sSophosLastError)
            Console.Write("ERROR Initializing Sophos UMA, " & sSophosLastError)
            Return

        End If

        mydebug.message("a", sTitle & "updatelastsync.Main.######################## PROCESSING DOMAIN " & sDomain & " #################################")

        'got it, now lets search Active Directory
        iActiveServer = 1
        mydebug.message("a", sTitle & "updatelastsync.Main.######## LDAP User Processing Started  ##########")
        ' Combines the configured filter with a presence test on the token attribute, e.g. filter
        ' "objectClass=user" and attribute "tok" give "(&(objectClass=user)(tok=*))", so only
        ' users holding a token are returned.
        sLdapFilter = "(&(" & seldap.sLdapFilter & ")"
        sLdapFilter = sLdapFilter & "(" & seldap.sLdapAttribute & "=*)"
        sLdapFilter = sLdapFilter & ")"
        mydebug.message("a", sTitle & "updatelastsync.Main.LDAP query filter=" & sLdapFilter)

        ' With no saved active server, the first configured server is tried.
        If sLdapserver = "" Then sLdapserver = sLdapServer1
        ' Each server tried, the first or the one failed over to, sets its own bind type.
last0:
        ' Failover jumps back here, so the bind type is worked out again for whichever server is
        ' now active.
        myAuthStyle = AuthenticationTypes.ServerBind

        ' A server string ending in port "636" binds with Encryption; any other server uses
        ' ServerBind.
        If Right(sLdapserver, 3) = "636" Then
            myAuthStyle = AuthenticationTypes.Encryption
        End If

        mydebug.message("a", sTitle & "updatelastsync.Main.Auth Type=" & myAuthStyle.ToString)


        Dim sLdapBaseNormal As String = ""
        If sLdapBase <> "" Then
            sLdapBaseNormal = "/" & sLdapBase
        End If

        'get list of users and save their DN
        mydebug.message("a", sTitle & "updatelastsync.Main.Binding to LDAP with LDAP://" & sLdapserver & sLdapBaseNormal & " with Admin User " & sLdapUser)
        objDirectoryEntry = New DirectoryEntry("LDAP://" & sLdapserver & sLdapBaseNormal, sLdapUser, sLdapPassword, myAuthStyle)
        objDirectorySearcher = New DirectorySearcher(objDirectoryEntry)

        ' "base" and "sub" are matched exactly; any other configured value, including empty, falls
        ' back to a one-level search.
        If seldap.sLdapSearchScope = "base" Then
            mydebug.message("a", sTitle & "updatelastsync.Main.LDAP Setting Scope to base")
            objDirectorySearcher.SearchScope = System.DirectoryServices.SearchScope.Base
        Else
            If seldap.sLdapSearchScope = "sub" Then
                mydebug.message("a", sTitle & "updatelastsync.Main.LDAP Setting Scope to sub")
                objDirectorySearcher.SearchScope = System.DirectoryServices.SearchScope.Subtree
            Else
                mydebug.message("a", sTitle & "updatelastsync.Main.LDAP Setting Scope to one")
                objDirectorySearcher.SearchScope = System.DirectoryServices.SearchScope.OneLevel
            End If
        End If

        'set properties you want to return

        objDirectorySearcher.CacheResults = True
        ' The DN and cn feed the per-user path and the lookup by directory name, and the token,
        ' mobile, mail and user-id attributes are loaded from seldap's settings.
        objDirectorySearcher.PropertiesToLoad.Add("distinguishedname")
        objDirectorySearcher.PropertiesToLoad.Add("cn")

        objDirectorySearcher.PropertiesToLoad.Add(seldap.sLdapAttribute)
        objDirectorySearcher.PropertiesToLoad.Add(seldap.sLdapMobileAttribute)
        objDirectorySearcher.PropertiesToLoad.Add(seldap.sLdapMailAttribute)
        objDirectorySearcher.PropertiesToLoad.Add(seldap.sLdapUserIDAttribute)
        ' The hidden-mailbox attribute is requested only when one is configured, since an empty
        ' name cannot be loaded.
        If AppSettings.sLdapHiddenMBAttribute <> "" Then objDirectorySearcher.PropertiesToLoad.Add(AppSettings.sLdapHiddenMBAttribute)

        'search for things i can edit since im admin
        objDirectorySearcher.Filter = sLdapFilter
        If AppSettings.bLdapReferralChasing Then
            'seems very slow of referrals
            objDirectorySearcher.ReferralChasing = ReferralChasingOption.All
        Else
            objDirectorySearcher.ReferralChasing = ReferralChasingOption.None
        End If
        ' we have a questionable 2100 entry limit with AD lets set the page size so we can get more entries???
        If Left(seldap.sLdapType, 2) = "AD" Then objDirectorySearcher.PageSize = 1000


        ' The search runs with Resume Next so its error lands in Err for the failover logic below
        ' instead of jumping to Errorhandler.
        On Error Resume Next
        objSearchResultCollection = objDirectorySearcher.FindAll()

        ' Description and number are copied at once because later calls can reset Err.
        sErrDescription = Err.Description
        iErrNumber = Err.Number

        If Err.Number Then

            ' Only these two codes are handled as a server that failed to respond and may fail
            ' over; any other error ends the run.
            If iErrNumber = -2147016646 Or iErrNumber = -2147016689 Then
                mydebug.message("a", sTitle & "updatelastsync.Main.LDAP Server failed to respond")
                ' iActiveServer counts attempts, so a second no-response ends the run and the two
                ' servers are tried at most once each.
                If iActiveServer = 2 Then
                    mydebug.message("a", sTitle & "updatelastsync.Main.Tried both servers, none responding")
                    Console.Write("ERROR Connecting to Domain " & sDomain & " Both LDAP Servers Timed Out")
                    Return
                End If


                If sLdapserver = sLdapServer1 Then
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        mydebug.message("a", sTitle & "updatelastsync.Main.2nd Server is not set")
                        Console.Write("ERROR Connecting to Domain " & sDomain & " LDAP Server " & sLdapserver & " Timed Out")
                        Return
                    Else

                        mydebug.message("a", sTitle & "updatelastsync.Main.Trying server " & sLdapServer2)
                        sLdapserver = sLdapServer2

                        'save new active as first one
                        If sRemoteDomain <> "1" Then
                            inifile.update(sRemoteDomain & "LdapActiveServer", sLdapserver, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapserver, "")
                        End If
                        iActiveServer = iActiveServer + 1

                        GoTo last0
                    End If
                Else
                    mydebug.message("a", sTitle & "updatelastsync.Main.Trying server " & sLdapServer1)
                    sLdapserver = sLdapServer1
                    'save new active as first one
                    If sRemoteDomain <> "1" Then
                        inifile.update(sRemoteDomain & "LdapActiveServer", sLdapserver, "")
                    Else
                        inifile.update("LdapActiveServer", sLdapserver, "")
                    End If
                    iActiveServer = iActiveServer + 1

                    GoTo last0
                End If
            Else
                mydebug.message("a", sTitle & "updatelastsync.Main.LDAP Error " & sErrDescription & " " & iErrNumber)
                Console.Write("ERROR Connecting to Domain " & sDomain & " Error getting data from LDAP Server " & sLdapserver & " " & sErrDescription)
                Return
            End If
        End If


        ' Restores the main error handler once the search result is in hand.
        On Error GoTo Errorhandler

        mydebug.message("a", sTitle & "updatelastsync.Main.found user count=" & objSearchResultCollection.Count)

        'loop through each user we may want to fix
        sThisUser = ""

        For Each colProperties In objSearchResultCollection
            ' Reset for each user so that an error from an earlier user does not block this user's
            ' write.
            bUserError = False
            'save username info, we are grabbing mostly everything
            If Left(seldap.sLdapType, 2) = "AD" Then
                sParentDN = colProperties.Properties("distinguishedname")(0)
                sParentDN = Replace(sParentDN, "/", "\/")
            Else
                sParentDN = Mid(colProperties.Path, colProperties.Path.LastIndexOf("/") + 2)
            End If
            seldap.DistinguishedName = sParentDN
            sThisUser = colProperties.Properties(seldap.sLdapUserIDAttribute)(0)
            seldap.sUserID = sThisUser
            'lets find out if he is a mobile user and of the right type
            If String.Compare(sParentDN, sLdapUser, True) <> 0 Then
                mydebug.message("a", sTitle & "updatelastsync.Main.------ Checking User " & sThisUser & " DN=" & sParentDN & " ------")
                bNoUMA = False

                ' When the token and record attributes are the same attribute, the token is read
                ' again through seldap and taken from seldap.LDAPValue; otherwise the first value
                ' in the search result is used.
                If seldap.sLdapAttribute2 = seldap.sLdapAttribute Then
                    Call seldap.getonepropertymulti(sParentDN, seldap.sLdapAttribute, 7, False)
                    sMobileToken = seldap.LDAPValue
                Else
                    sMobileToken = colProperties.Properties(seldap.sLdapAttribute)(0)
                End If


                sCN = colProperties.Properties("cn")(0)
                mydebug.message("a", sTitle & "updatelastsync.Main.CN=" & sCN)
                ' A token starting with "ERR," is only logged, and the user is left unchanged.
                If Left(sMobileToken, 4) = "ERR," Then
                    mydebug.message("a", sTitle & "updatelastsync.Main.getldapuser returned " & sMobileToken)
                Else
                    sDecryptedUsernumber = aes.DecryptASCII7(sMobileToken, AppSettings.sKey)
                    mydebug.message("a", sTitle & "updatelastsync.Main.LDAP User Data=" & sDecryptedUsernumber)

                    'check that the first char is a 2,1 or 0
                    If Left(sDecryptedUsernumber, 1) <> "0" And Left(sDecryptedUsernumber, 1) <> "1" And Left(sDecryptedUsernumber, 1) <> "2" Then
                        mydebug.message("a", sTitle & "updatelastsync.Main.Decrypted data failed to start with 0 1 or 2 ignoring it")
                        GoTo next0
                    End If
                    ' The character at zero-based index 17 (the 18th character) marks a day-code
                    ' user when it is "D"; all other users are skipped.
                    If sDecryptedUsernumber.Substring(17, 1) <> "D" Then
                        mydebug.message("a", sTitle & "updatelastsync.Main.this user is not a daycode user, skipping")
                        GoTo next0
                    End If


                    mydebug.message("a", sTitle & "updatelastsync.Main.This user is a day code user, updating Sophos sync time")

                    ' Resolves the user's path from cn with filter 0 and an empty start path, then
                    ' asks for the user's UMA entries; adsUMATotal receives their count.
                    iError = ScriptingUMA.GetUMAOfUserInitialize(getObjectsADPfad(sCN, 0, sComputer), adsUMATotal)

                    If iError Then
                        iError = Scripting.GetLastError(sSophosLastError)
                        mydebug.message("a", sTitle & "updatelastsync.Main.Error getting UMA of user " & sCN & " from Sophos server, " & sSophosLastError & " skipping this user")
                        GoTo next0
                    End If
                    mydebug.message("a", sTitle & "updatelastsync.Main.Found " & CType(adsUMATotal, String) & " computers for user " & sCN)

                    If adsUMATotal = 0 Then
                        mydebug.message("a", sTitle & "updatelastsync.Main.No computers found, skipping this user")
                        GoTo next0
                    End If

                    ' iUMACount is never assigned, so it is 0 and the first entry is read, filling
                    ' adsMachine with the computer used below.
                    adsUMA = ScriptingUMA.GetUMAOfUserByIndex(iUMACount, adsMachine)

                    'always finalize immediately after use
                    adsUMA = ScriptingUMA.GetUMAOfUserFinalize

                    mydebug.message("a", sTitle & "updatelastsync.Main.adsMachine=" & adsMachine.ToString)

                    ' Only one computer is used; with more than one, a warning naming the computer
                    ' in use goes to the audit log.
                    If adsUMATotal > 1 Then
                        log.Add(AuditLogger.MessageType.Warning, sThisUser, "This user has " & CType(adsUMATotal, String) & " computers registered in Sophos Safeguard, only one is supported, using " & adsMachine.ToString(), AuditLogger.AlertType.None)
                    End If

                    'get latest last sync time of all machines
                    sLogText = ""
                    ' Reads the computer's LastServerContact inventory value into dTokenLasttime;
                    ' sLogText is cleared first to receive the call's text.
                    iError = ScriptingInventory.GetComputerInventory(adsMachine, "LastServerContact", dTokenLasttime, sLogText)

                    If iError Then
                        iError = Scripting.GetLastError(sSophosLastError)
                        mydebug.message("a", sTitle & "updatelastsync.Main.Error reading LastServerContact property, " & sSophosLastError & " skipping this user")
                        GoTo next0
                    End If
                    mydebug.message("a", sTitle & "updatelastsync.Main.Last Server Contact Time=" & dTokenLasttime.ToString)
                    ' These four variables hold the month, day, hour and minute here;
                    ' sNewLastSyncTime holds the minute until the stamp below is built.
                    sMonth = CType(dTokenLasttime.Month, String)
                    If Len(sMonth) = 1 Then sMonth = "0" & sMonth
                    sDay = CType(dTokenLasttime.Day, String)
                    If Len(sDay) = 1 Then sDay = "0" & sDay
                    sHour = CType(dTokenLasttime.Hour, String)
                    If Len(sHour) = 1 Then sHour = "0" & sHour
                    sNewLastSyncTime = CType(dTokenLasttime.Minute, String)
                    If Len(sNewLastSyncTime) = 1 Then sNewLastSyncTime = "0" & sNewLastSyncTime

                    ' Builds a ten-character stamp as day, month, two-digit year, hour, minute,
                    ' e.g. day 5, month 3, hour 7 and minute 4 give "05", "03", the year's last
                    ' two digits, "07" and "04".
                    sNewLastSyncTime = sDay & sMonth & Right(CType(dTokenLasttime.Year, String), 2) & sHour & sNewLastSyncTime

                    sCurrentLastSyncTime = ""
                    sRecordTail = ""

                    ' Loads the stored record for the user into seldap.LDAPValue; any result other
                    ' than "OK" is an error text.
                    sResults = seldap.gettwopropertymulti(sParentDN, seldap.sLdapAttribute2, 0, False, 1, True)

                    ' A failed read skips this user, so the stored record is not written over.
                    If sResults <> "OK" Then
                        mydebug.message("a", sTitle & "updatelastsync.Main.Error reading the existing record, " & sResults & " skipping this user")
                        GoTo next0
                    End If
                    sCurrentLastSyncTime = seldap.LDAPValue

                    mydebug.message("a", sTitle & "updatelastsync.Main.Existing Dates=" & sCurrentLastSyncTime)
                    'split into parts

                    If sCurrentLastSyncTime = "" Then
                        sRecordTail = "0000000000"
                    Else
                        sRecordTail = Mid(sCurrentLastSyncTime, 11)
                    End If
                    mydebug.message("a", sTitle & "updatelastsync.Main.Existing date=" & sRecordTail)

                    ' bUserError is checked because a step that failed under Errorhandler leaves
                    ' the values above unreliable for this user.
                    If sCurrentLastSyncTime <> sNewLastSyncTime And Not bUserError Then
                        'update time
                        sNewOfflineIniFileRecord = sNewLastSyncTime & sRecordTail
                        mydebug.message("a", sTitle & "updatelastsync.Main.New Offline Date Info=" & sNewOfflineIniFileRecord)

                        seldap.setonepropertymulti(sParentDN, seldap.sLdapAttribute2, 0, sNewOfflineIniFileRecord, False)
                    End If
                End If
            Else
                mydebug.message("a", sTitle & "updatelastsync.Main.User is LorviLin Admin, skipping")
            End If
' Every skip jumps here, so the loop moves on to the next user.
next0:
        Next
        ' Control falls through into Errorhandler after this point, where Err.Number is 0 and
        ' nothing more happens.
        objSearchResultCollection.Dispose()
        Console.Write("OK")
        mydebug.message("a", sTitle & "updatelastsync.Main.--------------------- Complete --------------------------")

Errorhandler:
        ' Logs the error, marks the current user as failed and resumes at the statement after the
        ' one that failed.
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "updatelastsync.Main.---------- WARNING ERROR " & Err.Description)
            bUserError = True
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Looks up a directory object through the directory instance and returns its path, or "" when
    ''' the lookup fails; Main passes a cn, filter 0 and an empty start path.
    ''' </summary>
    Public Function getObjectsADPfad(ByVal argument, ByVal Filter, ByVal startpfad)

        On Error GoTo error_handler
        Dim sReturnValue
        Dim iError As Integer
        Dim sRetMessage As String
        Dim sTitle As String

        sTitle = "[" & Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        sRetMessage = ""

        ' argument, startpfad and Filter are passed in this order; the object found is returned
        ' through sReturnValue and its type through adsType.
        iError = ScriptingDirectory.GetOneObject(argument, startpfad, Filter, sReturnValue, adsType)
        If iError Then
            iError = Scripting.GetLastError(sRetMessage)
            mydebug.message("a", sTitle & "updatelastsync.getObjectsADPfad.ERROR searching userid in Sophos Server, " & sRetMessage)
            getObjectsADPfad = ""
            Exit Function
        Else
            getObjectsADPfad = sReturnValue
        End If

error_handler:
        ' Errors are logged and skipped with Resume Next, so the function can return without a
        ' value having been set.
        If Err.Number() <> 0 Then
            mydebug.message("a", sTitle & "updatelastsync.getObjectsADPfad.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Loads the install directory and debug flag from the registry and then the rest of the
    ''' settings through env.getconfig; it returns True only when all three steps succeed.
    ''' </summary>
    Private Function config() As Boolean
        On Error GoTo error_handler
        Dim sTitle As String
        Dim regKey2 As Microsoft.Win32.RegistryKey
        Dim oRegistry As Object

        sTitle = "[" & Thread.CurrentThread.ManagedThreadId.ToString() & "]"

        oRegistry = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
        If Not oRegistry Is Nothing Then
            ' If InstallDir is missing, the default 0 is returned instead.
            sInstallDir = oRegistry.GetValue("InstallDir", 0)
            oRegistry.Close()
        Else
            mydebug.message("a", sTitle & "updatelastsync.config.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server")
            Return False
        End If

        ' Debug logging is turned on until the registry value is read, so a missing key is still
        ' logged.
        mydebug.bDebug = True
        regKey2 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Batch Server", False)
        If Not regKey2 Is Nothing Then
            mydebug.bDebug = CBool(regKey2.GetValue("debug", 0))
            regKey2.Close()
        Else
            mydebug.message("a", sTitle & "updatelastsync.config.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Batch Server")
            Return False
        End If
        ' Writes a line with action "o" before the settings are logged.
        mydebug.message("o", "")
        mydebug.message("a", sTitle & "updatelastsync.config.###### Batch Server Registry Settings ######")
        mydebug.message("a", sTitle & "config.debug=" & mydebug.bDebug)

        ' getconfig reads AppSettings.bDebug and may change it, so the flag is copied both ways
        ' around the call.
        AppSettings.bDebug = mydebug.bDebug

        If Not env.getconfig(AppSettings.DebugType.Debug_none, sInstallDir) Then
            mydebug.message("a", sTitle & "updatelastsync.config.call to env.getconfig failed")
            ' config has not been set yet, so this returns False.
            Return config
        End If
        mydebug.bDebug = AppSettings.bDebug

        config = True

error_handler:
        ' Errors are logged and resumed past, so a fault before config = True still leaves the
        ' result False.
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "updatelastsync.config.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function


End Module
