' Shared helpers for the web side of the messaging service. They reserve numbered SMS request
' files under a process-wide mutex, build and parse compact time and Base32 encodings, load
' per-domain templates and resource files, send SMTP mail, shred files, and normalise URLs. Most
' methods use `On Error GoTo e1`: a failure is logged through `mydebug` and execution resumes at
' the statement after the one that failed, so a caller gets an "ERROR" string, Nothing or a
' default value rather than an exception. Paths, the text encoding, mail settings and the key all
' come from the shared `AppEnvironment` values. `getfile` is the common reader that most
' file-based methods pass through.
Imports System.Text
Imports System.Net.Mail
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web

Public Class secommon
    Private envm As EnvironmentSettings
    Private mydebug As New mydebug
    ''' <summary>
    ''' Used for two things: encrypting SMS request content before it is written, and decrypting the
    ''' stored mail password before the SMTP login.
    ''' </summary>
    Private aes As New AesCrypto

    Public Sub New(ByRef envm As EnvironmentSettings)
        Me.envm = envm
    End Sub

    ''' <summary>
    ''' Blocks until this thread owns the named system-wide mutex, so counter updates are serialised
    ''' across processes as well as threads. It keeps looping and retries every 500 ms whenever
    ''' creating or waiting on the mutex throws, so it returns only once the mutex is held.
    ''' </summary>
    Private Function getnextsmsidmutex() As Threading.Mutex
        Do
            Dim tMutex As Threading.Mutex = Nothing

            Try
                mydebug.message("a", "secommon.getnextsmsidmutex.creating mutex...")
                tMutex = New Threading.Mutex(False, "LorviLinSmsRequest")
                mydebug.message("a", "secommon.getnextsmsidmutex.waiting for mutex...")
                ' An AbandonedMutexException still hands ownership to this thread, so that catch
                ' leaves tMutex set and the mutex is returned as acquired.
                tMutex.WaitOne()

            Catch exAbandoned As Threading.AbandonedMutexException
                mydebug.message("a", "secommon.getnextsmsidmutex.AbandonedMutexException")

            Catch ex As Exception
                mydebug.message("a", "secommon.getnextsmsidmutex.ex:" & ex.ToString)
                tMutex = Nothing

            End Try

            If Not tMutex Is Nothing Then
                Return tMutex
            End If

            Threading.Thread.Sleep(500)

        Loop

    End Function

    ''' <summary>
    ''' Increments the persistent counter in CONTROL\SMSREQUEST while holding the mutex, and returns
    ''' the new value as the request id. For example, if the file holds 150, it rewrites the file as
    ''' 151 and returns "151". The read, the increment and the write must all happen inside the
    ''' lock, or two requests could get the same id.
    ''' </summary>
    Friend Function getnextsmsid() As String
        On Error GoTo e1
        Dim sID As String
        Dim smsrequestnumber As Long = 0
        Dim sDir As String = AppEnvironment.sDirData & "\CONTROL\"
        Dim tsmsidmutex As Threading.Mutex

        tsmsidmutex = getnextsmsidmutex()

        If tsmsidmutex Is Nothing Then
            Return "ERROR"
        End If


        ' The file text is implicitly converted to Long here. If the file is missing or does not
        ' hold a number, the error is logged, execution resumes, and the counter stays 0, which
        ' the next check turns into "ERROR".
        smsrequestnumber = getfile(sDir & "SMSREQUEST")
        mydebug.message("a", "secommon.getnextsmsid.SMSREQUEST=" & smsrequestnumber)

        ' Any counter value below 100 is refused. Nothing is written in that case, and "ERROR" is
        ' returned.
        If smsrequestnumber < 100 Then
            mydebug.message("a", "secommon.getnextsmsid.Warning ++++++++++++++++++++ ERROR SMSREQUEST File number must be larger that 100 +++++++++++++++++++++")
            sID = "ERROR"
        Else
            smsrequestnumber = smsrequestnumber + 1

            Dim utfEncoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")

            ' The False argument overwrites the file instead of appending, so the file only ever
            ' holds the latest number.
            Using sw As New StreamWriter(sDir & "SMSREQUEST", False, utfEncoding)
                sw.Write(smsrequestnumber)
            End Using

            sID = smsrequestnumber
        End If

        mydebug.message("a", "secommon.getnextsmsid.releasing mutex...")
        ' The mutex is released and disposed on both branches, before the error handler and the
        ' return statement.
        tsmsidmutex.ReleaseMutex()
        tsmsidmutex.Dispose()

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.getnextsmsid.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

        mydebug.message("a", "secommon.getnextsmsid.Next available SMSID file=" & sID)
        Return sID


    End Function


    ''' <summary>
    ''' Reserves a new id and stores the content, AES-encrypted with the application key, in
    ''' SMSREQ\&lt;id&gt;. It returns the id, or "ERROR" when no id could be reserved. In the
    ''' "ERROR" case no file is written.
    ''' </summary>
    Friend Function writesmsid(ByVal sContent As String) As String
        On Error GoTo e1
        Dim sID As String
        Dim sDir As String = AppEnvironment.sDirData & "\SMSREQ\"
        Dim content As String = aes.EncryptStrStr(sContent, AppEnvironment.sKey, True)

        sID = getnextsmsid()
        If sID = "ERROR" Then
            Return "ERROR"
        End If

        mydebug.message("a", "secommon.writesmsid.File:" & sDir & sID & " Writing the following:" & vbCrLf & sContent)

        Using sw As New StreamWriter(sDir & sID, False)
            sw.Write(content)
        End Using

        Return sID

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.writesmsid.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Adds up the byte lengths of all files below dPath, including every subdirectory. This method
    ''' has no error handler, so a missing or unreadable directory raises to the caller.
    ''' </summary>
    Friend Function FolderSize(dPath As String) As Long

        Dim fileSize As Int64 = 0

        For Each strFileName As String In My.Computer.FileSystem.GetFiles(dPath,
                                        FileIO.SearchOption.SearchAllSubDirectories,
                                        "*.*")
            Dim objFileInfo As New System.IO.FileInfo(strFileName)
            fileSize = fileSize + objFileInfo.Length
        Next

        Return fileSize

    End Function

    Friend Function SEByteTimeCreate(ByRef tDateTime As Date) As Byte()
        On Error GoTo e1
        Dim bytSEDatetime() As Byte
        Dim dtSEStartDate As Date
        Dim lngSESeconds As UInt32

        mydebug.message("a", "secommon.SEByteTimeCreate.Date=" & tDateTime.ToString)

        dtSEStartDate = New DateTime(2000, 1, 1)
        ' The count is the number of seconds since the fixed start date. It must fit in an
        ' unsigned 32-bit value. An earlier date gives a negative difference that fails to
        ' convert; that error is logged, the count stays 0, and the result is four zero bytes.
        lngSESeconds = DateDiff(DateInterval.Second, dtSEStartDate, tDateTime)

        mydebug.message("a", "secommon.SEByteTimeCreate.Number of seconds after 1/1/2000=" & lngSESeconds)

        ' The result holds the four bytes in BitConverter's native order, which is little-endian
        ' on common platforms. For example, one day after the start gives 86400, which becomes the
        ' bytes 80 51 01 00 in hex.
        bytSEDatetime = BitConverter.GetBytes(lngSESeconds)

        Return bytSEDatetime

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.SEByteTimeCreate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Reverses SEByteTimeCreate. It reads an unsigned 32-bit second count from the first four
    ''' bytes of the array and adds it to the same fixed start date. The parameter is untyped, so
    ''' any value BitConverter.ToUInt32 accepts as a byte array will work.
    ''' </summary>
    Friend Function SEByteTimeGet(bytSETime) As Date
        On Error GoTo e1
        '---------------------------------------------------------------------------
        ' DESCRIPTION:  The fields of the Security Dynamics Packet store the time
        '               in a compact but cryptic form. This function converts
        '               The fields into something that is easier to read.
        '
        ' PARAMETERS:   bytSETime - the Byte Array to convert.
        '---------------------------------------------------------------------------
        Dim lngSESeconds As UInt32
        Dim dtSEStartDate As Date
        Dim dtSEDatetime As Date

        'get the time
        lngSESeconds = BitConverter.ToUInt32(bytSETime, 0)
        mydebug.message("a", "secommon.SEByteTimeGet.Number of seconds after 1/1/2000=" & lngSESeconds)
        'convert the time to a string
        dtSEStartDate = New DateTime(2000, 1, 1)
        dtSEDatetime = dtSEStartDate.AddSeconds(lngSESeconds)
        mydebug.message("a", "secommon.SEByteTimeGet.Date Time=" & dtSEDatetime.ToString)

        Return dtSEDatetime

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.SEByteTimeGet.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Picks a template file for the user's domain when one exists, and returns the file's text
    ''' rather than its path. The domain is the part after "@", or the part before "\". For example,
    ''' with the template directory "...\TEMPLATES\" and the user "name@corp", it looks for
    ''' "...\TEMPLATES_corp\&lt;sFile&gt;". If there is no user, the domain directory or file is
    ''' missing, or the lookup throws, it uses sTemplateDir &amp; sFile instead.
    ''' </summary>
    Friend Function GetMultiDomainTemplate(ByRef sTemplateDir As String, ByRef sFile As String, Optional ByVal sUserID As String = Nothing) As String
        mydebug.message("a", "secommon.GetMultiDomainTemplate.begin: sTemplateDir=" & sTemplateDir & " sFile:" & sFile & " user:" & IIf(sUserID Is Nothing, "", sUserID))

        Dim sFullPath As String = Nothing

        Try

            If sUserID IsNot Nothing AndAlso sUserID.Length > 0 Then

                Dim sImposedDomain As String = ""
                If sUserID.Contains("@") Then
                    sImposedDomain = sUserID.Substring(sUserID.IndexOf("@") + 1)

                ElseIf sUserID.Contains("\") Then
                    sImposedDomain = sUserID.Substring(0, sUserID.IndexOf("\"))
                End If

                ' A domain containing ".." is not used to build a directory name, so the default
                ' template is chosen.
                If sImposedDomain.Contains("..") Then
                    sFullPath = Nothing
                Else

                    ' Drops the last character of sTemplateDir, which is expected to be the
                    ' trailing separator, so that the "_domain" suffix attaches to the directory
                    ' name itself.
                    Dim sDomainTemplateDir As String = sTemplateDir.Substring(0, sTemplateDir.Length - 1) & "_" & sImposedDomain

                    mydebug.message("a", "secommon.GetMultiDomainTemplate.checking '" & sDomainTemplateDir & "' ...")

                    If IO.Directory.Exists(sDomainTemplateDir) Then
                        mydebug.message("a", "secommon.GetMultiDomainTemplate.found directory template " & sDomainTemplateDir)
                        sFullPath = sDomainTemplateDir & "\" & sFile

                        If Not IO.File.Exists(sFullPath) Then
                            mydebug.message("a", "secommon.GetMultiDomainTemplate.file not found in domain template dir")
                            sFullPath = Nothing
                        End If
                    End If

                End If

            End If

        Catch ex As Exception
            mydebug.message("a", "secommon.GetMultiDomainTemplate.ex: " & ex.Message)
            sFullPath = Nothing
        End Try

        If sFullPath Is Nothing Then
            mydebug.message("a", "secommon.GetMultiDomainTemplate.using default template dir")
            sFullPath = sTemplateDir & sFile
        End If

        mydebug.message("a", "secommon.GetMultiDomainTemplate.end: Returning " & sFullPath)

        ' Reading the chosen file has no handler in this method, so a missing default template
        ' raises to the caller.
        Return getfile(sFullPath)

    End Function


    ''' <summary>
    ''' Maps 0..63 to one character: the value n gives the (n+1)th character of the 64-symbol table,
    ''' because Mid is 1-based. For example, 10 gives "A", 36 gives "a" and 63 gives "/". Values
    ''' above 63 are logged and rejected.
    ''' </summary>
    Friend Function Number64Encode(iIn As Integer) As Char
        On Error GoTo e1
        Dim cOut As Char



        If iIn > 63 Then
            mydebug.message("a", "secommon.Number64Encode.Error Number larger than 63")
            Return ""
        End If

        cOut = Mid$("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz+/", CInt(iIn + 1), 1)

        Return cOut

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.Number64Encode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Inverse of Number64Encode. InStr gives the 1-based position of the character, or 0 when it
    ''' is absent, so subtracting 1 yields 0..63 for known characters and -1 for unknown ones. For
    ''' example, "a" gives 36.
    ''' </summary>
    Friend Function Number64Decode(cIn As Char) As Integer
        On Error GoTo e1
        Dim OneValue As Integer

        OneValue = InStr("0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz+/", cIn) - 1

        If OneValue = -1 Then
            mydebug.message("a", "secommon.Number64Decode.Error Char not found can not convert to number")
            Return -1
        End If

        Return OneValue

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.Number64Decode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Returns the character code of the first character, or 0 for an empty string, because Asc
    ''' would fail on an empty string.
    ''' </summary>
    Public Function MyASC(ByVal OneChar)
        If OneChar = "" Then
            MyASC = 0
        Else
            MyASC = Asc(OneChar)
        End If
    End Function


    ''' <summary>
    ''' Runs an executable directly, without the shell and without a window, and captures its
    ''' standard output. It returns the output text, or "" when the process cannot be started.
    ''' </summary>
    Friend Function runcmd(ByRef sCommand As String, ByRef sArgs As String) As String
        On Error GoTo e1
        Dim sResponse As String
        Dim oSSIpc As New System.Diagnostics.Process
        Dim oSSIpcInfo As New System.Diagnostics.ProcessStartInfo(sCommand, sArgs)
        Dim oOut

        sResponse = ""
        oSSIpcInfo.UseShellExecute = False
        oSSIpcInfo.CreateNoWindow = True
        oSSIpcInfo.RedirectStandardOutput = True
        oSSIpc.StartInfo = oSSIpcInfo

        mydebug.message("a", "secommon.runcmd.Running command " & sCommand)
        ' Errors from Start are checked inline rather than sent to e1, so that a failed launch
        ' returns "" immediately instead of trying to read output.
        On Error Resume Next

        oSSIpc.Start()

        If Err.Number <> 0 Then
            mydebug.message("a", "secommon.runcmd.Error running this command, error=" & Err.Description)
            Return ""
        End If

        On Error GoTo e1
        ' Waits at most 8 seconds. ReadToEnd then still blocks until the process closes its output
        ' stream.
        oSSIpc.WaitForExit(8000)
        oOut = oSSIpc.StandardOutput
        sResponse = oOut.ReadToEnd()
        oSSIpc.Close()

        mydebug.message("a", "secommon.runcmd.commmand returned " & sResponse)

        runcmd = sResponse

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.runcmd.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Selects which entry of the gateway STATUS file gateway_check tests.
    ''' </summary>
    Friend Enum Gateway_To_Check
        EMAIL
        SMS
        VOICE
    End Enum

    ''' <summary>
    ''' Reports whether the requested gateway is marked available. It returns "OK" or a string
    ''' starting with "ERROR", so callers test the prefix. When the skip setting is on, it returns
    ''' "OK" without reading anything, unless bForceCheck is set.
    ''' </summary>
    Friend Function gateway_check(Gateway_To_Check As Gateway_To_Check, Optional bForceCheck As Boolean = False) As String
        On Error GoTo e1
        Dim sLines() As String
        Dim bStatus_Email As Boolean = False
        Dim bStatus_SMS As Boolean = False
        Dim bStatus_Voice As Boolean = False

        If AppEnvironment.bSkipGatewayCheck And Not bForceCheck Then
            mydebug.message("a", "secommon.gateway_check.skipping gateway check")
            Return "OK"
        End If

        Dim sStatusFile As String = AppEnvironment.sDirData & "\SMSGATEWAY_TMP\STATUS"
        If IO.File.Exists(sStatusFile) Then
            Dim sStatus As String = getfile(sStatusFile)

            mydebug.message("a", "secommon.gateway_check.STATUS file=" & sStatus)

            ' The file holds one "NAME:value" line per gateway, for example "SMS:True". Each value
            ' goes through CBool. A gateway with no line stays False, so it is reported as
            ' unavailable.
            sLines = Split(sStatus, vbCrLf)
            For Each sLine As String In sLines

                ' InStr returns the position of ":" and is used here as a truth value, so lines
                ' without a colon are skipped.
                If sLine <> "" And InStr(sLine, ":") Then
                    If Left(sLine, InStr(sLine, ":") - 1) = "EMAIL" Then
                        bStatus_Email = CBool(Mid(sLine, InStr(sLine, ":") + 1))
                    End If

                    If Left(sLine, InStr(sLine, ":") - 1) = "SMS" Then
                        bStatus_SMS = CBool(Mid(sLine, InStr(sLine, ":") + 1))
                    End If

                    If Left(sLine, InStr(sLine, ":") - 1) = "VOICE" Then
                        bStatus_Voice = CBool(Mid(sLine, InStr(sLine, ":") + 1))
                    End If
                End If
            Next

            mydebug.message("a", "secommon.gateway_check.bStatus_Email=" & bStatus_Email)
            mydebug.message("a", "secommon.gateway_check.bStatus_SMS=" & bStatus_SMS)
            mydebug.message("a", "secommon.gateway_check.bStatus_Voice=" & bStatus_Voice)

            Select Case Gateway_To_Check
                Case secommon.Gateway_To_Check.EMAIL
                    If Not bStatus_Email Then
                        mydebug.message("a", "secommon.gateway_check.Email gateway not available!")
                        Return "ERROR, Unable to send email, check email settings in Advanced Config"
                    End If

                Case secommon.Gateway_To_Check.SMS
                    If Not bStatus_SMS Then
                        mydebug.message("a", "secommon.gateway_check.no SMS gateways are available!")
                        Return "ERROR, Unable to send SMS messages, check SMS Gateway settings in Advanced Config"
                    End If

                Case secommon.Gateway_To_Check.VOICE
                    If Not bStatus_Voice Then
                        mydebug.message("a", "secommon.gateway_check.no voice call gateways are available!")
                        Return "ERROR, Unable to send voice call request, check Voice Gateway settings in Advanced Config"
                    End If
            End Select

            Return "OK"

        End If

        ' Reached only when the STATUS file is absent, which is reported as the gateway service
        ' not running.
        mydebug.message("a", "secommon.gateway_check.No status file found at " & sStatusFile)

        Return "ERROR,LorviLin WebSMS Gateway Services is not running, try restarting it"

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.gateway_check.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Builds the list of domain numbers. "1" always comes first for the primary domain, followed
    ''' by the key of each "key=name" entry in the multi-domain setting, in order, with repeats
    ''' dropped. For example, "2=a,3=b,2=c" gives {"1","2","3"}.
    ''' </summary>
    Friend Function getdomainlist() As String()
        On Error GoTo e1
        Dim sLines() As String
        Dim sLine As String
        Dim sDomains_In_LDAP_Config As String
        Dim sDomains As String
        Dim sDomain As String
        Dim bFound As Boolean

        sDomains = "1"
        sDomains_In_LDAP_Config = ""

        sLines = Split(AppEnvironment.sLdapMultiDomain, ",")
        For Each sLine In sLines

            If sLine <> "" Then

                sDomain = Left(sLine, InStr(sLine, "=") - 1)

                bFound = False
                ' sDomains_In_LDAP_Config keeps a trailing comma, so splitting it yields an extra
                ' empty item. That item never equals a real key.
                For Each d In Split(sDomains_In_LDAP_Config, ",")
                    If d = sDomain Then
                        bFound = True
                        Exit For
                    End If
                Next

                If Not bFound Then
                    sDomains = sDomains & "," & Left(sLine, InStr(sLine, "=") - 1)
                    sDomains_In_LDAP_Config = sDomains_In_LDAP_Config & sDomain & ","
                End If

            End If
        Next

        mydebug.message("a", "secommon.getdomainlist.domains=" & sDomains)

        Return Split(sDomains, ",")

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.getdomainlist.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


    ''' <summary>
    ''' Encodes 5 input bytes at a time into 8 symbols from _alphabet, taking 5 bits per symbol. A
    ''' final partial group emits only the symbols it needs; for example, 1 byte gives 2 symbols and
    ''' 3 bytes give 5.
    ''' </summary>
    Friend Function Base32Encode(data As Byte()) As String
        Dim sb = New StringBuilder(Math.Max(CInt(Math.Truncate(Math.Ceiling((data.Length * 8) / 5d))), 1))

        Dim workingBytes = New Byte(7) {}
        Dim workingOutput = New Byte(7) {}

        For i = 0 To data.Length - 1 Step 5

            Dim bytes As Integer = Math.Min(data.Length - i, 5)

            ' workingBytes is never written, so this copy zeroes the 8-byte buffer before each
            ' group. Leftover bytes from the previous group therefore cannot leak into a short
            ' last group.
            Array.Copy(workingBytes, workingOutput, workingBytes.Length)
            Array.Copy(data, i, workingOutput, workingOutput.Length - (bytes + 1), bytes)
            ' The group is copied right-aligned, leaving the last byte free, then reversed, so
            ' that BitConverter's little-endian read puts the first input byte in the highest used
            ' bits. For 1 byte b, val becomes b shifted left by 8.
            Array.Reverse(workingOutput)

            Dim val = BitConverter.ToUInt64(workingOutput, 0)

            ' This is the bit position of the first symbol. For 5 bytes it is 43, and the loop
            ' emits symbols at positions 43, 38, …, 8, which is 8 symbols. For 1 byte it is 11, so
            ' only positions 11 and 6 are emitted, and the low 2 bits are zero fill.
            Dim offset = (bytes + 1) * 8 - 5
            Do While offset >= 4
                sb.Append(Me._alphabet(CInt(((val >> offset) And 31))))
                offset -= 5
            Loop
        Next

        ' Pads to a multiple of 8 symbols, so 2 symbols get 6 padding characters. UsePadding is a
        ' Boolean field that the constructor does not set, so padding is off until a caller
        ' enables it.
        If Me.UsePadding Then sb.Append(String.Empty.PadRight(If((sb.Length Mod 8 = 0), 0, 8 - (sb.Length Mod 8)), Me.PaddingChar))

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Reverses Base32Encode. It first removes whitespace and maps the digits 1, 0 and 8 to the
    ''' letters I, O and B, which the alphabet uses instead. Each group of up to 8 symbols is then
    ''' packed into a 64-bit value and written out as bytes.
    ''' </summary>
    Public Function Base32Decode(ByVal input As String) As Byte()
        input = Regex.Replace(input, "\s+", "")
        input = Replace(input, "1", "I")
        input = Replace(input, "0", "O")
        input = Replace(input, "8", "B")

        If Me.UsePadding Then
            ' With padding on, the padded length must be a multiple of 8 before the padding is
            ' trimmed.
            If input.Length Mod 8 <> 0 Then Throw New ArgumentException("Invalid length for a base32 string with padding.")

            input = input.TrimEnd(Me.PaddingChar)
        End If

        Me.EnsureAlphabetIndexed()

        Dim output As New System.IO.MemoryStream(Math.Max(CInt(Math.Truncate(Math.Ceiling((input.Length * 5) / 8d))), 1))

        For i As Integer = 0 To input.Length - 1 Step 8
            Dim bytes As Integer = Math.Min(input.Length - i, 8)

            Dim val As UInt64 = 0
            ' Converts the number of symbols in a group to the number of whole bytes it carries,
            ' at 5/8 byte per symbol. For example, 8 symbols give 5 bytes, 2 give 1, 4 give 2, 5
            ' give 3 and 7 give 4. Leftover bits are discarded.
            Dim offset As Integer = Math.Truncate(bytes * 0.625)
            For j As Integer = 0 To bytes - 1
                Dim idx As UInt32
                If Not (Me._index.TryGetValue(input.Substring(i + j, 1), idx)) Then Throw New ArgumentException("Invalid character '" & input.Substring(i + j, 1) & "' in base32 string, valid characters are: " & Me._alphabet)

                ' Uses the same bit layout as the encoder. With 8 symbols, the first symbol lands
                ' at bit 43 and each following symbol sits 5 bits lower.
                val = val Or (CULng(idx) << (((offset + 1) * 8) - (j * 5) - 5))
            Next

            Dim tempArr As Byte() = BitConverter.GetBytes(val)
            Array.Reverse(tempArr)

            ' After reversing to big-endian order, the payload bytes start just after the leading
            ' zeros. Only offset bytes are written, and the spare low byte is skipped.
            output.Write(tempArr, tempArr.Length - (offset + 1), offset)
        Next

        Return output.ToArray()
    End Function

    ''' <summary>
    ''' Builds the symbol-to-value lookup on first use, using a case-sensitive or case-insensitive
    ''' comparer according to IsCaseSensitive, and then keeps it. Changing IsCaseSensitive
    ''' afterwards does not rebuild the lookup.
    ''' </summary>
    Private Sub EnsureAlphabetIndexed()
        If Me._index Is Nothing Then
            Dim indexKey = If(Me.IsCaseSensitive, "S", "I") & Me._alphabet
            Dim index = New Dictionary(Of String, UInteger)(Me._alphabet.Length, If(Me.IsCaseSensitive, StringComparer.InvariantCulture, StringComparer.InvariantCultureIgnoreCase))

            For i As Integer = 0 To Me._alphabet.Length - 1
                index(Me._alphabet.Substring(i, 1)) = CUInt(i)
            Next

            Me._indexes.Add(indexKey, index)
            Me._index = index
        End If
    End Sub


    Private Const StandardPaddingChar As Char = "="
    Public PaddingChar As Char
    Public UsePadding As Boolean
    Public IsCaseSensitive As Boolean
    Private _alphabet As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567"

    Private _index As Dictionary(Of String, UInteger)
    ''' <summary>
    ''' Holds each lookup that has been built, keyed by the case mode followed by the alphabet.
    ''' </summary>
    Private _indexes As New Dictionary(Of String, Dictionary(Of String, UInteger))(2, StringComparer.InvariantCulture)


    ''' <summary>
    ''' Overwrites a file with random data before deleting it. It makes four passes, or two for
    ''' files over 5,000,000 bytes. Each pass rewrites from position 0 in 512-byte blocks, so a
    ''' 1000-byte file receives 2 blocks, 1024 bytes, per pass.
    ''' </summary>
    Friend Sub WipeFile(sFileToDelete As String)
        On Error GoTo e1
        Dim passes As Integer = 4

        If IO.File.Exists(sFileToDelete) Then
            'remove the readonly attribute (if it exists).
            IO.File.SetAttributes(sFileToDelete, IO.FileAttributes.Normal)

            ' Clearing read-only first is needed because opening the file for writing and deleting
            ' it both fail on a read-only file.
            Dim myfile As System.IO.FileInfo = New System.IO.FileInfo(sFileToDelete)
            If myfile.Length > 5000000 Then
                passes = 2
            End If

            Dim LoopsRequired As Double = Math.Ceiling(myfile.Length / 512)

            Dim OneLoop As Byte() = New Byte(512 - 1) {}
            Dim rng As System.Security.Cryptography.RNGCryptoServiceProvider = New System.Security.Cryptography.RNGCryptoServiceProvider

            Dim fs As System.IO.FileStream = New System.IO.FileStream(sFileToDelete, System.IO.FileMode.Open)

            For i As Integer = 0 To passes - 1 'replace the bytes with true random data
                fs.Position = 0

                For j As Integer = 0 To LoopsRequired - 1
                    rng.GetBytes(OneLoop)
                    fs.Write(OneLoop, 0, OneLoop.Length)
                Next
            Next

            ' The file is truncated only after all passes, so the random data has already replaced
            ' the contents on disk by the time the length is dropped.
            fs.SetLength(0) 'truncate the file. A good idea when the filesize is large.
            fs.Close()

            ' All three timestamps are set to one fixed value before the delete.
            Dim MyDate As Date = New DateTime(2037, 1, 1, 0, 0, 0) 'change the file date
            IO.File.SetCreationTime(sFileToDelete, MyDate)
            IO.File.SetLastAccessTime(sFileToDelete, MyDate)
            IO.File.SetLastWriteTime(sFileToDelete, MyDate)

            IO.File.Delete(sFileToDelete) 'finally, delete the file

        End If

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.WipeFile.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub


    ''' <summary>
    ''' Wipes each file directly inside the directory, then removes the directory. Subdirectories
    ''' are not visited, and Directory.Delete is not recursive, so a directory that still holds
    ''' subfolders fails to delete; that error is logged.
    ''' </summary>
    Friend Sub WipeDir(ByRef sDirToDelete As String)
        On Error GoTo e1
        Dim oDirInfo As IO.DirectoryInfo
        Dim oFiles() As IO.FileInfo
        Dim FileToCheck As IO.FileInfo

        If IO.Directory.Exists(sDirToDelete) Then

            oDirInfo = New IO.DirectoryInfo(sDirToDelete)

            oFiles = oDirInfo.GetFiles()

            For Each FileToCheck In oFiles
                If FileToCheck.Name <> "." And FileToCheck.Name <> ".." Then
                    mydebug.message("a", "WipeDir.Deleting file " & FileToCheck.Name)
                    WipeFile(FileToCheck.FullName)
                End If

            Next

            IO.Directory.Delete(sDirToDelete)

        Else
            mydebug.message("a", "WipeDir.Directory " & sDirToDelete & " does not exist, skipping delete")
        End If

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.WipeDir.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' URL-decodes using the configured application encoding, so that percent-escaped bytes turn
    ''' into the same characters seURLEncode produced.
    ''' </summary>
    Friend Function seURLDecode(ByRef StringToDecode As String) As String
        On Error GoTo e1
        Dim sOut As String
        Dim oEncoding As System.Text.Encoding

        oEncoding = Encoding.GetEncoding(AppEnvironment.sStringEncoding)

        sOut = HttpUtility.UrlDecode(StringToDecode, oEncoding)

        Return sOut

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.seURLDecode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function


    Friend Function seURLEncode(ByRef StringToEncode As String) As String
        On Error GoTo e1
        Dim sOut As String
        Dim oEncoding As Text.Encoding

        oEncoding = Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)

        sOut = HttpUtility.UrlEncode(StringToEncode, oEncoding)

        Return sOut

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.seURLEncode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' HTML-encodes text for output. For example, "&lt;b&gt;" becomes "&amp;lt;b&amp;gt;".
    ''' </summary>
    Friend Function webdisplay(ByRef sText As String) As String
        Return System.Net.WebUtility.HtmlEncode(sText)
    End Function

    ''' <summary>
    ''' Reads a whole file as text in the configured encoding. It has no error handler, so a missing
    ''' file raises, and each caller's own handling decides the outcome.
    ''' </summary>
    Friend Function getfile(ByRef sFile As String) As String
        Dim sOutput As String
        Dim oEncoding As System.Text.Encoding
        oEncoding = Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        Dim sr As New IO.StreamReader(sFile, oEncoding)

        mydebug.message("a", "secommon.getfile.opening file " & sFile)
        sOutput = sr.ReadToEnd
        sr.Close()

        getfile = sOutput

    End Function

    ''' <summary>
    ''' Sends one message over SMTP using the configured host, timeout, credentials and SSL setting.
    ''' It returns "OK" or a string starting with "ERROR". Input checks return early, before any
    ''' connection is made, and SMTP failures are turned into friendlier hints.
    ''' </summary>
    Public Function SendEmailMessage(strFrom As String, strTo As String, strSubject As String, strMessage As String, sAttach() As String, bHTMLBody As Boolean) As String

        Dim sResultToReturn = "ERROR, Unknown error"
        Dim sPassword As String

        mydebug.message("a", "secommon.SendEmailMessage.Mail Host=" & AppEnvironment.sMailHost)
        mydebug.message("a", "secommon.SendEmailMessage.Mail Timeout=" & AppEnvironment.sMailTimeout)
        mydebug.message("a", "secommon.SendEmailMessage.Mail UserID=" & AppEnvironment.sMailUserID)
        mydebug.message("a", "secommon.SendEmailMessage.Mail Encrypted Password=" & AppEnvironment.sMailPasswordEnc)
        mydebug.message("a", "secommon.SendEmailMessage.From=" & strFrom)
        mydebug.message("a", "secommon.SendEmailMessage.To=" & strTo)
        mydebug.message("a", "secommon.SendEmailMessage.Subject=" & strSubject)
        mydebug.message("a", "secommon.SendEmailMessage.Secure=" & AppEnvironment.bMailUseSSL)

        ' Check that there is someone to send the email to AND that a server has been provided
        If strTo = "" Then Return "ERROR, No Recipient Email Address Set"

        ' Check that a valid from address has been provided
        If InStr(strFrom, "@") = 0 Then Return "ERROR, The Sender Email Address Must Contain @"
        ' Cutting the subject at the first CRLF keeps only its first line.
        If strFrom = "" Then Return "ERROR, No Sender Email Address Set, Try Entering This via Advanced Config"

        ' Check that a mail server has been provided
        If AppEnvironment.sMailHost = "" Then Return "ERROR, No Mail Server Host Set, Try Entering This via Advanced Config"

        ' If the subject has any ACTUAL carriage returns or line feeds (which could happen depending on how envolder works)
        ' we filter these out here before sending it as it will cause break the subject line.
        If InStr(strSubject, vbCrLf) > 0 Then strSubject = Left(strSubject, InStr(strSubject, vbCrLf) - 1)

        ' The stored password is decrypted with the application key only when one is configured;
        ' otherwise an empty password is used.
        sPassword = ""
        If AppEnvironment.sMailPasswordEnc <> "" Then
            sPassword = aes.DecryptStrStr(AppEnvironment.sMailPasswordEnc, AppEnvironment.sKey, True)
            mydebug.message("a", "secommon.Decrypted sMailPassword=********")
        End If


        ' Send the email
        Dim mail As MailMessage = New MailMessage()
        Dim client = New SmtpClient()

        Try
            ' Set the from address      
            mail.From = New MailAddress(strFrom.Trim())

            ' Set the to address(es).
            Dim aTO() As String
            ' Recipients are separated by ";". Each entry must contain "@", and the first entry
            ' that does not ends the send with an error. A trailing ";" therefore produces an
            ' empty entry that is rejected. The Finally block still disposes the message in that
            ' case.
            aTO = Split(strTo, ";")

            For Each sTO As String In aTO
                If InStr(sTO, "@") = 0 Then
                    Return "ERROR, Recipient Email Address " & sTO & " Must Contain @"
                Else
                    mail.[To].Add(New MailAddress(sTO))
                End If
            Next

            ' Tell MailMessage how to encode any non-ascii characters in the message
            Dim oEncoding As Text.Encoding
            oEncoding = Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
            mail.BodyEncoding = oEncoding

            ' Set the mail subject and body      
            mail.Subject = strSubject.Trim
            ' adding CRLF to end of message
            mail.Body = strMessage.Trim & vbCrLf
            ' Every message is sent at high priority, and the body has CRLF appended after
            ' trimming.
            mail.Priority = MailPriority.High

            mail.IsBodyHtml = bHTMLBody

            ' Add any attachments
            If sAttach IsNot Nothing Then
                ' Empty attachment paths are skipped. Each remaining path is opened by Attachment,
                ' so a missing file ends up in the general catch.
                For Each s As String In sAttach
                    If s <> "" Then
                        mydebug.message("a", "secommon.SendEmailMessage.adding attachment " & s)
                        Dim a As New Attachment(s)
                        mail.Attachments.Add(a)
                    End If
                Next
            End If

            ' Send the email   
            If InStr(AppEnvironment.sMailHost, ":") > 0 Then
                ' format of MailHost is   <name>:port
                client.Host = Left(AppEnvironment.sMailHost, InStr(AppEnvironment.sMailHost, ":") - 1)
                ' For example, "mail.host:587" gives the host "mail.host" and the port 587.
                ' Without a colon, the SmtpClient default port is kept.
                client.Port = CInt(Mid(AppEnvironment.sMailHost, InStr(AppEnvironment.sMailHost, ":") + 1))
            Else
                client.Host = AppEnvironment.sMailHost
            End If

            client.Timeout = AppEnvironment.sMailTimeout

            If AppEnvironment.sMailUserID <> "" Then
                ' Credentials are set only when a user ID is configured, so an empty ID means an
                ' unauthenticated send.
                client.Credentials = New Net.NetworkCredential(AppEnvironment.sMailUserID, sPassword)
            End If

            client.EnableSsl = AppEnvironment.bMailUseSSL

            client.Send(mail)

            sResultToReturn = "OK"

        Catch ex As SmtpException
            sResultToReturn = "ERROR smtp, " & ex.Message

            mydebug.message("a", "SendEmailMessage.---------- WARNING ERROR " & sResultToReturn)

            ' Known SMTP messages are matched by substring and replaced with guidance that points
            ' to the configuration screen. The raw message has already been logged.
            If InStr(sResultToReturn, "5.7.1 Client was not authenticated") > 0 Then
                sResultToReturn = "ERROR, Failed to logon to the mail server, try selecting ""Authentication is required"" via Advanced Config and entering a valid UserID and Password"
            End If
            If InStr(sResultToReturn, "Failure sending mail") > 0 Then
                sResultToReturn = "ERROR, Failed to send mail, check Email Server Host Name is correctly entered in Advanced Config"
            End If

        Catch ex As Exception
            sResultToReturn = "ERROR, " & ex.Message

            mydebug.message("a", "SendEmailMessage.---------- WARNING ERROR " & sResultToReturn)

        Finally
            mail.Dispose()
            mail = Nothing
            client = Nothing

        End Try

        Return sResultToReturn

    End Function

    ''' <summary>
    ''' Maps a domain number from getdomainlist back to its name. "1" gives the primary domain;
    ''' otherwise the first matching "key=name" entry wins. For example, "3" with "2=a,3=b" gives
    ''' "b". An unknown number gives "ERROR Domain Not Found".
    ''' </summary>
    Friend Function getdomainname(sDomainNumber As String) As String
        On Error GoTo e1
        Dim sOut As String

        If sDomainNumber = "1" Then
            getdomainname = AppEnvironment.sLdapPrimaryDomain
            Exit Function
        End If

        Dim sFoundDomain As String

        For Each line In Split(AppEnvironment.sLdapMultiDomain, ",")

            If line <> "" Then

                sFoundDomain = Left(line, InStr(line, "=") - 1)

                If sFoundDomain = sDomainNumber Then
                    sOut = Mid(line, InStr(line, "=") + 1)
                    getdomainname = sOut
                    Exit Function
                End If

            End If
        Next

        getdomainname = "ERROR Domain Not Found"

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.getdomainname.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If

    End Function
    ''' <summary>
    ''' Holds a served file's name and bytes. The MIME type is worked out from the file name's
    ''' extension each time it is read.
    ''' </summary>
    Public Class Resource

        Public Property FileName As String

        Public Property Data As Byte()

        Public ReadOnly Property MimeType As String
            Get
                Return MimeMapping.GetMimeMapping(FileName)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Both values default to empty strings, so a missing version file still gives usable empty
    ''' fields.
    ''' </summary>
    Public Class LatestVersion
        Public Property Version As String = ""
        Public Property DownloadURL As String = ""
    End Class

    ''' <summary>
    ''' Returns a resource file's name and bytes only when the requested path resolves inside the
    ''' Resources folder, exists, and has a listed extension. Otherwise, or on any error, it returns
    ''' Nothing.
    ''' </summary>
    Friend Function GetResource(filepath As String) As Resource
        On Error GoTo e1
        mydebug.message("a", "secommon.GetResource.filepath = " & filepath)
        Dim validPath As String = ToValidResourcePath(filepath)
        ' invalid path
        If String.IsNullOrWhiteSpace(validPath) Then Return Nothing
        ' file doesn't exist
        If Not File.Exists(validPath) Then Return Nothing
        ' we only serve specific types of files
        If Not IsValidFileType(validPath) Then Return Nothing
        Dim res = New Resource() With {
            .FileName = Path.GetFileName(validPath)
            }
        Dim content() = File.ReadAllBytes(validPath)
        mydebug.message("a", "secommon.GetResource.content length=" & content.Length)
        res.Data = content
        mydebug.message("a", "secommon.GetResource.mime type=" & res.MimeType)

        Return res

e1:     If Err.Number <> 0 Then
            mydebug.message("a", "secommon.GetResource.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Return Nothing
        End If

    End Function

    Public Function IsValidFileType(validPath As String) As Boolean
        ' Whitelist of allowed extensions.
        Dim validFileTypes() As String = New String() {
            ".css",
            ".woff",
            ".woff2",
            ".eot",
            ".svg",
            ".ttf",
            ".png",
            ".gif",
            ".jpg",
            ".jpeg",
            ".js",
            ".swf",
            ".htc",
            ".map"
        }
        ' Array.IndexOf compares exactly, so the extension's case must match: ".PNG" is rejected
        ' while ".png" passes.
        Dim fileType As String = Path.GetExtension(validPath)
        If Array.IndexOf(validFileTypes, fileType) <> -1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function ToValidResourcePath(filepath As String) As String
        ' The trailing separator makes the prefix check in ToSafeChildPathOf require a path inside
        ' the folder. Without it, a sibling such as "ResourcesX" would also match.
        Dim resourcesPath As String = Path.GetFullPath(Path.Combine(AppEnvironment.sDirData, "Resources" & Path.DirectorySeparatorChar))
        mydebug.message("a", "secommon.GetResource.Resources path = " & resourcesPath)
        Return ToSafeChildPathOf(filepath, resourcesPath, AppEnvironment.sDirData)
    End Function

    ''' <summary>
    ''' Removes "..\" sequences, resolves filepath relative to dataDir, and returns the full path
    ''' only if it starts with parentPath, ignoring case; otherwise it returns "". For example,
    ''' "Resources\css\a.css" resolves to &lt;data&gt;\Resources\css\a.css and is accepted. A rooted
    ''' filepath replaces dataDir in Path.Combine and must pass the same prefix test.
    ''' </summary>
    Public Function ToSafeChildPathOf(filepath As String, parentPath As String, dataDir As String) As String

        filepath = filepath.Replace("..\", "")
        filepath = Path.Combine(dataDir, filepath)
        filepath = Path.GetFullPath(filepath)

        If filepath.ToLower().StartsWith(parentPath.ToLower()) Then
            Return filepath
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Copies in 4 KB chunks until Read returns 0. The final write of 0 bytes changes nothing, and
    ''' the destination is then flushed.
    ''' </summary>
    Friend Sub StreamCopy(dest As IO.Stream, src As IO.Stream)
        Dim buffer(4095) As Byte
        Dim count = 1
        While count > 0
            count = src.Read(buffer, 0, buffer.Length)
            dest.Write(buffer, 0, count)
        End While
        dest.Flush()
    End Sub

    ''' <summary>
    ''' Reads the release file: its first line is the version and everything after the first CRLF is
    ''' the download URL. If the file has no CRLF, IndexOf gives -1, Substring raises, and the
    ''' exception reaches the caller.
    ''' </summary>
    Public Function ReadLatestVersion(sDataDir As String) As LatestVersion

        Dim versionPath As String = Path.Combine(sDataDir, "LATESTRELEASE\latestversion.txt")

        Dim sContent As String

        Dim oLatestVersion = New LatestVersion()

        If File.Exists(versionPath) Then
            sContent = getfile(Path.Combine(versionPath))
            oLatestVersion.Version = sContent.Substring(0, sContent.IndexOf(vbCrLf))
            oLatestVersion.DownloadURL = sContent.Substring(sContent.IndexOf(vbCrLf) + vbCrLf.Length)
        End If

        Return oLatestVersion
    End Function

    Public Function IsVersionNewer(Version1 As String, Version2 As String) As Boolean

        ' Removes the dots and compares the results as integers. The result is True when Version2
        ' is larger, for example "1.2.3" (123) against "1.3.0" (130). A part that is not numeric
        ' makes CInt raise.
        If CInt(Version1.Replace(".", "")) < CInt(Version2.Replace(".", "")) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function CheckValidIPAddress(sIP As String) As Boolean

        ' Accepts four dot-separated parts of 0..255 each, with up to three digits, so leading
        ' zeros such as "010" also match. Anchoring at both ends rejects extra text.
        Dim validIPAddressRegex As New Regex("^(([01]?\d\d?|2[0-4]\d|25[0-5])\.){3}([01]?\d\d?|25[0-5]|2[0-4]\d)$")

        If validIPAddressRegex.IsMatch(sIP) Then
            Return True
        Else
            Return False
        End If

    End Function

    Public Function MakeAbsoluteURLForceHttpsIfUnspecified(URL As String) As String
        Dim oUri As Uri
        If URL.StartsWith("http://") OrElse URL.StartsWith("https://") Then
            oUri = New Uri(URL)
        ElseIf URL.Contains(":80") Then
            oUri = New Uri("http://" + URL)
        Else
            oUri = New Uri("https://" + URL)
        End If
        Return oUri.ToString()
    End Function

    Public Function GetURLFromURLandPort(URL As String) As String

        Dim oUri As New Uri(MakeAbsoluteURLForceHttpsIfUnspecified(URL))

        Dim builder As UriBuilder = New UriBuilder(oUri)

        builder.Port = -1   'We dont need the port for the URL

        Return builder.Uri.AbsoluteUri.ToString

    End Function

    Public Function GetHostFromURLandPort(URL As String) As String

        Dim oUri As New Uri(MakeAbsoluteURLForceHttpsIfUnspecified(URL))

        Dim builder As UriBuilder = New UriBuilder(oUri)

        Return builder.Host

    End Function


    Public Function GetPortFromURL(URL As String) As Integer

        Dim oUri As New Uri(MakeAbsoluteURLForceHttpsIfUnspecified(URL))

        ' When no port is given, Uri reports the scheme's default, so "host" yields 443 because
        ' https is added.
        Return oUri.Port

    End Function

    Public Function MakeFormattedURLFromURLandPort(URL As String, port As Integer) As String

        Dim builder As UriBuilder = New UriBuilder(MakeAbsoluteURLForceHttpsIfUnspecified(URL))

        builder.Port = port

        ' AbsoluteUri leaves out a port that equals the scheme's default, so https with 443 gives
        ' no ":443".
        Return builder.Uri.AbsoluteUri.ToString

    End Function


    Public Function GetHostFromAbsoluteURL(URL As String) As String

        ' Unlike the other URL helpers, the text goes straight to UriBuilder, which assumes http
        ' when no scheme is present.
        Dim builder As UriBuilder = New UriBuilder(URL)

        Return builder.Host
    End Function

    Public Function SafeHTMLReplace(html As String, key As String, value As String) As String

        ' Every occurrence of key is replaced by the HTML-encoded value, so the inserted text
        ' cannot add markup to the page.
        Return Replace(html, key, webdisplay(value))

    End Function

End Class
