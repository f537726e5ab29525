' Reads and writes single attributes of directory objects over LDAP with DirectoryEntry, failing
' over between a first and a second configured server. The public get functions copy their
' arguments into class fields, then start a background worker thread that does the bind and fetch
' and reports back through shared fields: oReturn, bTryNextServer and LDAPValue.
' getonepropertybinary waits on its worker with a timeout and switches servers when the worker
' asks for it. getonepropertymulti runs a worker that calls getonepropertybinary itself, then
' picks out one "SE"-tagged slot from the raw values and can decrypt it. setoneproperty writes to
' the active server directly, with no thread and no retry.
Imports System.DirectoryServices


Partial Class seldap


    ''' <summary>
    ''' Returns "ERR,..." when both servers fail or no second server is set. Otherwise it returns
    ''' whatever the worker left in oReturn, with the values in LDAPValue.
    ''' </summary>
    Public Function getonepropertybinary(ByVal sMyDN As String, ByVal sMyProperty As String)
        'Get One Property

        Dim sTNo As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        ' Any runtime error jumps to PROC_ERR, which logs it and resumes at the next statement, so
        ' the function keeps going instead of raising.
        On Error GoTo PROC_ERR
        Dim iAttempt As Int16 = 1
        ' The worker thread takes no arguments, so the DN and attribute name are handed to it
        ' through these class fields; they must be set before Start.
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        mydebug.message("a", sTNo & "seldap.getonepropertybinary.Active Ldap Server=" & sLdapActiveServer)
        ' When nothing has been chosen yet, the first server becomes the active one.
        If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1

