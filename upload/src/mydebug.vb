' Writes timestamped debug lines to a log file under c:\DEBUG, to standard output, or to a
' caller-supplied delegate, chosen by sDebugFile and fDebugFunction. Every public entry point ends
' in message2. For file output it handles session banners and size-based rotation. It then
' replaces registered secrets, stamps the line with time, process and thread, and writes it. All
' fields are Shared, so every instance feeds the same log, and sDebugFile must be assigned before
' file logging because its setter derives the path; get_password_list fills the secret set so
' later messages have those values replaced.
Imports System.IO

Public Class mydebug

    Public Shared bDebug As Boolean
    Public Shared sDebugPrefix As String
    Public Shared bDebugConsole As Boolean = False
    Public Shared bDebugSynclock As Boolean = False
    Public Shared bProcessId As Boolean = True
    Private Shared oDebugLock As New Object

    Private Shared _sDebugFile As String
    Public Shared Property sDebugFile() As String
        Get
            Return _sDebugFile
        End Get
        Set(ByVal Value As String)
            _sDebugFile = Value
            ' Assigning "-" leaves sFile empty and sends output to standard output; any other name
            ' becomes a file in c:\DEBUG, e.g. "app.log" gives c:\DEBUG\app.log.
            sFile = ""
            If _sDebugFile <> "-" Then
                sFile = "c:\DEBUG\" + sDebugFile
            End If
        End Set
    End Property

    Private Shared sFile As String = ""
    Enum sMode
        Open
        Close
        Append
    End Enum

    Public Delegate Sub DebugFunctionDelegate(ByVal s As String)

    ''' <summary>
    ''' When set, each finished line is handed to this delegate instead of being written to a file
    ''' or standard output, and bDebug no longer suppresses output.
    ''' </summary>
    Public Shared fDebugFunction As DebugFunctionDelegate = Nothing

    Public Sub message(ByVal sMessage As String)
        ' The short form always logs in append mode "a".
        message("a", sMessage)
    End Sub

    Private Shared Password_list As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
    ' Random key created once per process for the password hash in debug output.
    Private Shared ReadOnly HashKey As Byte() = New System.Security.Cryptography.HMACSHA256().Key
    Public Sub message(ByRef sMode As String, ByRef sMessage As String, Optional ByVal sPassword As String = "")

        ' With bDebugSynclock on, all callers are serialized on one shared lock, so rotation and
        ' writes from different threads cannot overlap.
        If bDebugSynclock Then
            SyncLock oDebugLock
                message2(sMode, sMessage, sPassword)
            End SyncLock
        Else
            message2(sMode, sMessage, sPassword)
        End If

    End Sub

    Private Sub message2(ByRef sMode As String, ByRef sMessage As String, Optional ByVal sPassword As String = "")
        Dim bNoPassword As Boolean = False

        ' Mode handling and the bDebug check apply only to file output; with a delegate or "-"
        ' every call falls through and is written, whatever its mode.
        If fDebugFunction Is Nothing AndAlso sDebugFile <> "-" Then

            If Not bDebug Then Exit Sub

            If sMode = "o" Then
                Try
                    File.AppendAllText(sFile, vbCr & vbLf & " ################# Debug Started " & Date.Today & " " & Date.Now.TimeOfDay.ToString("hh\:mm\:ss") & " ###################" & vbCr & vbLf)
                Catch ex As Exception
                End Try
            End If
            If sMode = "c" Then
                Try
                    File.AppendAllText(sFile, " ############### Debug Finished " & Date.Today & " " & Date.Now.TimeOfDay.ToString("hh\:mm\:ss") & " ##################" & vbCr & vbLf & vbCr & vbLf)
                Catch ex As Exception
                End Try
            End If
            ' "o" and "c" only write their banner; a line is written only in mode "a" or any other
            ' mode when not logging to a file.
            If sMode <> "a" Then Exit Sub

            ' A missing file gets a start banner first, so a fresh log always opens with a header.
            If Not File.Exists(sFile) Then
                Try
                    File.AppendAllText(sFile, vbCr & vbLf & " ################# Debug Started " & Date.Today & " " & Date.Now.TimeOfDay.ToString("hh\:mm\:ss") & " ###################" & vbCr & vbLf)
                Catch ex As Exception
                End Try
            Else

                Try
                    Dim logfile As New FileInfo(sFile)
                    ' Above 5,000,000 bytes the file is renamed with a suffix of day, month
                    ' abbreviation, year, hour and minute, and this call's line then starts a new
                    ' file at the original path.
                    If logfile.Length > 5 * 1000 * 1000 Then

                        Dim sSuffix = Date.Now.Day & "_" & Date.Now.ToString("MMM") & "_" & Date.Now.Year & "_" & Date.Now.Hour & "_" & Date.Now.Minute
                        Dim sNewFile As String = sFile & "_" & sSuffix

                        logfile.MoveTo(sNewFile)
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        'remove previously known passwords
        Try
            ' Runs for every destination, so a registered secret is replaced even in delegate or
            ' console output.
            For Each pwd In Password_list.Keys
                sMessage = sMessage.Replace(pwd, "(PASSWORD REMOVED)")
            Next
        Catch ex As Exception

        End Try

        If sPassword <> "" Then
            If bNoPassword = True Then
                sMessage += sPassword
            Else
                Try

                    ' The HMAC key is random per process, so equal passwords give equal hashes
                    ' only within one run; the 32-byte result becomes 64 hex digits once the
                    ' dashes are stripped.
                    Dim Sha As New System.Security.Cryptography.HMACSHA256(HashKey)
                    Dim salt As String = "NaCl" 'Salt is hardcoded for simplicity, but could be different for each user
                    Dim EncodedPwdData As Byte() = System.Text.Encoding.UTF8.GetBytes(sPassword + salt)
                    EncodedPwdData = Sha.ComputeHash(EncodedPwdData)
                    Dim sPasswordHash As String = System.BitConverter.ToString(EncodedPwdData).Replace("-", "")

                    sMessage += "(Password of Length " & sPassword.Length & " Removed. Password Hash: " & sPasswordHash & ")"
                Catch ex As Exception
                End Try
            End If
        End If

        Try

            Dim encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")  'allow unicode characters
            Dim OutputFile As StreamWriter

            If sDebugPrefix Is Nothing Then
                sDebugPrefix = ""
            End If
            Dim processthread As String = ""

            If bProcessId Then
                ' d3 pads to at least three digits, so process 42 on thread 7 gives "[042:007]",
                ' and the line reads like "14:05:09:083 [042:007]" followed by prefix and message.
                processthread = $"{System.Diagnostics.Process.GetCurrentProcess().Id:d3}:"
            End If
            processthread += $"{System.Threading.Thread.CurrentThread.ManagedThreadId:d3}"
            Dim prefix As String = System.DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss")

            Dim sMessageFinal As String = $"{prefix}:{ System.DateTime.Now.Millisecond:d3} [{processthread}]{sDebugPrefix}{sMessage}" & vbCrLf

            If fDebugFunction IsNot Nothing Then
                ' The memory stream only absorbs the write and is then discarded; the delegate
                ' receives the text itself.
                OutputFile = New StreamWriter(New MemoryStream)
            Else
                If sDebugFile = "-" Then
                    OutputFile = New StreamWriter(Console.OpenStandardOutput())
                Else
                    OutputFile = New StreamWriter(sFile, True, encoding)
                End If
            End If

            OutputFile.Write(sMessageFinal)
            ' Closing after each line releases the file between calls, so rotation can rename it
            ' without an open handle.
            OutputFile.Close()
            If fDebugFunction IsNot Nothing Then
                fDebugFunction.Invoke(sMessageFinal)
            End If

            If bDebugConsole Then
                Console.Write(sMessageFinal)
            End If

        Catch ex As Exception


        End Try
    End Sub

    Public Sub message_ex(ByVal sMode As String, ByVal sMessage As String, ByVal ex As Exception)
        Dim prefix As String = ""

        ' Logs one line per exception in the InnerException chain, each level adding " -> ", e.g.
        ' the second line reads "msg -> (type) inner text".
        While ex IsNot Nothing
            Dim message As String = sMessage + prefix
            message += "(" + ex.GetType.ToString + ") " + ex.Message.TrimEnd
            Me.message(sMode, message)
            prefix += " -> "
            ex = ex.InnerException
        End While

    End Sub

    Friend Sub get_password_list()
        Try

            Dim myaes As New AesCrypto

            ' Collects secrets only when debugging is on and showing passwords is not requested.
            If Not AppEnvironment.bDebugShowPasswords AndAlso bDebug Then 'dont want to remove passwords anyway becuse we are going to turn off debug

                ' In file mode, message calls made while bDebug is cleared write nothing, so no
                ' line is written before the secrets are registered.
                bDebug = False
                password_list_add("<REDACTED_PASSWORD_1>")
                password_list_add("<REDACTED_PASSWORD_2>")

                Dim sEncryptedAp As String = ""
                Try
                    Dim sLine As String
                    For Each sLine In Split(AppEnvironment.sConfigs, vbCrLf)
                        ' Matches keys with optional leading digits; the value is everything after
                        ' the first "=", e.g. "2LdapAdminPassword=abc" yields "abc", which is
                        ' decrypted before being added.
                        If System.Text.RegularExpressions.Regex.IsMatch(sLine, "^\d*LdapAdminPassword=") Then
                            sEncryptedAp = Mid(sLine, InStr(sLine, "=") + 1)
                            If sEncryptedAp <> "" Then
                                password_list_add(myaes.DecryptStrStr(sEncryptedAp, AppEnvironment.sKey, True))
                            End If
                        End If
                    Next
                Catch ex As Exception
                End Try

                Try
                    If AppEnvironment.sMailPasswordEnc <> "" Then
                        password_list_add(myaes.DecryptStrStr(AppEnvironment.sMailPasswordEnc, AppEnvironment.sKey, True))
                    End If
                Catch ex As Exception

                End Try

                Try
                    If AppEnvironment.sSophosAdminPassword <> "" Then
                        password_list_add(myaes.DecryptStrStr(AppEnvironment.sSophosAdminPassword, AppEnvironment.sKey, True))
                    End If
                Catch ex As Exception

                End Try

                Try
                    ' The key is opened read-only; both stored values are decrypted and
                    ' registered, and a missing key is skipped.
                    Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\WebSMS Gateway", False)

                    If key IsNot Nothing Then
                        Dim sPassword As String = CStr(key.GetValue("GatewayPassword", ""))
                        If sPassword <> "" Then
                            password_list_add(myaes.DecryptStrStr(sPassword, AppEnvironment.sKey, True))
                        End If

                        sPassword = CStr(key.GetValue("ProxyPassword", ""))
                        If sPassword <> "" Then
                            password_list_add(myaes.DecryptStrStr(sPassword, AppEnvironment.sKey, True))
                        End If
                        key.Close()
                    End If
                Catch ex As Exception

                End Try

                ' Debugging is switched back on once every source has been tried, since each block
                ' traps its own errors.
                bDebug = True

            End If

        Catch ex As Exception

        End Try
    End Sub

    Friend Shared Sub password_list_add(value As String)
        ' TryAdd skips duplicates, and an empty value is left out, as Replace cannot look for
        ' it. The dictionary serves only as a thread-safe set of keys.
        If value <> "" Then Password_list.TryAdd(value, "")
    End Sub

End Class
