Option Explicit On
Option Strict Off

Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.IO.File
Imports System.Text.RegularExpressions

''' <summary>
''' All settings and the password list are Shared, so every instance writes to the same destination.
''' </summary>
Public Class mydebug
    ' DEBUG SETTINGS
    Public Shared bDebug As Boolean
    Public Shared bDebugConsole As Boolean = False
    Public Shared bDebugSynclock As Boolean = False
    Public Shared bProcessId As Boolean = True

    Public Shared fDebugFunction As DebugFunctionDelegate = Nothing
    Public Delegate Sub DebugFunctionDelegate(ByVal s As String)

    Public Shared sDebugPrefix As String
    Private Shared _sDebugFile As String
    Private Shared oDebugLock As New Object

    ' PWDs shared across threads. tryadd automatically ignores exisitng elements. the value is ignored.
    Private Shared Password_list As New Concurrent.ConcurrentDictionary(Of String, String)

    ' Random key created once per process for the password hash in debug output.
    Private Shared HashKey As Byte() = New System.Security.Cryptography.HMACSHA256().Key

    Private Shared sFile As String = ""

    Public Shared Property sDebugFile() As String
        Get
            Return _sDebugFile
        End Get
        Set(ByVal s As String)
            ' simply set the debugfile
            _sDebugFile = s
            ' For "-", sFile stays empty and output goes to the console. Any other name is placed
            ' under c:\DEBUG\, which must already exist, since write errors are swallowed.
            sFile = ""
            If Not _sDebugFile = "-" Then
                sFile = "c:\DEBUG\" + sDebugFile
            End If
        End Set
    End Property

    'Mode for writing to a debug file
    Enum sMode
        ''' <summary>
        ''' message takes these as the strings "o", "c" and "a".
        ''' </summary>
        o   'New debug file
        c   ' close file(end marker)
        a   ' Append to existing debug file or create if new
    End Enum

    ' Append a message to the debug output
    Public Sub message(ByVal sMessage As String)
        Dim s As String

        s = "a"
        message(s, sMessage)
    End Sub


    ''' <summary>
    ''' Both parameters are ByRef, so the password scrubbing and hash suffix in message2 are written
    ''' back into the caller's own variable. The one-argument overload and message_ex pass locals,
    ''' so their callers are unaffected.
    ''' </summary>
    Public Sub message(ByRef sMode As String, ByRef sMessage As String, Optional ByVal sPassword As String = "")
        ' Without the lock, two threads appending at once can collide on the file. The exception
        ' is swallowed and that line is dropped.
        If (bDebugSynclock) Then
            SyncLock (oDebugLock)
                message2(sMode, sMessage, sPassword)
            End SyncLock
        Else
            message2(sMode, sMessage, sPassword)
        End If
    End Sub

    Private Sub message2(ByRef sMode As String, ByRef sMessage As String, Optional ByVal sPassword As String = "")
        Dim bDebugShowPasswords As Boolean = False
        ' When a callback is set, bDebug, sMode and the file are all bypassed, and every message
        ' reaches the callback.
        If Not Nothing Is fDebugFunction Then
        ElseIf Not sDebugFile = "-" Then
            If Not bDebug Then Exit Sub
            If sMode = "o" Then
                Try
                    File.AppendAllText(sFile, vbCrLf & " ################# Debug Started " & System.DateTime.Today & " " & System.DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss") & " ###################" & vbCrLf)
                Catch ex As Exception
                End Try
            End If
            If sMode = "c" Then
                Try
                    File.AppendAllText(sFile, " ############### Debug Finished " & System.DateTime.Today & " " & System.DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss") & " ##################" & vbCrLf & vbCrLf)
                Catch ex As Exception
                End Try
            End If
            ' In file mode only "a" goes on to write the message. "o" and "c" write just their
            ' marker, and any other mode writes nothing.
            If sMode = "a" Then
                If Not System.IO.File.Exists(sFile) Then
                    Try
                        System.IO.File.AppendAllText(sFile, vbCrLf & " ################# Debug Started " & System.DateTime.Today & " " & System.DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss") & " ###################" & vbCrLf)
                    Catch ex As Exception
                    End Try
                Else
                    ' if debug file exists and is more than 5meg,  rename the file
                    Try
                        Dim myfile As New IO.FileInfo(sFile)
                        ' The limit is 5,000,000 bytes. The old file is renamed to sFile & "_" &
                        ' day_month_year_hour_minute, with hour and minute unpadded. If that name
                        ' already exists, MoveTo throws, the error is swallowed, and writing
                        ' continues to the current file.
                        If myfile.Length > 5000000 Then
                            Dim d As String
                            d = DateTime.Now.Day & "_" & DateTime.Now.ToString("MMM") & "_" & DateTime.Now.Year & "_" & DateTime.Now.Hour & "_" & DateTime.Now.Minute
                            Dim newfile As String
                            newfile = sFile & "_" & d
                            ' The message below then creates a fresh file without a "Debug
                            ' Started" marker.
                            myfile.MoveTo(newfile)
                        End If
                    Catch ex As Exception

                    End Try
                End If
            Else
                Exit Sub
            End If


        End If

        ' HIDE KNOWN PASSWORDS
        Try
            ' Keys is a snapshot, so passwords added concurrently do not break the loop. An
            ' exception from any Replace ends the loop for the remaining keys.
            For Each item As String In Password_list.Keys
                sMessage = sMessage.Replace(item, "(PASSWORD REMOVED)")
            Next
        Catch ex As Exception
        End Try
        ' POSSIBLY REPLACE PASSWORD WITH HASHED PASSWORD BEFORE WRITING TO DEBUG FILE
        ' IN SOME CASES PASSWORD MUST BE READ BACK AND ACTUALLY USED TO LOGIN.
        If Not sPassword = "" Then
            If bDebugShowPasswords Then
                sMessage &= sPassword
            Else
                Try
                    ' The per-process key makes the same password always produce the same hash
                    ' within a run, so occurrences can be matched across lines.
                    Dim Sha256Hasher As New System.Security.Cryptography.HMACSHA256(HashKey)
                    Dim Salt As String = "NaCl"
                    Dim bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(sPassword & Salt)
                    bytes = Sha256Hasher.ComputeHash(bytes)
                    Dim sHash As String = BitConverter.ToString(bytes).Replace("-", "")
                    ' For an 8-character password this appends "(Password of Length 8 Removed.
                    ' Password Hash: " plus 64 uppercase hex digits (32 SHA-256 bytes) and ")".
                    sMessage &= "(Password of Length " & sPassword.Length & " Removed. Password Hash: " & sHash & ")"
                Catch ex As Exception
                End Try
            End If
        End If

        ' MESSAGE FUNCTION CAN BE REPLACED USING EITHER
        ' fDebugFunction OR sDebugFile = "-"
        Try
            Dim utf8 As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
            ' DEFAULT DEBUG PREFIX = "" 
            If sDebugPrefix Is Nothing Then sDebugPrefix = ""

            Dim sw As StreamWriter

            ' include process id in debug to distinguish load-balanced servers
            Dim sProcessId As String = ""
            If bProcessId Then
                ' d3 pads to at least three digits and never truncates, e.g. process 42 and thread
                ' 7 give "042:007".
                sProcessId = String.Format("{0:d3}:", Process.GetCurrentProcess.Id)
            End If
            ' include thread id in debug to allow identification of calling thread
            sProcessId &= String.Format("{0:d3}", Threading.Thread.CurrentThread.ManagedThreadId)

            'Format the log line
            ' Use .Net datetime methods to format time with millisecond precision
            Dim sElapsed As String ' as string
            sElapsed = DateTime.Now.TimeOfDay.ToString("hh\:mm\:ss")

            ' Format log line
            Dim sM As String
            ' This gives e.g. "09:05:03:045 [042:007]prefixtext" followed by CRLF.
            sM = String.Format("{0}:{1:d3} [{2}]{3}{4}{5}", sElapsed, DateTime.Now.Millisecond, sProcessId, sDebugPrefix, sMessage, vbCrLf)

            If Not Nothing Is fDebugFunction Then
                ' if debug function is set, then the whole filesystem interface is ignored.
                ' the stream writer is replaced with a memorystream. This is ignored by the custom write function.
                ' for debugging to file/console: set bdebug = false, fdebugfunction = log
                ' for session-based logging: set bdebug = true, fdebugfunction = log
                ' So normally this would happen AFTER sessionstate has been set to enable logging. 
                ' This allows hybrid console + debug file function (maybe too complicated?)
                sw = New StreamWriter(New MemoryStream)
            ElseIf sDebugFile = "-" Then
                sw = New StreamWriter(Console.OpenStandardOutput)
            Else
                ' The file is opened and closed on every message, so no handle is held between
                ' calls and the rollover rename can move it.
                sw = New StreamWriter(sFile, True, utf8)
            End If
            sw.Write(sM)
            sw.Close()
            If Not Nothing Is fDebugFunction Then
                fDebugFunction(sM)
            End If

            If bDebugConsole Then Console.Write(sM)


        Catch ex As Exception
        End Try

    End Sub


    ' Log an exception with the level of recursion
    Public Sub message_ex(ByVal sMode As String, ByVal sMessage As String, ByVal ex As Exception)
        Dim sSpaces As String = ""
        ' Each nesting level is one line. The second gets " -> ", the third " ->  -> ", and so on.
        While Not (ex Is Nothing)
            Dim sMessage_ex As String = sMessage & sSpaces & "(" & ex.GetType.ToString & ") " & ex.Message.TrimEnd
            message(sMode, sMessage_ex)
            sSpaces &= " -> "
            ex = ex.InnerException
        End While
    End Sub

    ' If debugging is turned on, this function adds known passwords to the password_list to be removed from debug file
    Friend Sub get_password_list()
        Try
            Try
                Dim aes As New localadmin.aes
                ' Clearing bDebug also drops file messages from other threads until it is set
                ' again below.
                If Not env.bDebugShowPasswords AndAlso bDebug Then
                    ' avoid debugging the decryption of tehse password
                    bDebug = False

                    ' PASSWORDS NOT DETERMINED AT RUNTIME AND IMPLIED PASSWORD REPLACEMENT IS INACCURATE
                    ' LdapAdminPassword SHOULD NOT EXIST BUT COULD STILL USE AN OLD BUILD
                    password_list_add("<PASSWORD_1>")
                    password_list_add("<PASSWORD_2>")

                    Dim pass As String = ""
                    Dim decpass As String = ""

                    ' EXTRACT ALL LDAP PASSWORDS FROM CONFIG FILE
                    Try
                        Dim lines() As String = Split(env.sConfigs, vbCrLf)
                        Dim line As String
                        For Each line In lines
                            ' This matches lines starting with optional digits, e.g.
                            ' "2LdapAdminPassword=...". Mid keeps everything after the first "=",
                            ' including any further "=".
                            If Regex.IsMatch(line, "^\d*LdapAdminPassword=") Then
                                pass = Mid(line, InStr(line, "=") + 1)
                                If Not pass = "" Then
                                    decpass = aes.DecryptStrStr(pass, env.sKey, True)
                                    password_list_add(decpass)
                                End If
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                    ' EXTRACT SMTP PASSWORD FROM CONFIG FILE
                    Try
                        If Not env.sMailPasswordEnc = "" Then
                            decpass = aes.DecryptStrStr(env.sMailPasswordEnc, env.sKey, True)
                            password_list_add(decpass)
                        End If
                    Catch ex As Exception
                    End Try
                    ' EXTRACT SOPHOS PASSWORD FROM CONFIG FILE
                    Try
                        If Not env.sSophosAdminPassword = "" Then
                            decpass = aes.DecryptStrStr(env.sSophosAdminPassword, env.sKey, True)
                            password_list_add(decpass)
                        End If
                    Catch ex As Exception
                    End Try
                    ' EXTRACT SMS PASSWORDS FROM REGISTRY
                    Try
                        Using oParent As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\WebSMS Gateway", False)
                        If oParent IsNot Nothing Then
                            Dim sSMSPassword As String
                            Dim sSMSProxyPassword As String
                            ' Get values of two passwords from registry
                            sSMSPassword = oParent.GetValue("GatewayPassword", "")
                            If Not sSMSPassword = "" Then
                                decpass = aes.DecryptStrStr(sSMSPassword, env.sKey, True)
                                password_list_add(decpass)
                            End If
                            sSMSProxyPassword = oParent.GetValue("ProxyPassword", "")
                            If Not sSMSProxyPassword = "" Then
                                decpass = aes.DecryptStrStr(sSMSProxyPassword, env.sKey, True)
                                password_list_add(decpass)
                            End If
                        End If
                        End Using
                    Catch ex As Exception
                    End Try
                    ' This is only reached when bDebug was True at the check above, so it restores
                    ' the earlier value.
                    bDebug = True
                End If
            Catch ex As Exception
            End Try
        Finally
        End Try
    End Sub

    Friend Shared Sub password_list_add(ByVal value As String)
        If value <> "" Then Password_list.TryAdd(value, "")
    End Sub
End Class
