' Deletes LDAP data for directory entries and reads a user's mobile number. Each LDAP delete runs
' on a worker thread that the caller can stop waiting for. The caller sets shared fields such as
' DistinguishedName and the active server, and the worker reports back only through the shared
' sReturn and bTryNextServer fields. delldapuser waits for its worker up to the configured
' timeout; on no response it switches to the other configured server, saves that choice to the ini
' file, and gives up after the second try. getmobilenumber reads the stored number, plain or
' encrypted, and moves a number found in the older hidden attribute into the preferred
' binary-encrypted attribute after cleanupnumber normalises it.
Option Strict Off
Option Explicit On

Imports System.DirectoryServices
Imports Renci.SshNet
Imports System.Web
Imports System.Text
Imports System.Threading

Imports Utimaco.SafeGuard.AdministrationConsole.Scripting

Partial Class seldap

    ' Counts delete attempts that were given up after the timeout. A delete thread whose attempt
    ' is no longer current leaves the shared results alone.
    Private iDelUserAttempt As Integer = 0

    ''' <summary>
    ''' Clears every value of the attribute named by sProperty on the entry in DistinguishedName, on
    ''' the server in sLdapActiveServer; like delldapuserthread, it reports its outcome only through
    ''' sReturn and bTryNextServer.
    ''' </summary>
    Private Sub delonepropertythread()

        On Error GoTo errorhandler

        ' Prefixing each debug line with the managed thread id lets lines from a caller and its
        ' worker threads be told apart in the log.
        Dim sTID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"


        Dim Logontype As AuthenticationTypes = AuthenticationTypes.ServerBind
        ' A server string ending in "636" selects an encrypted bind; anything else, including a
        ' server with no port, uses a plain server bind.
        If Right(sLdapActiveServer, 3) = "636" Then
            Logontype = AuthenticationTypes.Encryption 'For LDAPS port 636
        End If
        mydebug.message("a", sTID & "seldap.delonepropertythread.Auth Type=" & Logontype.ToString)


        If sLdapBase <> "" Then
            Dim sLdapLong As String = "/" & sLdapBase
        End If

        mydebug.message("a", sTID & "seldap.delonepropertythread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " with Admin User " & sLdapAdminUser)

        Dim entry As New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & DistinguishedName, sLdapAdminUser, sLdapAdminPassword, Logontype)

        ' RefreshCache with just this name loads only that attribute before it is cleared, and
        ' CommitChanges then writes the change back.
        Dim requiredProperties(0) As String
        requiredProperties(0) = sProperty

        ' From here errors are captured instead of jumping to errorhandler, so Err holds the last
        ' error raised by any of the three calls when it is read just after the commit.
        On Error Resume Next
        entry.RefreshCache(requiredProperties)
        entry.Properties(sProperty).Clear()
        entry.CommitChanges()
        Dim sErrorDescription As String = Err.Description
        Dim sNumber As Integer = Err.Number


        If sNumber <> 0 Then

            ' These two error numbers are treated as the server not responding, which asks for a
            ' retry on the other server; any other error is a final failure with no retry.
            If sNumber = -2147016646 Or sNumber = -2147016689 Then
                mydebug.message("a", sTID & "seldap.delonepropertythread.LDAP Server failed to respond")
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                bTryNextServer = True
            Else

                mydebug.message("a", sTID & "seldap.delonepropertythread.LDAP Error " & sErrorDescription & " " & sNumber)
                sReturn = "ERR, Failed To Delete LDAP Property, " & sErrorDescription
                log.Add(AuditLogger.MessageType.Fatal, sUserID, "Error deleting property from ldap " & sErrorDescription, AuditLogger.AlertType.None)
                bTryNextServer = False
            End If
            Exit Sub
        End If

        On Error GoTo errorhandler
        sReturn = "OK"
        mydebug.message("a", sTID & "seldap.delonepropertythread.returning " & sReturn)
        bTryNextServer = False
        Exit Sub
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sTID & "seldap.delonepropertythread.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Deletes the entry sMyDN and everything below it, returning "OK" or an "ERR," message. The
    ''' delete runs on a background thread joined with a timeout, and a timeout or a no-response
    ''' error leads to one retry on the other configured server.
    ''' </summary>
    Function delldapuser(ByVal sMyDN As String) As String

        On Error GoTo errorhandler

        Dim sTID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        ' The worker takes its target from this shared field, so it must be set before the thread
        ' starts.
        DistinguishedName = sMyDN
        ' With no active server remembered yet, the first attempt goes to sLdapServer1.
        If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1
        ' iTries counts attempts across the GoTo loop; a failure while iTries is 2 ends the loop,
        ' so at most two attempts are made.
        Dim iTries As Int16 = 1
