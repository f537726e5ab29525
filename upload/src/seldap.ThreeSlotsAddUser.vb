' Writes, creates and reads user data in an LDAP directory through System.DirectoryServices, using
' the admin account and active server held in shared fields. setthreepropertymulti stores three
' tagged values ("SE" plus a one-character slot indicator plus data, optionally encrypted) in one
' attribute. For types starting "AD" they are separate entries of a multi-valued attribute; for
' other directory types they are packed into one delimited string. addldapuser and getldapuser run
' their thread procedures through server_loop, and the workers report back through the shared
' sReturn field. Results are text that is either "OK" or starts with "ERR".
Imports System.DirectoryServices
Imports System.Text

Partial Class seldap
    ''' <summary>
    ''' addldapuserthread writes these to givenName and sn, and writes each one only when it is not
    ''' an empty string.
    ''' </summary>
    Public sFirstName As String
    Public sLastName As String
    ''' <summary>
    ''' setthreepropertymulti resets LDAPValue2 and LDAPValue3, along with LDAPValue, to empty
    ''' strings once it has copied the existing attribute value.
    ''' </summary>
    Public LDAPValue2 As Object
    Public LDAPValue3 As Object
    Friend sLdapBase As String
    ''' <summary>
    ''' The thread procedures set this to "OK" or to text starting with "ERR", and addldapuser and
    ''' getldapuser read it after server_loop returns. It is the only result channel between the
    ''' worker and its caller.
    ''' </summary>
    Public sReturn As String
    ''' <summary>
    ''' getldapuser returns this instead of sReturn when sReturn is exactly "OK".
    ''' </summary>
    Public sDecryptedUserData As String
    ''' <summary>
    ''' Replaces the value whose slot indicator matches each of the three locations and appends any
    ''' that have no match. It returns "OK" or "ERR" text. The three location parameters are ByRef,
    ''' and in the "AD" path any value that is appended overwrites the caller's location variable
    ''' with its array index.
    ''' </summary>
    Public Function setthreepropertymulti(ByRef sDN As String, ByRef sProperty As String, ByRef iLocation1 As Short, ByRef sData1 As String, ByRef bEncrypt1 As Boolean, ByRef iLocation2 As Short, ByRef sData2 As String, ByRef bEncrypt2 As Boolean, ByRef iLocation3 As Short, ByRef sData3 As String, ByRef bEncrypt3 As Boolean) As String
        On Error GoTo L0
        Dim objDE As DirectoryEntry
        Dim ADUserData() As String
        Dim LDAPHolder As Object
        Dim EncodedString As String
        Dim i As Short
        Dim iCount As Integer
        Dim sProperties() As String
        Dim sError As String
        ' The same encoding decodes the existing bytes and encodes the new ones, so stored values
        ' round-trip only while AppEnvironment.sStringEncoding is unchanged.
        Dim utf8 As Encoding = Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        Dim sData As String
        Dim sEncodedData1 As String
        Dim sEncodedData2 As String
        Dim sEncodedData3 As String
        Dim sIndicator1 As String
        Dim sIndicator2 As String
        Dim sIndicator3 As String
        Dim sExistingIndicator As String
        Dim bData1Found As Boolean
        Dim bData2Found As Boolean
        Dim bData3Found As Boolean
        Dim iErrorNumber As Integer

        Dim myAuthentication As AuthenticationTypes
        ' When a value's encrypt flag is set, its plaintext is not logged and an empty string is
        ' logged in its place.
        mydebug.message("a", "seldap.setthreepropertymulti.Location " & iLocation1 & " Data To Update=" & If(bEncrypt1, "", sData1), "")
        mydebug.message("a", "seldap.setthreepropertymulti.Location " & iLocation2 & " Data To Update=" & If(bEncrypt2, "", sData2), "")
        mydebug.message("a", "seldap.setthreepropertymulti.Location " & iLocation3 & " Data To Update=" & If(bEncrypt3, "", sData3), "")
        bData1Found = False
        bData2Found = False
        bData3Found = False
        myAuthentication = getauthenticationtype()
        mydebug.message("a", "seldap.setonepropertymulti.Auth Type=" & myAuthentication.ToString, "")
        ' getonepropertybinary returns a status string, and the existing attribute value is then
        ' taken from LDAPValue. A result starting "ERR" ends the method before anything is built
        ' or written.
        oReturn = getonepropertybinary(sDN, sProperty)
        If Left(oReturn, 3) = "ERR" Then
            setthreepropertymulti = oReturn
            Exit Function

        End If
        ' The read value is copied into LDAPHolder before LDAPValue is cleared, and all later
        ' parsing works from this copy.
        LDAPHolder = LDAPValue
        LDAPValue = ""
        LDAPValue2 = ""
        LDAPValue3 = ""
        ' Slots 0 to 9 keep their digit as the indicator, while slots above 9 become a letter
        ' through Chr(n + 55), so 10 gives "A" and 15 gives "F". Each indicator is one character,
        ' which the matching below relies on: it compares the third character, or the first three
        ' characters.
        sIndicator1 = iLocation1
        If iLocation1 > 9 Then
            sIndicator1 = Chr(iLocation1 + 55)
        End If
        sIndicator2 = iLocation2
        If iLocation2 > 9 Then
            sIndicator2 = Chr(iLocation2 + 55)
        End If
        sIndicator3 = iLocation3
        If iLocation3 > 9 Then
            sIndicator3 = Chr(iLocation3 + 55)
        End If

        'If we are storing password with AES encryption
        If bEncrypt1 Then
            ' The "SE" prefix and the indicator stay in clear text, so the slot can be matched
            ' later without decrypting. The cipher output is cut at its first CRLF, and only the
            ' text before it is stored.
            sEncodedData1 = "SE" & sIndicator1 & _cipher.EncryptISO88591(sData1, sKey)
            If InStr(sEncodedData1, vbCrLf) > 0 Then
                sEncodedData1 = Left(sEncodedData1, InStr(sEncodedData1, vbCrLf) - 1)
            End If
        Else
            ' Without encryption the data follows the prefix unchanged; for example, slot 3 with
            ' data "abc" becomes "SE3abc".
            sEncodedData1 = "SE" & sIndicator1 & sData1
        End If


        'If we are storing password with AES encryption
        If bEncrypt2 Then
            sEncodedData2 = "SE" & sIndicator2 & _cipher.EncryptISO88591(sData2, sKey)
            If InStr(sEncodedData2, vbCrLf) > 0 Then
                sEncodedData2 = Left(sEncodedData2, InStr(sEncodedData2, vbCrLf) - 1)
            End If
        Else
            sEncodedData2 = "SE" & sIndicator2 & sData2
        End If

        'If we are storing password with AES encryption
        If bEncrypt3 Then
            sEncodedData3 = "SE" & sIndicator3 & _cipher.EncryptISO88591(sData3, sKey)
            If InStr(sEncodedData3, vbCrLf) > 0 Then
                sEncodedData3 = Left(sEncodedData3, InStr(sEncodedData3, vbCrLf) - 1)
            End If
        Else
            sEncodedData3 = "SE" & sIndicator3 & sData3
        End If

        ' Types beginning "AD" keep each tagged value as its own entry of a multi-valued
        ' attribute. Every other type keeps them as one delimited string.
        Select Case Left(sLdapType, 2)
            Case "AD"
                mydebug.message("a", "seldap.setthreepropertymulti.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "")
                objDE = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, myAuthentication)
                sProperties = {sProperty}
                ' Refreshing only this property makes Count and the later Properties edits reflect
                ' the values currently on the server.
                objDE.RefreshCache(sProperties)
                iCount = objDE.Properties(sProperty).Count
                mydebug.message("a", "seldap.setthreepropertymulti.existing property count=" & iCount, "")

                ' The array always has at least one slot. With no existing values, slot 0 stays
                ' Nothing; Len of Nothing is 0, so the length check in the write loop skips it.
                ReDim ADUserData(0)
                If iCount > 1 Then
                    ReDim ADUserData(iCount - 1)
                End If
                If iCount > 0 Then
                    For i = 0 To objDE.Properties(sProperty).Count - 1
                        mydebug.message("a", "seldap.setthreepropertymulti.reading value " & i, "")
                        ' Resume Next is active inside the loop, so a failure while decoding is
                        ' caught by the Err check right after it and returned as "ERR" text.
                        On Error Resume Next
                        If Err.Number = 0 Then

                            ' Existing entries are decoded from the byte arrays in LDAPHolder,
                            ' using the same index as the directory values.
                            ADUserData(i) = utf8.GetString(LDAPHolder(i))
                            If Err.Number <> 0 Then setthreepropertymulti = "ERR, Error reading existing data, " & Err.Description : Exit Function
                            mydebug.message("a", "seldap.setthreepropertymulti.Existing Data at " & i & "=" & ADUserData(i), "")
                            ' The third character of an "SE" value is its slot. If it equals one
                            ' of the three indicators, the entry is replaced by the new encoded
                            ' value and flagged as found, so it is not appended again. For
                            ' example, "SE2old" with iLocation2 = 2 becomes sEncodedData2.
                            If Left(ADUserData(i), 2) = "SE" Then
                                sExistingIndicator = ADUserData(i).Substring(2, 1)
                                If sExistingIndicator = sIndicator1 Then
                                    ADUserData(i) = sEncodedData1
                                    mydebug.message("a", "seldap.setthreepropertymulti.ExistingData at SE" & sExistingIndicator & " Updated To " & sEncodedData1, "")
                                    bData1Found = True
                                End If
                                If sExistingIndicator = sIndicator2 Then
                                    ADUserData(i) = sEncodedData2
                                    mydebug.message("a", "seldap.setthreepropertymulti.ExistingData at SE" & sExistingIndicator & " Updated To " & sEncodedData2, "")
                                    bData2Found = True
                                End If
                                If sExistingIndicator = sIndicator3 Then
                                    ADUserData(i) = sEncodedData3
                                    mydebug.message("a", "seldap.setthreepropertymulti.ExistingData at SE" & sExistingIndicator & " Updated To " & sEncodedData3, "")
                                    bData3Found = True
                                End If
                            Else
                                'It is not one of my values so set to nothing
                                ADUserData(i) = ""
                                ' An entry without the "SE" prefix has just been emptied, so the
                                ' length check in the write loop drops it from the rewritten
                                ' attribute.
                                mydebug.message("a", "seldap.setthreepropertymulti.Unknown data", "")
                            End If
                        End If
                    Next
                    On Error Resume Next
                    mydebug.message("a", "seldap.setthreepropertymulti.Deleting existing values", "")
                    ' The loop bound is evaluated once, so removing index 0 Count times empties
                    ' the cached attribute before the array is written back in full.
                    For i = 0 To objDE.Properties(sProperty).Count - 1
                        objDE.Properties(sProperty).RemoveAt(0)
                    Next
                    On Error GoTo L0
                End If
                ' Each value not found gets a new slot at UBound + 1. For example, with two
                ' unmatched existing entries, data 1, 2 and 3 land at indexes 2, 3 and 4.
                If Not bData1Found Then
                    mydebug.message("a", "seldap.setthreepropertymulti.Appending Data 1", "")
                    iLocation1 = UBound(ADUserData) + 1
                    ReDim Preserve ADUserData(iLocation1)
                    ADUserData(iLocation1) = sEncodedData1
                End If
                If Not bData2Found Then
                    mydebug.message("a", "seldap.setthreepropertymulti.Appending Data 2", "")
                    iLocation2 = UBound(ADUserData) + 1
                    ReDim Preserve ADUserData(iLocation2)
                    ADUserData(iLocation2) = sEncodedData2
                End If

                If Not bData3Found Then
                    mydebug.message("a", "seldap.setthreepropertymulti.Appending Data 3", "")
                    iLocation3 = UBound(ADUserData) + 1
                    ReDim Preserve ADUserData(iLocation3)
                    ADUserData(iLocation3) = sEncodedData3
                End If
                For i = 0 To UBound(ADUserData)
                    mydebug.message("a", "seldap.setthreepropertymulti.Element " & i & "=" & ADUserData(i), "")
                Next
                mydebug.message("a", "seldap.setthreepropertymulti.Writing to Property " & sProperty & " on LDAP server " & sLdapActiveServer, "")
                ' Walking backwards and inserting each entry at index 0 keeps the array order: for
                ' [a, b, c], c is inserted, then b before it, then a. Entries shorter than four
                ' characters are not written, so they vanish from the attribute. These are emptied
                ' unknown values, the unused slot 0, or a bare three-character tag with no data.
                For i = UBound(ADUserData) To 0 Step -1
                    '
                    ' Some directories hold malformed records, so as a stop-gap we need a way to
                    ' ignore these messed up records.
                    '
                    If Len(ADUserData(i)) < 4 Then
                        ' This is messed up. We are going to ignore this "blank" entry.
                        mydebug.message("a", "seldap.setthreepropertymulti.element " & i & " blank, skipping it", "")
                    Else
                        mydebug.message("a", "seldap.setthreepropertymulti.Writing element " & i & " with data " & ADUserData(i), "")
                        ' The buffer sized from the character count is replaced by the result of
                        ' GetBytes, so the byte length comes from the encoding.
                        Dim data(ADUserData(i).Length) As [Byte]

                        data = utf8.GetBytes(ADUserData(i))
                        objDE.Properties(sProperty).Insert(0, data)
                    End If
                Next


                On Error Resume Next
                ' The commit runs under Resume Next so its error number can be inspected. The code
                ' treats these two numbers as the server failing to respond and audit-logs them as
                ' a warning; any other error is logged as fatal. Both cases return "ERR" text and
                ' exit.
                objDE.CommitChanges()
                sError = Err.Description
                iErrorNumber = Err.Number
                If iErrorNumber <> 0 Then
                    If iErrorNumber = -2147016646 Or iErrorNumber = -2147016689 Then
                        mydebug.message("a", "seldap.setthreepropertymulti.LDAP Server failed to respond", "")
                        setthreepropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                        log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.None)
                        Exit Function
                    Else
                        mydebug.message("a", "seldap.setthreepropertymulti.LDAP Error " & sError & " " & iErrorNumber, "")
                        setthreepropertymulti = "ERR, Error writing to LDAP, " & sError
                        log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sError, AuditLog.AlertType.None)

                    End If
                    Exit Function
                End If
                ' This restores the jump to L0 for the rest of the method.
                On Error GoTo L0

            Case Else
                'Data is stored as a delimited set
                Dim sEnvDelimiter As String = "#"
                ' The delimiter is "#" for every type except "OpenLDAP", which uses ",".
                If sLdapType = "OpenLDAP" Then
                    sEnvDelimiter = ","
                End If


                ' Only the eDirectory teletexTerminalIdentifier attribute is decoded from bytes
                ' here. Every other case takes the held value directly as a string.
                If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                    sData = utf8.GetString(LDAPHolder)
                Else
                    sData = LDAPHolder
                End If
                mydebug.message("a", "seldap.setonepropertymulti.Existing Data=" & sData, "")

                ' Only a value that starts with "SE" and contains the delimiter is parsed slot by
                ' slot. Anything else, including an empty value, is replaced wholesale by the
                ' three new values.
                If Left(sData, 2) = "SE" And InStr(sData, sEnvDelimiter) > 0 Then
                    'It is a set of delimited values, so check each if it is one of mine
                    Dim sSplitData() As String = Split(sData, sEnvDelimiter)
                    ' Values are written with a trailing delimiter, so the split ends with an
                    ' empty element, and the loop stops before it. For example, "SE1abc#SE2def#"
                    ' splits into ["SE1abc", "SE2def", ""], and only the first two are checked.
                    For i = 0 To UBound(sSplitData) - 1
                        If sSplitData(i) <> "" Then
                            mydebug.message("a", "seldap.setonepropertymulti.checking " & sSplitData(i), "")
                            ' Each element is matched on its first three characters, that is "SE"
                            ' plus the indicator.
                            If Left(sSplitData(i), 3) = "SE" & sIndicator1 Then
                                mydebug.message("a", "seldap.setonepropertymulti.Found " & sSplitData(i) & " Changing To " & sEncodedData1, "")
                                sSplitData(i) = sEncodedData1
                                bData1Found = True
                            End If
                            If Left(sSplitData(i), 3) = "SE" & sIndicator2 Then
                                mydebug.message("a", "seldap.setonepropertymulti.Found " & sSplitData(i) & " Changing To " & sEncodedData2, "")
                                sSplitData(i) = sEncodedData2
                                bData2Found = True
                            End If
                            If Left(sSplitData(i), 3) = "SE" & sIndicator3 Then
                                mydebug.message("a", "seldap.setonepropertymulti.Found " & sSplitData(i) & " Changing To " & sEncodedData3, "")
                                sSplitData(i) = sEncodedData3
                                bData3Found = True
                            End If

                        End If
                    Next
                    ' Join restores the trailing delimiter from the empty last element, so each
                    ' missing value is appended after it and followed by its own delimiter. For
                    ' example, if only 1 and 2 are found, the result is "SE1new#SE2new#" followed
                    ' by sEncodedData3 & "#". When none are found, all three are appended to the
                    ' original sData.
                    If bData1Found And bData2Found And bData3Found Then
                        'Overwriting existing record
                        EncodedString = Join(sSplitData, sEnvDelimiter)
                    ElseIf bData1Found And bData2Found And Not bData3Found Then
                        'Overwriting Record 1 and 2. Need to append 3
                        EncodedString = Join(sSplitData, sEnvDelimiter) & sEncodedData3 & sEnvDelimiter
                    ElseIf bData1Found And Not bData2Found And bData3Found Then
                        'Overwriting Record 1 and 3. Need to append 2
                        EncodedString = Join(sSplitData, sEnvDelimiter) & sEncodedData2 & sEnvDelimiter
                    ElseIf bData1Found And Not bData2Found And Not bData3Found Then
                        'Overwriting Record 1 only. Need to append 2 and 3
                        EncodedString = Join(sSplitData, sEnvDelimiter) & sEncodedData2 & sEnvDelimiter & sEncodedData3 & sEnvDelimiter
                    ElseIf Not bData1Found And bData2Found And bData3Found Then
                        'Overwriting Record 2 and 3. Need to append 1
                        EncodedString = Join(sSplitData, sEnvDelimiter) & sEncodedData1 & sEnvDelimiter
                    ElseIf Not bData1Found And bData2Found And Not bData3Found Then
                        'Overwriting Record 2 only. Need to append 1 and 3
                        EncodedString = Join(sSplitData, sEnvDelimiter) & sEncodedData1 & sEnvDelimiter & sEncodedData3 & sEnvDelimiter
                    ElseIf Not bData1Found And Not bData2Found And bData3Found Then
                        'Overwriting Record 3 only. Need to append 1 and 2
                        EncodedString = Join(sSplitData, sEnvDelimiter) & sEncodedData1 & sEnvDelimiter & sEncodedData2 & sEnvDelimiter
                    Else
                        'Appending a new record
                        EncodedString = sData & sEncodedData1 & sEnvDelimiter & sEncodedData2 & sEnvDelimiter & sEncodedData3 & sEnvDelimiter
                    End If
                Else
                    'Is is not delimited
                    EncodedString = sEncodedData1 & sEnvDelimiter & sEncodedData2 & sEnvDelimiter & sEncodedData3 & sEnvDelimiter
                End If
                mydebug.message("a", "seldap.setthreepropertymulti.new data to write=" & EncodedString, "")
                mydebug.message("a", "seldap.settwoproperty.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "")

                ' The bind happens only after the new string is built, using the same admin
                ' credentials as the "AD" path.
                objDE = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, myAuthentication)

                sProperties = {sProperty}

                mydebug.message("a", "seldap.setthreepropertymulti.Writing to Property " & sProperty & " from LDAP server " & sLdapActiveServer, "")
                ' The whole delimited string replaces the property value in a single commit.
                ' Errors are classified as in the "AD" path, except that a non-responding server
                ' is audit-logged with the LDAPTimeout alert type.
                On Error Resume Next
                objDE.RefreshCache(sProperties)
                objDE.Properties(sProperty).Value = EncodedString
                objDE.CommitChanges()
                sError = Err.Description
                iErrorNumber = Err.Number
                If iErrorNumber <> 0 Then
                    If iErrorNumber = -2147016646 Or iErrorNumber = -2147016689 Then
                        'E.g. LDAP Server has fallen over and is not responding
                        'If we receive this error then exit with the LDAP not running error
                        mydebug.message("a", "seldap.setthreepropertymulti.LDAP Server failed to respond", "")
                        setthreepropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)

                        log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)

                        Exit Function
                    Else

                        mydebug.message("a", "seldap.setthreepropertymulti.LDAP Error " & sError & " " & iErrorNumber, "")
                        setthreepropertymulti = "ERR, Error writing to LDAP, " & sError

                        log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sError, AuditLog.AlertType.None)
                        Exit Function
                    End If
                End If
                On Error GoTo L0
        End Select
        mydebug.message("a", "seldap.setthreepropertymulti.Returning OK", "")

        ' "OK" is reached only after a commit that raised no error.
        setthreepropertymulti = "OK"

        Exit Function
