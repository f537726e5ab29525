' Reads one directory attribute through getonepropertybinary and pulls two tagged slots out of it
' into LDAPValue and LDAPValue2, decrypting each when bDecrypt1 or bDecrypt2 is set. A slot is
' tagged "SE" plus a one-character location code. On AD each attribute value is its own byte
' array. Other directory types keep all slots in one string joined by a separator. The result is
' reported through oReturn, and bTryNextServer is cleared only on success.
Imports System.Text

Partial Friend Class seldap

#Region "variables"

#End Region

    Private Sub gettwopropertymultithread()

        ' Any error is logged and the sub returns an "ERR" result without reaching the "OK" at
        ' the end.
        On Error GoTo myerror
        Dim sDebugLocation As String = "["
        Dim sAuthType As System.DirectoryServices.AuthenticationTypes
        Dim bSSL As Boolean
        Dim bStartTLS As Boolean

        Dim iStart As Short
        Dim sDName As String

        Dim sThreadId As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

        ' Prefixing every debug message with "[threadid]" lets the logs of threads running at the
        ' same time be told apart.
        sDName = sDebugLocation & sThreadId.ToString & "]"
        ' This encoding turns the raw byte values returned by the directory into text.
        Dim TextEncoding As Encoding = System.Text.Encoding.GetEncoding(AppSettings.sStringEncoding)

        bSSL = False
        bStartTLS = False
        sAuthType = System.DirectoryServices.AuthenticationTypes.ServerBind
        ' A server string ending in 636, the LDAPS port, switches the logged authentication type
        ' to Encryption.
        If Right(sLdapActiveServer, 3) = "636" Then sAuthType = System.DirectoryServices.AuthenticationTypes.Encryption
        mydebug.message("a", sDName & "seldap.gettwopropertymultithread.Auth Type=" & CType(sAuthType, System.DirectoryServices.AuthenticationTypes).ToString)

        ' first read the property from directory
        oReturn = getonepropertybinary(DistinguishedName, sProperty)
        ' oReturn already carries the ERR text from the read, so the sub leaves without touching
        ' the output slots or bTryNextServer.
        If Left(oReturn, 3) = "ERR" Then Exit Sub
        Dim TmpValue As Object

        ' The read leaves the raw value in LDAPValue, so it is copied before LDAPValue is reused
        ' as the first output slot.
        TmpValue = LDAPValue

        ' A slot that is never found therefore comes back as an empty string.
        LDAPValue = ""
        LDAPValue2 = ""

        Dim sLocation1 As String = iLocation1
        ' Locations 0 to 9 stay digits, while 10 and above become letters, e.g. 10 gives Chr(65)
        ' "A" and 15 gives "F", so that they match the single character after "SE".
        If iLocation1 > 9 Then sLocation1 = Chr(iLocation1 + 55)
        Dim sLocation2 As String = iLocation2
        If iLocation2 > 9 Then sLocation2 = Chr(iLocation2 + 55)


        If Left(sLdapType, 2) = "AD" Then

            ' TmpValue is expected to be an array of byte arrays, one entry per attribute value.
            Dim existingmailaddress(UBound(TmpValue)) As String

            For iStart = 0 To UBound(TmpValue)
                mydebug.message("a", sDName & "seldap.gettwopropertymultithread.reading value " & iStart.ToString)
                Dim sMailAddress As String = ""
                existingmailaddress(iStart) = TextEncoding.GetString(TmpValue(iStart))
                mydebug.message("a", sDName & "seldap.gettwopropertymultithread.Existing Data At " & iStart.ToString & "=" & existingmailaddress(iStart))
                If Left(existingmailaddress(iStart), 2) = "SE" Then
                    ' The third character is the location code. A value that is exactly "SE" makes
                    ' Substring raise, which lands in myerror.
                    Dim sSEString As String = existingmailaddress(iStart).Substring(2, 1)
                    If sSEString = sLocation1 Then
                        mydebug.message("a", sDName & "seldap.gettwopropertymultithread.ExistingData at SE" & sSEString & " Found " & existingmailaddress(iStart))
                        ' Mid from position 4 drops the three-character tag, e.g. "SE3abc" gives
                        ' "abc".
                        LDAPValue = Mid(existingmailaddress(iStart), 4)
                        If bDecrypt1 Then
                            ' An empty payload is left as "" rather than passed to the decryptor.
                            If LDAPValue <> "" Then
                                LDAPValue = _cipher.DecryptISO88591(LDAPValue, AppSettings.sKey)
                                mydebug.message("a", sDName & "seldap.gettwopropertymultithread.Decrypted Data length=" & Len(LDAPValue))
                            Else
                                mydebug.message("a", sDName & "seldap.gettwopropertymultithread.No DataTo Decrypt returning null")
                            End If
                        End If
                    End If
                    ' This is a separate If, not ElseIf, so equal locations fill both outputs from
                    ' the same value. When several values carry the same tag, the last one wins.
                    If sSEString = sLocation2 Then
                        mydebug.message("a", sDName & "seldap.gettwopropertymultithread.ExistingData at SE" & sSEString & " Found " & existingmailaddress(iStart))
                        LDAPValue2 = Mid(existingmailaddress(iStart), 4)
                        If bDecrypt2 Then
                            If LDAPValue2 <> "" Then
                                LDAPValue2 = _cipher.DecryptISO88591(LDAPValue2, AppSettings.sKey)
                                mydebug.message("a", sDName & "seldap.gettwopropertymultithread.Decrypted Data length=" & Len(LDAPValue2))
                            Else
                                mydebug.message("a", sDName & "seldap.gettwopropertymultithread.No data to decrypt returning null")
                            End If
                        End If
                    End If

                End If
            Next

        Else
            Dim srtseparator As String = "#"
            If sLdapType = "OpenLDAP" Then
                srtseparator = ","
            End If

            Dim propertyvalue As String

            ' For this eDirectory attribute the value comes back as bytes and is decoded.
            ' Otherwise it is used directly as a string.
            If sLdapType = "eDirectory" And sProperty = "teletexTerminalIdentifier" Then propertyvalue = TextEncoding.GetString(TmpValue) Else propertyvalue = TmpValue

            mydebug.message("a", sDName & "seldap.setonepropertymulti.Existing Data=" & propertyvalue)


            ' Only a value that starts with SE and contains the separator is split, e.g.
            ' "SE1abc#SE2def" becomes "SE1abc" and "SE2def". A single untagged or unseparated
            ' value leaves both slots empty.
            If Left(propertyvalue, 2) = "SE" And InStr(propertyvalue, srtseparator) > 0 Then
                Dim mailparts() As String = Split(propertyvalue, srtseparator)
                Dim mpart As String
                For Each mpart In mailparts
                    ' Empty pieces, such as the one after a trailing separator, are skipped.
                    If mpart <> "" Then
                        mydebug.message("a", sDName & "seldap.setonepropertymulti.checking " & mpart)
                        If Left(mpart, 3) = "SE" & sLocation1 Then
                            mydebug.message("a", sDName & "seldap.setonepropertymulti.Found " & mpart)
                            LDAPValue = Mid(mpart, 4)
                            If bDecrypt1 Then
                                LDAPValue = _cipher.DecryptISO88591(LDAPValue, AppSettings.sKey)
                                mydebug.message("a", sDName & "seldap.getonepropertymultithread.Decrypted Data length=" & Len(LDAPValue))
                            End If
                        End If
                        If Left(mpart, 3) = "SE" & sLocation2 Then
                            mydebug.message("a", sDName & "seldap.setonepropertymulti.Found " & mpart)
                            LDAPValue2 = Mid(mpart, 4)
                            If bDecrypt2 Then
                                LDAPValue2 = _cipher.DecryptISO88591(LDAPValue2, AppSettings.sKey)
                                mydebug.message("a", sDName & "seldap.getonepropertymultithread.Decrypted Data length=" & Len(LDAPValue2))
                            End If
                        End If
                    End If
                Next
            End If
        End If

        ' Success clears bTryNextServer, so the caller stops trying other servers.
        oReturn = "OK"
        bTryNextServer = False
        Exit Sub
myerror:
        If Err.Number <> 0 Then
            mydebug.message("a", sDName & "seldap.gettwopropertymultithread.---------- WARNING ERROR " & Err.Description)
            oReturn = "ERR " & Err.Description
            Exit Sub
        End If

    End Sub

End Class
