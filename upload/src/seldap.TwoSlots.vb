' Reads and writes two numbered slots packed into one LDAP attribute, each stored as "SE", a
' one-character slot id, then data that may be encrypted. gettwopropertymulti copies its arguments
' into class fields and has server_loop run gettwopropertymultithread. That routine reads the raw
' attribute and leaves the slot contents in LDAPValue and LDAPValue2, with a status in oReturn.
' settwopropertymulti reads the current value with getonepropertybinary, replaces or appends both
' slot entries and commits the result. For "AD" types each slot is a separate byte value of a
' multi-valued attribute; for other types all entries share one string with a "#" delimiter, or
' "," for OpenLDAP.
Imports System.DirectoryServices
Friend Partial Class seldap
    ''' <summary>
    ''' Shared ini helper; the read routine points its sInifile at server.ini under
    ''' sInstallDirFromEnv on every call.
    ''' </summary>
    Dim inifile As inifile
    ''' <summary>
    ''' Second slot number and decrypt flag, held in fields because the read routine is run by
    ''' server_loop with no arguments; the first slot uses the shared iLocation1 and bDecrypt1.
    ''' </summary>
    Private iLocation2 As Int16
    Private bDecrypt2 As Boolean
    ''' <summary>
    ''' Returns oReturn as left by the read routine: "OK" with the slot values in LDAPValue and
    ''' LDAPValue2, or a string starting "ERR". The ByRef arguments are only read here.
    ''' </summary>
    Public Function gettwopropertymulti(ByRef sMyDN As String, ByRef sMyProperty As String, ByRef iMyLocation1 As Int16, ByRef bMyDecrypt1 As Boolean, ByRef iMyLocation2 As Int16, ByRef bMyDecrypt2 As Boolean) As String
        On Error GoTo WARNING
        DistinguishedName = sMyDN
        sProperty = sMyProperty
        iLocation1 = iMyLocation1
        iLocation2 = iMyLocation2
        bDecrypt1 = bMyDecrypt1
        bDecrypt2 = bMyDecrypt2
        ' The read routine clears bTryNextServer only when it succeeds; its error path leaves that
        ' flag unchanged.
        server_loop(AddressOf gettwopropertymultithread)
        Return oReturn

