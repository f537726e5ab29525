' Edits a key=value settings file in place at the shared path sInifile: text is split on CRLF,
' keys are matched on the text before the first '=' while '#', '[' and blank lines are skipped,
' and the whole file is rewritten. Domains after the first store the same keys prefixed with their
' number, e.g. "2LdapType" beside "LdapType". update can batch edits in memory between
' beginMultiUpdate and endMultiUpdate, which must be called in that order; delete, add_domain,
' delete_domain and GetValuesForAllDomains always read the file on disk. Every Sub logs an error
' through mydebug and resumes at the next statement, so a failed step does not stop later ones.
Imports System.IO

Class inifile
    Dim mydebug As New mydebug
    ''' <summary>
    ''' Shared, so changing the path on one instance retargets every instance.
    ''' </summary>
    Public Shared sInifile As String
    ''' <summary>
    ''' 1 means bare keys; above 1 the number prefixes keys in update and delete.
    ''' </summary>
    Public iDomainNumber As Integer = 1
    ''' <summary>
    ''' Set by update, delete, add_domain and delete_domain when they write; nothing in this class
    ''' clears it.
    ''' </summary>
    Friend bChanged As Boolean
    Private bMultiUpdate As Boolean = False
    Private sMultiUpdateBuffer As String = Nothing

    Public Sub beginMultiUpdate()
        ' The handler logs and uses Resume Next, so execution continues at the statement after the
        ' one that failed; the label is reached only through an error because Exit Sub comes
        ' first.
        On Error GoTo bad
        ' Log lines carry the managed thread id, e.g. "[7]".
        Dim sTitle As String = "["
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        sTitle = String.Concat(sTitle, iThreadID.ToString, "]")
        ' Cleared first so that a failed read leaves Nothing rather than text from an earlier
        ' batch.
        sMultiUpdateBuffer = Nothing
        ' If the file is missing the constructor fails, ReadToEnd on the unset reader fails too,
        ' and the buffer stays Nothing, so the batch starts from empty text.
        Dim objReader As New StreamReader(sInifile)
        mydebug.message("a", sTitle & "inifile.beginMultiUpdate.opening file " & sInifile)
        sMultiUpdateBuffer = objReader.ReadToEnd()
        objReader.Close()
        ' A file that exists but could not be read is not batched, so its content is not lost.
        bMultiUpdate = sMultiUpdateBuffer IsNot Nothing OrElse Not File.Exists(sInifile)
        Exit Sub
bad:
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "inifile.beginMultiUpdate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        Else
        End If
    End Sub

    Public Sub endMultiUpdate()
        On Error GoTo bad
        Dim sTitle As String = "["
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        sTitle = String.Concat(sTitle, iThreadID.ToString, "]")
        ' bChanged is not reset here, so a change written earlier outside the batch also causes
        ' the buffer to be written.
        If bChanged Then
            mydebug.message("a", sTitle & "inifile.endMultiUpdate.writing file")
            ' Nothing compares equal to "" in Visual Basic, so an empty or unread buffer is never
            ' written over the file.
            If sMultiUpdateBuffer <> "" Then
                Dim objWriter As New StreamWriter(sInifile)
                objWriter.Write(sMultiUpdateBuffer)
                objWriter.Close()
            End If
        End If
        ' The batch always ends, even when nothing was written, so later update calls go to disk
        ' again.
        sMultiUpdateBuffer = Nothing
        bMultiUpdate = False
        Exit Sub
