Option Strict Off
Option Explicit On

#Region "Imports statements"

Imports System
Imports System.Collections.Concurrent
Imports System.DirectoryServices

#End Region

Partial Class seldap
    ''' <summary>
    ''' Resolves domain names, changes a user's own password, and reads or rebuilds the encrypted
    ''' admin control record, with small path and encoding helpers. changeuserpassword puts the old
    ''' password in sPassword and the new one in this field, then has server_loop run
    ''' changeuserpasswordthread. That thread either binds to LDAP directly or, when
    ''' bLdapUseConnector is set, sends the request to the connector and blocks on ldapAuthFileQueue
    ''' until watcher delivers the reply; the result comes back in sReturn. GetAdminData reads the
    ''' admin user's sLdapAttribute through getoneproperty and decrypts and checks it; when any
    ''' check fails it builds a new record from a user count and the machine name, encrypts it and
    ''' writes it with setldap. GetSafeLdapBase and GetSafeDN check user-supplied paths against
    ''' sLdapBase.
    ''' </summary>
    Private sPassword2 As String

    ''' <summary>
    ''' Maps a domain number to its name: "1" gives sLdapPrimaryDomain, and any other number is
    ''' looked up in sLdapMultiDomain, a comma-separated list of number=name pairs. For
    ''' "2=sales.corp,3=hr.corp" and "3", the second item matches and "hr.corp" is returned. An
    ''' unmatched number gives "ERROR Domain Not Found", which server_loop and getonepropertythread
    ''' put into their messages.
    ''' </summary>
    Friend Function getdomainname(sDomainNumber As String) As String

        On Error GoTo mysuberror
        If sDomainNumber = "1" Then
            getdomainname = sLdapPrimaryDomain
            Exit Function
        End If


        Dim list As String()
        Dim item As String
        list = Split(sLdapMultiDomain, ",")
        For Each item In list
            ' Empty items from doubled commas and items without "=" are skipped; the name is
            ' everything after the first "=", so a name may itself contain "=".
            If item <> "" AndAlso InStr(item, "=") > 0 Then
                If Left(item, InStr(item, "=") - 1) = sDomainNumber Then
                    getdomainname = Mid(item, InStr(item, "=") + 1)
                    Exit Function
                End If
            End If
        Next

        getdomainname = "ERROR Domain Not Found"


        Exit Function

' Any runtime error is logged and execution resumes after the failing statement, so the function
' can return Nothing rather than raise.
mysuberror:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.getdomainname.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If

    End Function

#Region "Public Functions"

    ''' <summary>
    ''' Both passwords go into shared fields because a ThreadStart worker takes no arguments; those
    ''' fields and sReturn must not be changed by another call on the same instance until
    ''' server_loop returns. The returned text is "OK", an "Error..." message, the connector's
    ''' reply, or server_loop's "ERR,No LDAP servers..." text when every server timed out.
    ''' </summary>
    Public Function changeuserpassword(sOldPassword As String, sNewPassword As String) As String
        On Error GoTo mysuberror
        sPassword = sOldPassword
        sPassword2 = sNewPassword

        Me.server_loop(AddressOf changeuserpasswordthread)

        changeuserpassword = sReturn
        Exit Function

mysuberror:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.changeuserpassword.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Worker run by server_loop. With bLdapUseConnector off, it binds to the user's entry as the
    ''' LDAP admin user and invokes ChangePassword. Otherwise it sends the change to the connector
    ''' as a file request and waits for the reply. Either way the outcome is left in sReturn.
    ''' </summary>
    Private Sub changeuserpasswordthread()
        On Error GoTo mysuberror
        Dim sData As String
        Dim sCode As String
        Dim sErrDescription As String
        Dim iErrNumber As Integer