' Any error is logged and execution resumes at the next statement, so the function still reaches
' Return oReturn.
WARNING:
        If Err.Number Then
            mydebug.message("a", "seldap.gettwopropertymulti.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' A slot that is not found leaves its result as an empty string, because both results are
    ''' cleared before parsing.
    ''' </summary>
    Private Sub gettwopropertymultithread()
        On Error GoTo WARNING
        Dim aEncoder As System.Text.Encoding = System.Text.Encoding.GetEncoding(sStringEncoding)
        inifile.sInifile = sInstallDirFromEnv & "server.ini"
        Dim iauthtype As System.DirectoryServices.AuthenticationTypes
        iauthtype = getauthenticationtype()
        mydebug.message("a", "seldap.gettwopropertymultithread.Auth Type=" & iauthtype.ToString())
        Dim sSlot1 As String
        Dim sSlot2 As String
        Dim iCount As Int16
        ' Leaves the raw attribute in LDAPValue and a status in oReturn; an "ERR" status ends the
        ' routine with that status kept.
        getonepropertybinarythread()

        If Left(oReturn, 3) = "ERR" Then
            Exit Sub
        End If

        ' The raw value is copied out first because LDAPValue is reused for the slot-1 result.
        Dim oExistingDataBin As Object = LDAPValue
        LDAPValue = ""
        LDAPValue2 = ""
        ' Slot numbers 0 to 9 stay as their digit; 10 and above become letters, e.g. 10 gives
        ' Chr(65) = "A" and 15 gives "F", so every slot id is one character.
        sSlot1 = iLocation1
        If iLocation1 > 9 Then
            sSlot1 = Chr(iLocation1 + 55)
        End If
        sSlot2 = iLocation2
        If iLocation2 > 9 Then
            sSlot2 = Chr(iLocation2 + 55)
        End If
        ' The raw value is indexed as an array with one byte array per attribute value, each
        ' decoded with sStringEncoding.
        If Left(sLdapType, 2) = "AD" Then
            Dim aExistingData(UBound(oExistingDataBin)) As String
            For iCount = 0 To UBound(oExistingDataBin)
                mydebug.message("a", "seldap.gettwopropertymultithread.reading value " & iCount)
                aExistingData(iCount) = aEncoder.GetString(oExistingDataBin(iCount))
                mydebug.message("a", "seldap.gettwopropertymultithread.Existing Data At " & iCount & "=" & aExistingData(iCount))
                ' The third character is the slot id and the payload starts at the fourth, since
                ' Mid is 1-based; e.g. "SEBxyz" is slot 11 with payload "xyz".
                If Left(aExistingData(iCount), 2) = "SE" Then
                    Dim sLocation As String = aExistingData(iCount).Substring(2, 1)
                    ' Both slots are tested independently, so if both slot numbers are equal the
                    ' same entry fills both results.
                    If sLocation = sSlot1 Then
                        mydebug.message("a", "seldap.gettwopropertymultithread.ExistingData at SE" & sLocation & " Found " & aExistingData(iCount))
                        LDAPValue = Mid(aExistingData(iCount), 4)
                        If bDecrypt1 Then
                            ' An empty payload is not passed to the decryptor and the result stays
                            ' empty.
                            If LDAPValue <> "" Then
                                LDAPValue = _cipher.DecryptISO88591(LDAPValue, sKey)
                                mydebug.message("a", "seldap.gettwopropertymultithread.Decrypted Data=", "********")
                            Else
                                mydebug.message("a", "seldap.gettwopropertymultithread.No DataTo Decrypt returning null")
                            End If
                        End If
                    End If
                    If sLocation = sSlot2 Then
                        mydebug.message("a", "seldap.gettwopropertymultithread.ExistingData at SE" & sLocation & " Found " & aExistingData(iCount))
                        LDAPValue2 = Mid(aExistingData(iCount), 4)
                        If bDecrypt2 Then
                            If LDAPValue2 <> "" Then
                                LDAPValue2 = _cipher.DecryptISO88591(LDAPValue2, sKey)
                                mydebug.message("a", "seldap.gettwopropertymultithread.Decrypted Data=", "********")
                            Else
                                mydebug.message("a", "seldap.gettwopropertymultithread.No data to decrypt returning null")
                            End If
                        End If
                    End If
                End If
            Next
        Else
            ' All slots share one string value, e.g. "SE1abc#SE2xyz#" with the "#" delimiter.
            Dim sExistingData As String
            Dim sDelimiter As String = "#"
            If sLdapType = "OpenLDAP" Then
                sDelimiter = ","
            End If
            ' eDirectory's teletexTerminalIdentifier comes back as bytes and is decoded; other
            ' properties are used directly as a string.
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                sExistingData = aEncoder.GetString(oExistingDataBin)
            Else
                sExistingData = oExistingDataBin

            End If
            mydebug.message("a", "seldap.setonepropertymulti.Existing Data=" & sExistingData)
            ' Parsing happens only when the value starts with an entry and contains a delimiter;
            ' otherwise both results stay empty.
            If Left(sExistingData, 2) = "SE" And InStr(sExistingData, sDelimiter) > 0 Then
                Dim aExistingData() As String = Split(sExistingData, sDelimiter)

                For Each sEntry As String In aExistingData
                    If sEntry <> "" Then
                        mydebug.message("a", "seldap.setonepropertymulti.checking " & sEntry)
                        ' Matches on the first three characters, e.g. slot 2 matches "SE2"; a
                        ' later entry with the same prefix overwrites an earlier one.
                        If Left(sEntry, 3) = "SE" & sSlot1 Then
                            mydebug.message("a", "seldap.setonepropertymulti.Found " & sEntry)
                            LDAPValue = Mid(sEntry, 4)
                            If bDecrypt1 Then
                                LDAPValue = _cipher.DecryptISO88591(LDAPValue, sKey)
                                mydebug.message("a", "seldap.getonepropertymultithread.Decrypted Data=", "********")
                            End If
                        End If
                        If Left(sEntry, 3) = "SE" & sSlot2 Then
                            mydebug.message("a", "seldap.setonepropertymulti.Found " & sEntry)
                            LDAPValue2 = Mid(sEntry, 4)
                            If bDecrypt2 Then
                                LDAPValue2 = _cipher.DecryptISO88591(LDAPValue2, sKey)
                                mydebug.message("a", "seldap.getonepropertymultithread.Decrypted Data=", "********")
                            End If
                        End If
                    End If
                Next
            End If
        End If
        ' Only this success path clears bTryNextServer.
        oReturn = "OK"
        bTryNextServer = False
        Exit Sub

' Any runtime error ends the routine with an "ERR, Error reading from LDAP" status; slot values
' already found stay in LDAPValue and LDAPValue2.
WARNING:
        If Err.Number Then
            mydebug.message("a", "seldap.getonepropertymultithread.---------- WARNING ERROR " & Err.Description)
            oReturn = "ERR, Error reading from LDAP, " & Err.Description
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Replaces the entry of each slot if one exists and appends it otherwise, then commits.
    ''' Returns "OK" or a string starting "ERR". On the AD path the ByRef iLocation1 and iLocation2
    ''' are overwritten with the array index an appended entry went to.
    ''' </summary>
    Public Function settwopropertymulti(ByRef sDN As String, ByRef sProperty As String, ByRef iLocation1 As Int16, ByRef sData1 As String, _
     ByRef bEncrypt1 As Boolean, ByRef iLocation2 As Int16, ByRef sData2 As String, ByRef bEncrypt2 As Boolean) As String
        On Error GoTo WARNING
        Dim aEncoder As System.Text.Encoding = System.Text.Encoding.GetEncoding(sStringEncoding)
        mydebug.message("a", "seldap.settwopropertymulti.Location " & iLocation1 & " Data To Update=", "********")
        mydebug.message("a", "seldap.settwopropertymulti.Location " & iLocation2 & " Data To Update=", "********")
        Dim oExistingDataBin
        Dim iCount As Int16
        Dim bUpdated1 As Boolean = False
        Dim bUpdated2 As Boolean = False
        Dim iauthtype As System.DirectoryServices.AuthenticationTypes
        iauthtype = getauthenticationtype()
        mydebug.message("a", "seldap.setonepropertymulti.Auth Type=" & iauthtype.ToString())

        Dim uEntry As DirectoryEntry
        ' An "ERR" result from reading the current value is returned unchanged and nothing is
        ' written.
        oReturn = getonepropertybinary(sDN, sProperty)

        If Left(oReturn, 3) = "ERR" Then
            settwopropertymulti = oReturn
            Exit Function
        End If
        oExistingDataBin = LDAPValue
        LDAPValue = ""
        LDAPValue2 = ""
        Dim sSlot1 As String
        Dim sSlot2 As String
        sSlot1 = iLocation1
        If iLocation1 > 9 Then
            sSlot1 = Chr(iLocation1 + 55)
        End If
        sSlot2 = iLocation2
        If iLocation2 > 9 Then
            sSlot2 = Chr(iLocation2 + 55)
        End If
        ' Each entry is built as "SE", the slot id, then the data, e.g. slot 11 with plain data
        ' "x" gives "SEBx".
        Dim sEncryptedData1 As String
        Dim sEncryptedData2 As String
        If bEncrypt1 Then
            sEncryptedData1 = "SE" & sSlot1 & _cipher.EncryptISO88591(sData1, sKey)
            ' Encrypted text is cut at its first CRLF, so only the part before it is stored.
            If InStr(sEncryptedData1, vbCrLf) > 0 Then
                sEncryptedData1 = Left(sEncryptedData1, InStr(sEncryptedData1, vbCrLf) - 1)
            End If
        Else
            sEncryptedData1 = "SE" & sSlot1 & sData1
        End If
        If bEncrypt2 Then
            sEncryptedData2 = "SE" & sSlot2 & _cipher.EncryptISO88591(sData2, sKey)
            If InStr(sEncryptedData2, vbCrLf) > 0 Then
                sEncryptedData2 = Left(sEncryptedData2, InStr(sEncryptedData2, vbCrLf) - 1)
            End If
        Else
            sEncryptedData2 = "SE" & sSlot2 & sData2
        End If
        If Left(sLdapType, 2) = "AD" Then
            mydebug.message("a", "seldap.settwopropertymulti.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "********")
            ' Binds directly to sLdapActiveServer with the admin credentials and reloads only
            ' sProperty before editing its values.
            uEntry = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, iauthtype)
            Dim rProperties(0) As String
            rProperties(0) = sProperty
            uEntry.RefreshCache(rProperties)
            Dim iPropertyCount As Int32 = uEntry.Properties(sProperty).Count
            mydebug.message("a", "seldap.settwopropertymulti.existing property count=" & iPropertyCount)
            ' One string per existing value; with no existing values it keeps one empty element,
            ' which the write loop later skips as shorter than four characters.
            Dim aValues(0) As String
            If iPropertyCount > 1 Then
                ReDim aValues(iPropertyCount - 1)
            End If
            If iPropertyCount > 0 Then
                For iCount = 0 To uEntry.Properties(sProperty).Count - 1
                    mydebug.message("a", "seldap.settwopropertymulti.reading value " & iCount)
                    ' Under Resume Next a decoding failure is caught by the Err check that
                    ' follows, which returns "ERR" before anything is written.
                    On Error Resume Next

                    If Err.Number = 0 Then
                        aValues(iCount) = aEncoder.GetString(oExistingDataBin(iCount))
                        If Err.Number <> 0 Then settwopropertymulti = "ERR, Error reading existing data, " & Err.Description : Exit Function
                        mydebug.message("a", "seldap.settwopropertymulti.Existing Data at " & iCount & "=" & aValues(iCount))

                        ' Matching slots are replaced in place and keep their position; values not
                        ' in "SE" form are blanked, so the rewrite drops them.
                        If Left(aValues(iCount), 2) = "SE" Then
                            Dim sLocation As String = aValues(iCount).Substring(2, 1)
                            If sLocation = sSlot1 Then
                                aValues(iCount) = sEncryptedData1
                                mydebug.message("a", "seldap.settwopropertymulti.ExistingData at SE" & sLocation & " Updated To ", "********")
                                bUpdated1 = True
                            End If
                            If sLocation = sSlot2 Then
                                aValues(iCount) = sEncryptedData2
                                mydebug.message("a", "seldap.settwopropertymulti.ExistingData at SE" & sLocation & " Updated To ", "********")
                                bUpdated2 = True
                            End If
                        Else
                            aValues(iCount) = ""
                            mydebug.message("a", "seldap.settwopropertymulti.Unknown data")
                        End If
                    End If
                Next
                ' Every current value is removed by repeatedly deleting index 0; the loop bound is
                ' taken once at the start, so the shrinking count does not cut the loop short.
                On Error Resume Next
                mydebug.message("a", "seldap.settwopropertymulti.Deleting existing values")
                For iCount = 0 To uEntry.Properties(sProperty).Count - 1
                    uEntry.Properties(sProperty).RemoveAt(0)
                Next
                On Error GoTo WARNING
            Else
                'property dosnt exist

            End If
            ' A slot with no existing entry is appended at the end; e.g. with three values at
            ' indexes 0 to 2, slot 1 goes to index 3 and slot 2 to index 4.
            If bUpdated1 = False Then
                mydebug.message("a", "seldap.settwopropertymulti.Appending Data 1")
                iLocation1 = UBound(aValues) + 1

                ReDim Preserve aValues(iLocation1)
                aValues(iLocation1) = sEncryptedData1
            End If
            If bUpdated2 = False Then
                mydebug.message("a", "seldap.settwopropertymulti.Appending Data 2")
                iLocation2 = UBound(aValues) + 1

                ReDim Preserve aValues(iLocation2)
                aValues(iLocation2) = sEncryptedData2
            End If
            For iCount = 0 To UBound(aValues)
                mydebug.message("a", "seldap.settwopropertymulti.Element " & iCount & "=" & aValues(iCount))
            Next

            mydebug.message("a", "seldap.settwopropertymulti.Writing to Property " & sProperty & " on LDAP server " & sLdapActiveServer)

            ' Inserting at index 0 while walking backwards leaves the attribute in aValues order.
            ' Entries under four characters carry no payload and are skipped, so writing empty
            ' plain data, e.g. "SE1", removes that slot.
            For iCount = UBound(aValues) To 0 Step -1
                If aValues(iCount).Length < 4 Then
                    mydebug.message("a", "seldap.settwopropertymulti.element " & iCount & " blank, skipping it")
                Else
                    mydebug.message("a", "seldap.settwopropertymulti.Writing element " & iCount & " with data " & aValues(iCount))
                    Dim anArray2(aValues(iCount).Length) As Byte
                    anArray2 = aEncoder.GetBytes(aValues(iCount))
                    uEntry.Properties(sProperty).Insert(0, anArray2)
                End If
            Next

            ' Err is read right after CommitChanges, before anything else can reset it. Two
            ' specific codes are reported as the server failing to respond and logged as an
            ' LDAPTimeout warning; any other code is logged as a fatal write error.
            On Error Resume Next
            uEntry.CommitChanges()
            Dim sErrDescription As String = Err.Description
            Dim iErrNumber As Integer = Err.Number
            If iErrNumber Then
                If iErrNumber = -2147016646 Or iErrNumber = -2147016689 Then
                    mydebug.message("a", "seldap.settwopropertymulti.LDAP Server failed to respond")
                    settwopropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                    Exit Function
                Else
                    mydebug.message("a", "seldap.settwopropertymulti.LDAP Error " & sErrDescription & " " & iErrNumber)
                    settwopropertymulti = "ERR, Error writing to LDAP, " & sErrDescription
                    log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sErrDescription)
                    Exit Function
                End If
            End If
            On Error GoTo WARNING
        Else
            ' Rebuilds the single delimited string and replaces the whole property value with it.
            Dim sExistingData As String
            Dim sDelimiter As String = "#"
            If sLdapType = "OpenLDAP" Then
                sDelimiter = ","
            End If
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                sExistingData = aEncoder.GetString(oExistingDataBin)
            Else
                sExistingData = oExistingDataBin

            End If
            mydebug.message("a", "seldap.setonepropertymulti.Existing Data=" & sExistingData)
            Dim sNewData As String
            If Left(sExistingData, 2) = "SE" And InStr(sExistingData, sDelimiter) > 0 Then
                Dim aExistingData() As String = Split(sExistingData, sDelimiter)

                ' The loop stops before the last element, which holds the empty text after the
                ' trailing delimiter, e.g. "SE1a#SE2b#" splits into "SE1a", "SE2b" and "".
                For iCount = 0 To UBound(aExistingData) - 1
                    If aExistingData(iCount) <> "" Then
                        mydebug.message("a", "seldap.setonepropertymulti.checking " & aExistingData(iCount))
                        If Left(aExistingData(iCount), 3) = "SE" & sSlot1 Then
                            mydebug.message("a", "seldap.setonepropertymulti.Found " & aExistingData(iCount) & " Changing To " & sEncryptedData1)
                            aExistingData(iCount) = sEncryptedData1
                            bUpdated1 = True
                        End If
                        If Left(aExistingData(iCount), 3) = "SE" & sSlot2 Then
                            mydebug.message("a", "seldap.setonepropertymulti.Found " & aExistingData(iCount) & " Changing To " & sEncryptedData2)
                            aExistingData(iCount) = sEncryptedData2
                            bUpdated2 = True
                        End If
                    End If
                Next
                ' Join restores the delimiters, and the empty last element restores the trailing
                ' one; e.g. "SE1a#" with slot 1 found and slot 2 missing becomes "SE1new#" and
                ' then "SE1new#SE2b#".
                If bUpdated1 And bUpdated2 Then
                    sNewData = Join(aExistingData, sDelimiter)
                ElseIf bUpdated1 Then
                    sNewData = Join(aExistingData, sDelimiter) & sEncryptedData2 & sDelimiter
                ElseIf bUpdated2 Then
                    sNewData = Join(aExistingData, sDelimiter) & sEncryptedData1 & sDelimiter
                Else
                    ' Neither slot existed, so both entries are appended to the unchanged original
                    ' string.
                    sNewData = sExistingData & sEncryptedData1 & sDelimiter & sEncryptedData2 & sDelimiter
                End If
            Else
                ' An empty or unrecognised existing value is replaced by just the two new entries.
                sNewData = sEncryptedData1 & sDelimiter & sEncryptedData2 & sDelimiter
            End If
            mydebug.message("a", "seldap.settwopropertymulti.new data to write=" & sNewData)
            mydebug.message("a", "seldap.settwoproperty.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "********")
            uEntry = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, iauthtype)
            Dim rProperties(0) As String
            rProperties(0) = sProperty

            mydebug.message("a", "seldap.settwopropertymulti.Writing to Property " & sProperty & " from LDAP server " & sLdapActiveServer)
            ' The refresh, the assignment and the commit all run under Resume Next, so an error
            ' from any of them reaches the Err check below.
            On Error Resume Next
            uEntry.RefreshCache(rProperties)
            uEntry.Properties(sProperty).Value = sNewData
            uEntry.CommitChanges()
            Dim sErrDescription As String = Err.Description
            Dim iErrNumber As Integer = Err.Number
            If iErrNumber Then
                If iErrNumber = -2147016646 Or iErrNumber = -2147016689 Then
                    mydebug.message("a", "seldap.settwopropertymulti.LDAP Server failed to respond")
                    settwopropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                    Exit Function
                Else
                    mydebug.message("a", "seldap.settwopropertymulti.LDAP Error " & sErrDescription & " " & iErrNumber)
                    settwopropertymulti = "ERR, Error writing to LDAP, " & sErrDescription
                    log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sErrDescription)
                    Exit Function
                End If
            End If
            On Error GoTo WARNING
        End If
        mydebug.message("a", "seldap.settwopropertymulti.Returning OK")
        Return "OK"

' Errors raised outside the Resume Next sections are logged, and execution resumes at the
' statement after the one that failed.
WARNING:
        If Err.Number Then
            mydebug.message("a", "seldap.settwopropertymulti.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
End Class
