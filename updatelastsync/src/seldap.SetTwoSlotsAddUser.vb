' Updates slot-tagged records held in one directory attribute, and adds a directory user with
' failover between two servers. settwopropertymulti reads the attribute's current content and
' builds two records, each "SE" plus a one-character slot tag plus the data (encrypted if
' flagged). It overwrites any records already in those slots, appends the rest, and writes
' everything back. AD stores the records as separate binary values; other directory types store
' them as one separator-joined string. addldapuser runs addldapuserthread on a background thread
' with a timeout, and when a server fails to answer it switches between the two configured servers
' and saves the choice to the ini file. Both methods rely on class state such as the active
' server, admin credentials, domain number and result fields, and report failure as strings
' beginning "ERR".
Imports System.Text
Imports System.Web.HttpUtility
Imports System.DirectoryServices
Imports System.Threading

Partial Friend Class seldap

    ''' <summary>
    ''' Returns "OK" on success or a string starting "ERR". iLocation1 and iLocation2 are ByRef, and
    ''' in the AD path a slot that has to be appended gets its variable overwritten with the array
    ''' index used, so the caller sees that index afterwards.
    ''' </summary>
    Public Function settwopropertymulti(ByRef sDN As String, ByRef sProperty As String, ByRef iLocation1 As Int16, ByRef sData1 As String, ByRef bEncrypt1 As Boolean, ByRef iLocation2 As Int16, ByRef sData2 As String, ByRef bEncrypt2 As Boolean) As String
        On Error GoTo errorhandler
        Dim threadid As Integer = Thread.CurrentThread.ManagedThreadId()
        Dim sThreadId As String = "[" & threadid.ToString & "]"
        ' The same encoding decodes the existing binary values and encodes the new ones, so it
        ' must match how the stored data was written.
        Dim textEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)
        ' Data flagged for encryption is masked in the debug log; unencrypted data is logged as
        ' given.
        mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Location " & iLocation1 & " Data To Update=" & If(bEncrypt1, "********", sData1))
        mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Location " & iLocation2 & " Data To Update=" & If(bEncrypt2, "********", sData2))
        Dim bDataUpdated1 As Boolean = False
        Dim bDataUpdated2 As Boolean = False
        Dim AuthType As AuthenticationTypes = AuthenticationTypes.ServerBind
        ' A server string ending in 636, such as "host:636", is bound with SSL; any other value
        ' uses a plain server bind.
        If Right(sLdapActiveServer, 3) = "636" Then AuthType = AuthenticationTypes.SecureSocketsLayer
        mydebug.message("a", sThreadId & "seldap.setonepropertymulti.Auth Type=" & AuthType.ToString())

        ' The attribute is read before anything is built or written, so an "ERR" from the read
        ' aborts with nothing changed.
        oReturn = getonepropertybinary(sDN, sProperty)
        'If left then it has returned a flag which could tell us something useful
        If Left(oReturn, 3) = "ERR" Then
            settwopropertymulti = oReturn
            Exit Function
        End If

        ' Keeps the value held in LDAPValue after the read, then clears LDAPValue and LDAPValue2
        ' so the raw data does not stay in the shared fields.
        Dim ExistingData = LDAPValue
        LDAPValue = ""
        LDAPValue2 = ""

        ' Slots 0 to 9 become their digit, and 10 and above become letters via Chr(n + 55), so 10
        ' gives "A" and 15 gives "F". This single character after "SE" is the only thing used to
        ' match existing records.
        Dim sLocationChar1 As String = iLocation1
        If iLocation1 > 9 Then sLocationChar1 = Chr(iLocation1 + 55)
        Dim sLocationChar2 As String = iLocation2
        If iLocation2 > 9 Then sLocationChar2 = Chr(iLocation2 + 55)
        Dim sEncrycypedDataToWrite1 As String
        If bEncrypt1 = True Then
            sEncrycypedDataToWrite1 = "SE" & sLocationChar1 & _cipher.EncryptISO88591(sData1, AppSettings.sKey)
            'check for CR\CF, if they exist then 2 or more random character sequences have been merged into the result, so remove
            'all but the first complete cyberark record.
            If InStr(sEncrycypedDataToWrite1, vbCrLf) > 0 Then sEncrycypedDataToWrite1 = Left(sEncrycypedDataToWrite1, InStr(sEncrycypedDataToWrite1, vbCrLf) - 1)
        Else
            ' Without encryption the data follows the tag unchanged, so it is stored and written
            ' to the debug log in readable form.
            sEncrycypedDataToWrite1 = "SE" & sLocationChar1 & sData1
        End If

        Dim sEncrycypedDataToWrite2 As String
        If bEncrypt2 = True Then
            sEncrycypedDataToWrite2 = "SE" & sLocationChar2 & _cipher.EncryptISO88591(sData2, AppSettings.sKey)
            'check for CR\CF, if they exist then 2 or more random character sequences have been merged into the result, so remove
            'all but the first complete cyberark record.
            If InStr(sEncrycypedDataToWrite2, vbCrLf) > 0 Then sEncrycypedDataToWrite2 = Left(sEncrycypedDataToWrite2, InStr(sEncrycypedDataToWrite2, vbCrLf) - 1)
        Else
            sEncrycypedDataToWrite2 = "SE" & sLocationChar2 & sData2
        End If


        ' AD keeps each record as its own binary value of a multi-valued attribute; every other
        ' type keeps all records in one delimited string.
        If Left(sLdapType, 2) = "AD" Then
            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser)
            Dim objldapuserEntry As New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, AuthType)
            Dim sLookfor(0) As String
            sLookfor(0) = sProperty
            ' Refreshing only this property loads its values from the server, so the count below
            ' reflects what is stored there.
            objldapuserEntry.RefreshCache(sLookfor)
            Dim iExistingCount As Integer = objldapuserEntry.Properties(sProperty).Count
            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.existing property count=" & iExistingCount)
            Dim sExistingData(0) As String
            ' The array always has at least one element. With no existing values, element 0 stays
            ' empty and is skipped on write, so appended records start at index 1.
            If iExistingCount > 1 Then ReDim sExistingData(iExistingCount - 1)
            If iExistingCount > 0 Then
                Dim i As Int16
                For i = 0 To objldapuserEntry.Properties(sProperty).Count - 1
                    mydebug.message("a", sThreadId & "seldap.settwopropertymulti.reading value " & i)
                    Dim sData As String = ""
                    On Error Resume Next
                    If Err.Number = 0 Then
                        ' ExistingData is indexed as one byte array per stored value. Resume Next
                        ' is active here, so a decode failure is caught by the check below and
                        ' returned as "ERR".
                        sExistingData(i) = textEncoding.GetString(ExistingData(i))
                        If Err.Number <> 0 Then settwopropertymulti = "ERR, Error reading existing data, " & Err.Description : Exit Function
                        mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Existing Data at " & i & "=" & sExistingData(i))
                        If Left(sExistingData(i), 2) = "SE" Then
                            ' The third character is the slot tag. Example: with values "SE1abc",
                            ' "SE3xyz" and "junk" and slots 3 and 10, "SE3xyz" is replaced by
                            ' record 1, "junk" is blanked, and slot "A" is not found, so it is
                            ' appended later.
                            Dim iLocation As String = sExistingData(i).Substring(2, 1)
                            If iLocation = sLocationChar1 Then
                                'already set, overwrite the existing data
                                sExistingData(i) = sEncrycypedDataToWrite1
                                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.ExistingData at SE" & iLocation & " Updated To " & sEncrycypedDataToWrite1)
                                bDataUpdated1 = True
                            End If
                            If iLocation = sLocationChar2 Then
                                sExistingData(i) = sEncrycypedDataToWrite2
                                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.ExistingData at SE" & iLocation & " Updated To " & sEncrycypedDataToWrite2)
                                bDataUpdated2 = True
                            End If
                        Else
                            ' Values not starting with "SE" are blanked, and blank entries are
                            ' skipped when writing, so they are removed from the attribute.
                            sExistingData(i) = ""
                            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Unknown data")
                        End If
                    End If
                Next
                'delete existing values
                On Error Resume Next
                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Deleting existing values")
                ' The For bound is fixed when the loop starts, so removing index 0 that many times
                ' empties the collection even though it shrinks on each pass.
                For i = 0 To objldapuserEntry.Properties(sProperty).Count - 1
                    objldapuserEntry.Properties(sProperty).RemoveAt(0)
                Next
                On Error GoTo errorhandler
            End If

            'If data not updated yet then append it to the array

            If bDataUpdated1 = False Then
                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Appending Data 1")
                ' An unmatched record goes one past the current end of the array, and the array is
                ' grown with Preserve to hold it.
                iLocation1 = UBound(sExistingData) + 1
                ReDim Preserve sExistingData(iLocation1)
                sExistingData(iLocation1) = sEncrycypedDataToWrite1
            End If

            If bDataUpdated2 = False Then
                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Appending Data 2")
                iLocation2 = UBound(sExistingData) + 1
                ReDim Preserve sExistingData(iLocation2)
                sExistingData(iLocation2) = sEncrycypedDataToWrite2
            End If

            Dim x As Int16
            For x = 0 To UBound(sExistingData)
                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Element " & x & "=" & sExistingData(x))
            Next


            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Writing to Property " & sProperty & " on LDAP server " & sLdapActiveServer)
            Dim iLoop As Int16
            ' Walking backwards and inserting each value at position 0 keeps the array's order. In
            ' the earlier example the result is "SE1abc", then the new slot 3 record, then the new
            ' slot A record.
            For iLoop = UBound(sExistingData) To 0 Step -1
                If sExistingData(iLoop) = "" Then
                    GoTo nextloop
                End If
                mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Writing element " & iLoop & " with data " & sExistingData(iLoop))
                Dim EncryptedDataByteArray(sExistingData(iLoop).Length()) As Byte
                EncryptedDataByteArray = textEncoding.GetBytes(sExistingData(iLoop))
                objldapuserEntry.Properties(sProperty).Insert(0, EncryptedDataByteArray)
nextloop:
            Next
            On Error Resume Next
            ' The commit runs under Resume Next so its error can be inspected. The number and
            ' description are copied before Dispose so later statements cannot change them.
            objldapuserEntry.CommitChanges()
            Dim errDesc As String = Err.Description
            Dim errNumber As Integer = Err.Number
            objldapuserEntry.Dispose()
            If errNumber <> 0 Then
                ' These two error numbers are treated as the server not responding and logged as a
                ' warning with an LDAPTimeout alert; any other commit error is logged as fatal.
                ' Both cases return "ERR".
                If errNumber = -2147016646 Or errNumber = -2147016689 Then
                    mydebug.message("a", sThreadId & "seldap.settwopropertymulti.LDAP Server failed to respond")
                    settwopropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(updatelastsync.AuditLogger.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), updatelastsync.AuditLogger.AlertType.LDAPTimeout)
                    Exit Function
                Else
                    mydebug.message("a", sThreadId & "seldap.settwopropertymulti.LDAP Error " & errDesc & " " & errNumber)
                    settwopropertymulti = "ERR, Error writing to LDAP, " & errDesc
                    log.Add(updatelastsync.AuditLogger.MessageType.Fatal, sUserID, "Error writing to ldap " & errDesc, updatelastsync.AuditLogger.AlertType.None)
                    Exit Function
                End If
            End If
            On Error GoTo errorhandler
        Else
            'OpenLDAP, update using a single string, formatted seperated by a character
            'default to a hash, a comma for OpenLDAP
            Dim sSeperator = "#"
            ' The separator is "," for OpenLDAP and "#" for every other non-AD type, and it must
            ' match the one used when the string was first written.
            If sLdapType = "OpenLDAP" Then
                sSeperator = ","
            End If

            Dim sExistingData As String
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                ' For eDirectory's teletexTerminalIdentifier the stored value is decoded from
                ' bytes; for all other cases it is converted to a string directly.
                sExistingData = textEncoding.GetString(ExistingData)
            Else
                sExistingData = ExistingData
            End If

            mydebug.message("a", sThreadId & "seldap.setonepropertymulti.Existing Data=" & sExistingData)
            Dim sData As String
            ' Records are stored as "rec#rec#" with a trailing separator, so Split leaves an empty
            ' last element. The loop stops before UBound to skip it, and Join puts the trailing
            ' separator back. Example: "SE1a#SE2b#" with slots 2 and 5 becomes "SE1a#<new 2>#",
            ' followed by "<new 5>#".
            If Left(sExistingData, 2) = "SE" And InStr(sExistingData, sSeperator) > 0 Then
                Dim aSensitiveDetails As String() = Split(sExistingData, sSeperator)
                Dim i As Int16
                For i = 0 To UBound(aSensitiveDetails) - 1
                    If aSensitiveDetails(i) <> "" Then
                        mydebug.message("a", sThreadId & "seldap.setonepropertymulti.checking " & aSensitiveDetails(i))
                        If Left(aSensitiveDetails(i), 3) = "SE" & sLocationChar1 Then
                            mydebug.message("a", sThreadId & "seldap.setonepropertymulti.Found " & aSensitiveDetails(i) & " Changing To " & sEncrycypedDataToWrite1)
                            aSensitiveDetails(i) = sEncrycypedDataToWrite1
                            bDataUpdated1 = True
                        End If
                        If Left(aSensitiveDetails(i), 3) = "SE" & sLocationChar2 Then
                            mydebug.message("a", sThreadId & "seldap.setonepropertymulti.Found " & aSensitiveDetails(i) & " Changing To " & sEncrycypedDataToWrite2)
                            aSensitiveDetails(i) = sEncrycypedDataToWrite2
                            bDataUpdated2 = True
                        End If
                    End If
                Next
                ' Any slot not found is appended after the joined string, each followed by the
                ' separator so the trailing-separator format is kept.
                If bDataUpdated1 And bDataUpdated2 Then
                    sData = Join(aSensitiveDetails, sSeperator)
                ElseIf bDataUpdated1 Then
                    sData = Join(aSensitiveDetails, sSeperator) & sEncrycypedDataToWrite2 & sSeperator
                ElseIf bDataUpdated2 Then
                    sData = Join(aSensitiveDetails, sSeperator) & sEncrycypedDataToWrite1 & sSeperator
                Else
                    ' If neither slot matched, the existing string is kept unchanged and both new
                    ' records are appended after it.
                    sData = sExistingData & sEncrycypedDataToWrite1 & sSeperator & sEncrycypedDataToWrite2 & sSeperator
                End If

            Else
                'no sensitive details at all
                sData = sEncrycypedDataToWrite1 & sSeperator & sEncrycypedDataToWrite2 & sSeperator
            End If

            ' When the existing value does not start with "SE" or has no separator, it is
            ' discarded, and sData holds only the two new records.
            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.new data to write=" & sData)


            mydebug.message("a", sThreadId & "seldap.settwoproperty.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser)
            Dim objldapuserEntry As New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, AuthType)

            Dim sLookfor(0) As String
            sLookfor(0) = sProperty
            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Writing to Property " & sProperty & " from LDAP server " & sLdapActiveServer)
            On Error Resume Next
            objldapuserEntry.RefreshCache(sLookfor)
            ' Assigning Value replaces the whole attribute with the single joined string.
            objldapuserEntry.Properties(sProperty).Value = sData
            objldapuserEntry.CommitChanges()
            Dim errDesc As String = Err.Description
            Dim errNumber As Integer = Err.Number
            objldapuserEntry.Dispose()
            If errNumber <> 0 Then
                ' Commit errors are classified the same way as in the AD path: the two
                ' not-responding codes are logged as warnings and all others as fatal.
                If errNumber = -2147016646 Or errNumber = -2147016689 Then
                    mydebug.message("a", sThreadId & "seldap.settwopropertymulti.LDAP Server failed to respond")
                    settwopropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(updatelastsync.AuditLogger.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), updatelastsync.AuditLogger.AlertType.LDAPTimeout)
                    Exit Function
                Else
                    mydebug.message("a", sThreadId & "seldap.settwopropertymulti.LDAP Error " & errDesc & " " & errNumber)
                    settwopropertymulti = "ERR, Error writing to LDAP, " & errDesc
                    log.Add(updatelastsync.AuditLogger.MessageType.Fatal, sUserID, "Error writing to ldap " & errDesc, updatelastsync.AuditLogger.AlertType.None)
                    Exit Function
                End If
            End If
            On Error GoTo errorhandler
        End If

        mydebug.message("a", sThreadId & "seldap.settwopropertymulti.Returning OK")
        settwopropertymulti = "OK"
        Exit Function
' The handler logs a warning, and Resume Next continues at the statement after the one that
' failed. Errors outside the explicit checks therefore do not stop the method, which can still
' return "OK".
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadId & "seldap.settwopropertymulti.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns whatever sReturn holds after the worker thread finishes, or "ERR" when no server
    ''' answered. At most two attempts are made.
    ''' </summary>
    Public Function addldapuser() As String
        On Error GoTo errorhandler
        Dim threadid As Integer = Thread.CurrentThread.ManagedThreadId()
        Dim sThreadId As String = "[" & threadid.ToString & "]"
        Dim iCount As Int16 = 1
        Dim thds As Threading.Thread

        mydebug.message("a", sThreadId & "seldap.addldapuser.Active Ldap Server=" & sLdapActiveServer)
        'check if an active server is set, if not try the first Server first
        If sLdapActiveServer = "" Then
            sLdapActiveServer = sLdapServer1
        End If

addnewuserretry:

        mydebug.message("a", sThreadId & "seldap.addldapuser.Starting add ldap user thread")
        ' The add runs on a background thread so a hung bind can be abandoned on timeout without
        ' keeping the process alive.
        thds = New System.Threading.Thread(AddressOf addldapuserthread)
        thds.IsBackground = True
        thds.Start()

        ' dLdaptimeout is in seconds and is converted to milliseconds for Join, so 2.5 gives 2500
        ' ms. On timeout the failover flag is set and the thread is aborted.
        If (thds.Join(CInt(dLdaptimeout * 1000))) Then
            mydebug.message("a", sThreadId & "seldap.addldapuser.thread completed OK")
        Else
            mydebug.message("a", sThreadId & "seldap.addldapuser.### Thread Timed Out ###")
            bTryNextServer = True
            thds.Abort()
        End If
        thds = Nothing
        ' The flag is checked after either outcome, so if it was already set true when a thread
        ' completes, failover still happens.
        If bTryNextServer = True Then
            ' iCount starts at 1 and rises on each retry, so the second failed attempt ends the
            ' method. For example, server1 times out, the code switches to server2 with iCount 2,
            ' server2 times out, and the method gives up.
            If iCount = 2 Then
                'tried both servers, once or twice without success, exit the script as their both down
                mydebug.message("a", sThreadId & "seldap.addldapuser.Tried both servers, none responding")
                log.Add(updatelastsync.AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), updatelastsync.AuditLogger.AlertType.LDAPTimeout)
                addldapuser = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                Exit Function
            End If

            If sLdapActiveServer = sLdapServer1 Then
                ' A second server of "none" or empty means there is nothing to fail over to, so
                ' the method fails at once.
                If sLdapServer2 = "none" Or sLdapServer2 = "" Then
                    mydebug.message("a", sThreadId & "seldap.addldapuser.2nd Server is not set")
                    log.Add(updatelastsync.AuditLogger.MessageType.Warning, sUserID, "No LDAP servers responded for domain " & getdomainname(sDomainNumber), updatelastsync.AuditLogger.AlertType.LDAPTimeout)
                    addldapuser = "ERR,No LDAP servers responded for domain " & getdomainname(sDomainNumber)
                    Exit Function
                End If
                mydebug.message("a", sThreadId & "seldap.addldapuser.Trying server " & sLdapServer2)
                sLdapActiveServer = sLdapServer2

                'Save new active LDAPserver value
                If sDomainNumber <> "1" Then
                    ' Domain "1" uses the bare key LdapActiveServer, and other domains prefix
                    ' their number (for example "2LdapActiveServer"), so the chosen server is
                    ' stored per domain.
                    inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
                Else
                    inifile.update("LdapActiveServer", sLdapActiveServer, "")
                End If

                iCount = iCount + 1
                GoTo addnewuserretry
            End If

            ' Reached when the active server is anything other than server1, so the code falls
            ' back to server1, saves it, and retries.
            mydebug.message("a", sThreadId & "seldap.addldapuser.Trying server " & sLdapServer1)
            sLdapActiveServer = sLdapServer1
            'Save new active LDAPserver value
            If sDomainNumber <> "1" Then
                inifile.update(sDomainNumber & "LdapActiveServer", sLdapActiveServer, "")
            Else
                inifile.update("LdapActiveServer", sLdapActiveServer, "")
            End If
            iCount = iCount + 1
            GoTo addnewuserretry
        End If

        ' sReturn is returned as it stands once the attempts end without a failover request.
        addldapuser = sReturn
        Exit Function
' As in the method above, errors are logged and execution resumes at the next statement instead of
' stopping the method.
errorhandler:
        If Err.Number <> 0 Then
            mydebug.message("a", sThreadId & "seldap.addldapuser.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function


End Class