' Errors outside the Resume Next regions land here; they are logged for debugging and returned as
' "ERR, " followed by the description.
L0:
        ' Errors outside the Resume Next sections are logged and returned as text starting with
        ' ERR.
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.setthreepropertymulti.---------- WARNING ERROR " & Err.Description, "")
            setthreepropertymulti = "ERR, " & Err.Description
            Exit Function

        End If
    End Function
    ''' <summary>
    ''' Runs addldapuserthread through server_loop, then returns the sReturn text that the thread
    ''' left behind.
    ''' </summary>
    Public Function addldapuser() As String
        server_loop(New Threading.ThreadStart(AddressOf addldapuserthread))

        addldapuser = sReturn
        Exit Function

        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.addldapuser.---------- WARNING ERROR " & Err.Description, "")
            Resume Next

        End If
    End Function

    ''' <summary>
    ''' Creates an entry named "CN=" &amp; sUserID under the bind path, fills in the name attributes
    ''' and commits it. The outcome is reported through sReturn and bTryNextServer instead of a
    ''' return value.
    ''' </summary>
    Private Sub addldapuserthread()
        On Error GoTo L0

        Dim objADCon As DirectoryEntry
        Dim objADuser As DirectoryEntry


        Dim myAuthentication As AuthenticationTypes
        Dim sMyBase As String
        Dim sChild As String
        Dim sProperty As String
        Dim sError As String
        Dim iErrorNumber As Integer
        myAuthentication = getauthenticationtype()
        mydebug.message("a", "seldap.addldapuserthread.Auth Type=" & myAuthentication.ToString, "")
        mydebug.message("a", "seldap.addldapuserthread.UserID=" & sUserID, "")

        sMyBase = ""
        If sLdapBase <> "" Then
            sMyBase = "/" & sLdapBase
        End If

        mydebug.message("a", "seldap.addldapuserthread.Binding to LDAP://" & sLdapActiveServer & sMyBase & " with user " & sLdapAdminUser & " and password ", "")

        objADCon = New DirectoryEntry("LDAP://" & sLdapActiveServer & sMyBase, sLdapAdminUser, sLdapAdminPassword, myAuthentication)


        mydebug.message("a", "seldap.addldapuserthread.Creating User " & sUserID & " in LDAP server " & sLdapActiveServer, "")
        ' From here on, any failure during creation leaves its number in Err, and the
        ' classification below reads it.
        On Error Resume Next

        ' The object class is "User" by default and "inetOrgPerson" for OpenLDAP. The naming
        ' prefix is "CN=" in both cases.
        sProperty = "User"
        sChild = "CN="

        If sLdapType = "OpenLDAP" Then
            sProperty = "inetOrgPerson"
        End If
        mydebug.message("a", "seldap.addldapuserthread.children.add=" & sChild & sUserID & "," & sProperty, "")


        objADuser = objADCon.Children.Add(sChild & sUserID, sProperty)
        ' Attributes are filled in and committed only when Add itself raised no error.
        If Err.Number = 0 Then
            ' Mono's directory client sends only the properties set, so the class is set here too.
            If objADuser.Properties("objectClass").Count = 0 Then objADuser.Properties("objectClass").Add(sProperty)
            ' displayName always receives the user ID. givenName and sn are added only when not
            ' empty, and uid is added only for OpenLDAP.
            objADuser.Properties("displayName").Value = sUserID

            If sFirstName <> "" Then objADuser.Properties("givenName").Add(sFirstName)
            If sLastName <> "" Then objADuser.Properties("sn").Add(sLastName)
            If sLdapType = "OpenLDAP" Then
                objADuser.Properties("uid").Add(sUserID)
            End If

            objADuser.CommitChanges()
        End If

        ' For the two not-responding numbers, bTryNextServer is set True; for every other error it
        ' is set False. Both cases put "ERR" text in sReturn and exit without ever setting "OK".
        sError = Err.Description
        iErrorNumber = Err.Number
        If Err.Number <> 0 Then
            If iErrorNumber = -2147016646 Or iErrorNumber = -2147016689 Then
                'E.g. LDAP Server has fallen over and is not responding
                'If we receive this error then exit with the LDAP not running error
                mydebug.message("a", "seldap.addldapuserthread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                sReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub
            Else

                mydebug.message("a", "seldap.addldapuserthread.LDAP Error " & sError & " " & iErrorNumber, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sError, AuditLog.AlertType.None)
                sReturn = "ERR, LDAP Connect Returned " & sError
                bTryNextServer = False
                Exit Sub
            End If

        End If
        On Error GoTo L0
        mydebug.message("a", "seldap.addldapuserthread.Returning OK", "")

        sReturn = "OK"


        Exit Sub
' Errors outside the Resume Next region are logged, and execution resumes at the statement after
' the one that failed.
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.addldapuserthread.---------- WARNING ERROR " & Err.Description, "")
            Resume Next

        End If
    End Sub


    ''' <summary>
    ''' Runs getldapuserthread through server_loop. If sReturn is "OK" it returns
    ''' sDecryptedUserData; otherwise it returns the sReturn error text.
    ''' </summary>
    Public Function getldapuser() As String

        server_loop(New Threading.ThreadStart(AddressOf getldapuserthread))
        If sReturn = "OK" Then

            getldapuser = sDecryptedUserData
        Else
            getldapuser = sReturn

            Exit Function


            If Err.Number <> 0 Then
                mydebug.message("a", "seldap.getldapuser.---------- WARNING ERROR " & Err.Description, "")
                Resume Next

            End If
        End If
    End Function


End Class