Retry:
        mydebug.message("a", sTNo & "seldap.getonepropertybinary.Starting LDAP Search Thread")
        ' A fresh thread is made on each pass through Retry, because a thread that has run cannot
        ' be started again.
        Dim ldapthread As New Threading.Thread(AddressOf getonepropertybinarythread)
        ldapthread.IsBackground = True
        ldapthread.Start()

        ' dLdaptimeout is in seconds; for example, a value of 5 gives Join a limit of 5000 ms.
        ' Join returns False if the worker is still running when the limit is reached.
        If ldapthread.Join(CType((dLdaptimeout * 1000), Integer)) Then
            mydebug.message("a", sTNo & "seldap.getonepropertybinary.thread completed OK")
        Else
            mydebug.message("a", sTNo & "seldap.getonepropertybinary.### Thread Timed Out ###")
            ' A hung bind or search counts as a failed server, so the flag is set here before the
            ' worker is aborted.
            bTryNextServer = True
            ldapthread.Abort()
        End If
        ldapthread = Nothing

        ' The worker sets bTryNextServer on its own failure paths, so a fast connection failure
        ' also leads here, not only a timeout.
        If bTryNextServer = True Then
            'try the next server
            If iAttempt = 2 Then
                mydebug.message("a", sTNo & "seldap.getonepropertybinary.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                getonepropertybinary = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function

            End If
            ' Whichever server is active, the code switches to the other one, so failover also
            ' works when the second server was already active.
            If sLdapActiveServer = sLdapServer1 Then
                'Trying second LDAP Server
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", sTNo & "seldap.getonepropertybinary.2nd Server is not set")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    getonepropertybinary = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Exit Function
                End If
                mydebug.message("a", sTNo & "seldap.getonepropertybinary.Trying server " & sLdapServer2)
                sLdapActiveServer = sLdapServer2
                ' The new active server is saved to the ini file. Domain "1" uses the plain key
                ' "LdapActiveServer"; any other domain puts its number first, for example
                ' "2LdapActiveServer".
                If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                If sDomainNumber = "1" Then inifile.update("LdapActiveServer", sLdapActiveServer, "")
                iAttempt = iAttempt + 1
                GoTo Retry

            Else
                'Trying First LDAP Server
                mydebug.message("a", sTNo & "seldap.getonepropertybinary.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                If sDomainNumber = "1" Then inifile.update("LdapActiveServer", sLdapActiveServer, "")
                iAttempt = iAttempt + 1
                GoTo Retry
            End If
        End If

        ' Reached only when no switch was needed. oReturn is "OK" or an "ERR,..." text set by the
        ' worker.
        getonepropertybinary = oReturn

        Exit Function


PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", sTNo & "seldap.getonepropertybinary.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Worker for getonepropertybinary. It binds to DistinguishedName on the active server, loads
    ''' only sProperty, and fills LDAPValue. It sets oReturn and bTryNextServer so the caller can
    ''' decide what to do next.
    ''' </summary>
    Private Sub getonepropertybinarythread()
        Dim sTNo As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        On Error GoTo PROC_ERR
        Dim bErr As Boolean = True
        Dim eAuthTypes As AuthenticationTypes
        Dim eConnect As DirectoryEntry
        Dim iErr As Int32
        Dim sErr As String
        Dim sProps() As String
        Dim pvc As PropertyValueCollection
        Dim y As Integer
        eAuthTypes = AuthenticationTypes.ServerBind
        ' An active server string ending in "636" (for example "host:636") switches the bind from
        ' ServerBind to Encryption.
        If Right(sLdapActiveServer, 3) = "636" Then eAuthTypes = AuthenticationTypes.Encryption

        mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.Bind Type=" & eAuthTypes.ToString)
        ' Only asterisks are written in place of the admin password in the debug log.
        mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & DistinguishedName & " With Admin User " & sLdapAdminUser & " and password " & "********")
        'eConnect is the Ldap entry we will search on 
        eConnect = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & DistinguishedName, sLdapAdminUser, sLdapAdminPassword, eAuthTypes)

        ' RefreshCache takes an array of names, so a one-element array limits the load to just
        ' this attribute.
        ReDim sProps(0)
        sProps(0) = sProperty
        mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.Retriving Property " & sProperty & " from LDAP server " & sLdapActiveServer)
        ' Errors are switched to Resume Next around RefreshCache, because this is where the bind
        ' actually happens; the error number is then read straight from Err.
        On Error Resume Next
        eConnect.RefreshCache(sProps)
        sErr = Err.Description
        iErr = Err.Number
        If Err.Number <> 0 Then
            ' These two error numbers are treated as the server not answering, and only they ask
            ' the caller to try the other server.
            If iErr = -2147016646 Or iErr = -2147016689 Then
                'LDAP Server Timed Out
                mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.LDAP Server failed to respond")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                oReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                eConnect.Dispose()
                Exit Sub

            Else
                ' Any other error, such as a bad DN or bad credentials, is reported without
                ' failover, since the other server would likely give the same result.
                mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.LDAP Error " & sErr & " " & iErr)
                log.Add(AuditLogger.MessageType.Warning, sUserID, "Error getting data from LDAP " & sErr, AuditLogger.AlertType.None)
                oReturn = "ERR, LDAP Connect Returned " & sErr
                bTryNextServer = False
                eConnect.Dispose()
                Exit Sub
            End If
        End If


        'OK Connnected Get the data
        'Get just the property value or values
        On Error GoTo PROC_ERR

        ' Error handling goes back to PROC_ERR here. An error from now on is logged and skipped,
        ' so oReturn can still end up "OK".
        pvc = eConnect.Properties(sProperty)

        ' For AD types, every value is copied into a new object array with exactly Count slots. A
        ' Count of 0 gives an empty array.
        If Left(sLdapType, 2) = "AD" Then
            y = (eConnect.Properties(sProperty).Count)
            mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.found " & y & " values")
            LDAPValue = New Object(y - 1) {}
            Dim i As Integer = 0
            For Each oValue In pvc
                LDAPValue(i) = oValue
                i = i + 1
            Next oValue
        Else
            ' For other directory types, LDAPValue takes the collection's Value, which is one
            ' object for a single value and an array for several. sLDAPSingleValue is only set
            ' when there is exactly one value.
            If eConnect.Properties(sProperty).Count = 1 Then sLDAPSingleValue = pvc(0)
            LDAPValue = eConnect.Properties(sProperty).Value
        End If
        eConnect.Dispose()
        ' Success also clears bTryNextServer, so a flag left set by an earlier pass does not cause
        ' another switch.
        oReturn = "OK"
        bTryNextServer = False
        Exit Sub

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", sTNo & "seldap.getonepropertybinarythread.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Writes sData as the only value of sProperty on the active server. It returns "OK" or an
    ''' "ERR,..." text, and does not fail over to the other server.
    ''' </summary>
    Public Function setoneproperty(ByRef sDN As String, ByRef sProperty As String, ByRef sData As String) As String
        'sets the ldap value and returns any error as a string 
        'No retries with other servers 

        Dim sTNo As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim eAuthTypes As AuthenticationTypes
        Dim eConnect As DirectoryEntry
        Dim iErr As Int32
        Dim sErr As String
        Dim sProps() As String
        On Error GoTo PROC_ERR

        ' When both configured attribute names equal the target attribute, the write goes to
        ' setonepropertymulti at location 7 with False instead.
        If sLdapAttribute2 = sLdapAttribute And sLdapAttribute = sProperty Then
            'Special Set Code for dual attribute
            setoneproperty = setonepropertymulti(sDN, sProperty, 7, sData, False)
            Exit Function
        End If

        'Switch to LDAPs if using 636 
        eAuthTypes = AuthenticationTypes.ServerBind
        ' As in the read worker, an active server ending in "636" switches the bind to Encryption.
        If Right(sLdapActiveServer, 3) = "636" Then eAuthTypes = AuthenticationTypes.Encryption

        mydebug.message("a", sTNo & "seldap.setoneproperty.Bind Type=" & eAuthTypes.ToString)
        mydebug.message("a", sTNo & "seldap.setoneproperty.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password " & "********")
        eConnect = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, eAuthTypes)

        mydebug.message("a", sTNo & "seldap.setoneproperty.Writing to Property " & sProperty & " from LDAP server " & sLdapActiveServer)

        ReDim sProps(0)
        sProps(0) = sProperty


        ' RefreshCache, the assignment and CommitChanges all run under Resume Next. An error from
        ' any of them stays in Err and is examined after the entry is disposed.
        On Error Resume Next
        eConnect.RefreshCache(sProps)
        eConnect.Properties(sProperty).Value = sData
        eConnect.CommitChanges()

        sErr = Err.Description
        iErr = Err.Number
        eConnect.Dispose()
        If iErr <> 0 Then
            ' The same two error numbers as in the read worker are reported as the server not
            ' answering. Both branches return an error string, and neither one retries.
            If iErr = -2147016646 Or iErr = -2147016689 Then
                'LDAP Server Timed Out
                mydebug.message("a", sTNo & "seldap.setoneproperty.LDAP Server failed to respond")
                setoneproperty = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                Call log.Add(AuditLogger.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                Exit Function

            Else
                mydebug.message("a", sTNo & "seldap.setoneproperty.LDAP Error " & sErr & " " & iErr)
                setoneproperty = "ERR, Error writing to LDAP, " & sErr
                Call log.Add(AuditLogger.MessageType.Fatal, sUserID, "Error writing to ldap " & sErr, AuditLogger.AlertType.None)
                Exit Function
            End If
        End If

        ' PROC_ERR logs any error and resumes at the next statement, so the function can still
        ' return "OK" after one.
        On Error GoTo PROC_ERR
        mydebug.message("a", sTNo & "seldap.setoneproperty.Returning OK")
        setoneproperty = "OK"
        Exit Function

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", sTNo & "seldap.setoneproperty.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Reads one tagged slot of sProperty. iMyLocation1 picks the slot (1 to 15, shown as "1" to
    ''' "9" and "A" to "F"), and bMyDecrypt1 asks for the slot's data to be decrypted. The result
    ''' text is returned and the slot's data is left in LDAPValue.
    ''' </summary>
    Public Function getonepropertymulti(ByRef sMyDN As String, ByRef sMyProperty As String, ByRef iMyLocation1 As Int16, ByRef bMyDecrypt1 As Boolean) As String
        'Get a custom property in dll in either eDirectory or AD based on a Location
        'Location1 = 1to32 or 0 to F

        Dim sTNo As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        On Error GoTo PROC_ERR
        Dim iAttempt As Int16 = 1
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        ' The location and the decrypt flag also pass to the worker through class fields.
        iLocation1 = iMyLocation1
        bDecrypt1 = bMyDecrypt1
        mydebug.message("a", sTNo & "seldap.getonepropertymulti.Active Ldap Server=" & sLdapActiveServer)
        If sLdapActiveServer = "" Then sLdapActiveServer = sLdapServer1

Retry:
        mydebug.message("a", sTNo & "seldap.getonepropertymulti.Starting LDAP Search Thread")
        ' The same Retry loop as getonepropertybinary, but here the worker does its own binary
        ' read with timeout and failover.
        Dim ldapthread As New Threading.Thread(AddressOf getonepropertymultithread)
        ldapthread.IsBackground = True
        ldapthread.Start()

        ' The worker's getonepropertybinary runs its own timeout and failover, so this waits for it.
        ldapthread.Join()
        mydebug.message("a", sTNo & "seldap.getonepropertymulti.thread completed OK")
        ldapthread = Nothing

        ' The worker clears bTryNextServer on its OK and error exits, so moving between servers is
        ' left to the inner getonepropertybinary call.
        If bTryNextServer = True Then
            'try the next server
            If iAttempt = 2 Then
                mydebug.message("a", sTNo & "seldap.getonepropertymulti.Tried both servers, none responding")
                log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                getonepropertymulti = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function
            End If

            If sLdapActiveServer = sLdapServer1 Then
                'Trying second LDAP Server
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", sTNo & "seldap.getonepropertymulti.2nd Server is not set")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    getonepropertymulti = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Exit Function
                End If
                mydebug.message("a", sTNo & "seldap.getonepropertymulti.Trying server " & sLdapServer2)
                sLdapActiveServer = sLdapServer2
                If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                If sDomainNumber = "1" Then inifile.update("LdapActiveServer", sLdapActiveServer, "")
                iAttempt = iAttempt + 1
                GoTo Retry

            Else
                'Trying First LDAP Server
                mydebug.message("a", sTNo & "seldap.getonepropertymulti.Trying server " & sLdapServer1)
                sLdapActiveServer = sLdapServer1
                If sDomainNumber <> "1" Then inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                If sDomainNumber = "1" Then inifile.update("LdapActiveServer", sLdapActiveServer, "")
                iAttempt = iAttempt + 1
                GoTo Retry
            End If
        End If

        ' On success, the chosen slot's data is in LDAPValue and every raw value is in sReturnAll.
        getonepropertymulti = oReturn

        Exit Function

PROC_ERR:
        If Err.Number <> 0 Then
            mydebug.message("a", sTNo & "seldap.getonepropertymulti.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Worker for getonepropertymulti. It reads the raw values through getonepropertybinary, turns
    ''' them into strings, and finds the one whose "SE" tag matches the wanted location.
    ''' </summary>
    Private Sub getonepropertymultithread()
        Dim sTNo As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"
        ' Byte values are decoded with the encoding named in AppSettings.sStringEncoding, so the
        ' tags and data are compared as text in that encoding.
        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
        On Error GoTo PROC_ERR
        Dim bErr As Boolean = False
        Dim eAuthTypes As AuthenticationTypes
        Dim iMe As Int16
        Dim sMyLocation As String

        eAuthTypes = AuthenticationTypes.ServerBind
        If Right(sLdapActiveServer, 3) = "636" Then eAuthTypes = AuthenticationTypes.Encryption

        mydebug.message("a", sTNo & "seldap.getonepropertymultithread.Bind Type=" & eAuthTypes.ToString)

        'Get the first value by calling standard routine to get the first value
        oReturn = getonepropertybinary(DistinguishedName, sProperty)

        ' An ERR from the inner read is passed through as it is; the failover has already been
        ' done there.
        If Left(oReturn, 3) = "ERR" Then
            'do not try to bind again as already tested with getonepropertybinarythread
            bTryNextServer = False
            Exit Sub
        End If

        mydebug.message("a", sTNo & "seldap.getonepropertymultithread.getonepropertybinary returned OK")
        Dim oLDAPValue
        ' A copy is kept because LDAPValue is reused below to hold the result.
        oLDAPValue = LDAPValue
        ' A non-AD value is one string, not an array; UBound raises and sReturnAll is left as it is.
        On Error Resume Next
        ReDim sReturnAll(UBound(oLDAPValue))
        On Error GoTo PROC_ERR

        ' LDAPValue is reset first, so if no slot matches, the result is an empty string and "OK".
        LDAPValue = ""
        Dim sLocation1 As String = CStr(iLocation1)
        ' Locations over 9 become letters by character code: 10 gives Chr(65) = "A", and 15 gives
        ' "F".
        If iLocation1 > 9 Then
            '10=A....etc
            sLocation1 = Chr(iLocation1 + 55)
        End If


        'Get data back from LDAP
        'Basic format SEA,8 byte Key, data (if any) separated with #

        If Left(sLdapType, 2) = "AD" Then
            'Read AD
            Dim apcolldata(UBound(oLDAPValue)) As String
            ' In AD, each value is its own byte array holding one slot, for example "SE7" followed
            ' by the data.
            For iMe = 0 To UBound(oLDAPValue)
                'split string in to array of aAllData
                'convert Byte Array to String
                mydebug.message("a", sTNo & "seldap.getonepropertymultithread.reading value " & iMe)
                Dim sTmpData As String = ""
                ' Each decoded value is also stored in sReturnAll at the same index, whether it is
                ' tagged or not.
                apcolldata(iMe) = enc.GetString(oLDAPValue(iMe))
                mydebug.message("a", sTNo & "seldap.getonepropertymultithread.Existing Data At " & iMe & "=" & apcolldata(iMe))
                sReturnAll(iMe) = apcolldata(iMe)

                If Left(apcolldata(iMe), 2) = "SE" Then
                    ' The third character is the location tag: "SE7abc" gives "7".
                    sMyLocation = apcolldata(iMe).Substring(2, 1)
                    If sMyLocation = sLocation1 Then
                        mydebug.message("a", sTNo & "seldap.getonepropertymultithread.ExistingData at SE" & sMyLocation & " Found " & apcolldata(iMe))
                        ' Everything after the three-character tag is the data: "SE7abc" gives
                        ' "abc". The loop does not stop, so a later value with the same tag
                        ' replaces an earlier one.
                        LDAPValue = Mid(apcolldata(iMe), 4) 'Rest is Encrypted Data

                        If bDecrypt1 = True Then
                            'Decrypt the data
                            LDAPValue = _cipher.DecryptISO88591(LDAPValue, AppSettings.sKey)
                            mydebug.message("a", sTNo & "seldap.getonepropertymultithread.Decrypted Data=" & "********")

                        End If
                    End If
                End If

            Next


        Else
            'Unable to use seperator as eD has issue with teletexterminalid being used  so # in data
            'Read EDirectory 
            Dim spValSE() As Object
            ' For other directory types, all slots are packed into one string and split apart by a
            ' separator.
            Dim spVal As String
            Dim sSeperator = "#"
            Dim sLDAPData As String
            ' OpenLDAP uses "," as the separator; every other type uses "#".
            If sLdapType = "OpenLDAP" Then sSeperator = ","
            ' On eDirectory the teletexTerminalIdentifier value comes back as bytes and must be
            ' decoded; other values are used as they are.
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                'convert Byte Array to String
                sLDAPData = enc.GetString(oLDAPValue)
            Else
                sLDAPData = oLDAPValue
            End If

            mydebug.message("a", sTNo & "seldap.getonepropertymultithread.Existing Data=" & sLDAPData)
            ' The value is only parsed if it starts with "SE" and holds at least one separator, so
            ' a single untagged value leaves the result empty.
            If Left(sLDAPData, 2) = "SE" And InStr(sLDAPData, sSeperator) > 0 Then
                ' Example: "SE1x#SE7y" splits into "SE1x" and "SE7y". Empty pieces from separators
                ' next to each other are skipped.
                spValSE = Split(sLDAPData, sSeperator)
                For Each spVal In spValSE
                    If spVal <> "" Then
                        mydebug.message("a", sTNo & "seldap.getonepropertymultithread.checking " & spVal)
                        ' The first three characters must equal "SE" plus the location character,
                        ' so "SE7y" matches location 7 and gives "y".
                        If Left(spVal, 3) = "SE" & sLocation1 Then
                            'Found Location1 LDAP Data
                            mydebug.message("a", sTNo & "seldap.getonepropertymultithread.Found " & spVal)

                            ' An empty slot such as "SE7" gives an empty string, and decrypting it
                            ' is skipped.
                            LDAPValue = Mid(spVal, 4)
                            If bDecrypt1 = True Then
                                'Decrypt the data
                                If LDAPValue <> "" Then
                                    LDAPValue = _cipher.DecryptISO88591(LDAPValue, AppSettings.sKey)
                                    mydebug.message("a", sTNo & "seldap.getonepropertymultithread.Decrypted Data=" & "********")
                                Else
                                    mydebug.message("a", sTNo & "seldap.getonepropertymultithread.No data to decrypt returning null")
                                End If
                            End If
                            ' The first matching slot wins; any later ones are ignored.
                            Exit For
                        End If
                    End If
                Next

            End If
        End If

        ' "OK" is set even when no slot matched; callers tell the two cases apart by an empty
        ' LDAPValue.
        oReturn = "OK"
        bTryNextServer = False
        Exit Sub


' Unlike the other handlers, this one stops the worker with an "ERR," result instead of resuming.
PROC_ERR:
        If Err.Number <> 0 Then
            oReturn = "ERR," & Err.Description
            mydebug.message("a", sTNo & "seldap.getonepropertymultithread.---------- WARNING ERROR " & Err.Description)
            bTryNextServer = False
            Exit Sub
        End If


    End Sub

End Class