Trynextserver:

        mydebug.message("a", sTID & "seldap.delldapuser.Starting Auth LDAP User Thread")

        Dim timer As New System.Threading.Thread(New ThreadStart(AddressOf delldapuserthread))

        ' As a background thread, a worker hung in a bind cannot keep the process alive.
        timer.IsBackground = True
        timer.Start()

        ' Join takes milliseconds, so a dLdaptimeout of 10 waits at most 10000 ms before the
        ' attempt counts as timed out.
        If timer.Join(dLdaptimeout * 1000) Then
            mydebug.message("a", sTID & "seldap.delldapuser.thread completed OK")
        Else
            mydebug.message("a", sTID & "seldap.delldapuser.### Thread Timed Out ###")
            ' Bumping the counter before the abort means a worker that finishes late sees that its
            ' snapshot no longer matches and leaves the shared results as this thread set them.
            Interlocked.Increment(iDelUserAttempt)
            bTryNextServer = True
            timer.Abort()
        End If

        timer = Nothing

        If bTryNextServer Then
            If iTries = 2 Then
                mydebug.message("a", sTID & "seldap.delldapuser.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
            End If
            ' Failover toggles between servers: from server 1 to server 2, or back to server 1
            ' when server 2 was active at the start.
            If sLdapActiveServer = sLdapServer1 Then
                ' With no second server configured ("none" or empty), there is nothing to fail
                ' over to, so the first failure is final.
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", sTID & "seldap.delldapuser.2nd Server is not set")
                    log.Add(AuditLogger.MessageType.Warning, DistinguishedName, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    Return "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                End If
                mydebug.message("a", sTID & "seldap.delldapuser.Trying server " & sLdapServer2)
                sLdapActiveServer = sLdapServer2
                'update ini for cc_property call
                If sDomainNumber <> "1" Then
                    ' The key is prefixed with the domain number except for domain "1"; for
                    ' example, domain "3" writes "3LdapActiveServer".
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                'update ini for cc_property call end
                iTries += 1
                GoTo Trynextserver
            Else
                mydebug.message("a", sTID & "seldap.delldapuser.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                'update ini for cc_property call
                If sDomainNumber <> "1" Then
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If
                'update ini for cc_property call end
                iTries += 1
                GoTo Trynextserver
            End If

        End If

        ' Without a retry, the result is whatever the worker wrote into the shared sReturn.
        Return sReturn

' Unexpected runtime errors are logged, and execution resumes at the next statement instead of
' leaving the function.
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sTID & "seldap.delldapuser.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Worker for delldapuser: deletes the entry in DistinguishedName and its whole subtree on
    ''' sLdapActiveServer, reporting through sReturn and bTryNextServer.
    ''' </summary>
    Private Sub delldapuserthread()

        On Error GoTo errorhandler

        Dim sTID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim Logontype As AuthenticationTypes = AuthenticationTypes.ServerBind
        If Right(sLdapActiveServer, 3) = "636" Then
            Logontype = AuthenticationTypes.Encryption 'For LDAPS port 636
        End If
        mydebug.message("a", sTID & "seldap.delldapuserthread.Auth Type=" & Logontype.ToString)

        Dim sLdapLong As String = ""
        If sLdapBase <> "" Then
            sLdapLong = "/" & sLdapBase
        End If

        ' An empty DN is rejected before any bind or delete is attempted.
        If DistinguishedName = "" Then
            sReturn = "ERR, No DN is set, don't know what to delete"
            Exit Sub
        End If

        ' The attempt counter is read before the slow LDAP calls and compared again after them, to
        ' tell whether delldapuser has already given up on this thread.
        Dim iMyAttempt As Integer = Thread.VolatileRead(iDelUserAttempt)
        mydebug.message("a", sTID & "seldap.delldapuserthread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " with Admin User " & sLdapAdminUser)
        Dim entry As New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & DistinguishedName, sLdapAdminUser, sLdapAdminPassword, Logontype)

        On Error Resume Next
        ' DeleteTree removes the entry together with every entry below it, not just a leaf.
        entry.DeleteTree()
        entry.CommitChanges()
        Dim sErrorDescription As String = Err.Description
        Dim sNumber As Integer = Err.Number
        ' A changed counter means this attempt timed out and the caller may already be trying
        ' another server, so a late result must not overwrite the shared fields.
        If iMyAttempt <> Thread.VolatileRead(iDelUserAttempt) Then Exit Sub


        If sNumber <> 0 Then

            If sNumber = -2147016646 Or sNumber = -2147016689 Then
                mydebug.message("a", sTID & "seldap.delldapuserthread.LDAP Server failed to respond")
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                bTryNextServer = True
            Else

                mydebug.message("a", sTID & "seldap.delldapuserthread.LDAP Error " & sErrorDescription & " " & sNumber)
                sReturn = "ERR, Failed To Delete LDAP Property, " & sErrorDescription
                log.Add(AuditLogger.MessageType.Fatal, sUserID, "Error deleting property from ldap " & sErrorDescription, AuditLogger.AlertType.None)
                bTryNextServer = False
            End If
            Exit Sub
        End If

        On Error GoTo errorhandler
        sReturn = "OK"
        mydebug.message("a", sTID & "seldap.delldapuserthread.returning " & sReturn)
        bTryNextServer = False
        Exit Sub
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sTID & "seldap.delldapuserthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the mobile number as a digit string, an "ERR," message, or an empty string when
    ''' nothing is stored. With bHiddenMobile set, it reads an encrypted 8-byte integer from
    ''' sLdapAttribute2 and falls back to the text-encrypted AppSettings.sLdapHiddenMBAttribute;
    ''' otherwise it reads sLdapMobileAttribute as plain text.
    ''' </summary>
    Function getmobilenumber() As String

        On Error GoTo errorhandler

        Dim sTID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        ' Set only when the number came from the fallback attribute, which means it must be
        ' rewritten in the preferred form.
        Dim bNeedsUpgrade As Boolean = False

        Dim sOut As String
        If bHiddenMobile Then
            ' getonepropertymulti leaves its result in the shared LDAPValue field, which the next
            ' line reads.
            getonepropertymulti(DistinguishedName, sLdapAttribute2, 2, False)
            sOut = LDAPValue
            mydebug.message("a", sTID & "seldap.getmobilenumber.Encrypted Mobile Number From " & sLdapAttribute2 & "=" & sOut)

            If sOut = "" Then
                ' The fallback applies only when an old hidden attribute is configured; otherwise
                ' an empty preferred attribute yields an empty number.
                If AppSettings.sLdapHiddenMBAttribute <> "" Then
                    sOut = getoneproperty(DistinguishedName, AppSettings.sLdapHiddenMBAttribute)
                    If Left(sOut, 4) = "ERR," Then
                        mydebug.message("a", sTID & "seldap.getmobilenumber.Error returned " & sOut)
                        Return sOut
                    End If
                    If sOut <> "" Then
                        'we have decrypted successfully but the value was not in the preferred field
                        'we need to move it
                        sOut = _cipher.DecryptASCII7(sOut, AppSettings.sKey)
                        bNeedsUpgrade = True
                        mydebug.message("a", sTID & "seldap.getmobilenumber.Mobile Number From " & AppSettings.sLdapHiddenMBAttribute & "=" & sOut)
                    End If
                End If
            Else
                'Decrypt a binary encrypted number
                Dim bBuffer() As Byte

                ' The preferred attribute holds encrypted bytes whose first 8 form an Int64, so
                ' fewer than 8 bytes cannot hold a number.
                bBuffer = _cipher.DecryptASCII7BinOut(sOut, AppSettings.sKey)
                If bBuffer Is Nothing OrElse bBuffer.Length < 8 Then
                    mydebug.message("a", sTID & "seldap.getmobilenumber.Decrypted value from " & sLdapAttribute2 & " is too short")
                    Return "ERR,Mobile number could not be decrypted"
                End If
                Dim lOut As Int64
                lOut = BitConverter.ToInt64(bBuffer, 0)
                ' Under Option Strict Off the Int64 becomes its decimal digits, so 49123456
                ' becomes "49123456"; a number stored this way keeps no leading zero or plus sign.
                sOut = lOut
                mydebug.message("a", sTID & "seldap.getmobilenumber.Decrypted Mobile Number From " & sLdapAttribute2 & "=" & sOut)

            End If
        Else
            sOut = getoneproperty(DistinguishedName, sLdapMobileAttribute)
            If Left(sOut, 4) = "ERR," Then
                mydebug.message("a", sTID & "seldap.getmobilenumber.Error returned " & sOut)
                Return sOut
            End If
            mydebug.message("a", sTID & "seldap.getmobilenumber.LDAP non-hidden mobile=" & sOut)
        End If
        ' The raw value goes into the shared sMobile, which cleanupnumber reads and rewrites.
        sMobile = sOut

        If bNeedsUpgrade Then
            sMobile = sOut
            ' Only a number being upgraded is normalised; numbers from the other paths are
            ' returned as stored.
            If cleanupnumber() = False Then
                Return "ERR,Upgrade Problem " & sWarning
            End If

            log.Add(AuditLogger.MessageType.Information, sUserID, "Encrypted Mobile Number Automatically Upgraded To " & sMobile, AuditLogger.AlertType.None)

            'convert the number to a byte array
            Dim lOut As Int64
            ' cleanupnumber allows at most 18 digits, and any 18-digit value fits in an Int64, so
            ' this implicit conversion cannot overflow.
            lOut = sMobile
            Dim bOut() As Byte
            ' GetBytes yields the 8 bytes that the read path turns back into the same Int64.
            bOut = BitConverter.GetBytes(lOut)
            Dim sOutEncoded As String = _cipher.EncryptASCII7BinIn(bOut, AppSettings.sKey)
            ' Only the text before the first CR LF of the encoded result is kept for storage.
            sOutEncoded = Left(sOutEncoded, InStr(sOutEncoded, vbCrLf) - 1)
            ' The write uses the same attribute and the same 2 and False arguments as the read in
            ' the hidden path.
            sReturn = setonepropertymulti(DistinguishedName, sLdapAttribute2, 2, sOutEncoded, False)

            'Delete any obsolete attributes
            If Left(sReturn, 4) <> "ERR," Then
                ' The old attributes are cleared only after the new value was written, so on a
                ' failed write the old values stay in place.
                sReturn = deloneproperty(DistinguishedName, sLdapMobileAttribute)
                sReturn = deloneproperty(DistinguishedName, AppSettings.sLdapHiddenMBAttribute)
            End If

        End If

        ' The cleaned number is returned even if clearing an old attribute failed, because those
        ' results go only into sReturn.
        Return sMobile

errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sTID & "seldap.getmobilenumber.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Normalises the shared sMobile in place to digits starting with AppSettings.sCountryCode and
    ''' returns True, or returns False with the reason in sWarning. For example, "0123 456" with
    ''' country code "49" becomes "49123456".
    ''' </summary>
    Private Function cleanupnumber() As Boolean

        On Error GoTo errorhandler

        Dim sTID As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim bBracket As Boolean
        Dim i As Int16
        ' Setting False first makes each early "Return cleanupnumber" report failure.
        cleanupnumber = False

        'clean up number
        If sMobile.StartsWith("+") Then
            sMobile = sMobile.Substring(1)
            mydebug.message("a", sTID & "seldap.cleanupnumber.Leading + removed, now " & sMobile)
        End If
        sMobile = Replace(sMobile, " ", "")
        ' Chr(160) is the non-breaking space, which the plain space replace above does not catch.
        sMobile = Replace(sMobile, Chr(160), "")

        ' Bracketed text is dropped only when both brackets occur; everything from a "(" through
        ' the next ")" goes, so "44(0)123" becomes "44123".
        If InStr(sMobile, "(") > 0 And InStr(sMobile, ")") > 0 Then
            Dim arr() As Char
            arr = sMobile.ToCharArray()
            sMobile = ""
            For i = 0 To UBound(arr)
                If arr(i) = "(" Then bBracket = True
                If bBracket = False Then sMobile = sMobile & arr(i)
                If arr(i) = ")" Then bBracket = False
            Next
            mydebug.message("a", sTID & "seldap.cleanupnumber.cleaned, now " & sMobile)
        End If

        For i = 0 To sMobile.Length - 1
            ' Any character other than 0 to 9, such as a "-" or a lone bracket, rejects the
            ' number; an empty string passes this loop and ends up as just the country code.
            If sMobile.Substring(i, 1) <> "1" And sMobile.Substring(i, 1) <> "2" And sMobile.Substring(i, 1) <> "3" And sMobile.Substring(i, 1) <> "4" And sMobile.Substring(i, 1) <> "5" And sMobile.Substring(i, 1) <> "6" And sMobile.Substring(i, 1) <> "7" And sMobile.Substring(i, 1) <> "8" And sMobile.Substring(i, 1) <> "9" And sMobile.Substring(i, 1) <> "0" Then
                mydebug.message("a", sTID & "seldap.cleanupnumber.Mobile Number Invalid, contains " & sMobile.Substring(i, 1))
                sWarning = "ERROR Mobile Number Invalid, contains " & sMobile.Substring(i, 1)
                Return cleanupnumber
            End If
        Next

        mydebug.message("a", sTID & "seldap.cleanupnumber.cleaned mobile number=" & sMobile)

        'Change callled mobile to standard format 
        'Leading 0
        If sMobile.StartsWith("0") Then
            ' A leading 0 is treated as a national prefix and replaced, so "0123456" with "49"
            ' becomes "49123456".
            sMobile = AppSettings.sCountryCode & sMobile.Substring(1)
            mydebug.message("a", sTID & "seldap.cleanupnumber.Mobile Number leading 0 changed to " & sMobile)
        End If
        'Country Code
        If Not sMobile.StartsWith(AppSettings.sCountryCode) Then
            ' A number that does not already start with the country code gets it prepended, so
            ' "123456" becomes "49123456".
            sMobile = AppSettings.sCountryCode & sMobile
            mydebug.message("a", sTID & "seldap.cleanupnumber.Mobile Number country code pre-pended, changed to " & sMobile)
        End If
        'To Big
        If sMobile.Length > 18 Then
            ' The limit is checked after the country code is added, so a number that passes always
            ' fits the Int64 that getmobilenumber encodes.
            mydebug.message("a", sTID & "seldap.cleanupnumber.Mobile Number longer that 18 digits, this is to big")
            sWarning = "ERROR Mobile Number Most Not Be Longer That 18 Digits"
            Return cleanupnumber
        End If

        cleanupnumber = True

        Exit Function

errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sTID & "seldap.cleanupnumber.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


End Class
