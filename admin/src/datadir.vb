''' <summary>
''' Wraps one directory, either the application data directory or the install directory with an
''' optional subfolder, and reads, writes, hashes and deletes files inside it by joining the stored
''' path with a bare file name. Text reads can substitute variables, and getkeyvaluefile turns a
''' file of "[section]" headers and key/value lines into nested KeyValueFile tables that keep
''' insertion order. NFCTEMPLATE builds on both: ReadControl parses the NFC control file through
''' getkeyvaluefile into NfcApplication records, and WriteControl writes those records back into the
''' same file as sections.
''' </summary>
Class datadir
    ''' <summary>
    ''' Always ends with a backslash, because every file method builds its full path by plain
    ''' concatenation with a file name.
    ''' </summary>
    Friend path As String
    Friend mydebug As mydebug
    Shared Function GetDataDir(Optional ByVal sSubDir As String = "") As datadir
        ' For example, a data directory of "X\data" with sSubDir "NFCTEMPLATE" gives
        ' "X\data\NFCTEMPLATE\". The directory is not created here.
        Dim sAppData As String = AppEnvironment.sDirData
        If Not sAppData.EndsWith("\") Then
            sAppData = sAppData & "\"
        End If
        If Not sSubDir Is Nothing AndAlso sSubDir.Length > 0 Then
            sAppData = sAppData & sSubDir & "\"
        End If
        Return New datadir(sAppData)
    End Function
    Shared Function GetInstallDir(Optional ByVal sSubDir As String = "") As datadir
        Dim sInstall As String = AppEnvironment.sInstallDirFromEnv
        If Not sInstall.EndsWith("\") Then
            sInstall = sInstall & "\"
        End If
        If Not sSubDir Is Nothing AndAlso sSubDir.Length > 0 Then
            sInstall = sInstall & sSubDir & "\"
        End If
        Return New datadir(sInstall)
    End Function
    ''' <summary>
    ''' Private, so instances come only from GetDataDir or GetInstallDir, which guarantee the
    ''' trailing separator.
    ''' </summary>
    Private Sub New(ByVal _path As String)
        Me.path = _path
        mydebug = New mydebug
    End Sub
    Friend Function getfiles() As String()
        ' Lists files only, not subfolders, and throws if the directory does not exist.
        Dim filenames() As String = System.IO.Directory.GetFiles(path)
        For entry As Integer = 0 To filenames.Length - 1
            Dim filename As String = filenames(entry)
            filename = System.IO.Path.GetFileName(filename)
            filename = filename.ToLower()
            ' Each entry is rewritten in place as a bare, lower-cased file name, so callers should
            ' compare against lower-case names.
            filenames(entry) = filename
        Next
        Return filenames
    End Function
    ''' <summary>
    ''' Replaces each key wrapped in var_character with the value's string form, one key at a time
    ''' in the dictionary's key order. For example, with key "user" mapped to "ann", "Hi $user$"
    ''' becomes "Hi ann". A value that itself contains a marker for a key handled later gets
    ''' replaced too.
    ''' </summary>
    Friend Shared Function replacevars(ByVal buffer As String, ByVal vars As IDictionary, ByVal var_character As String) As String
        Dim sb As New System.Text.StringBuilder(buffer)
        For Each key As String In vars.Keys
            Dim finder As String = var_character & key & var_character
            sb = sb.Replace(finder, CStr(vars(key)))
        Next
        Return sb.ToString
    End Function
    Friend Function getfile(ByVal filename As String, ByVal Optional vars As IDictionary = Nothing, ByVal Optional var_character As String = "$") As String
        Dim buffer As String = ""
        ' Any failure, such as a missing file, is swallowed, so the caller gets an empty string
        ' rather than an exception.
        Try
            Dim s As String = path & filename
            Using rdr As New System.IO.StreamReader(s)
                buffer = rdr.ReadToEnd
            End Using
            If Not vars Is Nothing Then
                buffer = replacevars(buffer, vars, var_character)
            End If
        Catch ex As Exception
        End Try
        Return buffer
    End Function
    ''' <summary>
    ''' Creates or overwrites the file. Errors propagate to the caller, and the return value is
    ''' always Nothing.
    ''' </summary>
    Friend Function writefile(ByVal filename As String, ByVal contents As String) As String
        Dim sFullpath As String = path & filename
        Using wtr As New System.IO.StreamWriter(sFullpath)
            wtr.Write(contents)
        End Using
        Return Nothing
    End Function
    Friend Function getfilelines(ByVal filename As String) As String()
        ' Splits only on carriage returns, so in a CR LF file every line after the first still
        ' begins with its line feed.
        Return getfile(filename).Split(ControlChars.Cr)
    End Function
    Friend Function getfilebytes(ByVal filename As String) As Byte()
        Dim rec As Byte() = Nothing
        Dim s As String = ""
        Try
            s = path & filename
            Using rdr As New System.IO.FileStream(s, IO.FileMode.Open, IO.FileAccess.Read)
                Using b As New System.IO.BinaryReader(rdr)
                    ' Reads the whole file at once. A file longer than Integer.MaxValue bytes
                    ' makes CInt throw, which lands in the catch below.
                    rec = b.ReadBytes(CInt(rdr.Length))
                End Using
            End Using
        Catch ex As Exception
            ' On any failure the error is logged and Nothing is returned. Hash relies on that to
            ' detect an unreadable file.
            Me.mydebug.message("datadir.getfilebytes: [" & s & "] ex:" & ex.ToString)
        End Try
        Return rec
    End Function
    Friend Sub delete(ByVal filename As String)
        Dim s As String = path & filename
        ' File.Delete does not throw when the file is already absent.
        System.IO.File.Delete(s)
    End Sub
    Friend Function exists(ByVal filename As String) As Boolean
        Dim s As String = ""
        s = path & filename
        Return IO.File.Exists(s)
    End Function
    ''' <summary>
    ''' Returns an empty string when the file cannot be read. Otherwise it returns the digest as
    ''' lower-case hex with two characters per byte, so the default SHA-256 gives 64 characters, and
    ''' a byte of 10 appears as "0a".
    ''' </summary>
    Friend Function Hash(ByVal filename As String, ByVal Optional hashalgorithm As System.Security.Cryptography.HashAlgorithm = Nothing) As String
        Dim bites() As Byte = getfilebytes(filename)
        If bites Is Nothing Then
            Return ""
        End If
        If hashalgorithm Is Nothing Then
            hashalgorithm = New System.Security.Cryptography.SHA256CryptoServiceProvider
        End If
        bites = hashalgorithm.ComputeHash(bites)
        Dim s As String = ""
        For Each bite As Byte In bites
            s = s & bite.ToString("x2")
        Next
        Return s
    End Function
    Friend Function getkeyvaluefile(ByVal filename As String, ByVal key_value_seperator As String, ByVal bTrim As Boolean, ByVal Optional vars As IDictionary = Nothing, ByVal Optional var_character As String = "$") As datadir.KeyValueFile
        ' Any runtime error is logged at L0 and execution resumes at the statement after the one
        ' that failed, so parsing carries on past bad lines.
        On Error GoTo L0
        Me.mydebug.message("DirData[" & path & "]:getkeyvaluefile: begin: filename:" & filename)
        Me.mydebug.message("DirData[" & path & "]:getkeyvaluefile: reading...")
        Dim buffer As String = getfile(filename, vars, var_character)
        Me.mydebug.message("DirData[" & path & "]:getkeyvaluefile: read " & buffer.Length.ToString & " bytes")
        Dim kvf As New datadir.KeyValueFile
        ' Lines that come before any header go into the "*" section.
        kvf("*") = New datadir.KeyValueFile
        Dim section As datadir.KeyValueFile = kvf("*")
        Dim lines() As String = buffer.Split(ControlChars.Cr)
        For Each line As String In lines
            ' Trimming also strips the line feed left at the front of each line by splitting a CR
            ' LF buffer on carriage returns.
            line = line.Trim
            If line.Length = 0 Then
                Continue For
            End If
            If line.StartsWith("#") Then
                Continue For
            End If
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                line = line.Substring(1, line.Length - 2)
                ' The check is needed because setting an item calls Hashtable.Add, which throws on
                ' an existing key. A header that repeats an earlier one reopens that section.
                If Not kvf.ContainsKey(line) Then
                    Me.mydebug.message("DirData[" & path & "]:getkeyvaluefile: section:" & line)
                    kvf(line) = New datadir.KeyValueFile
                End If
                section = kvf(line)
            Else
                If Not line.Contains(key_value_seperator) Then
                    Continue For
                End If
                ' The line is split on any single character of the separator, into at most two
                ' parts, so with "=" the line "a=b=c" gives key "a" and value "b=c".
                Dim parts() As String = line.Split(key_value_seperator.ToCharArray(), 2)
                Dim key As String = parts(0)
                Dim value As String = parts(1)
                ' Only the sides next to the separator need trimming here, because the whole line
                ' was already trimmed.
                If bTrim Then
                    key = key.TrimEnd()
                    value = value.TrimStart()
                End If
                If section.ContainsKey(key) Then
                    ' A repeated key turns its value into an ArrayList that holds every value in
                    ' file order. Removing and re-adding the key moves it to the end of the
                    ' section's key order.
                    Dim list As ArrayList = TryCast(section(key), ArrayList)
                    If list Is Nothing Then
                        list = New ArrayList
                        list.Add(section(key))
                        section.Remove(key)
                        section.Add(key, list)
                    End If
                    list.Add(value)
                Else
                    section(key) = value
                End If
            End If
        Next
        ' If the only key is "*", the file had no section headers, and the flat "*" table is
        ' returned in place of the nested one. Callers therefore get either sections keyed by
        ' name, including "*", or plain keys.
        If kvf.Keys.Count = 1 Then
            Me.mydebug.message("DirData[" & path & "]:getkeyvaluefile: no sections found")
            kvf = kvf("*")
        End If
        Return kvf
