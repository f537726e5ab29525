' Edits a key=value text file in place, whose path is held in the shared sInifile, by reading it
' whole, splitting it on vbNewLine, changing lines and writing the joined text back over the file.
' update changes or inserts one key, delete blanks one key's line, and add_domain and
' delete_domain copy or remove blocks of keys carrying a numeric domain prefix such as
' "2PinSource". Calling beginMultiUpdate before a run of update calls and endMultiUpdate after it
' makes update work on an in-memory buffer that is written once; delete and the domain methods
' read and write the disk file directly. Every method logs through mydebug and, on an error, logs
' it and resumes at the next statement.
Imports System.IO
Imports System.Threading

Friend Class inifile

    Private mydebug As New mydebug
    ''' <summary>
    ''' Shared, so every instance edits the same file; it must be set before any method is called.
    ''' </summary>
    Public Shared sInifile As String


    ''' <summary>
    ''' A value of 1 means keys carry no prefix; a larger value becomes a text prefix, so 3 with key
    ''' Port gives "3Port".
    ''' </summary>
    Public iDomainNumber As Integer = 1
    ''' <summary>
    ''' Set after any method writes or buffers a change; endMultiUpdate writes the buffer only when
    ''' this is true.
    ''' </summary>
    Friend bChanged As Boolean
    Private bMultiUpdate As Boolean = False
    ''' <summary>
    ''' Holds the whole file text while multi-update mode is on, so successive update calls see each
    ''' other's changes.
    ''' </summary>
    Private sMultiUpdateBuffer As String = Nothing

    Sub beginMultiUpdate()
        On Error GoTo err
        ' Thread id prefix for log lines, e.g. "[7]", so interleaved calls from different threads
        ' can be told apart.
        Dim sMoniker As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim sString As String
        Dim sr As StreamReader 'file
        sMultiUpdateBuffer = Nothing
        sr = New StreamReader(sInifile)
        mydebug.message("a", sMoniker & "inifile.beginMultiUpdate.opening file " & sInifile)
        'read everything into buffer
        sMultiUpdateBuffer = sr.ReadToEnd()
        sr.Close()
        ' Buffering turns on when the text was read, or when the file does not exist, in which
        ' case the buffer stays Nothing and update starts from empty text.
        bMultiUpdate = sMultiUpdateBuffer IsNot Nothing OrElse Not File.Exists(sInifile)

        Exit Sub
err:
        mydebug.message("a", sMoniker & "inifile.beginMultiUpdate.---------- WARNING ERROR " & Err.Description)
        Resume Next 'failes silently
    End Sub
    Sub endMultiUpdate()
        On Error GoTo err
        Dim sMoniker As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        If bChanged Then
            mydebug.message("a", sMoniker & "inifile.endMultiUpdate.writing file")
            ' An empty or Nothing buffer leaves the file untouched even when bChanged is set.
            If sMultiUpdateBuffer <> "" Then
                Dim sr As New StreamWriter(sInifile)
                sr.Write(sMultiUpdateBuffer)
                sr.Close()
            End If
        End If

        ' Mode and buffer are cleared whether or not a write happened, so later update calls go
        ' back to reading the file.
        sMultiUpdateBuffer = Nothing
        bMultiUpdate = False
        Exit Sub
err:
        mydebug.message("a", sMoniker & "inifile.endMultiUpdate.---------- WARNING ERROR " & Err.Description)
        Resume Next 'failes silently
    End Sub
    Sub update(ByVal sKeyName As String, ByVal sValue As String, Optional ByVal sSection As String = "")
        On Error GoTo err
        Dim sMoniker As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        If sKeyName = "" Then mydebug.message("a", sMoniker & "inifile.update.no key name set exiting") : Exit Sub

        Dim sString As String
        Dim sWrite As String
        If bMultiUpdate Then
            mydebug.message("a", sMoniker & "inifile.update.using multi update buffer")
            ' Reading the buffer instead of the file lets this call build on edits made earlier in
            ' the same multi-update run.
            sString = sMultiUpdateBuffer
        Else
            Dim sr As New StreamReader(sInifile) 'read file
            mydebug.message("a", sMoniker & "inifile.update.opening file " & sInifile)
            sString = sr.ReadToEnd()
            sr.Close()
            If sString Is Nothing AndAlso File.Exists(sInifile) Then mydebug.message("a", sMoniker & "inifile.update.could not read " & sInifile & " exiting") : Exit Sub
        End If
        ' update, add_domain and delete_domain leave a file ending in server.ini unchanged unless
        ' its text contains "Version=".
        If sInifile.EndsWith("server.ini") Then
            If InStr(sString, "Version=") = 0 Then
                mydebug.message("a", sMoniker & "inifile.update.############### Error Reading " & sInifile & " no Version= string found, Aborting This Update! #################")
                Exit Sub
            End If
        Else
            ' Other files are forced to domain 1 and the field keeps that value for later calls on
            ' this instance.
            If iDomainNumber <> 1 Then mydebug.message("a", sMoniker & "inifile.update.this is not server.ini so setting domain to 1 as multi-domain is not supported") : iDomainNumber = 1
        End If

        Dim sDomainNumber As String = ""
        ' Domain 2 gives the prefix "2"; domain 1 gives "" so keys are matched and written bare.
        If iDomainNumber > 1 Then sDomainNumber = iDomainNumber
        '--split input string into lines , each domain has a full copy of inifile for that domain
        Dim sArg As String() = Split(sString, vbNewLine)
        '--is this variable here in the ini file
        Dim bKey_exists As Boolean = False
        Dim bhashed_key_exists As Boolean = False
        Dim i As Integer
        ' Comment lines (#), section headers ([), blank lines and lines without "=" are skipped;
        ' the key is the text before the first "=", compared whole, so "Port" does not match
        ' "PortX=1".
        For i = 0 To UBound(sArg)
            sArg(i) = sArg(i)
            If Left(sArg(i), 1) <> "#" _
            And Left(sArg(i), 1) <> "[" _
            And sArg(i) <> "" _
            And InStr(sArg(i), "=") Then
                ' Exit For leaves i on the matching line, which the code after the loops relies
                ' on.
                If Left(sArg(i), InStr(sArg(i), "=") - 1) = sDomainNumber & sKeyName Then
                    bKey_exists = True
                    Exit For
                End If
            End If
        Next
        '--otherwise look for the key without a domain prefix
        If bKey_exists = False Then
            ' With a prefix, this finds the bare key, e.g. domain 2 and key Port when the file has
            ' "Port=80" but no "2Port="; with domain 1 both passes compare the same text.
            For i = 0 To UBound(sArg)
                sArg(i) = sArg(i)
                If Left(sArg(i), 1) <> "#" _
                And Left(sArg(i), 1) <> "[" _
                And sArg(i) <> "" _
                And InStr(sArg(i), "=") Then
                    If Left(sArg(i), InStr(sArg(i), "=") - 1) = sKeyName Then
                        bhashed_key_exists = True
                        Exit For
                    End If
                End If
            Next
        End If

        Dim bWeMustUpdateTheFile As Boolean = False
        If bKey_exists Then
            ' Everything after the first "=" is the old value, so "Path=a=b" yields "a=b".
            Dim sValueOld As String = Mid(sArg(i), InStr(sArg(i), "=") + 1)
            mydebug.message("a", sMoniker & "inifile.update.Existing Value=" & sValueOld)

            ' An unchanged value leaves bWeMustUpdateTheFile false, so nothing is written and bChanged keeps
            ' its state.
            If sValueOld <> sValue Then
                ' The line is rewritten in prefixed form, replacing only the first matching line.
                sArg(i) = sDomainNumber & sKeyName & "=" & sValue
                mydebug.message("a", sMoniker & "inifile.update.Updating " & sInifile & " with " & sDomainNumber & sKeyName & "=" & sValue)
                sWrite = Join(sArg, vbNewLine)

                bWeMustUpdateTheFile = True
            End If
        ElseIf bhashed_key_exists Then
            '--add the updated line after the matching line
            sArg(i) = sArg(i) & vbNewLine & sDomainNumber & sKeyName & "=" & sValue
            mydebug.message("a", sMoniker & "inifile.update.Updating " & sInifile & " with " & sDomainNumber & sKeyName & "=" & sValue)
            sWrite = Join(sArg, vbNewLine)

            bWeMustUpdateTheFile = True
        Else
            '--fall through means its not in the file at all append it to a special section or make new section if not found
            mydebug.message("a", sMoniker & "inifile.update.Appending " & sInifile & " with " & sDomainNumber & sKeyName & "=" & sValue)
            If sSection = "" Then
                sWrite = sString & vbNewLine & sDomainNumber & sKeyName & "=" & sValue
            Else
                ' The new line goes after every occurrence of the header; if the header is absent
                ' the text is unchanged but is still written.
                sWrite = Replace(sString, "[" & sSection & "]", "[" & sSection & "]" & vbNewLine & sDomainNumber & sKeyName & "=" & sValue)
            End If

            bWeMustUpdateTheFile = True
        End If

        ' In multi-update mode the result only replaces the buffer; endMultiUpdate does the disk
        ' write.
        If bMultiUpdate Then
            If bWeMustUpdateTheFile Then
                mydebug.message("a", sMoniker & "inifile.update.storing multi update buffer")
                sMultiUpdateBuffer = sWrite
                bChanged = True
            End If
            Exit Sub
        End If

        If bWeMustUpdateTheFile Then
            mydebug.message("a", sMoniker & "inifile.update.writing file")
            ' This StreamWriter constructor overwrites the whole file with the joined text.
            Dim sw As New StreamWriter(sInifile)
            sw.Write(sWrite)
            sw.Close()
            bChanged = True
        End If

        Exit Sub
err:
        mydebug.message("a", sMoniker & "inifile.update.---------- WARNING ERROR " & Err.Description)
        Resume Next 'failes silently
    End Sub
    Sub delete(ByVal sKeyName As String)
        On Error GoTo err
        Dim sMoniker As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim sDomainNumber As String = ""
        ' delete matches only the prefixed key and has no fallback to the bare key as update does.
        If iDomainNumber > 1 Then sDomainNumber = iDomainNumber

        '--dont allow strike through into domain keys
        If sKeyName = "" Then mydebug.message("a", sMoniker & "inifile.delete.no key name set exiting") : Exit Sub


        '--read file
        Dim sString As String = ""
        Dim sr As New StreamReader(sInifile)
        mydebug.message("a", sMoniker & "inifile.delete.opening file " & sInifile)
        sString = sr.ReadToEnd()
        sr.Close()

        '--split into lines so can conveniently read it
        Dim sArg As String() = Split(sString, vbNewLine)
        '--check whether the variable is in here
        Dim bKey_exists As Boolean = False
        Dim i As Int16
        For i = 0 To UBound(sArg)
            sArg(i) = sArg(i)
            If Left(sArg(i), 1) <> "#" _
            And Left(sArg(i), 1) <> "[" _
            And sArg(i) <> "" _
            And InStr(sArg(i), "=") Then
                ' Only the first matching line is removed; later duplicates stay.
                If Left(sArg(i), InStr(sArg(i), "=") - 1) = sDomainNumber & sKeyName Then
                    bKey_exists = True
                    Exit For
                End If
            End If
        Next

        '--delete it if it is there (we want to stop it from being loaded)
        If bKey_exists = True Then
            mydebug.message("a", sMoniker & "inifile.delete.Deleting " & sArg(i) & " From " & sInifile)
            ' The line is emptied rather than removed, so the array keeps its length and Join
            ' keeps its separator.
            sArg(i) = ""
            '--join all the lines of the file together in a string and write it out
            Dim sWrite As String = Join(sArg, vbNewLine)

            '--remove extra blank lines
            sWrite = Replace(sWrite, vbNewLine & vbNewLine & vbNewLine, vbNewLine & vbNewLine)

            Dim sw As New StreamWriter(sInifile)
            sw.Write(sWrite)
            sw.Close()
            bChanged = True
        End If

        Exit Sub
err:
        mydebug.message("a", sMoniker & "inifile.delete.---------- WARNING ERROR " & Err.Description)
        Resume Next 'failes silently
    End Sub
    Sub add_domain(ByVal sDomainNumber As String)
        On Error GoTo err
        Dim sMoniker As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim sr As New StreamReader(sInifile) 'read file
        mydebug.message("a", sMoniker & "inifile.add_domain.opening file " & sInifile)
        Dim sString As String = sr.ReadToEnd()
        sr.Close()

        If sInifile.EndsWith("server.ini") Then
            If InStr(sString, "Version=") = 0 Then
                mydebug.message("a", sMoniker & "inifile.add_domain.############### Error Reading " & sInifile & " no Version= string found, Aborting This Update! #################")
                Exit Sub
            End If
        End If

        '--check if we already have a PinSource
        If InStr(sString, vbNewLine & sDomainNumber & "PinSource=") > 0 Then mydebug.message("a", sMoniker & "inifile.dd_domain.This domain already exists ignoring") : Exit Sub

        ' Copying starts at a line containing "(MultiDomain)"; each following key line not already
        ' starting with a digit is collected with the new prefix, so with domain "2" the line
        ' "PinSource=file" yields "2PinSource=file".
        Dim sArg As String() = Split(sString, vbNewLine)
        Dim bMultiDomain As Boolean = False
        Dim bAdd_vars_to_file As Boolean = False
        Dim sAdd_vars_to_file As String = ""
        Dim i As Integer
        For i = 0 To UBound(sArg)
            ' Checked before the marker test, so a "#" line ends copying only after at least one
            ' key was collected, and a "#" line holding "(MultiDomain)" restarts it.
            If bAdd_vars_to_file Then 'first so we turn off bMultiDomain
                If Left(sArg(i), 1) = "#" Then bMultiDomain = False : bAdd_vars_to_file = False
            End If
            If InStr(sArg(i), "(MultiDomain)") > 0 Then bMultiDomain = True
            If bMultiDomain Then
                If Left(sArg(i), 1) <> "#" _
                And Left(sArg(i), 1) <> "[" _
                And sArg(i) <> "" _
                And Not Char.IsDigit(CChar(sArg(i))) _
                And InStr(sArg(i), "=") Then
                    sAdd_vars_to_file = sAdd_vars_to_file & sDomainNumber & sArg(i) & vbNewLine
                    bAdd_vars_to_file = True
                End If
            End If
            If InStr(sArg(i), "[SECTION") > 0 Then
                If sAdd_vars_to_file <> "" Then
                    ' Collected keys and a blank line are inserted before the "[SECTION" line,
                    ' then copying state resets for the next block.
                    sArg(i) = sAdd_vars_to_file & vbNewLine & sArg(i)
                End If
                bMultiDomain = False
                bAdd_vars_to_file = False
                sAdd_vars_to_file = ""
            End If
        Next

        ' The file is written and bChanged set even when no key was collected.
        Dim sWrite As String = Join(sArg, vbNewLine)
        Dim sw As New StreamWriter(sInifile)
        sw.Write(sWrite)
        sw.Close()
        bChanged = True
        Exit Sub
err:
        mydebug.message("a", sMoniker & "inifile.add_domain.---------- WARNING ERROR " & Err.Description)
        Resume Next 'failes silently
    End Sub
    Sub delete_domain(ByVal sDomainNumber As String)
        On Error GoTo err
        Dim sMoniker As String = "[" & Thread.CurrentThread.ManagedThreadId.ToString & "]"
        Dim sr As New StreamReader(sInifile) 'read file
        mydebug.message("a", sMoniker & "inifile.delete_domain.opening file " & sInifile)
        Dim sString As String = sr.ReadToEnd()
        sr.Close()

        If sInifile.EndsWith("server.ini") Then
            If InStr(sString, "Version=") = 0 Then
                mydebug.message("a", sMoniker & "inifile.delete_domain.############### Error Reading " & sInifile & " no Version= string found, Aborting This Update! #################")
                Exit Sub
            End If
        End If

        Dim sArg As String() = Split(sString, vbNewLine)
        Dim bMultiDomain As Boolean = False
        Dim bdelete_vars_from_file As Boolean = False
        Dim i As Int32
        For i = 0 To UBound(sArg)

            ' A line starting with the domain number followed by a non-digit belongs to that
            ' domain: "2" matches "2Port=1" but not "21Port=1".
            If Left(sArg(i), sDomainNumber.Length) = sDomainNumber Then
                Dim cDigit As Char = sArg(i).Substring(sDomainNumber.Length, 1)
                If Not Char.IsDigit(cDigit) Then
                    '--the first occurence of 19 and then delete until there is a blank line
                    sArg(i) = "REMOVETHISLINE"
                    bMultiDomain = True
                    bdelete_vars_from_file = True
                End If
            End If

            ' After a match, the first blank line is also tagged, removing the blank separator
            ' that follows the domain's block.
            If bMultiDomain Then
                If sArg(i) = "" Then
                    sArg(i) = "REMOVETHISLINE"
                    bMultiDomain = False
                    bdelete_vars_from_file = True
                End If
            End If
        Next

        If bdelete_vars_from_file Then
            Dim sWrite As String
            sWrite = Join(sArg, vbNewLine)
            ' Tags are removed with their following separator first; the second pass catches a tag
            ' on the last line, which has none.
            sWrite = Replace(sWrite, "REMOVETHISLINE" & vbNewLine, "")
            sWrite = Replace(sWrite, "REMOVETHISLINE", "")

            Dim sw As New StreamWriter(sInifile)
            sw.Write(sWrite)
            sw.Close()
            bChanged = True
        End If

        Exit Sub
err:
        mydebug.message("a", sMoniker & "inifile.delete_domain.---------- WARNING ERROR " & Err.Description)
        Resume Next 'failes silently
    End Sub
End Class