bad:
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "inifile.endMultiUpdate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        Else
        End If

    End Sub
    ''' <summary>
    ''' Sets sKeyName for the current domain by replacing its line, inserting it after domain 1's
    ''' line, or appending it; sSection only places a key found nowhere.
    ''' </summary>
    Public Sub update(ByVal sKeyName As String, ByVal sValue As String, Optional ByVal sSection As String = "")
        On Error GoTo bad
        Dim sTitle As String = "["
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        sTitle = String.Concat(sTitle, iThreadID.ToString, "]")
        If sKeyName = "" Then
            mydebug.message("a", sTitle & "inifile.update.no key name set exiting")
            Exit Sub
        End If
        Dim sFileContents As String
        ' Within a batch each call edits the buffer left by the previous one.
        If bMultiUpdate Then 'we have read the whole file already into a buffer
            mydebug.message("a", sTitle & "inifile.update.using multi update buffer")
            sFileContents = sMultiUpdateBuffer
        Else
            Dim objReader As New StreamReader(sInifile)
            mydebug.message("a", sTitle & "inifile.update.opening file " & sInifile)
            sFileContents = objReader.ReadToEnd()
            objReader.Close()
            ' A file that exists but yields no text is left alone; a missing file that is not
            ' server.ini goes on with Nothing contents, the key is appended, and the writer
            ' creates the file.
            If sFileContents Is Nothing AndAlso File.Exists(sInifile) Then mydebug.message("a", sTitle & "inifile.update.could not read " & sInifile & " exiting") : Exit Sub
        End If
        ' For server.ini, contents without "Version=" are treated as a bad read and the update is
        ' dropped; any other file is forced back to domain 1 for the rest of this instance's life.
        If sInifile.EndsWith("server.ini") Then
            'some text that will only be in a server.ini file
            If InStr(sFileContents, "Version=") = 0 Then
                mydebug.message("a", sTitle & "inifile.update.############### Error Reading " & sInifile & " no Version= string found, Aborting This Update! #################")
                Exit Sub
            End If
        Else
            If Me.iDomainNumber <> 1 Then
                mydebug.message("a", sTitle & "inifile.update.this is not server.ini so setting domain to 1 as multi-domain is not supported")
                Me.iDomainNumber = 1
            End If
        End If
        ' With iDomainNumber 3 the prefix is "3", so "PinSource" is matched and written as
        ' "3PinSource".
        Dim sDomainPrefix As String = ""
        If iDomainNumber > 1 Then
            sDomainPrefix = iDomainNumber
        End If
        Dim aArray() As String = Split(sFileContents, vbCrLf)
        Dim bFound As Boolean = False
        Dim bKeyNameFound As Boolean = False
        Dim i As Integer
        ' True is -1, so And with the position of '=' is nonzero only when '=' is present. Exit
        ' For leaves i on the matching line, and the edits below use that index.
        For i = 0 To UBound(aArray)
            aArray(i) = aArray(i)
            If ((Left(aArray(i), 1) <> "#" And Left(aArray(i), 1) <> "[" And aArray(i) <> "") And InStr(aArray(i), "=")) Then
                ' The whole text before the first '=' must match, so "LdapTypeX=..." or "LdapType
                ' =..." is not this key.
                If Left(aArray(i), InStr(aArray(i), "=") - 1) = sDomainPrefix & sKeyName Then
                    bFound = True
                    Exit For
                End If
            End If
        Next i
        ' Searches for domain 1's bare key; when the prefix is empty this repeats the first search
        ' and finds nothing new.
        If Not bFound Then
            For i = 0 To UBound(aArray)
                aArray(i) = aArray(i)
                If ((Left(aArray(i), 1) <> "#" And Left(aArray(i), 1) <> "[" And aArray(i) <> "") And InStr(aArray(i), "=")) Then
                    If Left(aArray(i), InStr(aArray(i), "=") - 1) = sKeyName Then
                        bKeyNameFound = True
                        Exit For
                    End If
                End If
            Next i
        End If

        Dim sNewFileContents As String
        Dim bWeMustUpdateTheFile As Boolean = False
        ' The value is the text after the first '='; an equal value means no write and, in a
        ' batch, no bChanged.
        If bFound Then
            Dim sExistingValue As String = Mid(aArray(i), InStr(aArray(i), "=") + 1)
            mydebug.message("a", sTitle & "inifile.update.Existing Value=" & sExistingValue)
            If sExistingValue <> sValue Then
                aArray(i) = sDomainPrefix & sKeyName & "=" & sValue
                mydebug.message("a", sTitle & "inifile.update.Updating " & sInifile & " with " & sDomainPrefix & sKeyName & "=" & sValue)
                sNewFileContents = Join(aArray, vbCrLf)

                bWeMustUpdateTheFile = True
            End If
        ElseIf bKeyNameFound Then
            'We must append a new line to the end of the existing key name insting
            aArray(i) = aArray(i) & vbCrLf & sDomainPrefix & sKeyName & "=" & sValue
            ' Example: domain 2, key LdapType, value 5, with the line "LdapType=1": that line
            ' becomes "LdapType=1", CRLF, "2LdapType=5", keeping the domain's copy beside domain
            ' 1's.
            mydebug.message("a", sTitle & "inifile.update.Updating " & sInifile & " with " & sDomainPrefix & sKeyName & "=" & sValue)
            sNewFileContents = Join(aArray, vbCrLf)
            bWeMustUpdateTheFile = True
        Else
            mydebug.message("a", sTitle & "inifile.update.Appending " & sInifile & " with " & sDomainPrefix & sKeyName & "=" & sValue)
            ' Without a section the line goes after the last line. With one, Replace inserts after
            ' every occurrence of the header; if the header is absent the text comes back
            ' unchanged but is still written.
            If sSection = "" Then
                sNewFileContents = sFileContents & vbCrLf & sDomainPrefix & sKeyName & "=" & sValue
            Else
                sNewFileContents = Replace(sFileContents, "[" & sSection & "]", "[" & sSection & "]" & vbCrLf & sDomainPrefix & sKeyName & "=" & sValue)
            End If
            bWeMustUpdateTheFile = True
        End If
        ' In a batch only the buffer changes; endMultiUpdate writes the file.
        If bMultiUpdate Then
            If bWeMustUpdateTheFile Then
                mydebug.message("a", sTitle & "inifile.update.storing multi update buffer")
                sMultiUpdateBuffer = sNewFileContents
                bChanged = True
            End If
        Else
            If bWeMustUpdateTheFile Then
                mydebug.message("a", sTitle & "inifile.update.writing file")
                Dim objWriter As New StreamWriter(sInifile)
                objWriter.Write(sNewFileContents)
                objWriter.Close()
                bChanged = True
            End If
        End If
        Exit Sub
