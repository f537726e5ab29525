' Stores a text of up to 364 characters across several values of one directory attribute and reads
' it back. It also offers an optional compressed wrapper and a writer for encrypted connector
' files. setlarge cuts the text into 28-character chunks tagged "SE" plus a letter, merges them
' into the attribute's existing values and writes them back: for AD as separate binary values,
' otherwise as one separator-joined string. getlarge passes its arguments to getlargethread
' through shared fields and server_loop; getlargethread leaves the rebuilt text in LDAPValue and
' its status in oReturn. getpushdata and setpushdata wrap this pair for sLdapAttribute2,
' Base64-encoding Deflate-compressed text when asked, and writeConnectorOutData writes encrypted
' content to a numbered file under the domain's CONNECTOROUT folder.
Imports System.DirectoryServices

Partial Friend Class seldap
    Private secommon As secommon
    ''' <summary>
    ''' Holds the zero-padded ID from the latest writeConnectorOutData call.
    ''' </summary>
    Private connectorTag As String

    ''' <summary>
    ''' Returns "OK" or a string starting with "ERR". Location 0 uses letters a to m and location 1
    ''' uses n to z, so two texts can share one attribute: entries of the other location start with
    ''' "SE" but never match this call's letters, so they are kept unchanged. For example, 60
    ''' characters at location 0 give "SEa" plus 28 characters, "SEb" plus 28 and "SEc" plus 4, and
    ''' any older SEd to SEm entries are blanked.
    ''' </summary>
    Public Function setlarge(ByRef sDN As String, ByRef sProperty As String, ByRef iLocation As Short, ByRef sLongData As String) As String
        'https://technet.microsoft.com/en-us/library/gg700148.aspx
        'works with everything except extensionattribute* which are forced to upper case
        'should no longer be used instead we need to save the data in an external database that is not VLV
        'this was created in case we need it later

        On Error GoTo LocalError

        ' getlargethread uses the same encoding, so stored bytes round-trip only while both read
        ' AppEnvironment.sStringEncoding.
        Dim e As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        Dim sMark2 As String = "a"
        Dim sMessage2 As String = "seldap.setlarge.Location=" & iLocation & " Long Data To Update=" & sLongData & " Length=" & sLongData.Length
        mydebug.message(sMark2, sMessage2, "")

        Dim i As Short
        Dim j As Integer
        Dim sSeperator As String
        Dim sData() As String
        Dim iNeeded As Integer
        Dim sData2() As String
        Dim sLocation() As String
        Dim sLocationToDelete() As String
        Dim iextra As Short


        ' 364 is 13 slots of 28 characters, the most that the letter scheme below can address.
        If sLongData.Length > 364 Then
            Return "ERR data can not be longer than 364 and its " & sLongData.Length
        End If

        ReDim sData(0)

        Dim type As System.DirectoryServices.AuthenticationTypes = getauthenticationtype()
        mydebug.message("a", "seldap.setlarge.Auth Type=" & type.ToString(), "")


        j = 0
        LDAPValue = ""
        ' getonepropertybinary reports its status through the return value and leaves the
        ' attribute's contents in the shared LDAPValue field, which the branches below read; an
        ' ERR status is passed straight back to the caller.
        oReturn = getonepropertybinary(sDN, sProperty)
        If Left(oReturn, 3) = "ERR" Then
            Return oReturn
        End If

        sSeperator = "#"

        ' On AD each value comes back as a separate byte array, so j ends as the count of existing
        ' values.
        If Left(sLdapType, 2) = "AD" Then
            'ad has a daal of trouble understanding this make this an array
            'we need to process the arrays inside
            For Each e2 As Object In LDAPValue
                Dim str As String = e.GetString(e2)
                sMark2 = "a"
                sMessage2 = "seldap.setlarge.Existing data at location " & j & "=" & str
                mydebug.message(sMark2, sMessage2, "")
                ReDim Preserve sData(j)
                sData(j) = str
                j = j + 1
            Next
        Else
            'seperator for openldap
            If sLdapType = "OpenLDAP" Then sSeperator = ","

            Dim sVal As String = ""
            'if eDirectory and property teletexTerminalIdentifier cast to string
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                ' For this one attribute on eDirectory the value arrives as bytes and must be
                ' decoded; otherwise it is used as text directly.
                sVal = e.GetString(LDAPValue)
            Else
                sVal = LDAPValue
            End If
            mydebug.message("a", "seldap.setlarge.Existing data before splitting=" & sVal, "")
            sData = Split(sVal, sSeperator)
            ' Here j is the last index, so the scan below visits every piece but the final one;
            ' text written by this method ends with a separator, which makes that final piece the
            ' empty remainder.
            j = UBound(sData)
        End If

        ' Both shared fields are emptied once the existing values have been copied into sData.
        LDAPValue = ""
        LDAPValue2 = ""

        'how many locations will we need for our data
        iNeeded = Math.Ceiling(sLongData.Length / 28)

        ' iNeeded is the number of 28-character chunks, rounded up: 60 characters give 60/28 =
        ' 2.14, so 3. Empty text gives 0, so sData2 becomes an empty array and every slot is
        ' marked for deletion.
        mydebug.message("a", "seldap.setlarge.need " & iNeeded & " locations for new long data", "")
        ReDim sData2(iNeeded - 1)

        ' Unused slots keep Nothing, which VB compares as equal to "", so they never match an
        ' existing letter and read as empty in the checks below.
        ReDim sLocation(12)
        ReDim sLocationToDelete(12)

        iextra = 0
        ' Adding 13 moves location 1 from letters a to m (codes 97 to 109) onto n to z (110 to
        ' 122).
        If iLocation = 1 Then iextra = 13
        For i = 0 To 12
            ' Only the last needed slot can be short: 60 characters leave 60 mod 28 = 4, so slot 2
            ' takes characters 56 to 59. When the length is an exact multiple of 28 the remainder
            ' is 0, and the last slot takes a full chunk in the branch below.
            If i = iNeeded - 1 And sLongData.Length Mod 28 > 0 Then
                sLocation(i) = Chr(i + 97 + iextra)
                mydebug.message("a", "seldap.setlarge.sLocation=" & sLocation(i), "")
                Dim ichars As Integer = sLongData.Length Mod 28
                sData2(i) = "SE" & sLocation(i) & sLongData.Substring(i * 28, ichars)
                mydebug.message("a", "seldap.setlarge.sLocation Last Part Data=" & sData2(i), "")
            Else
                ' Slots past the end of the new text record their letter only in
                ' sLocationToDelete, so surplus chunks from an older, longer text at this location
                ' get blanked.
                If i > iNeeded - 1 Then
                    'we have too many existing locations, we need to clear these out unless they are about to be overwritten
                    sLocationToDelete(i) = Chr(i + 97 + iextra)
                    mydebug.message("a", "seldap.setlarge.sLocToDelete=" & sLocationToDelete(i), "")
                Else
                    sLocation(i) = Chr(i + 97 + iextra)
                    mydebug.message("a", "seldap.setlarge.sLocation=" & sLocation(i), "")
                    sData2(i) = "SE" & sLocation(i) & sLongData.Substring(i * 28, 28)
                    mydebug.message("a", "seldap.setlarge.sLocation Data=" & sData2(i), "")
                End If
            End If
        Next


        ' Each slot is matched against every existing value. A value tagged with the slot's letter
        ' is replaced by the new chunk, and one tagged with a letter to delete is blanked.
        ' Anything not starting with "SE" is blanked as unknown.
        For i = 0 To 12
            If sLocation(i) = "" Then
                mydebug.message("a", "seldap.setlarge.-------- PROCESSING SE" & sLocationToDelete(i), "")
            Else
                mydebug.message("a", "seldap.setlarge.-------- PROCESSING SE" & sLocation(i), "")
            End If

            Dim bFound As Boolean = False
            Dim sAddingNewLocationData As String = ""
            'add value to one element in array and copy the rest over
            If i <= UBound(sData2) Then
                sAddingNewLocationData = sData2(i)
            End If
            Dim myvar As String

            If j > 0 Then
                For i2 As Short = 0 To j - 1

                    mydebug.message("a", "seldap.setlarge.checking existing data at location " & i2, "")

                    If Left(sData(i2), 2) = "SE" Then
                        myvar = sData(i2).Substring(2, 1)

                        If myvar = sLocation(i) Then
                            sData(i2) = sAddingNewLocationData
                            mydebug.message("a", "seldap.setlarge.ExistingData at SE" & myvar & " Found Updated To " & sAddingNewLocationData, "")
                            bFound = True
                        ElseIf myvar = sLocationToDelete(i) Then
                            sData(i2) = ""
                            mydebug.message("a", "seldap.setlarge.ExistingData at SE" & myvar & " Deleted", "")
                            bFound = True
                        End If
                    Else
                        'we dont recognize this data
                        sData(i2) = ""
                        mydebug.message("a", "seldap.setlarge.Unknown data, should start with SE", "")
                    End If
                Next
            End If

            ' A slot with no existing value is appended at the end. For a slot marked for deletion
            ' this appends an empty string, which both write paths skip because it is shorter than
            ' 4 characters.
            If bFound = False Then
                mydebug.message("a", "seldap.setlarge.Appending New Data", "")

                'no point updated data so append it to bottom of array
                iLocation1 = UBound(sData) + 1
                ' The shared field iLocation1, which getlarge sets for getlargethread, is
                ' overwritten here with the index of the appended element.
                ReDim Preserve sData(iLocation1)
                sData(iLocation1) = sAddingNewLocationData
            End If
        Next

        For i = 0 To UBound(sData)
            mydebug.message("a", "seldap.setlarge.Element " & i & "=" & sData(i), "")
        Next

        ' AD path: all values of the attribute are removed from the cache, and the kept entries
        ' are inserted as separate binary values and committed in one call.
        If Left(sLdapType, 2) = "AD" Then
            mydebug.message("a", "seldap.setlarge.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "********")
            'https://msdn.microsoft.com/en-us/library/ms180868(v=vs.80).aspx
            Dim entry As New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, type)
            'Retrieve properties to load into PropertyCollection by using RefreshCache()
            'RefreshCache to get the values you want to remove

            Dim values As String() = New String() {sProperty}
            ' RefreshCache loads only this attribute into the property cache so that its current
            ' values can be removed.
            entry.RefreshCache(values)
            mydebug.message("a", "seldap.setlarge.existing property count=" & j, "")

            'Remove(): removes an attribute value from the property cache. This method has the following two signatures:
            ' * Remove ( String ) Removes the specified attribute and all its values.
            ' * Remove ( Object ) Removes the specified value from the property cache.
            'Remove each value from the property cache
            On Error Resume Next

            mydebug.message("a", "seldap.setlarge.Deleting existing values", "")
            ' The loop bound is read once at the start and each pass removes the first value, so
            ' every value goes whatever the count.
            For i = 0 To entry.Properties(sProperty).Count - 1
                entry.Properties(sProperty).RemoveAt(0)
            Next
            ' Errors from the removal are cleared so that the check after CommitChanges reflects
            ' only the insertion and the write.
            Err.Clear()

            'replace data
            'sData is the dadta to write to ldap pass through utf8 to convert back to byte data

            mydebug.message("a", "seldap.setlarge.Writing to Property " & sProperty & " on LDAP server " & sLdapActiveServer, "")

            ' Entries are walked from last to first and each is inserted at position 0, so the
            ' final order matches sData. Entries under 4 characters carry nothing after the "SE"
            ' and letter prefix, which includes blanked and empty ones, and are skipped.
            For i = UBound(sData) To 0 Step -1
                If Len(sData(i)) < 4 Then
                    mydebug.message("a", "seldap.setlarge.element " & i & " blank, skipping it", "")
                Else
                    mydebug.message("a", "seldap.setlarge.Writing element " & i & " with data " & sData(i), "")

                    'use Encoding.GetEncoding to convert the string back to Byte array before inserting.
                    Dim nBytes(sData(i).Length) As Byte
                    ' GetBytes returns a new array of its own size, which replaces the one just
                    ' declared.
                    nBytes = e.GetBytes(sData(i))
                    entry.Properties(sProperty).Insert(0, nBytes)
                End If
            Next
            entry.CommitChanges()

            ' Under On Error Resume Next, a failure in any step since Err.Clear leaves its code in
            ' Err, so this single check covers both the inserts and the commit.
            Dim sErrDescription As String = Err.Description
            Dim lErrNumber As Integer = Err.Number

            If lErrNumber <> 0 Then
                ' These two codes are reported as the server failing to respond and logged as a
                ' warning; any other code is logged as fatal. Both cases return an ERR string
                ' through the function name.
                If lErrNumber = -2147016646 Or lErrNumber = -2147016689 Then
                    mydebug.message("a", "seldap.setlarge.LDAP Server failed to respond", "")
                    setlarge = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.None)
                    Exit Function
                End If
                mydebug.message("a", "seldap.setlarge.LDAP Error " & sErrDescription & " " & lErrNumber, "")
                setlarge = "ERR, Error writing to LDAP, " & sErrDescription
                log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sErrDescription, AuditLog.AlertType.None)
                Exit Function
            End If
            ' Errors in the remaining steps jump to LocalError again.
            On Error GoTo LocalError

        Else

            'generic
            Dim mydata As String = ""
            ' Generic path: kept entries are joined, each followed by the separator, so with "#"
            ' the entries "SEaAB" and "SEbXY" become "SEaAB#SEbXY#". The whole string is then
            ' written as the attribute's single value.
            For i = 0 To UBound(sData)
                If sData(i).Length < 4 Then
                    mydebug.message("a", "seldap.setlarge.element " & i & " blank, skipping it", "")
                Else
                    mydebug.message("a", "seldap.setlarge.adding element " & i & " with data " & sData(i), "")
                    mydata = mydata & sData(i) & sSeperator
                End If
            Next

            mydebug.message("a", "seldap.setlarge.data to save=" & mydata, "")

            mydebug.message("a", "seldap.setlarge.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "********")
            Dim entry As New DirectoryServices.DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, type)

            Dim values As String() = New String() {sProperty}

            mydebug.message("a", "seldap.setlarge.Writing to Property " & sProperty & " from LDAP server " & sLdapActiveServer, "")

            ' From here errors are kept in Err rather than jumping to LocalError, so the check
            ' below sees failures from the refresh, the assignment and the commit.
            On Error Resume Next

            entry.RefreshCache(values)
            entry.Properties(sProperty).Value = mydata
            entry.CommitChanges()

            Dim sErrDescription As String = Err.Description
            Dim lErrNumber As Integer = Err.Number
            If lErrNumber <> 0 Then
                If lErrNumber = -2147016646 Or lErrNumber = -2147016689 Then
                    mydebug.message("a", "seldap.setlarge.LDAP Server failed to respond", "")
                    setlarge = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                    Exit Function
                End If
                mydebug.message("a", "seldap.setlarge.LDAP Error " & sErrDescription & " " & lErrNumber, "")
                setlarge = "ERR, Error writing to LDAP, " & sErrDescription
                log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sErrDescription, AuditLog.AlertType.None)
                Exit Function
            End If
            On Error GoTo LocalError
        End If

        mydebug.message("a", "seldap.setlarge.Returning OK", "")

        Return "OK"

