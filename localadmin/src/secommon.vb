' Holds shared helpers for the program. It allocates sequential SMS request ids under a named
' mutex and writes encrypted request files, checks gateway status from a status file, and sends
' SMTP email. It also maps LDAP domain numbers to names, wipes files and folders, runs Base32 and
' 64-character codecs, and handles URL/HTML encoding, resource path checks and URL rewriting. Most
' methods read settings from env and log through mydebug, and many use an On Error handler that
' logs and does Resume Next, so a failing statement is skipped and the function returns whatever
' was set so far. writesmsid calls getnextsmsid, which takes the mutex from getnextsmsidmutex and
' reads through getfile; the Base32 methods share the padding and case fields and a lazily built
' index.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Security.Cryptography

Public Class secommon
    Private envm As envm
    Sub New(ByRef envm As envm)
        Me.envm = envm
    End Sub
    Dim mydebug As New mydebug
    ''' <summary>
    ''' Used with env.sKey by writesmsid to encrypt request content and by SendEmailMessage to
    ''' decrypt the stored mail password.
    ''' </summary>
    Private aes As New aes

    ''' <summary>
    ''' Loops until the calling thread owns the named mutex, sleeping and retrying on failure, so
    ''' the only way out of the loop returns a non-Nothing mutex.
    ''' </summary>
    Private Function getnextsmsidmutex() As Mutex
        While True
            Dim mut As Mutex = Nothing
            Try
                mydebug.message("a", "secommon.getnextsmsidmutex.creating mutex...")
                ' Opened with initiallyOwned False, so ownership comes only from the WaitOne
                ' below; the name lets separate processes serialize on the same id counter.
                mut = New Mutex(False, "LorviLinSmsRequest")
                mydebug.message("a", "secommon.getnextsmsidmutex.waiting for mutex...")
                ' Waits with no timeout, so a caller blocks for as long as another holder keeps
                ' the mutex.
                mut.WaitOne()
            Catch ex As AbandonedMutexException
                ' WaitOne raises this when the previous owner exited without releasing; ownership
                ' still passes to this thread, so mut is kept and returned.
                mydebug.message("a", "secommon.getnextsmsidmutex.AbandonedMutexException")
            Catch ex As Exception
                mydebug.message("a", "secommon.getnextsmsidmutex.ex:" & ex.ToString)
                ' Clearing mut makes the loop sleep and try again instead of returning a mutex
                ' this thread does not own.
                mut = Nothing
            End Try
            If mut IsNot Nothing Then
                Return mut
            End If
            Thread.Sleep(500)
        End While
    End Function
    'reads the SMSREQUEST file and returns next available id
    Friend Function getnextsmsid() As String
        ' The handler at err logs and resumes at the next statement, so a failed step does not
        ' throw to the caller.
        On Error GoTo err
        Dim currentsmsid As Long = 0
        Dim smsreqpath As String = env.sDirData & "\CONTROL\"
        ' Holding the mutex across read, increment and write keeps two callers using this mutex
        ' name from handing out the same id.
        Dim smsidmutex As Mutex = getnextsmsidmutex()
        If smsidmutex Is Nothing Then
            Return "ERROR"
        End If
        Dim nextsmsid As String = getfile(smsreqpath & "SMSREQUEST")
        ' Implicit string to Long conversion; a missing file or non-numeric text fails here or in
        ' getfile, the handler skips the step, currentsmsid stays 0 and the check below returns
        ' ERROR.
        currentsmsid = nextsmsid
        mydebug.message("a", "secommon.getnextsmsid.SMSREQUEST=" & currentsmsid)
        ' Counter values below 100 are refused; for example a file holding 250 gives 251, and 251
        ' is written back as the new counter.
        If currentsmsid < 100 Then
            mydebug.message("a", "secommon.getnextsmsid.Warning ++++++++++++++++++++ ERROR SMSREQUEST File number must be larger that 100 +++++++++++++++++++++")
            getnextsmsid = "ERROR"
        Else
            currentsmsid = currentsmsid + 1

            Dim iocp_encoding As Encoding = Encoding.GetEncoding("utf-8")
            ' Append is False, so the file is replaced and holds only the new number.
            Using outfile As New StreamWriter(smsreqpath & "SMSREQUEST", False, iocp_encoding)
                outfile.Write(currentsmsid)
            End Using
            getnextsmsid = currentsmsid
        End If
        mydebug.message("a", "secommon.getnextsmsid.releasing mutex...")
        ' Released by the same thread that acquired it in getnextsmsidmutex, as a Mutex requires.
        smsidmutex.ReleaseMutex()
        mydebug.message("a", "secommon.getnextsmsid.Next available SMSID file=" & getnextsmsid)
        Return getnextsmsid
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.getnextsmsid.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'writes sContent encrypted to a file and returns the SMSID
    Friend Function writesmsid(ByVal sContent As String) As String
        On Error GoTo err
        Dim Path As String
        Path = env.sDirData & "\SMSREQ\"
        ' The content is encrypted before an id is taken, so a failed encryption does not consume
        ' a counter value.
        Dim sContentEnc As String = aes.EncryptStrStr(sContent, env.sKey, True)
        ' The returned id is also the file name inside SMSREQ; an ERROR from the counter is passed
        ' straight back to the caller.
        Dim nextsmsid As String = getnextsmsid()
        If nextsmsid = "ERROR" Then
            Return "ERROR"
        End If
        mydebug.message("a", "secommon.writesmsid.File:" & Path & nextsmsid & " Writing the following:" & vbCrLf & sContent)
        ' Writes the encrypted text to SMSREQ\<id>, replacing any file already present with that
        ' name.
        Using outfile As New StreamWriter(Path & nextsmsid, False)
            outfile.Write(sContentEnc)
        End Using
        Return (nextsmsid)
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.writesmsid.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'returns the size in bytes of all the files in a directory path
    Friend Function FolderSize(ByVal dPath As String) As Long
        ' Sums FileInfo.Length for every file in dPath and all subfolders; for example files of
        ' 100 and 250 bytes give 350. No handler is active, so a missing folder throws to the
        ' caller.
        Dim sMySize As Long = 0
        For Each Foundfile As String In My.Computer.FileSystem.GetFiles(dPath, FileIO.SearchOption.SearchAllSubDirectories, "*.*")
            Dim fi As New System.IO.FileInfo(Foundfile)
            sMySize += fi.Length
        Next
        Return (sMySize)
    End Function
    'Given a Datetime it returns a byte array with the number of seconds representing the date
    Friend Function SEByteTimeCreate(ByRef tDateTime As DateTime) As Byte()
        mydebug.message("a", "secommon.SEByteTimeCreate.Date=" & tDateTime.ToString)
        ' Base date that the stored seconds count from.
        Dim dDate As New Date(2000, 1, 1)
        Dim seDate As UInt32
        ' CType rounds the fractional seconds; dates before the base or beyond the UInt32 range
        ' raise an overflow, which reaches the caller because no On Error is active in this
        ' function.
        seDate = CType((tDateTime - dDate).TotalSeconds, UInt32)
        mydebug.message("a", "secommon.SEByteTimeCreate.Number of seconds after 1/1/2000=" & seDate)
        Dim seByte As Byte()
        ' Four bytes in the machine's byte order, little-endian on x86/x64; for example 90 seconds
        ' gives 5A 00 00 00.
        seByte = BitConverter.GetBytes(seDate)
        Return (seByte)
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.SEByteTimeCreate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'Given a byte array returns a datetime
    Friend Function SEByteTimeGet(ByVal bytSETime) As DateTime
        Dim seDate As UInt32
        seDate = BitConverter.ToUInt32(bytSETime, 0)
        mydebug.message("a", "secommon.SEByteTimeGet.Number of seconds after 1/1/2000=" & seDate)
        Dim dDate As Date
        ' Builds the base Date from a fixed tick count, and the stored seconds are added to it.
        dDate = New Date(630822816000000000L)
        Dim NewDateTime As DateTime = dDate.AddSeconds(seDate)
        mydebug.message("a", "secommon.SEByteTimeGet.Date Time=" & NewDateTime.ToString)
        Return (NewDateTime)
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.SEByteTimeGet.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' multidomain installations can have per-domain template directories
    ''' use the file name or file path to determine the domain 
    ''' of what's being accessed and look for a template in the
    ''' domain specific dir if it exists
    ''' </summary>
    Friend Function GetMultiDomainTemplate(ByRef sTemplateDir As String, ByRef sFile As String, Optional sUserID As String = Nothing) As String
        mydebug.message("a", "secommon.GetMultiDomainTemplate.begin: sTemplateDir=" & sTemplateDir & " sFile:" & sFile & " user:" & (If(sUserID Is Nothing, "", sUserID)))
        Dim sTemplatePath As String = Nothing

        Try
            If sUserID IsNot Nothing AndAlso sUserID.Length > 0 Then
                ' given a name like
                '      <server>\<domain>\<filename>
                ' or
                '      <filename>@<domain>
                ' extract the domain string (removinig any relative dirs like '..')
                Dim sDomainString As String = ""
                ' The "@" form takes everything after the first "@", e.g. "jo@corp" gives "corp";
                ' with neither separator the domain stays empty.
                If sUserID.Contains("@") Then
                    sDomainString = sUserID.Substring(sUserID.IndexOf("@") + 1)
                ElseIf sUserID.Contains("\") Then
                    ' The backslash form takes the text before the first backslash, e.g. "corp\jo"
                    ' gives "corp".
                    sDomainString = sUserID.Substring(0, sUserID.IndexOf("\"))
                End If

                ' make sure string no relative dirs
                If sDomainString.Contains("..") Then
                    sTemplatePath = Nothing
                Else
                    ' see if there is a domain template dir
                    Dim sDomainTemplatePath As String = sTemplateDir.Substring(0, sTemplateDir.Length - 1) & "_" & sDomainString
                    mydebug.message("a", "secommon.GetMultiDomainTemplate.checking '" & sDomainTemplatePath & "' ...")
                    If Directory.Exists(sDomainTemplatePath) Then
                        mydebug.message("a", "secommon.GetMultiDomainTemplate.found directory template " & sDomainTemplatePath)
                        ' check that the file exists
                        sTemplatePath = sDomainTemplatePath & "\" & sFile
                        ' The domain folder is used only if it holds this exact file; otherwise
                        ' the default folder is used.
                        If Not File.Exists(sTemplatePath) Then
                            mydebug.message("a", "secommon.GetMultiDomainTemplate.file not found in domain template dir")
                            sTemplatePath = Nothing
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as Substring on an empty sTemplateDir, leads to the default
            ' folder below.
            mydebug.message("a", "secommon.GetMultiDomainTemplate.ex: " & ex.Message)
            sTemplatePath = Nothing
        End Try

        ' fall back to default template dir if there is a problem with the domain string
        ' or if there is no per-domain template dir
        If sTemplatePath Is Nothing Then
            mydebug.message("a", "secommon.GetMultiDomainTemplate.using default template dir")
            ' Plain concatenation, so sTemplateDir must already end with a separator.
            sTemplatePath = sTemplateDir & sFile
        End If
        mydebug.message("a", "secommon.GetMultiDomainTemplate.end: Returning " & sTemplatePath)


        ' Returns the template's contents, not its path; getfile is not guarded here, so a missing
        ' default file throws to the caller.
        Return getfile(sTemplatePath)
    End Function
    'Encodes a number from 0 to 63 to a base64 character 0-9A-Za-z+/
    Friend Function Number64Encode(ByVal iIn As Integer) As Char
        ' A negative iIn makes Mid raise an error; the handler skips the assignment to c, so the
        ' function returns the default Char.
        On Error GoTo err
        If (iIn > 63) Then
            mydebug.message("a", "secommon.Number64Encode.Error Number larger than 63")
            Number64Encode = ""
            Exit Function
        End If
        Dim s As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz+/"
        ' Mid is 1-based, hence iIn + 1; 0 gives "0", 10 gives "A", 36 gives "a" and 63 gives "/".
        Dim c As Char = Mid(s, iIn + 1, 1)
        Number64Encode = c
' Normal flow falls through into this label, where Err.Number is 0 and nothing runs.
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.Number64Encode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'Given a base64 character 0-9A-Za-z+/ returns a number representing that character
    Friend Function Number64Decode(ByVal cIn As Char) As Integer
        On Error GoTo err
        Dim s As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz+/"
        ' InStr is 1-based and returns 0 when the character is absent, so subtracting 1 gives the
        ' 0-based value or -1; 'A' gives 10.
        Dim i As Integer = InStr(s, cIn) - 1
        If (i = -1) Then
            mydebug.message("a", "secommon.Number64Decode.Error Char not found can not convert to number")
            Number64Decode = -1
            Exit Function
        End If
        Number64Decode = i
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.Number64Decode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Untyped and late bound: Nothing or "" returns 0, otherwise Asc returns the code of the first
    ''' character.
    ''' </summary>
    Function MyASC(ByVal OneChar)
        If OneChar = "" Then MyASC = 0 Else MyASC = Asc(OneChar)
    End Function
    'Runs a command line command runs it and returns the output
    Friend Function runcmd(ByRef sCommand As String, ByRef sArgs As String) As String
        On Error GoTo err
        ' Preset to "" so a start failure returns an empty string.
        runcmd = ""
        Dim objProcess As New System.Diagnostics.Process()
        Dim objStartInfo As New System.Diagnostics.ProcessStartInfo(sCommand, sArgs)
        ' Shell execute has to be off for standard output to be redirected.
        objStartInfo.UseShellExecute = False
        objStartInfo.CreateNoWindow = True
        objStartInfo.RedirectStandardOutput = True
        objProcess.StartInfo = objStartInfo
        mydebug.message("a", "secommon.runcmd.Running command " & sCommand)
        ' Switches to inline error checking so a failed Start is logged and returns "" instead of
        ' resuming into the wait and read.
        On Error Resume Next
        objProcess.Start()
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.runcmd.Error running this command, error=" & Err.Description)
            Return runcmd
        End If
        On Error GoTo err
        ' Waits up to 8000 ms and carries on whether or not the process ended; ReadToEnd then
        ' reads until the process closes its output.
        objProcess.WaitForExit(8000)
        Dim objStreamReader As StreamReader = objProcess.StandardOutput
        Dim myOutput As String = objStreamReader.ReadToEnd()
        ' Close frees the Process object's resources and does not stop the child process.
        objProcess.Close()
        mydebug.message("a", "secommon.runcmd.commmand returned " & myOutput)
        runcmd = myOutput
        Return runcmd
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.runcmd.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'clientservice run every minute and writes a status files stating whether SMS communication seems OK.
    'this function checks the status to make sure every it's communicating.
    'It returns OK if everything seems fine, if not it returns an error message.
    Friend Enum Gateway_To_Check
        ''' <summary>
        ''' Selects which status line gateway_check tests.
        ''' </summary>
        EMAIL
        SMS
        VOICE
    End Enum
    Friend Function gateway_check(ByVal Gateway_To_Check As Gateway_To_Check, Optional bForceCheck As Boolean = False) As String
        On Error GoTo err
        ' With the env skip flag on, every call returns OK unless bForceCheck is True.
        If env.bSkipGatewayCheck And Not bForceCheck Then
            mydebug.message("a", "secommon.gateway_check.skipping gateway check")
            Return ("OK")
        End If
        Dim sStatus As String
        ' Status file expected to hold CRLF-separated lines of the form NAME:value, e.g.
        ' "SMS:True".
        sStatus = env.sDirData & "\SMSGATEWAY_TMP\STATUS"
        If File.Exists(sStatus) Then

            Dim bStatus_Email As Boolean = False
            Dim bStatus_SMS As Boolean = False
            Dim bStatus_Voice As Boolean = False

            Dim sFileText As String
            sFileText = getfile(sStatus)
            mydebug.message("a", "secommon.gateway_check.STATUS file=" & sFileText)
            Dim lines() As String
            lines = Split(sFileText, vbCrLf)
            For Each line As String In lines
                ' The Boolean-And-Integer test passes only for non-empty lines that contain a
                ' colon.
                If line <> "" And InStr(line, ":") Then
                    ' The text before the first colon picks the flag and the text after it is
                    ' converted to Boolean; a value that will not convert raises an error, the
                    ' handler skips the assignment and the flag stays False. A later line for the
                    ' same name overrides an earlier one.
                    If Left(line, InStr(line, ":") - 1) = "EMAIL" Then bStatus_Email = Mid(line, InStr(line, ":") + 1)
                    If Left(line, InStr(line, ":") - 1) = "SMS" Then bStatus_SMS = Mid(line, InStr(line, ":") + 1)
                    If Left(line, InStr(line, ":") - 1) = "VOICE" Then bStatus_Voice = Mid(line, InStr(line, ":") + 1)
                End If
            Next
            mydebug.message("a", "secommon.gateway_check.bStatus_Email=" & bStatus_Email)
            mydebug.message("a", "secommon.gateway_check.bStatus_SMS=" & bStatus_SMS)
            mydebug.message("a", "secommon.gateway_check.bStatus_Voice=" & bStatus_Voice)

            ' Only the requested gateway is judged; a name missing from the file leaves its flag
            ' False and so returns ERROR.
            Select Case Gateway_To_Check
                Case secommon.Gateway_To_Check.EMAIL
                    If Not bStatus_Email Then
                        mydebug.message("a", "secommon.gateway_check.Email gateway not available!")
                        Return ("ERROR, Unable to send email, check email settings in Advanced Config")
                    End If
                Case secommon.Gateway_To_Check.SMS
                    If Not bStatus_SMS Then
                        mydebug.message("a", "secommon.gateway_check.no SMS gateways are available!")
                        Return ("ERROR, Unable to send SMS messages, check SMS Gateway settings in Advanced Config")
                    End If
                Case secommon.Gateway_To_Check.VOICE
                    If Not bStatus_Voice Then
                        mydebug.message("a", "secommon.gateway_check.no voice call gateways are available!")
                        Return ("ERROR, Unable to send voice call request, check Voice Gateway settings in Advanced Config")
                    End If
            End Select
            ' OK is returned even when the other gateways are reported down.
            Return ("OK")
        Else
            mydebug.message("a", "secommon.gateway_check.No status file found at " & sStatus)
            ' A missing status file is reported as the gateway service not running.
            Return ("ERROR,LorviLin WebSMS Gateway Services is not running, try restarting it")
        End If
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.gateway_check.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'get the list of possible domains handed to us from LDAP
    'compare this to the allowed domains list
    Friend Function getdomainlist() As String()
        On Error GoTo err
        ' Starts with "1" so the primary domain number is always the first element.
        Dim sDomain As String = "1"

        Dim sFoundDomainList As String = ""
        Dim sDomainNames() As String
        ' env.sLdapMultiDomain holds comma-separated "number=name" entries; only the part before
        ' "=" is collected.
        sDomainNames = Split(env.sLdapMultiDomain, ",")
        For Each sDomainLine As String In sDomainNames
            If sDomainLine <> "" Then
                Dim sFoundDomainName As String = Left(sDomainLine, InStr(sDomainLine, "=") - 1)
                ' check not already in there
                Dim bAlreadyInList As Boolean = False
                ' Rebuilt on each entry from the numbers found so far, so a repeated number is
                ' added only once; "2=corp,3=lab,2=x" gives {"1","2","3"}.
                Dim sAllowedDomainNames() As String = Split(sFoundDomainList, ",")
                For Each domain As String In sAllowedDomainNames
                    If domain = sFoundDomainName Then
                        bAlreadyInList = True
                        Exit For
                    End If
                Next
                If Not bAlreadyInList Then
                    ' add it to allowed list
                    sDomain = sDomain & "," & Left(sDomainLine, InStr(sDomainLine, "=") - 1)
                    sFoundDomainList = sFoundDomainList & sFoundDomainName & ","
                End If
            End If
        Next sDomainLine
        mydebug.message("a", "secommon.getdomainlist.domains=" & sDomain)
        Return (Split(sDomain, ","))
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.getdomainlist.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Chr(0) unless a caller sets it, and it is used both to pad in Base32Encode and to trim in
    ''' Base32Decode.
    ''' </summary>
    Public PaddingChar As Char
    ''' <summary>
    ''' Turns on padding to a multiple of 8 characters when encoding and requires that length when
    ''' decoding.
    ''' </summary>
    Public UsePadding As Boolean
    Private Const StandardPaddingChar As Char = "="c
    ''' <summary>
    ''' Read only when the index is first built; changing it after the first decode has no effect
    ''' because _index is cached.
    ''' </summary>
    Public IsCaseSensitive As Boolean
    ''' <summary>
    ''' The 32 symbols; a symbol's position is its 5-bit value.
    ''' </summary>
    Private _alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"
    ''' <summary>
    ''' Symbol-to-value lookup built by EnsureAlphabetIndexed on first decode.
    ''' </summary>
    Private _index As Dictionary(Of String, UInt32)
    ''' <summary>
    ''' Indexes keyed by case mode plus alphabet; each instance builds its own dictionary.
    ''' </summary>
    Private _indexes As New Dictionary(Of String, Dictionary(Of String, UInt32))(2, StringComparer.InvariantCulture)
    Friend Function Base32Encode(ByVal data As Byte()) As String
        ' Capacity of ceil(bytes × 8 / 5) characters, at least 1.
        Dim sb = New StringBuilder(Math.Max(CType(Math.Truncate(Math.Ceiling(data.Length * 8 / 5R)), Int32), 1))
        ' byteBuffer stays all zero and is copied over bitBuffer to clear it before each group of
        ' up to 5 bytes.
        Dim byteBuffer = New Byte(7) {}, bitBuffer = New Byte(7) {}
        For i As Int32 = 0 To data.Length - 1 Step 5
            Dim bytesLeft As Int32 = Math.Min(data.Length - i, 5)
            Buffer.BlockCopy(byteBuffer, 0, bitBuffer, 0, byteBuffer.Length)
            ' Places the group at indices 8-(n+1) .. 6; after the reverse, the little-endian
            ' ToUInt64 yields the bytes big-endian, shifted left by 8 bits.
            Buffer.BlockCopy(data, i, bitBuffer, bitBuffer.Length - (bytesLeft + 1), bytesLeft)
            Array.Reverse(bitBuffer)
            Dim value As UInt64 = BitConverter.ToUInt64(bitBuffer, 0)
            ' Takes 5-bit slices from the top of the group down to bit 4. One byte 0x66 gives
            ' value 0x6600, and j = 11 and 6 give 12 ("M") and 24 ("Y"), so "MY"; five bytes give
            ' 8 characters.
            For j As Int32 = (bytesLeft + 1) * 8 - 5 To 4 Step -5
                sb.Append(_alphabet(CType((CType(value >> j, UInt64) And 31L), Int32)))
            Next
        Next
        If UsePadding Then
            ' Pads to the next multiple of 8, e.g. "MY" gets 6 PaddingChar characters.
            sb.Append(String.Empty.PadRight(If(sb.Length Mod 8 = 0, 0, 8 - (sb.Length Mod 8)), PaddingChar))
        End If
        Return sb.ToString()
    End Function
    Public Function Base32Decode(ByVal input As String) As Byte()
        ' Whitespace is removed before the length check, so wrapped or spaced input is accepted.
        input = Regex.Replace(input, "\s+", String.Empty)
        ' 1, 0 and 8 are not in the alphabet and are read as the similar-looking I, O and B.
        input = Replace(input, "1", "I")
        input = Replace(input, "0", "O")
        input = Replace(input, "8", "B")
        If UsePadding Then
            ' With padding on, the length must be a multiple of 8 before the padding is trimmed;
            ' otherwise an ArgumentException is thrown.
            If input.Length Mod 8 <> 0 Then
                Throw New ArgumentException("Invalid length for a base32 string with padding.")
            End If
            input = input.TrimEnd(PaddingChar)
        End If
        EnsureAlphabetIndexed()
        Dim ms = New IO.MemoryStream(Math.Max(CType(Math.Truncate(Math.Ceiling(input.Length * 5 / 8R)), Int32), 1))
        Dim byteBuffer As Byte()
        For i As Int32 = 0 To input.Length - 1 Step 8
            Dim packetLength As Int32 = Math.Min(input.Length - i, 8)
            Dim value As UInt64 = 0UL
            ' Despite its name this is the number of output bytes for the packet: floor(chars × 5
            ' / 8), so 2 characters give 1 byte and 8 give 5.
            Dim unusedBytes As Int32 = CType(Math.Truncate(Math.Floor(packetLength * 0.625R)), Int32)
            For j As Int32 = 0 To packetLength - 1
                Dim unitValue As UInt32
                ' Lookup follows the index's case mode, so lowercase is accepted only when
                ' IsCaseSensitive is False; any other character throws.
                If Not _index.TryGetValue(input.Substring(i + j, 1), unitValue) Then Throw New ArgumentException("Invalid character '" & input.Substring(i + j, 1) & "' in base32 string, valid characters are: " & _alphabet)
                ' Mirrors the encoder: "MY" gives 12 << 11 plus 24 << 6 = 0x6600.
                value = value Or (CType(unitValue, UInt64) << ((unusedBytes + 1) * 8 - (j * 5) - 5))
            Next
            byteBuffer = BitConverter.GetBytes(value)
            Array.Reverse(byteBuffer)
            ' After reversing to big-endian, writes the output bytes that sit just before the last
            ' array slot; for "MY" that is the single byte 0x66.
            ms.Write(byteBuffer, (byteBuffer.Length - (unusedBytes + 1)), unusedBytes)
        Next
        Return ms.ToArray()
    End Function
    ''' <summary>
    ''' Builds _index once per instance; after that it returns at once, so the Add below runs once
    ''' per instance.
    ''' </summary>
    Private Sub EnsureAlphabetIndexed()
        If _index Is Nothing Then

            ' compute key name
            Dim indexKey As String = If(IsCaseSensitive, "S", "I") & _alphabet ' S-ensitive or I-nsensitive

            ' compute index (or get from cache)
            Dim index As Dictionary(Of String, UInt32)
            ' perf: using the string as key, CI or CS, it must match the _alphabet letter
            ' it also compares length, so if duplicate with different case, they are both represented
            index = New Dictionary(Of String, UInt32)(_alphabet.Length, If(IsCaseSensitive, StringComparer.InvariantCulture, StringComparer.InvariantCultureIgnoreCase))
            For i As Int32 = 0 To _alphabet.Length - 1
                index(_alphabet.Substring(i, 1)) = CType(i, UInt32)
            Next

            ' add to caches
            _indexes.Add(indexKey, index)
            _index = index
        End If
    End Sub
    'Gets given a full path to a file to delete
    'It makes sure the file exists
    'File is overwritten and date/time stamps are changed before being deleted
    Friend Sub WipeFile(ByVal sFileToDelete As String)
        On Error GoTo err
        ' Passes over the file: 4, or 2 for files over 5,000,000 bytes.
        Dim overwrites As Integer = 4
        If File.Exists(sFileToDelete) = True Then
            ' Clears read-only and other attributes so the file can be opened for writing and
            ' deleted.
            File.SetAttributes(sFileToDelete, FileAttributes.Normal)
            Dim dFile As New System.IO.FileInfo(sFileToDelete)
            'Only overwrite twice on files larger than 5MB
            If dFile.Length > 5000000 Then overwrites = 2
            ' Whole 512-byte blocks rounded up, so a 1000-byte file takes 2 blocks and 1024 bytes
            ' are written in each pass.
            Dim totalSectors As Double = Math.Ceiling(dFile.Length / 512.0)
            Dim dummyBuffer As Byte() = New Byte(511) {}
            Dim cryptRNG As New RNGCryptoServiceProvider
            Dim inputStream As New FileStream(sFileToDelete, FileMode.Open)
            For currentPass As Integer = 0 To overwrites - 1
                ' Rewinds so each pass overwrites from the start with new random bytes.
                inputStream.Position = 0
                Dim sectorsWritten As Integer = 0
                Do While (sectorsWritten < totalSectors)
                    cryptRNG.GetBytes(dummyBuffer)
                    inputStream.Write(dummyBuffer, 0, dummyBuffer.Length)
                    sectorsWritten += 1
                Loop
            Next
            ' The file is truncated to zero length before it is closed.
            inputStream.SetLength(0)
            inputStream.Close()

            ' All three timestamps are set to a fixed date before the file is deleted.
            Dim dt As New DateTime(2037, 1, 1, 0, 0, 0)
            File.SetCreationTime(sFileToDelete, dt)
            File.SetLastAccessTime(sFileToDelete, dt)
            File.SetLastWriteTime(sFileToDelete, dt)
            File.Delete(sFileToDelete)

        End If
        Exit Sub
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.WipeFile.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub
    'deletes every file in the directory and then deletes the directory
    'do not make sDirToDeletea a public variable or you open up a security hole
    Friend Sub WipeDir(ByRef sDirToDelete As String)
        On Error GoTo err
        ' A missing folder is only logged; nothing is thrown.
        If Not Directory.Exists(sDirToDelete) Then
            mydebug.message("a", "WipeDir.Directory " & sDirToDelete & " does not exist, skipping delete")
        Else
            Dim di As New IO.DirectoryInfo(sDirToDelete)
            ' Top-level files only; each goes through WipeFile, and the non-recursive
            ' Directory.Delete then fails, with the error logged, if a subfolder or a file that
            ' was not deleted remains.
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                If fi.Name <> "." And fi.Name <> ".." Then
                    mydebug.message("a", "WipeDir.Deleting file " & fi.Name)
                    WipeFile(fi.FullName)
                End If
            Next fi
            Directory.Delete(sDirToDelete)
        End If
        Exit Sub
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.WipeDir.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    'Given a URLencoded string and an encoding (generally utf8) unencodes the URL string into a string
    Friend Function seURLDecode(ByRef StringToDecode As String) As String
        On Error GoTo err
        ' Uses the encoding named in env.sStringEncoding; for example "a%20b+c" decodes to "a b
        ' c".
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
        seURLDecode = System.Web.HttpUtility.UrlDecode(StringToDecode, encoding)
        Exit Function
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.seURLDecode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'Given a string and an encoding (generally utf8) encodes the string into a URLencoded string
    Friend Function seURLEncode(ByRef StringToEncode As String) As String
        On Error GoTo err
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
        ' Uses the encoding named in env.sStringEncoding; spaces become "+", e.g. "a b" gives
        ' "a+b".
        seURLEncode = System.Web.HttpUtility.UrlEncode(StringToEncode, encoding)
        Exit Function
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.seURLEncode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function
    'Given text makes it safe for display on the web
    Friend Function webdisplay(ByRef sText As String) As String
        ' Encodes HTML-special characters, e.g. "<b>" becomes "&lt;b&gt;".
        Return System.Net.WebUtility.HtmlEncode(sText)
    End Function
    'Given a full filepath, returns the file
    Friend Function getfile(ByRef sFile As String) As String
        ' Decodes with env.sStringEncoding, though a byte order mark in the file takes precedence;
        ' no handler, so a missing file throws to the caller.
        Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
        Dim myFile As New StreamReader(sFile, encoding)
        mydebug.message("a", "secommon.getfile.opening file " & sFile)
        Dim sBuffer As String
        sBuffer = myFile.ReadToEnd()
        myFile.Close()
        Return sBuffer
    End Function

    Public Function SendEmailMessage(ByVal strFrom As String, ByVal strTo As String, ByVal strSubject As String, ByVal strMessage As String, ByVal sAttach() As String, ByVal bHTMLBody As Boolean) As String
        ' Returned only if neither the send nor an exception handler sets a result.
        Dim sResult As String = "ERROR, Unknown error"

        Dim mail As System.Net.Mail.MailMessage
        Dim Smtp As System.Net.Mail.SmtpClient
        mydebug.message("a", "secommon.SendEmailMessage.Mail Host=" & env.sMailHost)
        mydebug.message("a", "secommon.SendEmailMessage.Mail Timeout=" & env.sMailTimeout)
        mydebug.message("a", "secommon.SendEmailMessage.Mail UserID=" & env.sMailUserID)
        mydebug.message("a", "secommon.SendEmailMessage.Mail Encrypted Password=" & env.sMailPasswordEnc)
        mydebug.message("a", "secommon.SendEmailMessage.From=" & strFrom)
        mydebug.message("a", "secommon.SendEmailMessage.To=" & strTo)
        mydebug.message("a", "secommon.SendEmailMessage.Subject=" & strSubject)
        mydebug.message("a", "secommon.SendEmailMessage.Secure=" & env.bMailUseSSL)
        ' Checks run in this order, so an empty sender fails the "@" test before the empty-sender
        ' test is reached.
        If strTo = "" Then
            Return ("ERROR, No Recipient Email Address Set")
        End If
        If InStr(strFrom, "@") = 0 Then
            Return ("ERROR, The Sender Email Address Must Contain @")
        End If
        If strFrom = "" Then
            Return ("ERROR, No Sender Email Address Set, Try Entering This via Advanced Config")
        End If
        If env.sMailHost = "" Then
            Return ("ERROR, No Mail Server Host Set, Try Entering This via Advanced Config")
        End If
        ' VBS addes vbcrlf to the end of some options we need to strip that off
        If InStr(strSubject, vbCrLf) > 0 Then strSubject = Left(strSubject, InStr(strSubject, vbCrLf) - 2)

        Dim sMailPassword As String = ""
        If env.sMailPasswordEnc <> "" Then
            ' Decrypted only when an encrypted password is stored; otherwise an empty password is
            ' used.
            sMailPassword = aes.DecryptStrStr(env.sMailPasswordEnc, env.sKey, True)
            mydebug.message("a", "secommon.Decrypted sMailPassword")
        End If

        mail = New System.Net.Mail.MailMessage
        Smtp = New System.Net.Mail.SmtpClient

        Try
            mail.From = New System.Net.Mail.MailAddress(strFrom.Trim)
            Dim sTO As String()
            ' Recipients are separated by ";"; an empty entry, as after a trailing ";", fails the
            ' "@" check. The Return inside Try still runs Finally.
            sTO = Split(strTo, ";")
            For Each sTOsplit As String In sTO
                If InStr(sTOsplit, "@") = 0 Then
                    Return ("ERROR, Recipient Email Address " & sTOsplit & " Must Contain @")
                End If
                mail.To.Add(New System.Net.Mail.MailAddress(sTOsplit))
            Next
            Dim EncodingForMail As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
            mail.BodyEncoding = EncodingForMail
            mail.Subject = strSubject.Trim
            ' Body is trimmed and always ends with a single CRLF.
            mail.Body = strMessage.Trim & vbCrLf
            mail.Priority = System.Net.Mail.MailPriority.High
            mail.IsBodyHtml = bHTMLBody
            If Not sAttach Is Nothing Then
                For Each sFileName As String In sAttach
                    If sFileName <> "" Then
                        mydebug.message("a", "secommon.SendEmailMessage.adding attachment " & sFileName)
                        Dim at As System.Net.Mail.Attachment
                        at = New System.Net.Mail.Attachment(sFileName)
                        mail.Attachments.Add(at)
                    End If
                Next
            End If
            ' "host:port" is split, e.g. "mail:587" sets host "mail" and port 587; without a colon
            ' the SmtpClient default port is kept.
            If InStr(env.sMailHost, ":") > 0 Then
                Smtp.Host = Left(env.sMailHost, InStr(env.sMailHost, ":") - 1)
                Smtp.Port = Mid(env.sMailHost, InStr(env.sMailHost, ":") + 1)
            Else
                Smtp.Host = env.sMailHost
            End If
            ' Implicit conversion of the configured timeout text to milliseconds.
            Smtp.Timeout = env.sMailTimeout
            ' Credentials are sent only when a user id is configured.
            If env.sMailUserID <> "" Then Smtp.Credentials = New System.Net.NetworkCredential(env.sMailUserID, sMailPassword)
            Smtp.EnableSsl = env.bMailUseSSL
            Smtp.Send(mail)
            sResult = "OK"
        Catch ex As System.Net.Mail.SmtpException
            sResult = "ERROR smtp, " & ex.Message
            mydebug.message("a", "SendEmailMessage.---------- WARNING ERROR " & sResult)
            ' Known SMTP messages are mapped to guidance about the Advanced Config settings.
            If InStr(sResult, "5.7.1 Client was not authenticated") > 0 Then sResult = "ERROR, Failed to logon to the mail server, try selecting ""Authentication is required"" via Advanced Config and entering a valid UserID and Password"
            If InStr(sResult, "Failure sending mail") > 0 Then sResult = "ERROR, Failed to send mail, check Email Server Host Name is correctly entered in Advanced Config"
        Catch ex As Exception
            sResult = "ERROR, " & ex.Message
            mydebug.message("a", "SendEmailMessage.---------- WARNING ERROR " & sResult)
        Finally
            ' Disposing the message also releases its attachment file handles.
            mail.Dispose()
            mail = Nothing
            Smtp = Nothing
        End Try
        Return (sResult)
    End Function

    'looks up the domain name corresponding to a domain number
    Friend Function getdomainname(ByVal sDomainNumber As String) As String
        On Error GoTo err
        ' special case for primary domain
        If sDomainNumber = "1" Then
            Return (env.sLdapPrimaryDomain)
        End If
        Dim sDomainNames() As String
        sDomainNames = Split(env.sLdapMultiDomain, ",")
        For Each sDomainLine As String In sDomainNames
            ' Scans "number=name" entries and returns the text after "="; with "2=corp,3=lab", "3"
            ' gives "lab". Entries with no "=" are skipped.
            If sDomainLine <> "" AndAlso InStr(sDomainLine, "=") > 0 Then
                If Left(sDomainLine, InStr(sDomainLine, "=") - 1) = sDomainNumber Then
                    Return (Mid(sDomainLine, InStr(sDomainLine, "=") + 1))
                End If
            End If
        Next sDomainLine
        Return ("ERROR Domain Not Found")
err:
        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.getdomainname.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
    End Function

    Public Class Resource
        Public Property FileName As String
        Public Property Data() As Byte()
        Public ReadOnly Property MimeType As String
            Get
                ' Derived from the file name's extension, e.g. ".png" maps to "image/png".
                Return System.Web.MimeMapping.GetMimeMapping(Me.FileName)
            End Get
        End Property
    End Class
    ''' <summary>
    ''' get the contents of a web filepath which is relative
    ''' to the HTML dir
    ''' </summary>
    ''' <param name="filepath">file requested by web browser</param>
    Friend Function GetResource(filepath As String) As Resource
        On Error GoTo err
        mydebug.message("a", "secommon.GetResource.filepath = " & filepath)
        ' Each check below returns Nothing: a path outside Resources, a missing file, or an
        ' extension not on the list.
        Dim fullPath As String = ToValidResourcePath(filepath)
        If String.IsNullOrWhiteSpace(fullPath) Then
            Return Nothing
        End If
        If Not File.Exists(fullPath) Then
            Return Nothing
        End If
        If Not IsValidFileType(fullPath) Then
            Return Nothing
        End If

        Dim res As New secommon.Resource

        res.FileName = Path.GetFileName(fullPath)

        ' load the data into the Resource
        Dim data() As Byte = File.ReadAllBytes(fullPath)
        mydebug.message("a", "secommon.GetResource.content length=" & data.Length)
        res.Data = data
        mydebug.message("a", "secommon.GetResource.mime type=" & res.MimeType)

        Return (res)
err:
        If Err.Number <> 0 Then
            ' Unlike the other handlers this one returns Nothing instead of resuming.
            mydebug.message("a", "secommon.GetResource.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Return Nothing
        End If

    End Function

    Public Function IsValidFileType(validPath As String) As Boolean
        ' Array.IndexOf compares exactly, so ".PNG" or a file with no extension is rejected.
        Dim allowedExtensions() As String = New String() {".css", ".woff", ".woff2", ".eot", ".svg", ".ttf", ".png", ".gif", ".jpg", ".jpeg", ".js", ".swf", ".htc", ".map"}

        Dim ext As String = Path.GetExtension(validPath)

        If Array.IndexOf(allowedExtensions, ext) = -1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function ToValidResourcePath(filepath As String) As String
        ' Full path of sDirData\Resources\, keeping the trailing separator so a sibling such as
        ' "ResourcesX" does not pass the prefix test.
        Dim baseDir As String = Path.GetFullPath(Path.Combine(env.sDirData, "Resources\"))
        mydebug.message("a", "secommon.GetResource.Resources path = " & baseDir)

        ' filepath is resolved against sDirData, not Resources, so "Resources\a.css" passes and
        ' "a.css" returns "".
        Return ToSafeChildPathOf(filepath, baseDir, env.sDirData)
    End Function

    ''' <summary>
    ''' Verify that filepath is a parent-safe child of parentPath and return its full path. Return empty
    ''' string if these cannot be verified.
    ''' </summary>
    Public Function ToSafeChildPathOf(filepath As String, parentPath As String, dataDir As String) As String
        ' get rid of any relative navigation like '..'
        filepath = filepath.Replace("..\", "")

        ' A rooted filepath is returned unchanged by Path.Combine, and the prefix test then
        ' decides.
        filepath = Path.Combine(dataDir, filepath)

        ' get the full path of the target file making it easy to validate it's path
        filepath = Path.GetFullPath(filepath)

        ' verify it's in the resource dir and return it
        If filepath.ToLower().StartsWith(parentPath.ToLower()) Then
            Return filepath
        End If
        Return ""
    End Function
    Friend Sub StreamCopy(dest As System.IO.Stream, src As System.IO.Stream)
        ' Copies in 4 KB chunks until Read returns 0; the last pass writes zero bytes. Neither
        ' stream is closed.
        Dim buffer As Byte() = New Byte(4095) {}
        Dim length As Integer = 1

        While length > 0
            length = src.Read(buffer, 0, buffer.Length)
            dest.Write(buffer, 0, length)
        End While
        dest.Flush()
    End Sub
    Public Class LatestVersion
        ''' <summary>
        ''' Both properties default to "", which is what callers get when no version file exists.
        ''' </summary>
        Public Property Version As String = ""
        Public Property DownloadURL As String = ""
    End Class
    Public Function ReadLatestVersion(ByVal sDataDir As String) As LatestVersion
        ' set the LATESTRELEASE/latestversion.txt file to know the latest version and
        ' where to download it
        Dim sVersionFile As String = Path.Combine(sDataDir, "LATESTRELEASE\latestversion.txt")
        Dim sVersion As String = ""
        Dim releaseVer As New LatestVersion
        If File.Exists(sVersionFile) Then
            sVersion = getfile(Path.Combine(sVersionFile))
            ' A file with no newline makes Substring(0, -1) throw to the caller.
            releaseVer.Version = sVersion.Substring(0, sVersion.IndexOf(ControlChars.NewLine))
            releaseVer.DownloadURL = sVersion.Substring(sVersion.IndexOf(ControlChars.NewLine) + ControlChars.NewLine.Length)
        End If

        Return (releaseVer)
    End Function
    Public Function IsVersionNewer(ByVal Version1 As String, ByVal Version2 As String) As Boolean
        'this can be improved for more complicated version numbers shortcut since format currently a.b.c
        If (CInt(Version1.Replace(".", "")) < CInt(Version2.Replace(".", ""))) Then Return True
        Return False
    End Function
    Public Function CheckValidIPAddress(ByVal sIP As String) As Boolean
        Dim rgIPV4 As New Regex("^(([01]?\d\d?|2[0-4]\d|25[0-5])\.){3}([01]?\d\d?|25[0-5]|2[0-4]\d)$")
        If rgIPV4.IsMatch(sIP) Then Return True
        Return False
    End Function


    Public Function MakeAbsoluteURLForceHttpsIfUnspecified(ByVal URL As String) As String
        Dim myuriBuilder As Uri
        ' The scheme test is case-sensitive.
        If URL.StartsWith("http://") OrElse URL.StartsWith("https://") Then
            myuriBuilder = New Uri(URL)
        Else
            If URL.Contains(":80") Then
                myuriBuilder = New Uri("http://" + URL)
            Else
                myuriBuilder = New Uri("https://" + URL)
            End If

        End If
        Return myuriBuilder.ToString
    End Function

    Public Function GetURLFromURLandPort(ByVal URL As String) As String
        Dim myuriBuilder As Uri = New Uri(Me.MakeAbsoluteURLForceHttpsIfUnspecified(URL))

        Dim builder As UriBuilder = New UriBuilder(myuriBuilder)
        builder.Port = -1
        Return builder.Uri.AbsoluteUri.ToString
    End Function

    Public Function GetHostFromURLandPort(ByVal URL As String) As String
        Dim myuriBuilder As Uri = New Uri(Me.MakeAbsoluteURLForceHttpsIfUnspecified(URL))
        Dim builder As UriBuilder = New UriBuilder(myuriBuilder)
        ' Host only: "host:8443" gives "host".
        Return builder.Host
    End Function

    Public Function GetPortFromURL(ByVal URL As String) As Integer
        Dim myuriBuilder As Uri = New Uri(Me.MakeAbsoluteURLForceHttpsIfUnspecified(URL))
        ' Explicit port, or the scheme default: "host" gives 443 and "host:80" gives 80.
        Return myuriBuilder.Port
    End Function

    Public Function MakeFormattedURLFromURLandPort(ByVal URL As String, ByVal port As Integer) As String
        Dim builder As UriBuilder = New UriBuilder(Me.MakeAbsoluteURLForceHttpsIfUnspecified(URL))
        builder.Port = port
        Return builder.Uri.AbsoluteUri.ToString
    End Function
    Public Function GetHostFromAbsoluteURL(ByVal URL As String) As String
        ' UriBuilder assumes http when the text has no scheme.
        Dim builder As UriBuilder = New UriBuilder(URL)
        Return builder.Host
    End Function

    Function SafeHTMLReplace(ByVal html As String, ByVal key As String, ByVal value As String) As String
        ' Only the value is HTML-encoded before every occurrence of key is replaced; "a<b" is
        ' inserted as "a&lt;b".
        Return (Replace(html, key, webdisplay(value)))
    End Function
End Class