bad:
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "inifile.update.---------- WARNING ERROR " & Err.Description)
            Resume Next
        Else
        End If
    End Sub

    ''' <summary>
    ''' Blanks the first line whose key is the prefixed sKeyName. It reads and writes the file
    ''' directly even during a batch, and has no server.ini check or reset to domain 1.
    ''' </summary>
    Public Sub delete(ByVal sKeyName As String)
        On Error GoTo bad
        Dim sTitle As String = "["
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        sTitle = String.Concat(sTitle, iThreadID.ToString, "]")
        Dim bFound As Boolean
        Dim aArray() As String
        Dim objReader As StreamReader
        Dim sFileContents As String
        Dim x As Short
        Dim objWriter As StreamWriter
        Dim sNewFileContents As String
        Dim sDomainPrefix As String = ""
        If iDomainNumber > 1 Then
            sDomainPrefix = iDomainNumber
        End If
        If sKeyName = "" Then
            mydebug.message("a", sTitle & "inifile.delete.no key name set exiting")
            Exit Sub
        End If
        sNewFileContents = ""
        objReader = New StreamReader(sInifile)
        mydebug.message("a", sTitle & "inifile.delete.opening file " & sInifile)
        sFileContents = objReader.ReadToEnd()
        objReader.Close()
        aArray = Split(sFileContents, vbCrLf)
        bFound = False
        ' Same line and key test as update.
        For x = 0 To UBound(aArray)
            aArray(x) = aArray(x)
            If ((Left(aArray(x), 1) <> "#" And Left(aArray(x), 1) <> "[" And aArray(x) <> "") And InStr(aArray(x), "=")) Then
                If Left(aArray(x), InStr(aArray(x), "=") - 1) = sDomainPrefix & sKeyName Then
                    bFound = True
                    Exit For
                End If
            End If
        Next x
        If bFound Then
            mydebug.message("a", sTitle & "inifile.delete.Deleting " & aArray(x) & " From " & sInifile)
            ' The line is emptied, not removed; collapsing three CRLFs to two drops the extra
            ' blank line when a neighbour was already blank. "A=1","K=2","","B=3" becomes
            ' "A=1","","B=3".
            aArray(x) = ""
            sNewFileContents = Join(aArray, vbCrLf)
            sNewFileContents = Replace(sNewFileContents, vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)

            objWriter = New StreamWriter(sInifile)
            objWriter.Write(sNewFileContents)
            objWriter.Close()
            bChanged = True
        Else
        End If
        Exit Sub