#Region "Vb6 execution"
        If Not bLdapUseConnector Then
            Dim bUseSecure As Boolean = False
            Dim AuthType As AuthenticationTypes = AuthenticationTypes.Secure Or AuthenticationTypes.Signing Or AuthenticationTypes.Sealing

            ' A server string ending in 636, such as "dc1.corp:636", switches from the signed and
            ' sealed Secure bind to Encryption and skips the SetOption calls below.
            If Right(sLdapActiveServer, 3) = "636" Then
                AuthType = AuthenticationTypes.Encryption
                bUseSecure = True
            End If

            mydebug.message("a", "seldap.changeuserpasswordthread.Auth Type=" & AuthType.ToString)

            ' Escaped slashes in the DN are unescaped before the DN is placed in the LDAP path.
            Dim newDN As String = Replace(DistinguishedName, "\/", "/")


            mydebug.message("a", "seldap.changeuserpasswordthread.Binding to LDAP://" & sLdapActiveServer & "/" & newDN & " with user " & sLdapAdminUser)
            Dim dirEntry As DirectoryEntry = New DirectoryEntry("LDAP://" & sLdapActiveServer & "/" & newDN, sLdapAdminUser, sLdapAdminPassword, AuthType)

            mydebug.message("a", "seldap.changeuserpasswordthread.invoking changepassword")

            ' From here on, errors no longer jump to mysuberror; they are read from Err after the
            ' calls so each can be turned into a message.
            On Error Resume Next
            If Not bUseSecure Then
                dirEntry.Invoke("SetOption", New Object() {6, 389})
                dirEntry.Invoke("SetOption", New Object() {7, 1})
            End If

            dirEntry.Invoke("ChangePassword", New Object() {sPassword, sPassword2})
            dirEntry.CommitChanges()
            sErrDescription = Err.Description
            iErrNumber = Err.Number
            If iErrNumber <> 0 Then
                ' These two codes are reported as no server responding. Error 5 is reported as the
                ' password failing the Windows password rules, and anything else carries the raw
                ' description.
                If iErrNumber = -2147016646 Or iErrNumber = -2147016689 Then
                    mydebug.message("a", "seldap.changeuserpasswordthread.Error, no LDAP server(s) responded")
                    sData = "Error, no LDAP server(s) responded"
                Else
                    If Err.Number = 5 Then
                        mydebug.message("a", "seldap.changeuserpasswordthread.Error, password does not meet Windows password requirements, try using a password that has not been used before")
                        sData = "Error, password does not meet Windows password requirements, try using a password that has not been used before"
                    Else
                        mydebug.message("a", "seldap.changeuserpasswordthread.Error changing password " & sErrDescription)
                        sData = "Error changing password " & sErrDescription
                    End If
                End If
            Else
                mydebug.message("a", "seldap.changeuserpasswordthread.returning OK")
                sData = "OK"
            End If
            dirEntry.Close()
            sReturn = sData
            ' Cleared on every outcome of the direct path, so server_loop moves to the other
            ' server only when this thread runs past the timeout.
            bTryNextServer = False
            Exit Sub
        End If

#End Region

#Region "Vb.NET execution"

        ' The watcher must be in place before the request is written; otherwise a reply file
        ' created before the watcher starts would raise no Created event.
        Call watcher()
        mydebug.message("a", "seldap.changeuserpasswordthread Watcher function called")

        ' The request is "c", the old password, ">" and the new password, e.g. "cold1>new2".
        sCode = "c" & sPassword & ">" & sPassword2
        Call writeConnectorOutData(sCode)

        mydebug.message("a", "seldap.changeuserpasswordthread Blocking until response received")
        ' Take blocks until watcher's handler adds the decrypted reply; when no reply arrives,
        ' server_loop's timeout is what ends the wait.
        sReturn = ldapAuthFileQueue.Take()
        mydebug.message("a", "seldap.changeuserpasswordthread Response received")

        Exit Sub

#End Region

mysuberror:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.changeuserpasswordthread.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If

    End Sub

#End Region