LocalError:
        ' Any other error is logged and execution resumes at the statement after the failing one,
        ' so the method can still go on to return "OK".
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.setlarge.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
        Return setlarge
    End Function

    ''' <summary>
    ''' Hands its arguments to getlargethread through the shared fields DistinguishedName, sProperty
    ''' and iLocation1 and runs it through server_loop. It returns the status left in oReturn. The
    ''' text itself is left in LDAPValue, so callers read LDAPValue only after an "OK" result, as
    ''' getpushdata does.
    ''' </summary>
    Public Function getlarge(ByRef sMyDN As String, ByRef sMyProperty As String, ByRef iMyLocation As Short) As String
        'returns a concatinated string of the appended multivalued items

        On Error GoTo LocalError

        DistinguishedName = sMyDN
        sProperty = sMyProperty
        iLocation1 = iMyLocation

        server_loop(AddressOf getlargethread)

        getlarge = oReturn
        Exit Function

LocalError:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getlarge.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
        Return getlarge
    End Function

    ''' <summary>
    ''' Reads the attribute named by the shared fields and rebuilds into LDAPValue the text that
    ''' setlarge stored for location iLocation1.
    ''' </summary>
    Private Sub getlargethread()
        'reads all the SE* lines in queue order then concatinating the sLongData portion of the SE* line extentions

        On Error GoTo LocalError

        Dim e As System.Text.Encoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)

        inifile.sInifile = AppEnvironment.sInstallDirFromEnv & "server.ini"

        Dim oExistingDataBin As Object
        Dim type As System.DirectoryServices.AuthenticationTypes = getauthenticationtype()
        mydebug.message("a", "seldap.getlargethread.Auth Type=" & type.ToString(), "")


        ' An ERR result leaves that error in oReturn and skips the rebuild, so bTryNextServer is
        ' not cleared on this path.
        oReturn = getonepropertybinary(DistinguishedName, sProperty)

        If Left(oReturn, 3) = "ERR" Then Exit Sub
        oExistingDataBin = LDAPValue
        LDAPValue = ""
        Dim i As Short
        Dim iextra As Short = 0
        If iLocation1 = 1 Then iextra = 13
        ' Each value is decoded. When it starts with "SE" and a lowercase letter, its data goes
        ' into the slot that the letter gives: at location 0, "SEc" gives 99 - 97 = 2. The 13
        ' slots are joined in order, so empty slots add nothing and the order of values in the
        ' directory does not matter.
        If Left(sLdapType, 2) = "AD" Then
            Dim sData(UBound(oExistingDataBin)) As String
            Dim sLocation(12) As String
            For i = 0 To 12
                sLocation(i) = ""
            Next
            For i = 0 To UBound(oExistingDataBin)
                mydebug.message("a", "seldap.getlargethread.reading value " & i, "")
                sData(i) = e.GetString(oExistingDataBin(i))
                mydebug.message("a", "seldap.getlargethread.Existing Data At " & i & "=" & sData(i), "")
                Dim sLetter As String
                If sData(i).StartsWith("SE") Then
                    sLetter = sData(i).Substring(2, 1)
                    If Char.IsLower(sLetter) = True Then
                        Dim ivalue As Integer = (Asc(sLetter) - (97 + iextra))
                        mydebug.message("a", "seldap.getlargethread.Extracted location: char:" & sLetter & " value:" & ivalue.ToString, "")

                        ' A letter of the other location gives an index outside 0 to 12, for
                        ' example "n" at location 0 gives 13. The assignment then raises an error
                        ' that LocalError logs and resumes past, leaving that value out.
                        sLocation(ivalue) = sData(i).Substring(3)

                    End If
                End If
            Next
            LDAPValue = String.Join("", sLocation)
        Else
            Dim sSeperator As String = "#"
            'seperator for openldap
            If sLdapType = "OpenLDAP" Then sSeperator = ","

            Dim sValue As String

            'if eDirectory and property teletexTerminalIdentifier cast to string
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                sValue = e.GetString(oExistingDataBin)
            Else
                sValue = oExistingDataBin
            End If

            mydebug.message("a", "seldap.setonepropertymulti.Existing Data=" & sValue, "")

            ' Only text that starts with a chunk tag and contains the separator is parsed;
            ' anything else leaves LDAPValue empty while oReturn still becomes "OK".
            If Left(sValue, 2) = "SE" And InStr(sValue, sSeperator) > 0 Then
                'split up data
                Dim sLine() As String = Split(sValue, sSeperator)
                ' A piece without "SE" is the rest of the chunk before it, whose data held the
                ' separator, so it is joined back on. The last piece is the empty one after the
                ' closing separator.
                Dim iChunk As Integer = 0
                ' With "#", the text "SEaAB#C#SEbXY#" splits into "SEaAB", "C", "SEbXY" and "".
                ' Piece 1 is joined back as "SEaAB#C" and cleared, piece 2 starts a new chunk, and
                ' the trailing empty piece is not visited.
                For iPiece As Integer = 1 To UBound(sLine) - 1
                    If Left(sLine(iPiece), 2) = "SE" Then
                        iChunk = iPiece
                    Else
                        sLine(iChunk) = sLine(iChunk) & sSeperator & sLine(iPiece)
                        sLine(iPiece) = ""
                    End If
                Next
                'parse elements into array

                Dim sEntry As String
                Dim iElement As Integer = 0
                Dim iLetter As Short = 0
                ' The outer loop takes the letters in order and the inner loop scans every piece
                ' for each one, so chunks are joined by letter whatever their stored order; the
                ' example above rebuilds "AB#C" followed by "XY".
                For iLetter = 0 To 12
                    For Each sEntry In sLine
                        If sEntry <> "" Then
                            mydebug.message("a", "seldap.getlargethread.checking " & sEntry, "")
                            If Left(sEntry, 3) = "SE" & Chr(iLetter + 97 + iextra) Then
                                mydebug.message("a", "seldap.getlargethread.Found " & sEntry, "")
                                LDAPValue = LDAPValue & Mid(sEntry, 4)
                            End If
                            iElement = iElement + 1
                        End If
                    Next
                Next

            End If
        End If
        mydebug.message("a", "seldap.getlargethread.LDAPValue to return=" & LDAPValue, "")

        oReturn = "OK"

        ' Reached on every path except the early ERR exit, because LocalError resumes at the
        ' statement after an error.
        bTryNextServer = False

        Exit Sub