bad:
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "inifile.delete.---------- WARNING ERROR " & Err.Description)
            Resume Next
        Else
        End If
    End Sub

    ''' <summary>
    ''' Copies every bare setting in each "(MultiDomain)" block with sDomainNumber prefixed and
    ''' inserts the copies before the next line containing "[SECTION".
    ''' </summary>
    Public Sub add_domain(ByVal sDomainNumber As String)
        On Error GoTo bad
        Dim sTitle As String = "["
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        sTitle = String.Concat(sTitle, iThreadID.ToString, "]")
        Dim objReader As New StreamReader(sInifile)
        mydebug.message("a", sTitle & "inifile.add_domain.opening file " & sInifile)
        Dim sFileContents As String = objReader.ReadToEnd()
        objReader.Close()
        If sInifile.EndsWith("server.ini") Then
            'some text that will only be in a server.ini file
            If InStr(sFileContents, "Version=") = 0 Then
                mydebug.message("a", sTitle & "inifile.add_domain.############### Error Reading " & sInifile & " no Version= string found, Aborting This Update! #################")
                Exit Sub
            End If
        Else
        End If
        ' A domain counts as present when some line after the first starts with the number
        ' followed by "PinSource=".
        If InStr(sFileContents, vbCrLf & sDomainNumber & "PinSource=") > 0 Then
            'Domain already exists
            mydebug.message("a", sTitle & "inifile.dd_domain.This domain already exists ignoring")
            Exit Sub
        End If
        Dim aArray() As String = Split(sFileContents, vbCrLf)
        Dim bFoundMultiDomainSection As Boolean = False
        Dim bFoundMultiDomainSetting As Boolean = False
        Dim sSettingString As String = ""
        Dim i As Integer
        For i = 0 To UBound(aArray)
            ' Once a setting has been copied, the next '#' line closes the block; the copies
            ' collected so far are kept until a "[SECTION" line.
            If bFoundMultiDomainSetting Then
                If Left(aArray(i), 1) = "#" Then
                    bFoundMultiDomainSection = False
                    bFoundMultiDomainSetting = False
                End If
            End If
            If InStr(aArray(i), "(MultiDomain)") > 0 Then
                bFoundMultiDomainSection = True
            End If
            If bFoundMultiDomainSection Then
                ' Passing a String to Char.IsDigit converts it to its first character, so lines
                ' already starting with a digit (other domains' copies) are not copied again.
                If ((Left(aArray(i), 1) <> "#" And Left(aArray(i), 1) <> "[" And aArray(i) <> "" And Not Char.IsDigit(aArray(i))) And InStr(aArray(i), "=")) Then
                    'Add to sdomainSetting string
                    sSettingString = sSettingString & sDomainNumber & aArray(i) & vbCrLf
                    bFoundMultiDomainSetting = True
                End If
            End If
            ' Example: number "2" with "PinSource=ldap" and "LdapType=1" in the block puts
            ' "2PinSource=ldap", "2LdapType=1" and a blank line before "[SECTION2]". Copies are
            ' inserted only when such a line follows.
            If InStr(aArray(i), "[SECTION") > 0 Then
                If sSettingString <> "" Then
                    'we add the setting string at the end of the multi-domain section
                    aArray(i) = sSettingString & vbCrLf & aArray(i)
                End If
                bFoundMultiDomainSection = False
                bFoundMultiDomainSetting = False
                sSettingString = ""
            End If
        Next i
        ' The file is rewritten and bChanged set whether or not anything was inserted.
        Dim sNewFileContents As String = Join(aArray, vbCrLf)
        Dim objWriter As New StreamWriter(sInifile)
        objWriter.Write(sNewFileContents)
        objWriter.Close()
        bChanged = True

        Exit Sub
