' Writes one location-tagged value into a directory attribute that holds several such values, and
' reads two of them back. Each value is stored as "SE", one location character, then the data,
' optionally encrypted. On Active Directory each value is a separate attribute entry; on other
' directory types all values share one string joined by a separator. The write step depends on
' getonepropertybinary having just filled LDAPValue and oReturn, and the read step hands its
' arguments to gettwopropertymultithread through class fields, then switches between the two
' configured servers when a search fails or times out.
Imports System.DirectoryServices
Imports Utimaco.SafeGuard.AdministrationConsole.Scripting
Imports System.Web.Mail
Imports System.Text
Imports System.Web
Imports System.IO
Imports System.Math
Imports System.DirectoryServices.Protocols
Imports System.Threading

Partial Class seldap

    REM Included from envfile.vb
    REM End included from envfile.vb
    REM Added to seldap.get for allowing timeouts in the ldap.directory seldap.get 1 Feb 2011
    REM Added to seldap.get for allowing timeouts in the ldap.directory seldap.get 1 Feb 2011

    Public Function setonepropertymulti( _
             ByRef sDN As String, _
             ByRef sProperty As String, _
             ByRef iLocation1 As Int16, _
             ByRef sData1 As String, _
             ByRef bEncrypt As Boolean) As String

        ' PURPOSE: WRITE TEXTTO LDAP

        On Error GoTo myerror

        Const sFunctionName As String = "seldap.setonepropertymulti."

        Dim sDataWithoutLocation As String
        Dim bFound As Boolean
        Dim bFoundSafeGuardEntry As Boolean

        Dim vExistingData As Object
        Dim sLocation As String
        Dim oDE As DirectoryEntry
        Dim iErr As Int32
        Dim sErr As String
        Dim aPropertiesToLoad() As String

        Dim TheAuthenticationType As AuthenticationTypes

        Dim sCurrentThreadId As String
        ' The managed thread id prefixes every debug message, so output from concurrent calls can
        ' be told apart.
        sCurrentThreadId = "[" + Thread.CurrentThread.ManagedThreadId.ToString() + "]"

        REM LDAP encoding
        Dim LdapEncoding As System.Text.Encoding
        ' This encoding is used both to decode the stored byte values and to encode the rebuilt
        ' ones, so the two always agree.
        LdapEncoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)

        ' When bEncrypt is set, the plain data is left out of the debug log.
        mydebug.message("a", sCurrentThreadId & sFunctionName & "Location " & iLocation1 & " Data To Update=" & If(bEncrypt, "", sData1))
        bFound = False
        bFoundSafeGuardEntry = False

        REM If we are connecting using SSL
        REM authentication type must be anonymous with encryption

        TheAuthenticationType = AuthenticationTypes.ServerBind

        ' Only the last three characters of the active server string are checked, so a server
        ' given as "host:636" binds with encryption and any other value uses a server bind.
        If Right(sLdapActiveServer, 3) = "636" Then
            TheAuthenticationType = AuthenticationTypes.Encryption
        End If

        mydebug.message("a", sCurrentThreadId + sFunctionName + "Auth Type=" + TheAuthenticationType.ToString)

        ' getonepropertybinary leaves the current attribute content in the shared LDAPValue, and
        ' any result starting with "ERR" is passed straight back to the caller without writing.
        oReturn = getonepropertybinary(sDN, sProperty)

        If Left(oReturn, 3) = "ERR" Then
            setonepropertymulti = oReturn
            Exit Function
        End If

        ' LDAPValue is copied and then cleared, so a later caller cannot pick up this attribute's
        ' stale content.
        vExistingData = LDAPValue
        LDAPValue = ""
        sLocation = iLocation1

        ' Locations 0 to 9 stay as digits and larger ones become letters through Chr(n + 55), so
        ' 10 gives "A" and 15 gives "F". Either way the location is a single character, which the
        ' lookups below rely on.
        If iLocation1 > 9 Then
            sLocation = Chr(iLocation1 + 55)

        End If
        mydebug.message("a", sCurrentThreadId + sFunctionName + "sLocation1=" + sLocation)

        If bEncrypt Then
            sDataWithoutLocation = "SE" + sLocation + _cipher.EncryptISO88591(sData1, AppSettings.sKey)

            ' Everything from the first CRLF in the cipher output onward is dropped, so the stored
            ' value stays on one line.
            If InStr(sDataWithoutLocation, vbCrLf) > 0 Then
                sDataWithoutLocation = Left(sDataWithoutLocation, InStr(sDataWithoutLocation, vbCrLf) - 1)
            End If

        Else
            sDataWithoutLocation = "SE" + sLocation + sData1
        End If

        ' Any sLdapType starting with "AD" takes this multi-valued path, and every other type
        ' takes the single-string path in the Else branch.
        If Left(sLdapType, 2) = "AD" Then
            mydebug.message("a", sCurrentThreadId + sFunctionName + "Binding to LDAP with " + "LDAP://" + sLdapActiveServer + "/" + sDN + " With Admin User " + sLdapAdminUser + " and password " + "********")
            oDE = New DirectoryEntry("LDAP://" + sLdapActiveServer + "/" + sDN, sLdapAdminUser, sLdapAdminPassword, TheAuthenticationType)

            Dim iExistingsPropertyCount As Int32
            Dim aOldAD(0) As String
            aPropertiesToLoad = New String(0) {}
            aPropertiesToLoad(0) = sProperty
            ' The cache is refreshed for just this one attribute, so Count reflects the values now
            ' held on the server.
            oDE.RefreshCache(aPropertiesToLoad)
            iExistingsPropertyCount = oDE.Properties(sProperty).Count
            mydebug.message("a", sCurrentThreadId & sFunctionName & "existing property count=" & iExistingsPropertyCount)

            ' aOldAD has one slot to start with, so it only needs resizing when there are two or
            ' more existing values.
            If iExistingsPropertyCount > 1 Then
                ReDim aOldAD(iExistingsPropertyCount - 1)
            End If
            If (iExistingsPropertyCount > 0) Then
                ' vExistingData is indexed by the same positions as the refreshed property values,
                ' so both lists are assumed to hold the values in the same order.
                For iCounter As Int16 = 0 To oDE.Properties(sProperty).Count - 1
                    '  for each existing attribute value
                    Dim sLoc As String
                    mydebug.message("a", sCurrentThreadId & sFunctionName & "reading value " & iCounter)
                    sLoc = ""

                    ' With Resume Next active, a failed decode is caught by the Err.Number check
                    ' just after it and returned as an "ERR" result.
                    On Error Resume Next
                    If Err.Number = 0 Then

                        aOldAD(iCounter) = LdapEncoding.GetString(vExistingData(iCounter))
                        If Err.Number <> 0 Then setonepropertymulti = "ERR, Error reading existing data, " & Err.Description : Exit Function
                        mydebug.message("a", sCurrentThreadId & sFunctionName & "Existing Data At " & iCounter & "=" & aOldAD(iCounter))
                        ' The character at index 2 is the location tag. Entries without the "SE"
                        ' prefix are blanked, so they are left out when the values are written
                        ' back.
                        If Left(aOldAD(iCounter), 2) = "SE" Then
                            sLoc = aOldAD(iCounter).Substring(2, 1)
                            If sLoc = sLocation Then
                                aOldAD(iCounter) = sDataWithoutLocation
                                mydebug.message("a", sCurrentThreadId + sFunctionName + "ExistingData at SE" + sLoc + " Updated To " + sDataWithoutLocation)
                                bFound = True
                            End If
                        Else
                            aOldAD(iCounter) = ""
                            mydebug.message("a", sCurrentThreadId + sFunctionName + "Unknown data")
                        End If
                    End If
                Next iCounter
                On Error Resume Next
                mydebug.message("a", sCurrentThreadId + sFunctionName + "Deleting existing values")
                ' Index 0 is removed once for each value, which empties the attribute before the
                ' rebuilt list is inserted.
                For iCounter As Int16 = 0 To oDE.Properties(sProperty).Count - 1
                    oDE.Properties(sProperty).RemoveAt(0)
                Next iCounter
                On Error GoTo myerror
            End If
            If bFound = False Then
                ' iLocation1 is passed ByRef, so the caller's variable now holds the new array
                ' index. If the attribute was empty, aOldAD(0) is still blank, the new value lands
                ' at index 1, and the blank slot is skipped on write.
                iLocation1 = UBound(aOldAD) + 1
                mydebug.message("a", sCurrentThreadId + sFunctionName + "Appending Data")
                ReDim Preserve aOldAD(iLocation1)
                aOldAD(iLocation1) = sDataWithoutLocation
            End If

            mydebug.message("a", sCurrentThreadId + sFunctionName + "Writing to Property " + sProperty + " on LDAP server " + sLdapActiveServer)
            ' Going backwards while inserting at position 0 keeps the written order the same as
            ' aOldAD. For example, A, blank, C is written as C and then A, which ends as A, C.
            For iCounter As Int16 = UBound(aOldAD) To 0 Step -1
                If aOldAD(iCounter) <> "" Then
                    mydebug.message("a", sCurrentThreadId & sFunctionName & "Writing element " & iCounter & " with data " & aOldAD(iCounter))
                    Dim aTemp() As Byte
                    ReDim aTemp(aOldAD(iCounter).Length)
                    aTemp = LdapEncoding.GetBytes(aOldAD(iCounter))
                    oDE.Properties(sProperty).Insert(0, aTemp)
                End If
            Next iCounter

            REM EXISTS A HOT FIX FOR THE SPECIFIC ERROR
            REM http://support.microsoft.com/kb/331071
            REM HotFix has includes a new LDAP control that is called
            REM fast + bulk update control (LDAP SERVER_FAST_BULK_OID Object Identifier 1.2.840.113556.1.4.1781)

            On Error Resume Next
            ' Errors from the commit are captured in sErr and iErr and then handled below. This
            ' means oDE is disposed whether or not the commit succeeds.
            oDE.CommitChanges()

            sErr = Err.Description
            iErr = Err.Number
            oDE.Dispose()

            If iErr <> 0 Then
                ' These two error numbers are reported as the server not responding and logged as
                ' an LDAP timeout. Any other number is logged as fatal.
                If iErr = -2147016646 Or iErr = -2147016689 Then
                    mydebug.message("a", sCurrentThreadId + sFunctionName + "LDAP Server failed to respond")
                    setonepropertymulti = "ERR,Error Writing To LDAP, LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber)

                    log.Add(AuditLogger.MessageType.Warning, sUserID, "Error Writing To LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                    Exit Function
                End If
                mydebug.message("a", sCurrentThreadId & sFunctionName & "LDAP Error " & sErr & " " & iErr)
                setonepropertymulti = "ERR, Error writing to LDAP, " + sErr
                log.Add(AuditLogger.MessageType.Fatal, sUserID, "Error writing to ldap " + sErr, AuditLogger.AlertType.None)
                Exit Function
            End If
            On Error GoTo myerror

        Else

            Dim sNewAD As String

            Dim aOldSE() As String

            Dim iCounter As Int16
            Dim sOldADString As String
            Dim sSeparator As String
            ' The values are joined into one string, each followed by this separator. OpenLDAP
            ' uses a comma and every other non-AD type uses "#".
            sSeparator = "#"

            If sLdapType = "OpenLDAP" Then
                sSeparator = ","
            End If

            ' For this attribute, eDirectory returns bytes, so they are decoded with LdapEncoding.
            ' Other types are read as a string.
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                sOldADString = LdapEncoding.GetString(vExistingData)
            Else
                sOldADString = vExistingData
            End If


            mydebug.message("a", sCurrentThreadId + sFunctionName + "Existing Data=" + sOldADString)

            REM STEP 1
            REM FIND ANY VALUES HELD BY SAFEGUARD LDAP

            If Left(sOldADString, 2) = "SE" And InStr(sOldADString, sSeparator) > 0 Then
                ' Because every value ends with a separator, Split leaves an empty last element,
                ' which is why the loop stops at UBound - 1. For example, "SE1abc#SE2def#" splits
                ' into "SE1abc", "SE2def" and "".
                aOldSE = Split(sOldADString, sSeparator)
                For iCounter = 0 To UBound(aOldSE) - 1
                    If aOldSE(iCounter) <> "" Then
                        REM CHECK THIS VALUE IS SAFE GUARD
                        REM IF IT IS, LOOK FOR OUR LOCATION VALUE
                        mydebug.message("a", sCurrentThreadId + sFunctionName + "checking " + aOldSE(iCounter))
                        ' Comparing the first three characters matches only the entry tagged with
                        ' this location. Writing location 2 with "SE2xyz" into the example above
                        ' gives "SE1abc#SE2xyz#".
                        If Left(aOldSE(iCounter), 3) = "SE" + sLocation Then
                            REM IF WE HAVE FOUND VALUE HELD AS SE + LOCATION,
                            REM THIS IS A CHANGE TO AN EXISTING VALUE

                            mydebug.message("a", sCurrentThreadId + sFunctionName + "Found " + aOldSE(iCounter) + " Changing To " + sDataWithoutLocation)
                            aOldSE(iCounter) = sDataWithoutLocation

                            bFound = True
                            Exit For

                        Else
                            REM THIS IS AN ADDITIONAL VALUE FOR A DIFFERENT LOCATION
                        End If

                    End If
                Next
                If bFound Then
                    sNewAD = Join(aOldSE, sSeparator)
                Else
                    ' When no entry has this location, the new value is appended to the existing
                    ' string. Location 3 in the example gives "SE1abc#SE2def#SE3xyz#".
                    sNewAD = sOldADString + sDataWithoutLocation + sSeparator
                End If

            Else
                ' If the existing content does not start with "SE" or has no separator, it is
                ' replaced entirely by the new value alone.
                sNewAD = sDataWithoutLocation + sSeparator
            End If


            mydebug.message("a", sCurrentThreadId + sFunctionName + "new data to write=" + sNewAD)

            REM UPDATE OPEN LDAP WITH THE NEW STRING

            mydebug.message("a", sCurrentThreadId + sFunctionName + "Binding to LDAP with " + "LDAP://" + sLdapActiveServer + "/" + sDN + " With Admin User " + sLdapAdminUser + " and password " + "********")

            oDE = New DirectoryEntry("LDAP://" + sLdapActiveServer + "/" + sDN, sLdapAdminUser, sLdapAdminPassword, TheAuthenticationType)

            mydebug.message("a", sCurrentThreadId + sFunctionName + "Writing to Property " + sProperty + " at LDAP server " + sLdapActiveServer)

            aPropertiesToLoad = New String(0) {}
            aPropertiesToLoad(0) = sProperty
            On Error Resume Next
            oDE.RefreshCache(aPropertiesToLoad)
            ' The whole joined string replaces the attribute value in a single assignment. Errors
            ' from the refresh, the assignment or the commit are all caught by the checks that
            ' follow.
            oDE.Properties(sProperty).Value = sNewAD
            oDE.CommitChanges()

            sErr = Err.Description
            iErr = Err.Number
            oDE.Dispose()

            If iErr <> 0 Then
                If iErr = -2147016646 Or iErr = -2147016689 Then
                    mydebug.message("a", sCurrentThreadId + sFunctionName + "LDAP Server failed to respond")
                    setonepropertymulti = "ERR,Error Writing To LDAP, LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber)

                    log.Add(AuditLogger.MessageType.Warning, sUserID, "Error Writing To LDAP server " + sLdapActiveServer + " failed to respond in domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)

                    Exit Function
                End If
                mydebug.message("a", sCurrentThreadId & sFunctionName & "LDAP Error " & sErr & " " & iErr)
                setonepropertymulti = "ERR, Error writing to LDAP, " + sErr
                log.Add(AuditLogger.MessageType.Fatal, sUserID, "Error writing to ldap " + sErr, AuditLogger.AlertType.None)
                Exit Function
            End If
            On Error GoTo myerror

        End If

        mydebug.message("a", sCurrentThreadId + sFunctionName + "Returning OK")

        ' "OK" is returned only after a successful commit. Every failure returns a string starting
        ' with "ERR".
        setonepropertymulti = "OK"

        Exit Function

myerror:
        ' After logging, the error is returned and the remaining steps do not run.
        If Err.Number <> 0 Then
            mydebug.message("a", sCurrentThreadId + sFunctionName + "---------- WARNING ERROR " + Err.Description)
            ' Errors that no inline check catches come here, and the function returns "ERR," plus
            ' the error description. oDE is disposed only if it was ever created.
            setonepropertymulti = "ERR," + Err.Description
            If Not oDE Is Nothing Then oDE.Dispose()
            Exit Function
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Searches run on a worker thread so a hung server can be cut off after dLdaptimeout seconds.
    ''' The worker reads its inputs from class fields and writes its result to oReturn.
    ''' </summary>
    Public Function gettwopropertymulti(ByRef sMyDN As String, _
                                        ByRef sMyProperty As String, _
                                        ByRef iMyLocation1 As Int16, _
                                        ByRef bMyDecrypt1 As Boolean, _
                                        ByRef iMyLocation2 As Int16, _
                                        ByRef bMyDecrypt2 As Boolean) As String

        ' INPUT(S): DISTINGUISHED NAME, PROPERTY TO GET IN LDAP

        ' OUTPUT(S): DATA FROM LDAP

        ' PURPOSE: RETURN TEXT AT SPECIFIED PROPERTY FROM LDAP DIRECTORY
        '          IF LDAP DIRECTORY SPECIFIES OPENLDAP, THEN FIND FIRST OCCURANCE
        '          WHICH HAS SE AT THE BEGINNING OF THE STRING AND RETURN

        On Error GoTo myerror

        Const sFunctionName As String = "seldap.gettwopropertymulti."

        Dim iServerIndex As Int16
        Dim tSearch As Thread
        Dim sCurrentThreadId As String
        sCurrentThreadId = "[" + Thread.CurrentThread.ManagedThreadId.ToString() + "]"

        iServerIndex = 1
        ' These copies are the only way the arguments reach gettwopropertymultithread, because it
        ' takes no parameters. Overlapping calls on the same instance would share these fields.
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        iLocation1 = iMyLocation1
        iLocation2 = iMyLocation2
        bDecrypt1 = bMyDecrypt1
        bDecrypt2 = bMyDecrypt2
        mydebug.message("a", sCurrentThreadId + sFunctionName + "Active Ldap Server=" + sLdapActiveServer)
        ' If no active server has been chosen yet, the first configured server is used.
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If

        Do
            mydebug.message("a", sCurrentThreadId + sFunctionName + "Starting LDAP Search Thread")
            tSearch = New Thread(AddressOf gettwopropertymultithread)
            tSearch.IsBackground = True
            tSearch.Start()
            ' The timeout is in seconds and Join takes milliseconds. When the worker does not
            ' finish in time, it is aborted and the call is treated as a failed search.
            If tSearch.Join(dLdaptimeout * 1000) Then
                mydebug.message("a", sCurrentThreadId + sFunctionName + "thread completed OK")
            Else
                mydebug.message("a", sCurrentThreadId + sFunctionName + "### Thread Timed Out ###")
                bTryNextServer = True
                tSearch.Abort()
            End If
            tSearch = Nothing

            ' bTryNextServer is also read when the worker finishes on time, so a failure the
            ' worker reports leads to the same failover as a timeout.
            If bTryNextServer Then
                ' iServerIndex starts at 1 and increases on each switch. This allows at most two
                ' attempts, whichever server was active first.
                If iServerIndex = 2 Then
                    REM WE HAVE ALREADY TRIED BOTH
                    mydebug.message("a", sCurrentThreadId + sFunctionName + "Tried both servers, none responding")
                    log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                    gettwopropertymulti = "ERR,No LDAP servers responded for domain " + getdomainname(sDomainNumber)
                    Exit Function
                End If
                ' If the second server is "none" or empty, the call fails after the first attempt
                ' without retrying.
                If sLdapActiveServer = sLdapServer1 Then
                    REM WE HAVE JUST TIMED OUT ON SERVER 1, IS SERVER 2 SET FOR THIS DOMAIN
                    If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                        mydebug.message("a", sCurrentThreadId + sFunctionName + "2nd Server is not set")
                        log.Add(AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " + getdomainname(sDomainNumber), AuditLogger.AlertType.LDAPTimeout)
                        gettwopropertymulti = "ERR,No LDAP servers responded for domain " + getdomainname(sDomainNumber)
                        Exit Function
                    Else
                        REM TRY THE 2ND SERVER
                        mydebug.message("a", sCurrentThreadId + sFunctionName + "Trying server " + sLdapServer2)
                        sLdapActiveServer = sLdapServer2
                        ' The chosen server is saved so later runs start with it. Domain "1" uses
                        ' the plain key and other domains prefix the key with their number.
                        If sDomainNumber <> "1" Then
                            inifile.update(sDomainNumber + "LdapActiveServer", sLdapActiveServer, "")
                        Else
                            inifile.update("LdapActiveServer", sLdapActiveServer, "")

                        End If
                        iServerIndex = iServerIndex + 1
                    End If
                Else
                    REM TRY THE 1ST SERVER NOW
                    mydebug.message("a", sCurrentThreadId + sFunctionName + "Trying server " + sLdapServer1)
                    ' The current server is not server 1, so the retry goes back to server 1 and
                    ' that choice is also saved.
                    sLdapActiveServer = sLdapServer1
                    If sDomainNumber <> "1" Then
                        inifile.update(sDomainNumber + "LdapActiveServer", sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", sLdapActiveServer, "")

                    End If
                    iServerIndex = iServerIndex + 1
                End If
            Else
                REM SEARCH WAS SUCCESSFUL
                Exit Do
            End If
        Loop

        REM oReturn AND OUTPUT VALUES OF gettwopropertymulti ARE UPDATED BY
        REM gettwopropertymultithread SO NOTHING TO DO

        gettwopropertymulti = oReturn
        Exit Function

myerror:
        If Err.Number <> 0 Then
            mydebug.message("a", sCurrentThreadId + sFunctionName + "---------- WARNING ERROR " + Err.Description)
            ' Resume Next carries on at the statement after the one that failed, so the error is
            ' only logged.
            Resume Next
        End If

        Exit Function

    End Function


End Class