#Region "Friend functions"

    ''' <summary>
    ''' Returns the decrypted admin control string. When the stored value is missing, unreadable or
    ''' malformed, it rebuilds the string and writes it back. A failed write returns setldap's
    ''' "ERR..." text instead.
    ''' </summary>
    Friend Function GetAdminData() As String
        Dim sAdminString As String = Nothing
        Dim bFailed As Boolean = False

        bAdminDataCache = False
        Try

            If (bAdminDataCache And sAdminDataEnc <> "") Then
                mydebug.message("a", "seldap.GetAdminData.usings cached encrypted admin data from env data=" & sAdminDataEnc)
                sAdminString = sAdminDataEnc
            Else
                mydebug.message("a", "seldap.GetAdminData.Reading Existing Admin Control Data From " & sLdapAdminUser)
                ' When getoneproperty returns Nothing, the Length call throws and the Catch sets
                ' bFailed, the same outcome as an empty value.
                sAdminString = getoneproperty(sLdapAdminUser, sLdapAttribute)
                If sAdminString.Length = 0 Then
                    mydebug.message("a", "seldap.GetAdminData.Existing Admin Data Is Empty ")
                    bFailed = True
                    GoTo bailout
                End If
                If Left(sAdminString, 3) = "ERR" Then
                    mydebug.message("a", "seldap.GetAdminData.Ldap Returned " & sAdminString)
                    bFailed = True
                    GoTo bailout
                End If
                ' Assume success
                mydebug.message("a", "seldap.GetAdminData.Got Existing Admin Data=" & sAdminString)
                sAdminDataEnc = sAdminString
                mydebug.message("a", "seldap.GetAdminData.env updated")
            End If
            'Else use sAdminString from env or LDAP
            sAdminString = Me._cipher.DecryptASCII7(sAdminString, sKey)

            mydebug.message("a", "seldap.GetAdminData.Decrypted LDAP Admin=" & sAdminString & " [length:" & sAdminString.Length.ToString & "]")
            If sAdminString Is Nothing Then
                mydebug.message("a", "seldap.GetAdminData.Decrypted data is Nothing")
                bFailed = True
                GoTo bailout
            End If
            If sAdminString.Length = 0 Then
                mydebug.message("a", "seldap.GetAdminData.Decrypted data is empty")
                bFailed = True
                GoTo bailout
            End If
            ' A valid record starts with "SE" and is 38 to 64 characters long; the record rebuilt
            ' below is 45 characters (2 + 4 + 6 + 13 + 14 + 6).
            If Left(sAdminString, 2) <> "SE" Then
                mydebug.message("a", "seldap.GetAdminData.Decrypted data does not begin with SE")
                bFailed = True
                GoTo bailout
            End If
            If sAdminString.Length < 38 Then
                mydebug.message("a", "seldap.GetAdminData.Decrypted data is too short")
                bFailed = True
                GoTo bailout
            End If
            ' An over-long value sets bFailed without a jump, because the Try ends here and
            ' control reaches bailout anyway.
            If sAdminString.Length > 64 Then
                mydebug.message("a", "seldap.GetAdminData.Decrypted data is too long")
                bFailed = True
            End If
        Catch ex As Exception
            mydebug.message("a", "seldap.GetAdminData.Read/Decrypt exception: " & ex.Message)
            bFailed = True
        End Try

bailout:

        If bFailed = True Then
            ' Recreate Admin data...
            mydebug.message("a", "seldap.GetAdminData.Recreating Admin Data...")
            ' Counts the users that match sLdapFilter and already have sLdapAttribute set, reading
            ' the count from sUserCount afterwards. For filter "objectClass=user" and attribute
            ' "info", the query is "(&(objectClass=user)(info=*))".
            sFilter = "(&(" & sLdapFilter & ")"
            sFilter = sFilter & "(" & sLdapAttribute & "=*)"
            sFilter = sFilter & ")"
            mydebug.message("a", "seldap.GetAdminData.LDAP query filter=" & sFilter)
            bCountOnly = True
            Call searchldapuser()
            Dim sNonICEUserCount As String
            sNonICEUserCount = sUserCount
            ' Left-pads the count with zeros to six characters, so "42" becomes "000042"; a longer
            ' count is kept whole and makes the record longer.
            Do While sNonICEUserCount.Length < 6
                sNonICEUserCount = "0" & sNonICEUserCount
            Loop
            mydebug.message("a", "seldap.GetAdminData.sNonICEUserCount=" & sNonICEUserCount)
            Dim sPCLock As String = CreateAdminDataLock()
            sAdminString = "SE" & "0101" & "000000" & sPCLock & "00000000000000" & sNonICEUserCount
            ' Encode it
            mydebug.message("a", "seldap.GetAdminData.Creating Admin Control LDAP data=" & sAdminString)
            Dim sNewLDAPdata As String
            sNewLDAPdata = Me._cipher.EncryptASCII7(sAdminString, sKey)
            mydebug.message("a", "seldap.GetAdminData.Encrypted LDAP data=" & sNewLDAPdata)
            ' Write it
            DistinguishedName = sLdapAdminUser
            Dim sResult As String
            sResult = setldap(sNewLDAPdata)
            If Left(sResult, 3) = "ERR" Then
                mydebug.message("a", "seldap.GetAdminData.Failed to write to Admin LDAP User")
                GetAdminData = sResult
                Exit Function
            Else
                ' The cached encrypted value is replaced only after a successful write.
                sAdminDataEnc = sNewLDAPdata
            End If
        End If
        mydebug.message("a", "seldap.GetAdminData.Success")
        GetAdminData = sAdminString

    End Function
    ''' <summary>
    ''' Returns the machine name fitted to exactly 13 characters. "PC1" gets ten "#" characters (i
    ''' runs from 3 to 12), and a 20-character name is cut to its first 13.
    ''' </summary>
    Private Function CreateAdminDataLock() As String

        Dim sPCLock As String = System.Environment.MachineName
        If (sPCLock.Length < 13) Then
            Dim i As Int16
            For i = sPCLock.Length To 12
                sPCLock = sPCLock & "#"
            Next
        Else
            sPCLock = Left(sPCLock, 13)
        End If
        Return sPCLock

    End Function

    ''' <summary>
    ''' Encodes with the encoding named by sStringEncoding. Errors are logged and resumed past, so
    ''' the function may return Nothing instead of raising.
    ''' </summary>
    Public Function URLEncode(ByRef StringToEncode As String) As String

        On Error GoTo mysuberror
        Dim outvalue As String
        Dim en As System.Text.Encoding = System.Text.Encoding.GetEncoding(sStringEncoding)

        outvalue = System.Web.HttpUtility.UrlEncode(StringToEncode, en)
        URLEncode = outvalue
        Exit Function

mysuberror:
        If Err.Number <> 0 Then
            mydebug.message("a", "seldap.URLEncode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Reads the whole file in the sStringEncoding encoding. There is no error handler here, so a
    ''' missing file raises to the caller, such as setuserpassword.
    ''' </summary>
    Friend Function getfile(ByRef sFile As String) As String

        Dim sr As System.IO.StreamReader

        Dim en As System.Text.Encoding = System.Text.Encoding.GetEncoding(sStringEncoding)

        sr = New System.IO.StreamReader(sFile, en)

        mydebug.message("a", "seldap.getfile.opening file " & sFile)
        getfile = sr.ReadToEnd()

        sr.Close()

    End Function

    ''' <summary>
    ''' Always returns the "not implemented" text without using its arguments; the working SSH path
    ''' is the private ssh function.
    ''' </summary>
    Public Function RunSsh(ByRef host As String, port As Integer, username As String, password As String, ByRef Commands As String()) As String
        Me.mydebug.message("a", "seldap.ssh.not supported")
        Return "ERROR.ssh Not implemented"

    End Function

    ''' <summary>
    ''' Returns UserInput unchanged when it already ends with sLdapBase (compared
    ''' case-insensitively, trailing spaces ignored); otherwise it is treated as relative. With base
    ''' "dc=corp,dc=local", "ou=Sales" becomes "ou=Sales,dc=corp,dc=local". Nothing or empty input
    ''' returns sLdapBase itself.
    ''' </summary>
    Public Function GetSafeLdapBase(UserInput As String) As String

        mydebug.message("a", "seldap.GetSafeLdapBase.user input:'" & LCase(RTrim(UserInput)) & "'")
        GetSafeLdapBase = sLdapBase
        mydebug.message("a", "seldap.GetSafeLdapBase.ldapbase:'" & sLdapBase.ToLower.TrimEnd & "'")
        If UserInput IsNot Nothing Then
            If UserInput.Length > 0 Then
                If UserInput.ToLower.TrimEnd.EndsWith(sLdapBase.ToLower.TrimEnd) Then
                    mydebug.message("a", "seldap.GetSafeLdapBase.absolute path verified")
                    GetSafeLdapBase = UserInput
                Else
                    mydebug.message("a", "seldap.GetSafeLdapBase.assuming relative path so appending sLdapBase")
                    GetSafeLdapBase = UserInput & "," & sLdapBase
                End If
            End If
        End If
        mydebug.message("a", "seldap.GetSafeLdapBase.returning '" & GetSafeLdapBase & "'")

        Return GetSafeLdapBase

    End Function
    ''' <summary>
    ''' Accepts only a DN that ends with sLdapBase, compared as in GetSafeLdapBase. Any other
    ''' non-empty input returns "ERR " with a trailing space, and Nothing or empty input returns an
    ''' empty string.
    ''' </summary>
    Public Function GetSafeDN(UserInput As String) As String
        mydebug.message("a", "seldap.GetSafeDN.user input:'" & LCase(RTrim(UserInput)) & "'")

        mydebug.message("a", "seldap.GetSafeDN.sLdapBase'" & sLdapBase.ToLower.TrimEnd & "'")
        GetSafeDN = ""

        If UserInput IsNot Nothing Then
            If UserInput.Length > 0 Then
                If UserInput.ToLower.TrimEnd.EndsWith(sLdapBase.ToLower.TrimEnd) Then
                    GetSafeDN = UserInput
                Else
                    mydebug.message("a", "seldap.GetSafeDN.user input DN does NOT end with sLdapBase, returning ERR")
                    Return "ERR "
                End If
            End If
        End If


    End Function

#End Region

End Class