bad:
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "inifile.add_domain.---------- WARNING ERROR " & Err.Description)
            Resume Next
        Else
        End If
    End Sub
    ''' <summary>
    ''' Removes every line that starts with sDomainNumber not followed by a digit, plus the first
    ''' blank line after one, which is the separator add_domain inserts.
    ''' </summary>
    Public Sub delete_domain(ByVal sDomainNumber As String)
        On Error GoTo bad
        Dim sTitle As String = "["
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        sTitle = String.Concat(sTitle, iThreadID.ToString, "]")
        Dim objReader As New StreamReader(sInifile)
        mydebug.message("a", sTitle & "inifile.delete_domain.opening file " & sInifile)
        Dim sFileContents As String = objReader.ReadToEnd()
        objReader.Close()
        If sInifile.EndsWith("server.ini") Then
            'some text that will only be in a server.ini file
            If InStr(sFileContents, "Version=") = 0 Then
                mydebug.message("a", sTitle & "inifile.delete_domain.############### Error Reading " & sInifile & " no Version= string found, Aborting This Update! #################")
                Exit Sub
            End If
        End If
        Dim aArray() As String = Split(sFileContents, vbCrLf)
        Dim bFoundMultiDomainSetting As Boolean = False
        Dim bDeletedSomething As Boolean = False
        Dim chr As Char
        Dim i As Integer
        For i = 0 To UBound(aArray)
            ' For "2", "2LdapType=1" is removed, but "25Key=x" is kept because '5' is a digit.
            If (Left(aArray(i), sDomainNumber.Length) = sDomainNumber) Then
                chr = aArray(i).Substring(sDomainNumber.Length, 1)
                If Char.IsDigit(chr) Then
                    'probably a <domain>.ini file domainnumber mapping
                Else
                    aArray(i) = "REMOVETHISLINE"
                    bFoundMultiDomainSetting = True
                    bDeletedSomething = True
                End If
            End If
            ' This runs in the same pass; a marked line is not empty, so only a later blank line
            ' ends the run.
            If bFoundMultiDomainSetting Then
                If aArray(i) = "" Then
                    aArray(i) = "REMOVETHISLINE"
                    bFoundMultiDomainSetting = False
                    bDeletedSomething = True
                End If
            End If
        Next i
        If bDeletedSomething Then
            Dim sNewFileContents As String = Join(aArray, vbCrLf)

            ' Two passes: markers followed by CRLF vanish with their line break, then a marker on
            ' the last line is cleared. "2A=1","","[S]" becomes "[S]".
            sNewFileContents = Replace(sNewFileContents, "REMOVETHISLINE" & vbCrLf, "")
            sNewFileContents = Replace(sNewFileContents, "REMOVETHISLINE", "")
            Dim objWriter As New StreamWriter(sInifile)
            objWriter.Write(sNewFileContents)
            objWriter.Close()
            bChanged = True
        End If

        Exit Sub
bad:
        If Err.Number <> 0 Then
            mydebug.message("a", sTitle & "inifile.delete_domain.---------- WARNING ERROR " & Err.Description)
            Resume Next
        Else
        End If
    End Sub

    ''' <summary>
    ''' The values of one key for every domain, by the key as the file writes it ("LdapType",
    ''' "2LdapType" ...); domain 1's unprefixed value is also given as "1LdapType".
    ''' </summary>
    Public Function GetValuesForAllDomains(ByVal sKeyName As String) As Hashtable
        ' There is no error trap, so exceptions from ReadAllLines reach the caller; the file on
        ' disk is read, never the batch buffer.
        Dim ht As New Hashtable
        For Each sLine As String In File.ReadAllLines(sInifile)
            If InStr(sLine, "=") > 0 Then
                Dim sKey As String = Left(sLine, InStr(sLine, "=") - 1)
                Dim sValue As String = Mid(sLine, InStr(sLine, "=") + 1)
                ' Leading digits are stripped before matching, so "12LdapType" matches "LdapType";
                ' when a key appears twice, the later line's value wins.
                If sKey.TrimStart("0123456789".ToCharArray()) = sKeyName Then
                    ht(sKey) = sValue
                    If sKey = sKeyName Then ht("1" & sKey) = sValue
                End If
            End If
        Next
        Return ht
    End Function
End Class
