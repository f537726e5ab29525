' Reads and writes a single LDAP attribute on a directory entry, including attributes that hold
' several numbered slots, each stored as "SE" plus a slot character plus data that may be
' encrypted with sKey. To read, getonepropertymulti copies its arguments into fields and hands
' getonepropertymultithread to server_loop. That method calls getonepropertybinarythread to fill
' LDAPValue, then extracts the slot, reporting through oReturn and bTryNextServer. To write,
' setoneproperty stores a plain value, while setonepropertymulti replaces or appends one slot's
' entry and commits with the admin credentials. Types whose sLdapType starts with "AD" keep one
' slot per value of a multi-valued byte attribute; other types keep all slots in one string joined
' by "#", or by "," for OpenLDAP.
Imports System.Linq
Imports System.Web
Imports System.DirectoryServices

Partial Friend Class seldap
#Region "Dimensions"

    Dim mydebug As mydebug
    Dim log As AuditLog

    Dim _cipher As AesCrypto
    Public sUserID As String
    Public sProperty As String
    ''' <summary>
    ''' Holds the raw read result: an array of values for AD types, or the property's Value
    ''' otherwise. After a slot read it holds the slot's text, or "" when the slot is absent.
    ''' </summary>
    Public LDAPValue As Object
    ''' <summary>
    ''' Set only when a non-AD read finds exactly one value; otherwise it keeps whatever an earlier
    ''' call left.
    ''' </summary>
    Public sLDAPSingleValue As String
    Public sDomainNumber As String
    Friend sLdapAdminUser As String
    Friend sLdapAdminPassword As String
    Friend sLdapActiveServer As String
    Friend sLdapType As String
    Friend sLdapAttribute As String
    Friend sLdapAttribute2 As String
    Friend sKey As String
    Public DistinguishedName As String
    ''' <summary>
    ''' Set True only when one of the two no-response error numbers comes back, and False on every
    ''' other outcome of the thread methods.
    ''' </summary>
    Public bTryNextServer As Boolean
    ''' <summary>
    ''' One decoded string per AD value from the last slot read, including entries for other slots.
    ''' </summary>
    Friend sReturnAll() As String
    ''' <summary>
    ''' Status string shared between the thread methods and their callers: "OK", or text starting
    ''' with "ERR".
    ''' </summary>
    Private oReturn As Object
    ''' <summary>
    ''' Slot number and decrypt flag that getonepropertymulti copies here, because
    ''' getonepropertymultithread takes no parameters.
    ''' </summary>
    Private iLocation1 As Short
    Private bDecrypt1 As Boolean

#End Region

#Region "Get One Property Multiple Elements Asynchronously"


    ''' <summary>
    ''' Refreshes only sProperty on the entry from getdirectoryentry and copies its values into
    ''' LDAPValue. The result goes to oReturn and bTryNextServer instead of a return value, so
    ''' getonepropertymultithread checks oReturn right after calling it.
    ''' </summary>
    Private Sub getonepropertybinarythread()

        On Error GoTo oops

        Dim myDirectoryEntry As DirectoryEntry = getdirectoryentry()

        Dim propertyArray(0) As String
        propertyArray(0) = sProperty


        mydebug.message("a", "seldap.getonepropertybinarythread.Retrieving Property " & sProperty & " from LDAP server " & sLdapActiveServer, "")
        ' Errors from RefreshCache are inspected inline so they can be classified, instead of
        ' jumping to oops.
        On Error Resume Next

        myDirectoryEntry.RefreshCache(propertyArray)
        Dim sError As String = Err.Description
        Dim iError As Integer = Err.Number

        If Err.Number <> 0 Then
            ' These two error numbers are handled as the server not responding; only this branch
            ' asks for another server to be tried.
            If iError = -2147016646 Or iError = -2147016689 Then

                mydebug.message("a", "seldap.getonepropertybinarythread.LDAP Server failed to respond", "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                oReturn = "ERR,LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                bTryNextServer = True
                Exit Sub

            Else

                mydebug.message("a", "seldap.getonepropertybinarythread.LDAP Error " & sError & " " & iError, "")
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error getting data from LDAP " & sError, AuditLog.AlertType.None)
                oReturn = "ERR, LDAP Connect Returned " & sError
                bTryNextServer = False
                Exit Sub

            End If
        End If

        On Error GoTo oops

        Dim SearchProperty As PropertyValueCollection

        SearchProperty = myDirectoryEntry.Properties(sProperty)

        If Left(sLdapType, 2) = "AD" Then
            Dim propertycount As Integer = myDirectoryEntry.Properties(sProperty).Count

            mydebug.message("a", "seldap.getonepropertybinarythread.found " & propertycount & " values", "")

            ' With zero values this makes an empty array (upper bound -1), so the loop below does
            ' nothing and LDAPValue is empty.
            ReDim LDAPValue(propertycount - 1)
            Dim i As Integer = 0
            For Each value In SearchProperty

                LDAPValue(i) = value
                i = i + 1

            Next

        Else

            If myDirectoryEntry.Properties(sProperty).Count = 1 Then

                sLDAPSingleValue = SearchProperty(0)

            End If

            ' DirectoryEntry's Value gives Nothing for no values, the single object for one value,
            ' and an array for several. Later code must therefore handle both shapes.
            LDAPValue = myDirectoryEntry.Properties(sProperty).Value
        End If

        oReturn = "OK"
        bTryNextServer = False
        Exit Sub

' Resume Next continues at the statement after the failure, so execution can still reach oReturn =
' "OK" after an error here.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getonepropertybinarythread.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub
    ''' <summary>
    ''' Writes sData as the whole value of sProperty on sDN, binding with the admin user and
    ''' password. It returns "OK" or an "ERR" string and logs failures.
    ''' </summary>
    Public Function setoneproperty(ByRef sDN As String, ByRef sProperty As String, ByRef sData As String) As String

        On Error GoTo oops

        ' When the property equals both configured attribute names, the value goes into slot 7,
        ' unencrypted, through the slot writer, so the other slots in that attribute are kept.
        If sLdapAttribute2 = sLdapAttribute And sLdapAttribute = sProperty Then

            Return setonepropertymulti(sDN, sProperty, 7, sData, False)

        End If

        Dim mybind As AuthenticationTypes

        mybind = getauthenticationtype()

        mydebug.message("a", "seldap.setoneproperty.Bind Type=" & mybind.ToString(), "")
        mydebug.message("a", "seldap.setoneproperty.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "")

        Dim myDirectoryEntry As New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, mybind)

        Dim propertyArray(0) As String

        mydebug.message("a", "seldap.setoneproperty.Writing to Property " & sProperty & " from LDAP server " & sLdapActiveServer, "")
        propertyArray(0) = sProperty
        ' RefreshCache, the assignment and CommitChanges all run under Resume Next. Err below
        ' holds the most recent error raised by any of them.
        On Error Resume Next
        myDirectoryEntry.RefreshCache(propertyArray)
        myDirectoryEntry.Properties(sProperty).Value = sData
        myDirectoryEntry.CommitChanges()

        Dim sError As String = Err.Description
        Dim iError As Integer = Err.Number
        If iError <> 0 Then
            ' A no-response is logged as a warning with the timeout alert; any other error is
            ' logged as fatal. Neither case sets bTryNextServer.
            If iError = -2147016646 Or iError = -2147016689 Then

                mydebug.message("a", "seldap.setoneproperty.LDAP Server failed to respond", "")
                setoneproperty = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                Exit Function
            Else
                mydebug.message("a", "seldap.setoneproperty.LDAP Error " & sError & " " & iError, "")
                setoneproperty = "ERR, Error writing to LDAP, " & sError
                log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sError, AuditLog.AlertType.None)
                Exit Function
            End If
        End If

        On Error GoTo oops


        mydebug.message("a", "seldap.setoneproperty.Returning OK", "")
        setoneproperty = "OK"
        Exit Function

oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.setoneproperty.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Reads one slot of an attribute. The arguments must be stored in fields before server_loop
    ''' runs, because getonepropertymultithread reads them from there. The result text is left in
    ''' LDAPValue, and the status is returned from oReturn.
    ''' </summary>
    Public Function getonepropertymulti(ByRef sMyDN As String, ByRef sMyProperty As String, ByRef iMyLocation1 As Short, ByRef bMyDecrypt1 As Boolean) As String

        On Error GoTo oops


        DistinguishedName = sMyDN
        sProperty = sMyProperty
        iLocation1 = iMyLocation1
        bDecrypt1 = bMyDecrypt1

        server_loop(AddressOf getonepropertymultithread)

        getonepropertymulti = oReturn
        Exit Function

oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getonepropertymulti.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Runs the binary read, then picks out the slot iLocation1 from the values and optionally
    ''' decrypts it with sKey. It sets oReturn and bTryNextServer for the caller.
    ''' </summary>
    Private Sub getonepropertymultithread()

        On Error GoTo oops

        '****
        'Read Only One Element
        'Returns The First Set Of Characters In LDAP with Location iMyLocation1
        'Optionally If Set bDecrypt will Decrypt The data From sKey
        '****

        Dim e As System.Text.Encoding
        ' The stored bytes are decoded with the application's configured encoding, and the writer
        ' encodes with the same one.
        e = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)

        getonepropertybinarythread()

        ' On failure, bTryNextServer keeps the value getonepropertybinarythread set, so a
        ' no-response can still lead to a retry.
        If Left(oReturn, 3) = "ERR" Then Exit Sub

        mydebug.message("a", "seldap.getonepropertymultithread.getonepropertybinary returned OK", "")

        Dim myExistingDataBin As Object

        myExistingDataBin = LDAPValue

        'Variable To Store Return Data if Data Is Stored In SEdata

        On Error Resume Next

        ' For non-AD types LDAPValue may be a single string, not an array. UBound then fails, the
        ' error is skipped, and sReturnAll keeps its previous contents.
        ReDim sReturnAll(UBound(myExistingDataBin))

        On Error GoTo oops

        ' Cleared so that a slot that is not found comes back as "".
        LDAPValue = ""

        Dim sSlot As String

        sSlot = CStr(iLocation1)

        ' Slots 0 to 9 use their digit, and higher slots use a letter: 10 gives Chr(65) = "A", 11
        ' gives "B".
        If iLocation1 > 9 Then

            sSlot = Chr(iLocation1 + 55)

        End If

        If Left(sLdapType, 2) = "AD" Then

            Dim sExistingDataArray(UBound(myExistingDataBin)) As String

            Dim i As Short

            For i = 0 To UBound(myExistingDataBin)

                mydebug.message("a", "seldap.getonepropertymultithread.reading value " & CStr(i), "")

                sExistingDataArray(i) = e.GetString(myExistingDataBin(i))

                mydebug.message("a", "seldap.getonepropertymultithread.Existing Data At " & i & "=" & sExistingDataArray(i), "")

                sReturnAll(i) = sExistingDataArray(i)

                ' There is no Exit For here, so if two values carry the same slot, the later one
                ' wins.
                If Left(sExistingDataArray(i), 2) = "SE" Then

                    If sExistingDataArray(i).Substring(2, 1) = sSlot Then

                        mydebug.message("a", "seldap.getonepropertymultithread.ExistingData at SE" & sExistingDataArray(i).Substring(2, 1) & " Found " & sExistingDataArray(i), "")

                        ' Drops the three-character tag: "SE7abc" read for slot 7 yields "abc".
                        LDAPValue = Mid(sExistingDataArray(i), 4)

                        If bDecrypt1 Then

                            LDAPValue = _cipher.DecryptISO88591(LDAPValue, sKey)

                            mydebug.message("a", "seldap.getonepropertymultithread.Decrypted Data=" & LDAPValue, "")

                        End If

                    End If

                End If
            Next i


        Else
            Dim sDelimeter As String

            sDelimeter = "#"

            If sLdapType = "OpenLDAP" Then

                sDelimeter = ","

            End If

            Dim sExistingData As String
            ' For this type and attribute the value arrives as bytes and is decoded; otherwise it
            ' is converted to a string directly.
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                sExistingData = e.GetString(myExistingDataBin)
            Else
                sExistingData = myExistingDataBin
            End If

            mydebug.message("a", "seldap.getonepropertymultithread.Existing Data=" & sExistingData, "")

            ' A value without the "SE" prefix or without any delimiter is treated as holding no
            ' slots, so LDAPValue stays "".
            If Left(sExistingData, 2) = "SE" And InStr(sExistingData, sDelimeter) > 0 Then

                Dim element As String

                For Each element In Split(sExistingData, sDelimeter)

                    If element <> "" Then

                        mydebug.message("a", "seldap.getonepropertymultithread.checking " & element, "")

                        ' With "#" as delimiter, "SE1foo#SE7bar#" read for slot 7 yields "bar".
                        If Left(element, 3) = "SE" & sSlot Then

                            mydebug.message("a", "seldap.getonepropertymultithread.Found " & element, "")

                            LDAPValue = Mid(element, 4)

                            If bDecrypt1 Then
                                'dont decrypt with no data
                                If LDAPValue <> "" Then

                                    LDAPValue = _cipher.DecryptISO88591(LDAPValue, sKey)

                                    mydebug.message("a", "seldap.getonepropertymultithread.Decrypted Data=" & LDAPValue, "")

                                Else

                                    mydebug.message("a", "seldap.getonepropertymultithread.No data to decrypt returning null", "")

                                End If


                            End If

                            ' Unlike the AD branch, this one stops at the first matching slot.
                            Exit For

                        End If

                    End If

                Next element

            End If

        End If

        oReturn = "OK"
        bTryNextServer = False
        Exit Sub

' Any unexpected error ends the read with an "ERR" status and an empty LDAPValue, without moving
' on to another server.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getonepropertymultithread.---------- WARNING ERROR " & Err.Description, "")
            oReturn = "ERR, Error reading from LDAP, " & Err.Description
            bTryNextServer = False
            LDAPValue = ""
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Replaces the entry for slot iLocation1 in sProperty, or appends one, keeping the other
    ''' slots. It first reads the current values through getonepropertybinary, which leaves them in
    ''' LDAPValue and its status in oReturn, then rebuilds and commits the whole attribute.
    ''' </summary>
    Public Function setonepropertymulti(ByRef sDN As String, ByRef sProperty As String, ByRef iLocation1 As Short, ByRef sData1 As String, ByRef bEncrypt As Boolean) As String

        On Error GoTo oops

        Dim e As System.Text.Encoding

        e = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)

        ' The data is left out of the debug message when it is to be encrypted.
        mydebug.message("a", "seldap.setonepropertymulti.Location " & CStr(iLocation1) & " Data To Update=" & If(bEncrypt, "", sData1), "")

        Dim bUpdated As Boolean = False

        Dim mybind As AuthenticationTypes

        mybind = getauthenticationtype()

        mydebug.message("a", "seldap.setonepropertymulti.Auth Type=" & mybind.ToString(), "")

        oReturn = getonepropertybinary(sDN, sProperty)

        ' A failed read aborts the write, so other slots are never overwritten on the strength of
        ' a missing read.
        If Left(oReturn, 3) = "ERR" Then

            setonepropertymulti = oReturn
            Exit Function

        End If

        Dim myExistingDataBin As Object

        myExistingDataBin = LDAPValue

        LDAPValue = ""

        Dim sSlot As String

        sSlot = CStr(iLocation1)

        If iLocation1 > 9 Then

            sSlot = Chr(iLocation1 + 55)

        End If

        mydebug.message("a", "seldap.setonepropertymulti.sLocation1=" & sSlot, "")

        Dim sNewEntry As String

        If bEncrypt Then

            sNewEntry = "SE" & sSlot & _cipher.EncryptISO88591(sData1, sKey)

            ' Only the text before the first CRLF of the encrypted output is kept.
            If InStr(sNewEntry, vbCrLf) > 0 Then

                sNewEntry = Left(sNewEntry, InStr(sNewEntry, vbCrLf) - 1)

            End If

        Else

            sNewEntry = "SE" & sSlot & sData1

        End If

        If Left(sLdapType, 2) = "AD" Then

            Dim myDirectoryEntry As DirectoryEntry

            Dim propertyArray(0) As String

            myDirectoryEntry = getdirectoryentry()

            propertyArray(0) = sProperty

            myDirectoryEntry.RefreshCache(propertyArray)

            Dim iCount As Integer = myDirectoryEntry.Properties(sProperty).Count

            mydebug.message("a", "seldap.setonepropertymulti.existing property count=" & iCount, "")

            ' The array always has at least one element. With no existing values, element 0 stays
            ' empty and is skipped when writing.
            Dim sExistingDataArray(0) As String

            If iCount > 1 Then

                ReDim sExistingDataArray(iCount - 1)

            End If
            Dim i As Short

            If iCount > 0 Then

                ' Values are decoded from the bytes captured in myExistingDataBin by the earlier
                ' read, not from the refreshed entry.
                For i = 0 To myDirectoryEntry.Properties(sProperty).Count - 1

                    mydebug.message("a", "seldap.setonepropertymulti.reading value " & CStr(i), "")

                    On Error Resume Next
                    If Err.Number = 0 Then

                        sExistingDataArray(i) = e.GetString(myExistingDataBin(i))
                        If Err.Number <> 0 Then setonepropertymulti = "ERR, Error reading existing data, " & Err.Description : Exit Function

                        mydebug.message("a", "seldap.setonepropertymulti.Existing Data At " & i & "=" & sExistingDataArray(i), "")

                        If Left(sExistingDataArray(i), 2) = "SE" Then

                            Dim sCurrentLoc As String

                            sCurrentLoc = sExistingDataArray(i).Substring(2, 1)

                            If sCurrentLoc = sSlot Then

                                sExistingDataArray(i) = sNewEntry

                                mydebug.message("a", "seldap.setonepropertymulti.ExistingData at SE" & sCurrentLoc & " Updated To " & sNewEntry, "")

                                bUpdated = True

                            End If
                        Else

                            ' Values without the "SE" prefix are blanked here, so the rewrite
                            ' below drops them.
                            sExistingDataArray(i) = ""

                            mydebug.message("a", "seldap.setonepropertymulti.Unknown data", "")

                        End If


                    End If

                Next i

                On Error Resume Next

                mydebug.message("a", "seldap.setonepropertymulti.Deleting existing values", "")

                ' A For loop evaluates its upper bound once, so this runs Count times and
                ' RemoveAt(0) empties the collection.
                For i = 0 To myDirectoryEntry.Properties(sProperty).Count - 1

                    myDirectoryEntry.Properties(sProperty).RemoveAt(0)

                Next

                On Error GoTo oops

            End If

            If bUpdated = False Then

                ' Appends after the last element. Because iLocation1 is ByRef, the caller's
                ' variable receives this index.
                iLocation1 = UBound(sExistingDataArray) + 1

                mydebug.message("a", "seldap.setonepropertymulti.Appending Data", "")

                ReDim Preserve sExistingDataArray(iLocation1)

                sExistingDataArray(iLocation1) = sNewEntry

            End If

            mydebug.message("a", "seldap.setonepropertymulti.Writing to Property " & sProperty & " on LDAP server " & sLdapActiveServer, "")

            ' Walking backwards and inserting at index 0 leaves the written values in the same
            ' order as the array.
            For i = UBound(sExistingDataArray) To 0 Step -1

                ' Entries shorter than four characters have no data after the tag. Writing "" to
                ' slot 7 gives "SE7", which is skipped, so the slot is removed.
                If Len(sExistingDataArray(i)) < 4 Then

                    mydebug.message("a", "seldap.setonepropertymulti.element " & CStr(i) & " blank, skipping it", "")

                Else

                    mydebug.message("a", "seldap.setonepropertymulti.Writing element " & CStr(i) & " with data " & sExistingDataArray(i), "")

                    Dim ba(sExistingDataArray(i).Length) As Byte

                    ba = e.GetBytes(sExistingDataArray(i))

                    myDirectoryEntry.Properties(sProperty).Insert(0, ba)

                End If

            Next

            On Error Resume Next

            ' The removals and insertions are only sent to the server here. The errors are
            ' classified the same way as in setoneproperty.
            myDirectoryEntry.CommitChanges()

            Dim sError As String = Err.Description
            Dim iError As Integer = Err.Number
            If iError <> 0 Then
                If iError = -2147016646 Or iError = -2147016689 Then

                    mydebug.message("a", "seldap.setonepropertymulti.LDAP Server failed to respond", "")
                    setonepropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                    Exit Function
                Else
                    mydebug.message("a", "seldap.setonepropertymulti.LDAP Error " & sError & " " & iError, "")
                    setonepropertymulti = "ERR, Error writing to LDAP, " & sError
                    log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sError, AuditLog.AlertType.None)
                    Exit Function
                End If
            End If

            On Error GoTo oops

        Else

            Dim sDelimeter As String

            sDelimeter = "#"

            If sLdapType = "OpenLDAP" Then

                sDelimeter = ","

            End If

            Dim sExistingData As String

            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then
                sExistingData = e.GetString(myExistingDataBin)
            Else
                sExistingData = myExistingDataBin
            End If


            mydebug.message("a", "seldap.setonepropertymulti.Existing Data=" & sExistingData, "")

            Dim sNewData As String

            ' Existing data in the slot format is updated in place. Anything else is replaced
            ' outright by the new entry.
            If Left(sExistingData, 2) = "SE" And InStr(sExistingData, sDelimeter) > 0 Then


                Dim myDataArray() As String

                myDataArray = Split(sExistingData, sDelimeter)

                Dim ix As Short

                ' Stops before the last element, which is the empty piece after the trailing
                ' delimiter. For "SE1foo#" only "SE1foo" is checked.
                For ix = 0 To UBound(myDataArray) - 1
                    If myDataArray(ix) <> "" Then

                        mydebug.message("a", "seldap.setonepropertymulti.checking " & myDataArray(ix), "")

                        If Left(myDataArray(ix), 3) = "SE" & sSlot Then

                            mydebug.message("a", "seldap.setonepropertymulti.Found " & myDataArray(ix) & " Changing To " & sNewEntry, "")
                            myDataArray(ix) = sNewEntry
                            bUpdated = True
                            Exit For

                        End If
                    End If
                Next ix

                If bUpdated Then

                    sNewData = Join(myDataArray, sDelimeter)

                Else

                    ' With no matching slot, the entry is appended followed by the delimiter. For
                    ' example, "SE1foo#" plus slot 7 "bar" becomes "SE1foo#SE7bar#".
                    sNewData = sExistingData & sNewEntry & sDelimeter

                End If

            Else

                ' Existing text that lacks the "SE" prefix or any delimiter is discarded, and only
                ' the new entry plus delimiter is written.
                sNewData = sNewEntry & sDelimeter

            End If

            mydebug.message("a", "seldap.setonepropertymulti.new data to write=" & sNewData, "")

            mydebug.message("a", "seldap.setonepropertymulti.Binding to LDAP with LDAP://" & sLdapActiveServer & "/" & sDN & " With Admin User " & sLdapAdminUser & " and password ", "")
            ' The non-AD write binds directly to sDN with the admin credentials, unlike the AD
            ' branch, which uses getdirectoryentry.
            Dim myDirectoryEntry As New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & sDN, sLdapAdminUser, sLdapAdminPassword, mybind)

            Dim propertyArray(0) As String

            mydebug.message("a", "seldap.setonepropertymulti.Writing to Property " & sProperty & " at LDAP server " & sLdapActiveServer, "")

            propertyArray(0) = sProperty

            On Error Resume Next

            myDirectoryEntry.RefreshCache(propertyArray)

            myDirectoryEntry.Properties(sProperty).Value = sNewData

            myDirectoryEntry.CommitChanges()

            Dim sError As String = Err.Description
            Dim iError As Integer = Err.Number
            If iError <> 0 Then
                If iError = -2147016646 Or iError = -2147016689 Then

                    mydebug.message("a", "seldap.setonepropertymulti.LDAP Server failed to respond", "")
                    setonepropertymulti = "ERR,Error Writing To LDAP, LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber)
                    log.Add(AuditLog.MessageType.Warning, sUserID, "Error Writing To LDAP server " & sLdapActiveServer & " failed to respond in domain " & getdomainname(sDomainNumber), AuditLog.AlertType.LDAPTimeout)
                    Exit Function
                Else
                    mydebug.message("a", "seldap.setonepropertymulti.LDAP Error " & sError & " " & iError, "")
                    setonepropertymulti = "ERR, Error writing to LDAP, " & sError
                    log.Add(AuditLog.MessageType.Fatal, sUserID, "Error writing to ldap " & sError, AuditLog.AlertType.None)
                    Exit Function
                End If
            End If

            On Error GoTo oops

        End If

        mydebug.message("a", "seldap.setonepropertymulti.Returning OK", "")
        setonepropertymulti = "OK"
        Exit Function

' Unlike the read handlers, this one returns an "ERR" string and stops instead of resuming.
oops:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.setonepropertymulti.---------- WARNING ERROR " & Err.Description, "")
            setonepropertymulti = "ERR, Error writing to LDAP, " & Err.Description
            Exit Function
        End If

    End Function


#End Region

End Class