LocalError:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getlargethread.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub


    ''' <summary>
    ''' Reads the location-0 text of sLdapAttribute2 for the given entry, or returns "" when
    ''' getlarge does not report "OK". With bDecompress it reverses setpushdata by decoding Base64
    ''' and then reading a raw Deflate stream as text. Empty text is returned unchanged.
    ''' </summary>
    Friend Function getpushdata(ByVal dn As String, ByVal bDecompress As Boolean) As String
        mydebug.message("a", "seldap.getpushdata: begin", "")
        Dim result As String

        result = getlarge(dn, sLdapAttribute2, 0)
        If (result <> "OK") Then
            mydebug.message("a", "seldap.getpushdata: end: seldap error", "")
            Return ""
        End If
        ' LDAPValue is the shared field that getlargethread filled during the getlarge call above.
        result = CStr(LDAPValue)
        If bDecompress = True And result <> "" Then
            Using StreamIn As New IO.MemoryStream(Convert.FromBase64String(result)), GZipStreamIn As New IO.Compression.DeflateStream(StreamIn, IO.Compression.CompressionMode.Decompress), StreamReader As New IO.StreamReader(GZipStreamIn)
                result = StreamReader.ReadToEnd()
            End Using
        End If

        mydebug.message("a", "seldap.getpushdata: end: returning: '" + result + "'", "")
        Return result
    End Function

    ''' <summary>
    ''' Optionally compresses the text, then stores it through setlarge at location 0 of
    ''' sLdapAttribute2 and returns setlarge's result. The stored string, after Base64 when
    ''' compressed, must stay within setlarge's 364-character limit; otherwise the ERR message comes
    ''' back instead.
    ''' </summary>
    Friend Function setpushdata(ByVal dn As String, ByVal push_user_data As String, ByVal bCompress As Boolean) As String
        mydebug.message("a", "seldap.setpushdata: begin", "")

        Dim result As String

        If (bCompress = True) Then
            Dim StreamOut As IO.MemoryStream
            StreamOut = New IO.MemoryStream
            Dim GZipStreamOut As IO.Compression.DeflateStream
            ' The final True keeps StreamOut open when the Deflate stream is closed, so the
            ' compressed bytes can still be read from it.
            GZipStreamOut = New IO.Compression.DeflateStream(StreamOut, IO.Compression.CompressionMode.Compress, True)
            Dim StreamWriter As IO.StreamWriter
            StreamWriter = New IO.StreamWriter(GZipStreamOut)
            StreamWriter.Write(push_user_data)
            ' Closing the writer flushes it and closes the Deflate stream, which writes its final
            ' block; reading StreamOut before this would miss data.
            StreamWriter.Close()
            ' Rewinds to the start and reads the whole buffer, whose full length is known only now
            ' that compression has finished.
            StreamOut.Position = 0
            Dim compressed() As Byte
            ReDim compressed(StreamOut.Length - 1)
            StreamOut.Read(compressed, 0, StreamOut.Length)
            push_user_data = Convert.ToBase64String(compressed)

            mydebug.message("a", "seldap.setpushdata:   compressed:" + push_user_data, "")
        End If

        result = setlarge(dn, sLdapAttribute2, 0, push_user_data)
        mydebug.message("a", "seldap.setpushdata: seldap returned:" + result, "")

        mydebug.message("a", "seldap.setpushdata: end", "")
        Return result
    End Function

    ''' <summary>
    ''' Encrypts sContent and writes it, behind its padded ID, to a file named by the next connector
    ''' ID in this domain's CONNECTOROUT folder. It returns that ID, or "ERROR".
    ''' </summary>
    Friend Function writeConnectorOutData(ByVal sContent As String) As String
        'expects to write with a token to be consumed once by the connector and deleted
        On Error GoTo LocalError
        'make connector id unknown which will be fed back from the connector
        'returns an ID token

        mydebug.message("a", "seldap.writeconnectoroutdata Function called", "")

        'start data with 16 digit zero filled ticket token the connector will playback to prove ownership
        mydebug.message("a", "seldap.writeconnectoroutdata sDomainNumber=" & sDomainNumber, "")

        Dim sDir As String = AppEnvironment.sDirData & "\CONNECTOROUT\" & sDomainNumber & "\"

        ' The key comes from AppEnvironment.sKey; the ID prefix added below stays outside the
        ' encrypted part.
        Dim sScrambled As String = _cipher.EncryptStrStr(sContent, AppEnvironment.sKey, True)

        Dim sNextConnectorOutID As String = getnextConnectorOutID()
        ' When getnextConnectorOutID reports "ERROR", nothing is written.
        If sNextConnectorOutID = "ERROR" Then
            Return "ERROR"
        End If
        mydebug.message("a", "seldap.writeconnectoroutdata.File:" & sDir & sNextConnectorOutID & " Writing the following:" & vbCrLf & sContent, "")
        ' PadLeft only adds zeros: ID "42" becomes "0000000000000042", while an ID longer than 16
        ' characters is kept whole.
        connectorTag = sNextConnectorOutID.PadLeft(16, "0"c)
        sScrambled = connectorTag & sScrambled
        ' False makes the writer overwrite any file already at this path rather than append to it.
        Using sw As New System.IO.StreamWriter(sDir & sNextConnectorOutID, False)
            sw.Write(sScrambled)
        End Using

        mydebug.message("a", "secommon.writeconnectorid File written", "")

        Return sNextConnectorOutID
LocalError:
        If Err.Number <> 0 Then
            ' Error 76 is the runtime's path-not-found error, which here means the domain's
            ' CONNECTOROUT folder does not exist; it is logged with its own hint.
            If Err.Number = 76 Then
                mydebug.message("a", "secommon.writeconnectorid.---------- WARNING ERROR Connector agent has never communicated, check the domain and IPAddress settings on your connector client", "")

            Else
                mydebug.message("a", "secommon.writeconnectorid.---------- WARNING ERROR " & Err.Description, "")
            End If

            ' Every error ends the method with "ERROR", because this handler returns instead of
            ' resuming.
            Return "ERROR"
        End If
        Return writeConnectorOutData

    End Function

End Class