L0:
        If Err.Number <> 0 Then
            Me.mydebug.message("DirData[" & path & "]:getkeyvaluefile: err:" & Err.Description)
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Hashtable-backed map that also records keys in insertion order, so Keys and ToFileString
    ''' follow the order the entries were added.
    ''' </summary>
    Friend Class KeyValueFile
        Private _items As Hashtable = New Hashtable()
        Private _ordered_keys As New List(Of String)
        Private mydebug As mydebug = New mydebug
        Default Property Item(ByVal key As String) As Object
            Get
                Return Me._items(key)
            End Get
            Set(ByVal value As Object)
                ' Assignment goes through Add, so setting a key that already exists throws instead
                ' of overwriting it.
                Me.Add(key, value)
            End Set
        End Property
        Sub Add(ByVal key As String, ByVal value As Object)
            Me._items.Add(key, value)
            Me._ordered_keys.Add(key)
        End Sub
        Sub Clear()
            Me._items.Clear()
            Me._ordered_keys.Clear()
        End Sub
        Sub Remove(ByVal key As String)
            Me._items.Remove(key)
            Me._ordered_keys.Remove(key)
        End Sub
        Function Keys() As ICollection
            ' Returns the live ordered list, not a copy.
            Return Me._ordered_keys
        End Function
        Function ContainsKey(ByVal key As String) As Boolean
            Return Me._items.ContainsKey(key)
        End Function
        ''' <summary>
        ''' Writes every entry as "key=value", using "=" whatever separator was used for reading,
        ''' and writes one line per element for ArrayList values. Values of any other type, such as
        ''' nested sections, are left out.
        ''' </summary>
        Function ToFileString() As String
            Dim s As String = ""
            For Each k As String In Keys()
                If TypeOf (Me.Item(k)) Is String Then
                    mydebug.message("ToFileString: key:" & k & " String")
                    s += k + "=" + Me.Item(k) + vbNewLine
                ElseIf TypeOf (Me.Item(k)) Is ArrayList Then
                    mydebug.message("ToFileString: key:" & k & " Array")
                    Dim ar As ArrayList = Me.Item(k)
                    For Each v As Object In ar
                        s += k + "=" + v + vbNewLine
                    Next
                End If
            Next
            Return s
        End Function
    End Class
    Friend Class NFCTEMPLATE
        Private Shared mydebug As New mydebug
        Friend Shared Function ReadControl() As List(Of NfcApplication)
            Dim tag As String = "NFCTEMPLATE:ReadControl"
            Dim apps As New List(Of NfcApplication)
            Dim d As datadir = datadir.GetDataDir("NFCTEMPLATE")
            ' Reads the control file in the NFCTEMPLATE data subfolder, splitting on "=" without
            ' trimming, so any spaces around "=" stay part of keys and values.
            Dim kvf As datadir.KeyValueFile = d.getkeyvaluefile("nfc_control.txt", "=", False)
            mydebug.message(tag & ": nfc control no. keys:" & kvf.Keys.Count.ToString)
            For Each app_name As String In kvf.Keys
                Try
                    ' "*" holds the lines that come before the first header and is not an
                    ' application.
                    If app_name = "*" Then
                        mydebug.message(tag & ": skipped")
                        Continue For
                    End If
                    mydebug.message(tag & ": nfc control section:" & app_name)
                    ' If the file has no headers, the flattened table's values are strings rather
                    ' than sections, so this conversion throws and the catch logs and skips the
                    ' entry.
                    Dim appl As datadir.KeyValueFile = kvf.Item(app_name)
                    If True Then
                        Dim s(appl.Keys.Count - 1) As String
                        appl.Keys.CopyTo(s, 0)
                        mydebug.message(tag & ": section key:" & Join(s, ","))
                    End If
                    Dim a As New NfcApplication
                    ' name, displayname, template, icon and url are all required. The first one
                    ' missing causes the section to be skipped without an error.
                    If Not appl.ContainsKey("name") Then
                        mydebug.message(tag & ": required setting 'name' not found")
                        Continue For
                    End If
                    a.name = appl.Item("name")
                    mydebug.message(tag & ": found name         :" & a.name)
                    If Not appl.ContainsKey("displayname") Then
                        mydebug.message(tag & ": required setting 'displayname' not found")
                        Continue For
                    End If
                    a.displayname = appl.Item("displayname")
                    mydebug.message(tag & ": found displayname  :" & a.displayname)
                    If Not appl.ContainsKey("template") Then
                        mydebug.message(tag & ": required setting 'template' not found")
                        Continue For
                    End If
                    a.template = appl.Item("template")
                    mydebug.message(tag & ": found template     :" & a.template)
                    If Not appl.ContainsKey("icon") Then
                        mydebug.message(tag & ": required setting 'icon' not found")
                        Continue For
                    End If
                    a.icon = appl.Item("icon")
                    ' d.path ends with a separator, so this gives the icon's full path inside the
                    ' NFCTEMPLATE folder.
                    a.icon_fullpath = d.path & a.icon
                    mydebug.message(tag & ": found icon         :" & a.icon)
                    mydebug.message(tag & ": icon full path     :" & a.icon_fullpath)
                    If Not appl.ContainsKey("url") Then
                        mydebug.message(tag & ": required setting 'url' not found")
                        Continue For
                    End If
                    a.url = appl.Item("url")
                    mydebug.message(tag & ": found url          :" & a.url)
                    If Not appl.ContainsKey("webauth") Then
                        '     webauth is optional
                    Else
                        a.webauthurl = appl.Item("webauth")
                        mydebug.message(tag & ": found webauthurl:" & a.webauthurl)
                    End If
                    apps.Add(a)
                Catch ex As Exception
                    mydebug.message(tag & ": ex:" & ex.Message)
                End Try
            Next
            mydebug.message(tag & ": returning list of " & apps.Count.ToString & " apps")
            Return apps
        End Function
        ''' <summary>
        ''' When bAppend is False, the file is rebuilt from its preamble (the lines before the first
        ''' "[" header) followed by one section per application, which replaces all existing
        ''' sections. When bAppend is True, only the new sections are appended.
        ''' </summary>
        Friend Shared Function WriteControl(ByVal nfc_apps As List(Of NfcApplication), Optional ByVal bAppend As Boolean = False) As Boolean
            ' Errors are logged and execution resumes at the next statement. If the file cannot be
            ' opened, orig stays empty, and the blank-content check below returns False without
            ' writing.
            On Error GoTo L0
            Dim d As datadir = datadir.GetDataDir("NFCTEMPLATE")
            Dim sFullpath As String = d.path & "nfc_control.txt"
            Dim orig As String = ""
            Dim cache As String = ""
            If bAppend = True Then
            Else
                Dim f As New System.IO.StreamReader(sFullpath)
                mydebug.message("NFCTEMPLATE:WriteControl: opening file " & sFullpath)
                orig = f.ReadToEnd
                f.Close()
                If String.IsNullOrWhiteSpace(orig) Then
                    mydebug.message("NFCTEMPLATE:WriteControl:---------- WARNING ERROR, error reading control file")
                    Return False
                End If
                ' Splits on CR LF, which is also the line ending this method writes.
                Dim all_lines() As String = Split(orig, vbCrLf)
                For Each line As String In all_lines
                    If line.StartsWith("[") Then
                        mydebug.message("NFCTEMPLATE:WriteControl: found an app, skipping loop")
                        Exit For
                    End If
                    cache &= line & vbCrLf
                Next
            End If
            For Each app As NfcApplication In nfc_apps
                ' Each section repeats the name as its header and as the name key, because
                ' ReadControl requires both. webauth is written only when it is set, matching its
                ' optional status when read.
                cache &= String.Format("[{0}]", app.name) & vbCrLf
                cache &= String.Format("name={0}", app.name) & vbCrLf
                cache &= String.Format("displayname={0}", app.displayname) & vbCrLf
                cache &= String.Format("icon={0}", app.icon) & vbCrLf
                cache &= String.Format("template={0}", app.template) & vbCrLf
                cache &= String.Format("url={0}", app.url) & vbCrLf
                If Not String.IsNullOrWhiteSpace(app.webauthurl) Then
                    cache &= String.Format("webauth={0}", app.webauthurl) & vbCrLf
                End If
                ' A blank line separates sections. Blank lines are ignored on read.
                cache &= vbCrLf
            Next
            ' The second argument chooses between appending and overwriting, so the preamble kept
            ' in cache replaces the whole file only in rebuild mode.
            Dim sw As New System.IO.StreamWriter(sFullpath, bAppend)
            sw.Write(cache)
            sw.Close()
            Return True
L0:
            If Err.Number <> 0 Then
                mydebug.message("NFCTEMPLATE:WriteControl:---------- WARNING ERROR" & Err.Description)
                Resume Next
            End If
        End Function
        ''' <summary>
        ''' One control-file section. icon_fullpath is worked out on read and is never written back
        ''' to the file.
        ''' </summary>
        Friend Class NfcApplication
            Public name As String
            Public displayname As String
            Public template As String
            Public icon As String
            Public icon_fullpath As String
            Public url As String
            Public webauthurl As String
        End Class
    End Class
End Class
