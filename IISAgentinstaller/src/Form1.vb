Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports LorviLin.IISAgent  'for admin

''' <summary>
''' The form works as the agent's configuration console. Form1_Load reads seiis.ini into the
''' controls and records the current install state. The change handlers then set dirty flags, and
''' each Update button acts only on its flagged page. It writes keys back through inifile and
''' installs or removes IIS, Remote Desktop and ADFS pieces by running external tools. Every method
''' that uses On Error GoTo logs a failure and resumes at the next statement, so one failed step
''' never stops the steps after it.
''' </summary>
Friend Class Form1
    Inherits System.Windows.Forms.Form

    Dim mydebug As New lorvilin.mydebug
    ''' <summary>
    ''' Every update call writes to whatever file sInifile names. Form1_Load sets it to the
    ''' seiis.ini path before its first update, so the button handlers depend on Load having run.
    ''' </summary>
    Dim inifile As New lorvilin.inifile

    ''' <summary>
    ''' aes128 and sLorviLinKey encrypt SharedSecret1/2 and the seiis.db key, and decrypt the
    ''' secrets on load. aes256 and sLorviLinKey256 are used only for the SharedSecret256_1/2 copies
    ''' written by Command4.
    ''' </summary>
    Dim aes128 As New AesCipher(False, "UTF-8")
    Dim aes256 As New AesCipher(True, "UTF-8")
    ''' <summary>
    ''' One admin object is shared by every handler. Its sSiteName, sVirtualDir and sLogoffURL keep
    ''' their last values between calls, so each caller sets the ones it needs right before
    ''' enablesite, protect, unprotect, disablesite or addlogoffURL.
    ''' </summary>
    Dim iisadmin As New admin
    Dim bConfigUploaded As Boolean
    Dim bCheckedhttps As Boolean
    ''' <summary>
    ''' Set from Is64bit in Form1_Load. It only chooses which ISAPI filter dll path is written to
    ''' isapiFilterPath.
    ''' </summary>
    Dim bIs64bit As Boolean
    ''' <summary>
    ''' True only when /install was passed and no seiis.ini.old was found, meaning a fresh install.
    ''' It gates the one-time dll swap and template folder moves in Form1_Load, and stays False on
    ''' an upgrade or a plain start.
    ''' </summary>
    Dim bInstall As Boolean
    Dim sLorviLinKey As String
    ''' <summary>
    ''' Holds the hex form of sLorviLinKey, cut to its first 64 hex digits. See StrToHex for how
    ''' each character becomes digits.
    ''' </summary>
    Dim sLorviLinKey256 As String
    ''' <summary>
    ''' Set from webauthPath with "WEB\webauth.exe" removed, so it keeps a trailing backslash. Every
    ''' path built from it, such as sInstallDir &amp; "INSTALL\...", relies on that backslash. It
    ''' stays empty when seiis.ini has no webauthPath.
    ''' </summary>
    Dim sInstallDir As String = ""
    ''' <summary>
    ''' Holds the selected dropdown entry until ButtonRDUpdate reduces it to the thumbprint part
    ''' before the first space.
    ''' </summary>
    Dim sCert As String = ""
    'IIS Agent changes
    Dim bStartup As Boolean = True
    ''' <summary>
    ''' Set when the RD Web module is installed or removed, or when RD Web tracing changes.
    ''' ButtonRDUpdate restarts IIS once at its end when this is set, then clears it.
    ''' </summary>
    Dim bIISReset As Boolean
    ''' <summary>
    ''' Set by the gateway protect and trace boxes once startup is over. It selects the Remote
    ''' Desktop Gateway plug-in section of ButtonRDUpdate, which clears it.
    ''' </summary>
    Dim bRDGatewayChanged As Boolean
    ''' <summary>
    ''' Set by the RD Web protect, trace and signing boxes and by the site, application and domain
    ''' text boxes. It selects the RD Web module and signing section of ButtonRDUpdate.
    ''' </summary>
    Dim bRDWebChanged As Boolean
    ''' <summary>
    ''' Set by CheckBoxADFSInstall after startup. It makes ButtonADFSUpdate register or unregister
    ''' the ADFS provider.
    ''' </summary>
    Dim bADFSChanged As Boolean
    ''' <summary>
    ''' Shared by two pages. The ADFS PIN, trace and string controls set it, and so does the IIS
    ''' trace box. ButtonADFSUpdate and ButonIISUpdate each act on it and each clear it, so pressing
    ''' either button after an edit on the other page writes that button's own keys and drops the
    ''' flag.
    ''' </summary>
    Dim biniChanged As Boolean
    ''' <summary>
    ''' Set by CheckBoxIISInstall after startup. It makes ButonIISUpdate run setupiis or
    ''' uninstalliis.
    ''' </summary>
    Dim bIISChanged As Boolean

    ''' <summary>
    ''' Assigned in Form1_Load. uninstalliis and setupiis read it to choose their Windows branch, so
    ''' they must not run before Load has set it.
    ''' </summary>
    Dim osInfo As System.OperatingSystem
    Dim sWebauthpath As String = ""
    Dim sIIS7AdminPath As String

    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As Integer, ByVal lpProcName As String) As Integer
    Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
    Private Declare Function GetCurrentProcess Lib "kernel32" () As Integer
    Private Declare Function IsWow64Process Lib "kernel32" (ByVal hProc As Integer, ByRef bWow64Process As Boolean) As Integer


    ''' <summary>
    ''' Returns sKey followed by a suffix that depends on no input. The same sKey therefore always
    ''' yields the same key text, which Form1_Load relies on to decrypt values stored on earlier
    ''' runs. sKey is declared ByRef but is not changed.
    ''' </summary>
    Private Function obfuscate(ByRef sKey As String) As String



        On Error GoTo Err_Handler
        Dim myID As String = "[" + Threading.Thread.CurrentThread.ManagedThreadId.ToString() + "]"
        Dim mydebug As New lorvilin.mydebug

        Dim str As String = ""
        Dim ix As Integer
        Dim w, y As Integer
        Dim x As Double
        Dim z As String
        Dim outstring As String

        ix = 8
        x = 51 ^ ix
        w = x - 45767944570396.0#
        ix = 50
        x = ix ^ 9
        y = x - 1953124999999992.0#
        ' w and y are turned into decimal text and joined with the fixed letter groups. This
        ' string is the suffix that reaches the return value.
        str = str + w.ToString + "dQKGDy" + y.ToString + "anP2cp"

        str = str + "qgcanx"
        z = "Gqj47hg"
        z = z + "£q568rPs47d"
        x = ix ^ 2
        Dim alpha1 = "egv6j98sxsq356hbw67jke"
        alpha1 = alpha1 + "3$c&)12Za|1@gs"

        z = str + alpha1 + z + "4%3fdgnrW!anP2cpbMKw!31SzJr3W,Gqj47hgD)+>DfREqdWaB£dsZ"

        'end of random stuff

        obfuscate = sKey + str


        Exit Function

Err_Handler:

        If Err.Number <> 0 Then
            mydebug.message("a", "Main.obviscate.---------- WARNING ERROR " & Err.Description & Err.Number)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' Reads seiis.ini and handles each line whose name starts with URL. The site number is the
    ''' text between "=" and the first "/". On Windows 5.2 it removes the agent's ISAPI filter from
    ''' that site through ADSI. On major version 6 it disables the site through iisadmin.
    ''' Afterwards, on major version 6 only, it runs the IIS uninstaller and a rewritten uninstall
    ''' batch file.
    ''' </summary>
    Private Sub uninstalliis()

        On Error GoTo Err_Handler
        Dim myID As String = "[" + Threading.Thread.CurrentThread.ManagedThreadId.ToString() + "]"
        Dim webPath As Object
        Dim filter As String
        Dim sFilter As String
        Dim ix As Integer = 1
        Dim sNewFilter As String
        inifile.sInifile = Environ("windir") + "\seiis.ini"
        Dim sIniFilename As String = Environ("windir") + "\seiis.ini"

        Dim buffer As String = getfile(Environ("windir") + "\seiis.ini")
        ' Only CRLF separates lines. A file saved with bare line feeds is read as one line and
        ' yields at most one URL entry.
        Dim readout() As String = Split(buffer, vbCrLf)
        Dim URLS As String

        For Each readline As String In readout
            If Microsoft.VisualBasic.Left(readline, 3) = "URL" Then
                mydebug.message("a", "uninstall.Processing " + readline)
                URLS = Mid(readline, InStr(readline, "=") + 1)
                ' The string converts implicitly to Integer. For example, "URL=3/app" gives URLS
                ' "3/app", then "3", then ix 3. With no "/", InStr returns 0 and Left gets -1 and
                ' raises; the handler logs it and ix keeps its previous value.
                ix = Microsoft.VisualBasic.Left(URLS, InStr(URLS, "/") - 1)
                mydebug.message("a", "uninstall.iWebInstance=" & ix)

                If osInfo.Version.Major = 5 And osInfo.Version.Minor = 2 Then
                    mydebug.message("a", "uninstall.windows 2003 server detected")
                    sFilter = "LorviLin"
                    ' Errors are suppressed only around GetObject. A site without a Filters node
                    ' is logged and skipped with Continue For, and the normal handler is restored
                    ' on both paths.
                    On Error Resume Next
                    webPath = GetObject("IIS://LocalHost/W3SVC/" & ix & "/Filters")
                    If Err.Number = 0 Then
                        On Error GoTo Err_Handler

                        filter = webPath.FilterLoadOrder
                    Else
                        On Error GoTo Err_Handler
                        mydebug.message("a", "uninstall.No filters Installed, skipping")
                        Continue For
                    End If

                    mydebug.message("a", "uninstall.existing load order=" & filter)
                    ' This removes the filter name together with its comma. With load order
                    ' "X,F,Y" and filter F, dropping "F," leaves "X,Y"; with "X,F", dropping ",F"
                    ' leaves "X". When the order holds only F, the length test empties it instead.
                    If InStr(filter, sFilter) <> 0 Then
                        If Len(filter) > Len(sFilter) Then
                            filter = Replace(Replace(filter, sFilter & ",", ""), "," & sFilter, "")
                        Else
                            filter = ""
                        End If
                        ' SetInfo commits the new load order before the IIsFilter object is
                        ' deleted, so the site never lists a filter whose node has gone.
                        webPath.FilterLoadOrder = filter
                        webPath.SetInfo()
                        mydebug.message("a", "uninstall.New load order=" & webPath.FilterLoadOrder)
                        webPath.delete("IIsFilter", sFilter)

                    End If
                Else
                    ' Only major version 6 is handled here. Any other version that is not 5.2
                    ' falls through both branches without touching the site.
                    If osInfo.Version.Major = 6 Then
                        mydebug.message("a", "uninstall.windows 2008 server or higher detected")
                        sNewFilter = iisadmin.getsitename(ix)
                        mydebug.message("a", "uninstall.Disabling  " & sNewFilter)
                        iisadmin.sSiteName = sNewFilter
                        iisadmin.disablesite()

                    End If
                End If
            End If
        Next

        If osInfo.Version.Major = 6 Then
            mydebug.message("a", "uninstall.Running IISSetup.exe /uninstall")
            Dim sXNewInstallDir As String
            ' The replacement is case-sensitive. For example, "C:\Agent\IIS7Admin" becomes
            ' "C:\Agent\INSTALL", but a path spelled with another case is left as it is.
            sXNewInstallDir = Replace(sIIS7AdminPath, "IIS7Admin", "INSTALL", 1, -1, CompareMethod.Binary)

            Dim retval As Long
            ' Wait is True, so the form blocks until the uninstaller exits and only then runs the
            ' batch file.
            retval = Shell(sXNewInstallDir & "\iissetup.exe /uninstall", AppWinStyle.MinimizedFocus, True)
            mydebug.message("a", "uninstall.Shell command returned " & myID)
            ' The batch file is rewritten in place with $INSTALLDIR$ replaced. After the first run
            ' the placeholder is gone, so later runs write the same content back unchanged.
            Dim buffer1 As String = getfile(sInstallDir & "INSTALL\iis7uninstall.bat")
            buffer1 = Replace(buffer1, "$INSTALLDIR$", sInstallDir)
            Dim BATWriter As New StreamWriter(sInstallDir & "INSTALL\iis7uninstall.bat")
            BATWriter.Write(buffer1)
            BATWriter.Close()
            mydebug.message("a", "setupiis.Running IIS7uninstall.bat")
            retval = Shell(sInstallDir & "INSTALL\iis7uninstall.bat", AppWinStyle.Hide, True)
            mydebug.message("a", "setupiis.Shell command returned " & retval)
        End If


        Exit Sub

Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "uninstall.---------- WARNING ERROR " & Err.Description & Err.Number)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Sends an empty request to the given RADIUS server with a 5-second timeout and shows the
    ''' outcome in Text3. A reply starting with "OK" shows Server OK. Any other reply is shown with
    ''' "ERR" replaced by "Error", so "ERR timeout" appears as "Error timeout".
    ''' </summary>
    Private Sub test(ByRef sServer As String, ByRef sSharedSecret As String, ByVal sPort As String)
        On Error GoTo Err_Handler

        Text3.Text = "Testing Server, Please Wait ..."
        ' DoEvents lets the label repaint before the blocking Send call.
        Application.DoEvents()

        Dim sr As New seradius
        ' Copies the shared debug settings so the RADIUS client logs to the same file as this
        ' form.
        sr.bDebug = lorvilin.mydebug.bDebug
        sr.sDebugFile = lorvilin.mydebug.sDebugFile
        sr.sEncoding = "ISO-8859-1"

        sr.sServerAddress = sServer
        ' An empty or non-numeric port field is tested as port 0, which reports an error.
        Dim iPort As Integer
        Integer.TryParse(sPort, iPort)
        sr.iPort = iPort
        sr.sSharedSecret = sSharedSecret
        sr.iTimeout = 5
        Dim sRet As String = sr.Send("", "")
        If Microsoft.VisualBasic.Left(sRet, 2) = "OK" Then
            Text3.Text = "Server OK"
        Else
            sRet = Replace(sRet, "ERR", "Error")
            Text3.Text = sRet

        End If

        Exit Sub


Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "test.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Returns True unconditionally. bIs64bit is therefore True and Form1_Load writes the path of
    ''' the 64-bit filter dll.
    ''' </summary>
    Function Is64bit() As Boolean
        Is64bit = True


    End Function


    ''' <summary>
    ''' Returns the whole file as one string. If the file cannot be opened, the following statements
    ''' fail in turn and the result is Nothing. Split then gives one empty line, which every reader
    ''' loop in this form skips.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        On Error GoTo Err_Handler
        Dim sr As New StreamReader(sFile)
        Dim quotes As String
        mydebug.message("a", "getfile.opening file " & sFile)
        quotes = sr.ReadToEnd()
        sr.Close()

        getfile = quotes

        Exit Function
Err_Handler:

        If Err.Number <> 0 Then
            mydebug.message("a", "getfile.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If


    End Function

    ''' <summary>
    ''' Replaces each character with the hex form of its ANSI code, without zero padding. For
    ''' example, "Az" gives 41 and 7A, so "417A". A character with a code below 16 adds a single
    ''' digit, so the output length can differ from twice the input length.
    ''' </summary>
    Private Function StrToHex(ByVal Data As String) As String

        Dim temp As String

        StrToHex = ""
        While Data.Length > 0
            temp = Hex(Microsoft.VisualBasic.Strings.Asc(Data.Substring(0, 1).ToString))
            Data = Data.Substring(1, Data.Length - 1)
            StrToHex = StrToHex & temp
        End While

    End Function

    ''' <summary>
    ''' The steps run in a fixed order. It lists certificates, derives both keys, reads the command
    ''' line, and on /install imports seiis.ini.old and creates seiis.db. It then reads seiis.ini
    ''' into the controls, derives sInstallDir, moves files by OS and install state, and writes the
    ''' filter path. Finally it probes which components are installed. The keys must exist before
    ''' secrets are decrypted, and webauthPath must be read before any install-relative path is
    ''' built.
    ''' </summary>
    Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        On Error GoTo Err_Handler
        lorvilin.mydebug.bDebug = True
        lorvilin.mydebug.sDebugFile = "ms_server_agent_config.txt"
        ' While this is True, setting Checked or Text below fires the change handlers, and they
        ' test it so that filling controls from the file does not mark any page as changed.
        bStartup = True
        mydebug.message("a", "Form1_Load.Populating certificate dropdown...")
        CertificateDropdown.Items.Clear()

        ' loop through the store and fill the checkbox list
        Dim myStore = New System.Security.Cryptography.X509Certificates.X509Store(Security.Cryptography.X509Certificates.StoreLocation.LocalMachine)
        myStore.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

        For Each c In myStore.Certificates
            mydebug.message("a", "Form1_Load.got cert:  " & c.GetCertHashString() & " " & c.Subject)
            ' Each entry is the hash string, a space, then the subject. RdpSignThumbprint matching
            ' uses the hash as a prefix, and ButtonRDUpdate splits on the first space, which gives
            ' back exactly the hash.
            CertificateDropdown.Items.Add(c.GetCertHashString() & " " & c.Subject)
        Next

        ' Stays disabled unless an RdpSign value read later turns signing on.
        CertificateDropdown.Enabled = False
        myStore.Close()
        bIs64bit = Is64bit()
        sLorviLinKey = "<config-encryption-key>"
        sLorviLinKey = obfuscate(sLorviLinKey)
        sLorviLinKey256 = Me.StrToHex(sLorviLinKey)
        ' Left returns the whole string when it has fewer than 64 characters, so the 256-bit key
        ' text is at most 64 hex digits long.
        sLorviLinKey256 = Microsoft.VisualBasic.Left(sLorviLinKey256, 64)
        Dim iCommandCount As Integer
        Dim sCommandLine As String
        Dim bInstallFlag As Boolean = False


        iCommandCount = 0
        For Each sCommandLine In My.Application.CommandLineArgs
            mydebug.message("a", "Form1.Load.Command Line Argument=" + sCommandLine)
            ' Only the exact, case-sensitive argument "/install" triggers the first-run work. Any
            ' other argument is only logged.
            If sCommandLine = "/install" Then bInstallFlag = True


        Next


        'check if local.ini.old exists

        If bInstallFlag = True Then
            mydebug.message("a", "Form1.################# /install detected doing first time run #########################")

            ' The existence of seiis.ini.old marks an upgrade. Its settings are merged into the
            ' new seiis.ini and bInstall stays False. Without it the run counts as a fresh
            ' install.
            If System.IO.File.Exists(Environ("windir") & "\seiis.ini.old") = True Then
                'clean up registry
                Dim registryKey As Microsoft.Win32.RegistryKey
                Dim subkey As Microsoft.Win32.RegistryKey
                Dim Productsubkey As Microsoft.Win32.RegistryKey
                registryKey = Registry.ClassesRoot.OpenSubKey("Installer\\Products", True)
                If Not (registryKey Is Nothing) Then
                    For Each subkeyName As String In registryKey.GetSubKeyNames()

                        subkey = registryKey.OpenSubKey(subkeyName)
                        If Not (subkey Is Nothing) Then

                            ' A product key without ProductName returns 0, which becomes "0" and
                            ' never matches. Only the first matching product key is deleted,
                            ' because Exit For stops the scan.
                            Dim ProductName As String = subkey.GetValue("ProductName", 0)
                            If ProductName = "LorviLin Microsoft IIS Agent" Then
                                mydebug.message("a", "Form1.Load.Found Product Code " & subkeyName & " deleteing")
                                registryKey.DeleteSubKeyTree(subkeyName)
                                subkey.Close()
                                Exit For
                            End If


                        End If

                        subkey.Close()

                    Next
                    registryKey.Close()
                End If
                ' On an upgrade the one-time dll swap and template moves in the bInstall block
                ' below are skipped.
                bInstall = False
                mydebug.message("a", "Form1.Load.importing setting from local.ini.old")
                Dim sOldBuffer As String = getfile(Environ("windir") & "\seiis.ini.old")
                Dim sOldLine As String = ""
                Dim sOldReadout() As String = Split(sOldBuffer, vbCrLf)
                Dim sOldName, sOldValue As String

                For Each sOldLine In sOldReadout
                    ' This skips comments, section headers, empty lines and lines without "=". The
                    ' name is the text before the first "=" and the value is everything after it,
                    ' so "A=b=c" gives name A and value "b=c".
                    If Microsoft.VisualBasic.Left(sOldLine, 1) <> "#" And Microsoft.VisualBasic.Left(sOldLine, 1) <> "[" And sOldLine <> "" And InStr(sOldLine, "=") <> 0 Then
                        sOldName = Microsoft.VisualBasic.Left(sOldLine, InStr(sOldLine, "=") - 1)
                        sOldValue = Mid(sOldLine, InStr(sOldLine, "=") + 1)
                        ' Version, any name containing _Debug, IIS7AdminPath, webauthPath and
                        ' WebTemplateDir are not carried over, so the new install keeps its own
                        ' values for them.
                        If sOldName = "Version" Then
                            Dim sOldVersion As String = sOldValue
                            mydebug.message("a", "Form1.Load.Old Version=" & sOldVersion)
                            mydebug.message("a", "Form1.Load.Skipping=")
                        Else
                            If InStr(sOldName, "_Debug") > 0 Then
                                mydebug.message("a", "Form1.Load.Skipping debug settings")
                            Else
                                If sOldName = "IIS7AdminPath" Then
                                    mydebug.message("a", "Form1.Load.Skipping IIS7AdminPath settings")
                                Else
                                    If sOldName = "webauthPath" Then
                                        mydebug.message("a", "Form1.Load.Skipping webauthPath settings")
                                    Else
                                        If sOldName = "WebTemplateDir" Then
                                            mydebug.message("a", "Form1.Load.Skipping WebTemplateDir settings")
                                        Else
                                            If sOldName = "URL" Or sOldName = "LogoffURL" Or sOldName = "TrustedClient" Then
                                                'special - updating multiple strings
                                                mydebug.message("a", "Form1.Load.Appending " & sOldLine)
                                                ' URL, LogoffURL and TrustedClient can occur several
                                                ' times. They are appended as raw lines, each
                                                ' preceded by CRLF, so every occurrence in the old
                                                ' file reaches the new one instead of passing
                                                ' through update.
                                                Dim myWriter As New StreamWriter(Environ("windir") & "\seiis.ini", True)
                                                myWriter.Write(vbCrLf & sOldLine)
                                                myWriter.Close()
                                            Else
                                                inifile.sInifile = Environ("windir") + "\seiis.ini"
                                                ' A key with an empty name or value is not imported,
                                                ' so the new file keeps its default for it.
                                                If sOldValue = "" Or sOldName = "" Then

                                                    mydebug.message("a", "Form1.Load.Skipping " & sOldName & " as name or value is not set")
                                                Else
                                                    mydebug.message("a", "Form1.Load.Updating " & sOldName & " with " & sOldValue)
                                                    inifile.update(sOldName, sOldValue)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
                mydebug.message("a", "Form1.Load.----------- Finished reading seiis.ini.old settings --------------------")
                ' The old file is deleted after the merge, so a later /install run counts as a
                ' fresh install rather than importing again.
                System.IO.File.Delete(Environ("windir") & "\seiis.ini.old")
            Else
                bInstall = True

            End If
            ' The key is created only if seiis.db is absent. An existing file, such as one copied
            ' from another host as the gateway message in ButtonRDUpdate asks, is kept.
            If System.IO.File.Exists(Environ("windir") & "\seiis.db") = False Then
                mydebug.message("a", "Form1.creating seiis.db encryption key")
                Dim key(15) As Byte
                Dim ran As RandomNumberGenerator = RandomNumberGenerator.Create()
                ran.GetNonZeroBytes(key)
                ' The 16 random non-zero bytes become 32 hex characters once BitConverter's dashes
                ' are removed; for example, bytes 0A 1B give "0A1B". That text is encrypted with
                ' aes128 under sLorviLinKey before being written.
                Dim ekey As String = BitConverter.ToString(key).Replace("-", "")
                Dim ciphertext As String = aes128.EncryptStrStr(ekey, sLorviLinKey, True)
                Dim keyWriter As New StreamWriter(Environ("windir") & "\seiis.db")
                keyWriter.Write(ciphertext)
                keyWriter.Close()
            End If
            mydebug.message("a", "Form1.################## end of first time run #########################")
        End If
        mydebug.message("a", "Form1.bInstall=" & bInstall)
        inifile.sInifile = Environ("windir") + "\seiis.ini"

        Dim sFile = Environ("windir") & "\seiis.ini"
        Dim buffer As String = getfile(Environ("windir") & "\seiis.ini")
        Dim myline As String = ""
        Dim readout() As String = Split(buffer, vbCrLf)
        Dim name, value As String
        Dim IP As Integer
        Dim Pos As Integer

        For Each myline In readout
            ' Uses the same line filter and first-"=" split as the import loop above.
            If Microsoft.VisualBasic.Left(myline, 1) <> "#" And Microsoft.VisualBasic.Left(myline, 1) <> "[" And myline <> "" And InStr(myline, "=") <> 0 Then
                name = Microsoft.VisualBasic.Left(myline, InStr(myline, "=") - 1)
                value = Mid(myline, InStr(myline, "=") + 1)

                ' Names not listed below are ignored. Each Case Is = is a case-sensitive equality
                ' test.
                Select Case name

                    Case Is = "IIS7AdminPath"
                        sIIS7AdminPath = value

                    Case Is = "Webauth_Debug"
                        ' Only the exact text "True" ticks a box. Any other value leaves the box
                        ' in its designer state, because nothing here unticks it.
                        If value = "True" Then
                            CheckBoxIISTrace.Checked = True
                        End If

                    Case Is = "Paa_Debug"
                        If value = "True" Then
                            CheckBoxRDGatewayTrace.Checked = True
                        End If

                    Case Is = "Rdweb_Debug"
                        If value = "True" Then
                            CheckBoxRDWebTrace.Checked = True
                        End If

                    Case Is = "ADFS_Debug"
                        If value = "True" Then
                            CheckBoxADFSTrace.Checked = True
                        End If

                    Case Is = "ADFSPIN"
                        If value = "True" Then
                            CheckBoxADFSPin.Checked = True
                        End If
                    Case Is = "DefaultDomain"
                        TextBoxDomain.Text = value
                    Case Is = "ADFSString1"
                        TextBoxs1.Text = value
                    Case Is = "ADFSString2"
                        TextBoxs2.Text = value
                    Case Is = "ADFSString3"
                        TextBoxs3.Text = value
                    Case Is = "ADFSString4"
                        TextBoxs4.Text = value
                    Case Is = "RdpIdleTimeout"
                        TextBoxRDIdle.Text = value
                    Case Is = "RdpSessionTimeout"
                        TextBoxRDSession.Text = value
                    Case Is = "webauthPath"
                        sWebauthpath = value
                    Case Is = "SecurityServer1"
                        TextboxServer1.Text = value
                    Case Is = "SecurityServer2"
                        TextboxServer2.Text = value
                    Case Is = "SharedSecret1"
                        ' Secrets are decrypted with the same aes128 object and derived key used
                        ' to write them. An empty value is skipped, so the text box stays empty.
                        If value <> "" Then TextboxSecret1.Text = aes128.DecryptStrStr(value, sLorviLinKey, True)
                    Case Is = "SharedSecret2"
                        If value <> "" Then TextboxSecret2.Text = aes128.DecryptStrStr(value, sLorviLinKey, True)
                    Case Is = "RadiusPort1"
                        TextboxPort1.Text = value
                    Case Is = "RadiusPort2"
                        TextboxPort2.Text = value
                    Case Is = "RdpSign"
                        ' Boolean.Parse accepts True or False in any case. Any other value raises;
                        ' the handler logs it and resumes at the next line, which still copies the
                        ' box state to the dropdown.
                        CheckBoxRDGatewaySign.Checked = Boolean.Parse(value)
                        CertificateDropdown.Enabled = CheckBoxRDGatewaySign.Checked

                    Case Is = "RdpSignThumbprint"
                        For Each item As String In CertificateDropdown.Items
                            ' The stored thumbprint is matched as a prefix of the "hash subject"
                            ' entries, and the first match is selected.
                            If item.StartsWith(value) = True Then
                                CertificateDropdown.SelectedItem = item
                                Exit For
                            End If
                        Next


                End Select
            End If
        Next

        mydebug.message("a", "Form1_Load.Webauthpath=" & sWebauthpath)
        ' The replacement is case-sensitive. For example, "C:\Agent\WEB\webauth.exe" gives
        ' "C:\Agent\".
        sInstallDir = Replace(sWebauthpath, "WEB\webauth.exe", "", 1, -1, CompareMethod.Binary)
        mydebug.message("a", "Form1_Load.InstallDir=" & sInstallDir)

        'get versions
        osInfo = Environment.OSVersion
        mydebug.message("a", "Form1_Load.Windows Major=" & osInfo.Version.Major & " Minor=" & osInfo.Version.Minor & vbCrLf)
        If bInstall = True Then
            'check Windows version 
            If osInfo.Version.Major = 6 And osInfo.Version.Minor < 2 Then

                System.IO.File.Move(sInstallDir & "IIS7ADMIN\IISAgentAPI.dll", sInstallDir & "IIS7ADMIN\IISAgentAPI.dll.orig")
                System.IO.File.Move(sInstallDir & "IIS7ADMIN\LorviLinMMC.dll", sInstallDir & "IIS7ADMIN\LorviLinMMC.dll.orig")
                System.IO.File.Move(sInstallDir & "INSTALL\Windows2008\IISAgentAPI.dll", sInstallDir & "IIS7ADMIN\IISAgentAPI.dll")
                System.IO.File.Move(sInstallDir & "INSTALL\Windows2008\LorviLinMMC.dll", sInstallDir & "IIS7ADMIN\LorviLinMMC.dll")

            End If
            ' If both template folders exist, the current one is set aside as WEBAUTHTEMPLATE_OLD
            ' so that the original copy can take its name next.
            If IO.Directory.Exists(sInstallDir & "WEBAUTHTEMPLATE") = True Then
                If IO.Directory.Exists(sInstallDir & "WEBAUTHTEMPLATEORIG") = True Then
                    mydebug.message("a", "Form1_Load.moving WEBAUTHTEMPLATE to WEBAUTHTEMPLATE_OLD")
                    IO.Directory.Move(sInstallDir & "WEBAUTHTEMPLATE", sInstallDir & "WEBAUTHTEMPLATE_OLD")
                End If
            End If

            If IO.Directory.Exists(sInstallDir & "WEBAUTHTEMPLATEORIG") = True Then
                mydebug.message("a", "Form1_Load.moving WEBAUTHTEMPLATEORIG to WEBAUTHTEMPLATE")
                IO.Directory.Move(sInstallDir & "WEBAUTHTEMPLATEORIG", sInstallDir & "WEBAUTHTEMPLATE")
            End If

        End If

        ' Runs on every start, not just installs. If WEBAUTHTEMPLATE is missing, it is restored
        ' from WEBAUTHTEMPLATEORIG.
        If IO.Directory.Exists(sInstallDir & "WEBAUTHTEMPLATE") = False Then
            If IO.Directory.Exists(sInstallDir & "WEBAUTHTEMPLATEORIG") = True Then
                mydebug.message("a", "Form1_Load.moving WEBAUTHTEMPLATEORIG to WEBAUTHTEMPLATE")
                IO.Directory.Move(sInstallDir & "WEBAUTHTEMPLATEORIG", sInstallDir & "WEBAUTHTEMPLATE")
            End If
        End If


        If bIs64bit = False Then
            mydebug.message("a", "Form1_load.32bit OS detected")
            inifile.update("isapiFilterPath", sInstallDir & "webauthfilter.dll")
        Else
            mydebug.message("a", "Form1_load.64bit OS detected")
            inifile.update("isapiFilterPath", sInstallDir & "webauthfilter64.dll")
        End If


        ' Applies to major version 5 and to exactly 6.1. On those versions the Remote Desktop and
        ' ADFS group boxes and their buttons are disabled and warnings replace the labels. Version
        ' 6.0 is not included.
        If osInfo.Version.Major = 5 Or (osInfo.Version.Major = 6 And osInfo.Version.Minor = 1) Then
            Label9.Text = "For Windows 2008R2 systems please follow Microsoft 2008R2 remote desktop integration guide" & vbCrLf & "located at www.vendor.example/support/integration-guides.shtm"
            Label14.Text = "WARNING ADFS MultiFactor Plugin Is ONLY supported on Windows 2012R2 Or higher." & vbCrLf & "Use IIS authentication to protect this version"
            GroupBox1.Enabled = False
            GroupBox2.Enabled = False
            GroupBox3.Enabled = False
            PictureBox2.Visible = False
            ButtonADFSManager.Enabled = False
            ButtonADFSUpdate.Enabled = False
            ButtonRDUpdate.Enabled = False
        End If

        'now check to see if RDWeb is enabled

        mydebug.message("a", "Form1_load.checking if RDWeb Is enabled by running appcmd list module LorviLinRDWebModule")
        ' APPCMD lists the module only when it is installed. If runcmd fails, it returns nothing,
        ' the name is not found and the box stays unchecked.
        Dim results As String = runcmd(Environ("windir") & "\system32\inetsrv\APPCMD.exe", "list module LorviLinRDWebModule")
        If InStr(results, "LorviLinRDWebModule") > 0 Then
            CheckBoxRDWebProtect.Checked = True
        End If
        ' This assignment fires the gateway change handler, but bStartup is still True, so no flag
        ' is set.
        CheckBoxRDGatewayProtect.Checked = RDGatewayEnabled()

        'work out if we run 2016 or 2012R2 - just check if adfs assembly is version 6.X
        Dim myADFSVersionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(Environ("windir") & "\ADFS\Microsoft.IdentityServer.Web.dll")
        mydebug.message("a", "Form1_Load.ADFS\Microsoft.IdentityServer.Web.dll version=" + myADFSVersionInfo.FileVersion)
        ' A file version starting with 6 chooses the first branch. That branch moves the current
        ' ADFS dll into the 2016 subfolder and moves the 2012 build up in its place. The moves run
        ' on every start that takes this branch; once the files have moved, later moves fail and
        ' are only logged.
        If myADFSVersionInfo.FileVersion.StartsWith("6") = True Then
            PictureBox2.Visible = True
            PictureBox3.Visible = False
            mydebug.message("a", "Form1_load.moving ADFS\LorviLinADFS.dll to ADFS\2016")
            System.IO.File.Move(sInstallDir & "ADFS\LorviLinADFS.dll", sInstallDir & "ADFS\2016\LorviLinADFS.dll")
            mydebug.message("a", "Form1_load.moving ADFS\2012\LorviLinADFS.dll to ADFS")
            System.IO.File.Move(sInstallDir & "ADFS\2012\LorviLinADFS.dll", sInstallDir & "ADFS\LorviLinADFS.dll")
        Else
            PictureBox2.Visible = False
            PictureBox3.Visible = True
        End If

        CheckBoxADFSInstall.Checked = ADFSEnabled()
        CheckBoxIISInstall.Checked = iisEnabled()
        ' Cleared last, so only edits the user makes after loading set the change flags.
        bStartup = False

        Exit Sub

Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "Form1_load.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Plain text search of IIS's administration.config for the MMC module name. Any occurrence
    ''' counts. An unreadable file gives Nothing, InStr returns 0 and the result is False.
    ''' </summary>
    Private Function iisEnabled() As Boolean
        On Error GoTo Err_Handler

        Dim sFile = Environ("windir") & "\system32\inetsrv\config\administration.config"
        Dim buffer As String = getfile(Environ("windir") & "\system32\inetsrv\config\administration.config")
        If (InStr(buffer, "LorviLinMMC")) > 0 Then
            Return True
        Else
            Return False
        End If
        Exit Function

Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "iisEnabled.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If


    End Function

    ''' <summary>
    ''' On Windows 5.2 it registers the web service extension, creates the auth application and
    ''' cycles its pool through ADSI, then registers the snap-in dll. On major version 6 it runs the
    ''' rewritten iis7setup.bat. After either branch it reads the OS version again and runs
    ''' iissetup.exe on major version 6.
    ''' </summary>
    Private Sub setupiis()
        On Error GoTo Err_Handler

        Dim curOsInfo As System.OperatingSystem
        ' Check Windows version 2003
        If osInfo.Version.Major = 5 And osInfo.Version.Minor = 2 Then
            mydebug.message("a", "setupiis.windows 2003 server detected")
            mydebug.message("a", "setupiis.Setting ASP version to 2.0 on LorviLinAuth")
            Dim retval As Long
            retval = Shell(Environ("windir") & "\Microsoft.NET\Framework\v2.0.50727\aspnet_regiis.exe -s W3SVC/1/ROOT/LorviLinAuth", vbHide, True)
            mydebug.message("a", "setupiis.Shell command returned " & retval)
            mydebug.message("a", "setupiis.Deleting any existing LorviLin Extensions")
            Dim webpath As Object
            webpath = GetObject("IIS://LocalHost/W3SVC")
            ' Any existing extension record is deleted with errors ignored, because the record may
            ' not exist. Adding it again then does not collide with an earlier setup.
            On Error Resume Next
            webpath.DeleteExtensionFileRecord(sWebauthpath)
            On Error GoTo Err_Handler

            mydebug.message("a", "setupiis.Adding New LorviLin Extensions")
            webpath.AddExtensionFile(sWebauthpath, True, "", True, "LorviLin")


            mydebug.message("a", "setupiis.Enabling Application LorviLin to allow Access via the Web")
            webpath.EnableWebServiceExtension("LorviLin")


            Dim iisWWW As Object
            iisWWW = GetObject("IIS://LocalHost/W3SVC/1/ROOT/LorviLinAuth")
            iisWWW.AppCreate3(2, "LorviLin", True)

            Dim iis As Object

            iis = GetObject("IIS://LocalHost/W3SVC/AppPools/LorviLin")
            ' The identity change is committed first. The pool then gets command 2 and, after a
            ' one-second pause, command 1, each committed with SetInfo.
            iis.AppPoolIdentityType = 0

            iis.SetInfo()

            iis.AppPoolCommand = 2

            iis.SetInfo()

            System.Threading.Thread.Sleep(1000)

            iis.AppPoolCommand = 1

            iis.SetInfo()


            mydebug.message("a", "setupiis.running shell command regsvr32 /s " & sInstallDir & "mssnapr.dll")
            ' Wait is False, so regsvr32 runs alongside whatever comes next.
            Shell("regsvr32 /s """ & sInstallDir & "mssnapr.dll""", AppWinStyle.MinimizedFocus, False)

        Else
            If osInfo.Version.Major = 6 Then
                mydebug.message("a", "setupiis.windows 2008 Or higher detected")
                ' Same in-place $INSTALLDIR$ substitution as the uninstall batch file in
                ' uninstalliis.
                Dim buffer As String = getfile(sInstallDir & "INSTALL\iis7setup.bat")
                buffer = Replace(buffer, "$INSTALLDIR$", sInstallDir)
                Dim BATWriter As New StreamWriter(sInstallDir & "INSTALL\iis7setup.bat")
                BATWriter.Write(buffer)
                BATWriter.Close()
                mydebug.message("a", "setupiis.Running IIS7setup.bat")
                Dim retval As Long
                ' Hide and Wait True, so the batch file finishes before iissetup.exe is started
                ' below.
                retval = Shell(sInstallDir & "INSTALL\iis7setup.bat", AppWinStyle.Hide, True)
                mydebug.message("a", "setupiis.Shell command returned " & retval)
            End If
        End If

        curOsInfo = Environment.OSVersion
        mydebug.message("a", "setupiis.OS Version=" & curOsInfo.ToString())
        If curOsInfo.Version.Major = 6 Then
            mydebug.message("a", "setupiis.Running IISSetup.exe")
            Dim retval As Long
            retval = Shell(sInstallDir & "INSTALL\iissetup.exe", AppWinStyle.Hide, True)
            mydebug.message("a", "setupiis.Shell command returned " & retval)
        End If


        Exit Sub

Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "setupiis.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub


    Private Sub Command4_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub TestButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton1.Click

        ' Passes the current text box values, so untested, unsaved edits can be tested before
        ' Command4 writes them.
        test(TextboxServer1.Text, TextboxSecret1.Text, TextboxPort1.Text)

    End Sub

    Private Sub TestButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestButton2.Click

        test(TextboxServer2.Text, TextboxSecret2.Text, TextboxPort2.Text)

    End Sub

    Private Sub CheckBox4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        On Error GoTo Err_Handler

        If bStartup = True Then Exit Sub
        Exit Sub

Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "CheckboxRDWebProtect.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub


    ''' <summary>
    ''' Starts sCommand with no window. Standard output is redirected only when bShell is False. It
    ''' waits up to 8 seconds for exit, then reads all output. If Start fails it returns "" at once.
    ''' With bShell True, reading StandardOutput raises and is logged, so callers such as
    ''' runadfsmanager get no output.
    ''' </summary>
    Private Function runcmd(ByRef sCommand As String, ByRef sArgs As String, Optional ByRef sHomeDir As String = "", Optional ByRef bShell As Boolean = False) As String

        On Error GoTo Err_Handler
        runcmd = ""
        Dim SpawnProcess As New Diagnostics.Process
        Dim SpawnStart As New ProcessStartInfo(sCommand, sArgs)

        ' Output can only be redirected when UseShellExecute is False, so the redirect below is
        ' tied to bShell.
        SpawnStart.UseShellExecute = bShell
        SpawnStart.CreateNoWindow = True
        If bShell = False Then SpawnStart.RedirectStandardOutput = True
        If sHomeDir <> "" Then SpawnStart.WorkingDirectory = sHomeDir
        SpawnProcess.StartInfo = SpawnStart
        mydebug.message("a", "runcmd.Running command " & sCommand & " with args " & sArgs)
        On Error Resume Next
        SpawnProcess.Start()
        ' Callers look for a success phrase in the output, so an empty result from a failed start
        ' is reported to them as a failure.
        If Err.Number <> 0 Then
            mydebug.message("a", "Error running this command, error=" & Err.Description)
            Exit Function
        End If

        On Error GoTo Err_Handler

        SpawnProcess.WaitForExit(8000)

        ' ReadToEnd returns only when the process closes its output. A command still running after
        ' the 8-second wait is therefore still waited on here.
        Dim myStreamReader As StreamReader = SpawnProcess.StandardOutput

        Dim sBuffer = myStreamReader.ReadToEnd()

        SpawnProcess.Close()
        mydebug.message("a", "runcmd.commmand returned " & sBuffer)
        runcmd = sBuffer
        Exit Function
Err_Handler:

        If Err.Number <> 0 Then
            mydebug.message("a", "runcmd.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Function

    ''' <summary>
    ''' The gateway section runs only when bRDGatewayChanged is set, and the RD Web section only
    ''' when bRDWebChanged is set. The debug, domain and timeout keys are written on every click.
    ''' Afterwards it restarts IIS if bIISReset is set, clears the flags and probes the gateway
    ''' state again.
    ''' </summary>
    Private Sub ButtonRDUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRDUpdate.Click

        On Error GoTo Err_Handler
        LabelRDUpdateOK.Visible = False
        If bRDGatewayChanged = True Then
            If CheckBoxRDGatewayProtect.Checked = True Then
                'Install

                setupiis()
                'regsvr32 dll
                mydebug.message("a", "ButtonRDUpdate.registering LorviLinAuthenticationEngine.dll")
                Shell("regsvr32 /s """ & sInstallDir & "RemoteDesktopGateway\LorviLinAuthenticationEngine.dll""", AppWinStyle.MinimizedFocus, False)
                mydebug.message("a", "ButtonRDUpdate.registering LorviLinPolicyEngine.dll")
                Shell("regsvr32 /s """ & sInstallDir & "RemoteDesktopGateway\LorviLinPolicyEngine.dll""", AppWinStyle.MinimizedFocus, False)


                mydebug.message("a", "ButtonRDUpdate.running cscript """ & sInstallDir & "RemoteDesktopGateway\SetAuthenticationPlugin.vbs"" LorviLinAuthenticationEngine native")
                Dim sProgramm As String
                Dim sArgs As String
                Dim sDir As String
                Dim bShell As Boolean
                sProgramm = "cscript"
                sArgs = "SetAuthenticationPlugin.vbs LorviLinAuthenticationEngine native"
                ' cscript runs with RemoteDesktopGateway as its working folder, so the bare script
                ' name in sArgs resolves there.
                sDir = sInstallDir & "RemoteDesktopGateway"
                bShell = False


                Dim retval As String = runcmd(sProgramm, sArgs, sDir, bShell)
                ' Success is judged only by this phrase in the script output. A missing phrase
                ' shows the whole output in a message, but the steps after it still run.
                If InStr(retval, "SetAuthenticationPlugin successful") = 0 Then
                    MsgBox("Error installing PAA LorviLinAuthenticationEngine, " & retval)
                End If

                mydebug.message("a", "ButtonRDUpdate.running cscript """ & sInstallDir & "RemoteDesktopGateway\SetAuthorizationPlugin.vbs"" LorviLinPolicyEngine native")
                sProgramm = "cscript"
                sArgs = "SetAuthorizationPlugin.vbs LorviLinPolicyEngine native"
                sDir = sInstallDir & "RemoteDesktopGateway"
                bShell = False


                retval = runcmd(sProgramm, sArgs, sDir, bShell)

                If InStr(retval, "SetAuthorizationPlugin successful") = 0 Then
                    MsgBox("Error installing PAA LorviLinPolicyEngine, " & retval)
                End If


                If CheckBoxRDWebProtect.Checked = False Then

                    MsgBox("If the RDWeb Access role Is on a different computer, you must setup the LorviLin MS Server Agent on the RDWeb host first then copy c:\windows\seiis.db from the RDWeb host to this host in the same location")
                End If


            Else
                'uninstall
                mydebug.message("a", "ButtonRDUpdate.running cscript """ & sInstallDir & "\RemoteDesktopGateway\SetAuthenticationPlugin.vbs"" native")
                Dim sProgramm As String
                Dim sArgs As String
                Dim sDir As String
                Dim bShell As Boolean
                sProgramm = "cscript"
                ' Removal passes the quoted full script path and only "native", with no plug-in
                ' name.
                sArgs = """" & sInstallDir & "RemoteDesktopGateway\SetAuthenticationPlugin.vbs"" native"
                sDir = sInstallDir & "RemoteDesktopGateway"
                bShell = False


                Dim retval As String = runcmd(sProgramm, sArgs, sDir, bShell)
                If InStr(retval, "SetAuthenticationPlugin successful") = 0 Then
                    MsgBox("Error removing LorviLinAuthenticationEngine, " & retval)
                End If
                mydebug.message("a", "ButtonRDUpdate.running cscript """ & sInstallDir & "\RemoteDesktopGateway\SetAuthorizationPlugin.vbs"" native")
                sProgramm = "cscript"
                sArgs = """" & sInstallDir & "RemoteDesktopGateway\SetAuthorizationPlugin.vbs"" native"
                sDir = sInstallDir & "RemoteDesktopGateway"
                bShell = False


                Dim results As String = runcmd(sProgramm, sArgs, sDir, bShell)
                If InStr(results, "SetAuthorizationPlugin successful") = 0 Then
                    MsgBox("Error removing LorviLinPolicyEngine, " & results)
                End If


            End If


            ' Paa_Debug is written only when the gateway section ran.
            inifile.update("Paa_Debug", CheckBoxRDGatewayTrace.Checked)


        End If


        If bRDWebChanged = True Then


            mydebug.message("a", "ButtonRDUpdate.running appcmd list module LorviLinRDWebModule")
            Dim results As String = runcmd(Environ("windir") & "\system32\inetsrv\APPCMD.exe", "list module LorviLinRDWebModule")

            If CheckBoxRDWebProtect.Checked = True Then
                If InStr(results, "LorviLinRDWebModule") = 0 Then
                    ' When IIS integration is not present yet, it is set up and IIS is restarted
                    ' before the site is enabled and the application protected.
                    If iisEnabled() = False Then
                        setupiis()
                        iisadmin.restartiis()

                    End If
                    mydebug.message("a", "ButtonRDUpdate.Enabling " & TextBoxWebSite.Text)
                    iisadmin.sSiteName = TextBoxWebSite.Text
                    iisadmin.enablesite()

                    mydebug.message("a", "ButtonRDUpdate.Protecting " & TextBoxWebApp.Text)
                    ' The application name gets a leading slash; for example, "RDWeb" becomes
                    ' "/RDWeb".
                    iisadmin.sVirtualDir = "/" & TextBoxWebApp.Text
                    iisadmin.protect()
                    iisadmin.getenvsettings()
                    iisadmin.sLogoffURL = "logoff.aspx"
                    iisadmin.addlogoffURL()

                    ' The backup folder name is built from the day number, the abbreviated month
                    ' name in the current culture and the year, separated by underscores.
                    Dim sBackupDate As String = Now.Day & "_" & Now.ToString("MMM") & "_" & Now.Year
                    mydebug.message("a", "ButtonRDUpdate.Backing up existing WEBTEMPLATE to " & sInstallDir & "WEBAUTHTEMPLATE_" & sBackupDate)
                    My.Computer.FileSystem.CopyDirectory(sInstallDir & "WEBAUTHTEMPLATE", sInstallDir & "WEBAUTHTEMPLATE_" & sBackupDate)

                    mydebug.message("a", "ButtonRDUpdate.copy SAMPLES\RemoteDesktop2012R2\auth.htm to " & sInstallDir & "WEBAUTHTEMPLATE")
                    ' The three sample pages overwrite any existing copies. The backup taken just
                    ' before keeps the earlier versions.
                    System.IO.File.Copy(sInstallDir & "SAMPLES\RemoteDesktop2012R2\auth.htm", sInstallDir & "WEBAUTHTEMPLATE\auth.htm", True)
                    mydebug.message("a", "ButtonRDUpdate.copy SAMPLES\RemoteDesktop2012R2\accessdenied.htm to " & sInstallDir & "WEBAUTHTEMPLATE")
                    System.IO.File.Copy(sInstallDir & "SAMPLES\RemoteDesktop2012R2\accessdenied.htm", sInstallDir & "WEBAUTHTEMPLATE\accessdenied.htm", True)
                    mydebug.message("a", "ButtonRDUpdate.copy SAMPLES\RemoteDesktop2012R2\passcodeok.htm to " & sInstallDir & "WEBAUTHTEMPLATE")
                    System.IO.File.Copy(sInstallDir & "SAMPLES\RemoteDesktop2012R2\passcodeok.htm", sInstallDir & "WEBAUTHTEMPLATE\passcodeok.htm", True)
                    mydebug.message("a", "ButtonRDUpdate.running appcmd install module /name:LorviLinRDWebModule /image:""" & sInstallDir & "RemoteDesktopGateway\LorviLinRDWeb.dll"" /add:true /lock:true")

                    Dim exepath As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
                    Dim args As String = "install module /name:LorviLinRDWebModule /image:""" & sInstallDir & "RemoteDesktopGateway\LorviLinRDWeb.dll"" /add:true /lock:true"
                    results = runcmd(exepath, args)
                    ' Only APPCMD's "added" message counts as success. On any other output the
                    ' error is shown, and bIISReset is still set.
                    If InStr(results, "MODULE object ""LorviLinRDWebModule"" added") = 0 Then
                        MsgBox("Error installing LorviLin RDWeb Module, " & results)
                    End If
                    bIISReset = True


                End If


                mydebug.message("a", "ButtonRDUpdate.signing: " & CheckBoxRDGatewaySign.Checked.ToString)
                If CheckBoxRDGatewaySign.Checked = True Then
                    'get the selected Certificate
                    If CertificateDropdown.SelectedIndex = -1 Then 'nothing selected
                        MsgBox("You must select a certificate from the dropdown list to enable signing of RDP files")
                        Exit Sub
                    Else
                        ' OK writes RdpSign True and switches the RDWebAccess pool to LocalSystem.
                        ' Cancel writes RdpSign False and changes nothing else.
                        If MsgBox("Warning, enabling signing will change the RDWebAccess application pool identity to local system", vbOKCancel) = vbOK Then
                            inifile.update("RdpSign", True)
                            Dim exepath As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
                            Dim args As String = "set config -section:system.applicationHost/applicationPools /[name='RDWebAccess'].processModel.identityType:""LocalSystem"" /commit:apphost"
                            Dim retresults = runcmd(exepath, args)
                            mydebug.message("a", "ButtonRDUpdate.appcmd returned " & retresults)


                        Else
                            inifile.update("RdpSign", False)
                        End If
                    End If
                Else
                    inifile.update("RdpSign", False)
                End If
                ' When no item is selected, SelectedItem is Nothing and this raises. The handler
                ' logs it and sCert keeps its earlier value, which is then written below.
                sCert = CertificateDropdown.SelectedItem.ToString
                mydebug.message("a", "ButtonRDUpdate.signing cert selected index:" & CertificateDropdown.SelectedIndex.ToString)
                mydebug.message("a", "ButtonRDUpdate.signing cert selected item:" & sCert)

                ' Keeps the hash part of an entry; for example, "A1B2 CN=web" becomes "A1B2".
                If sCert.Length > 0 And sCert.Contains(" ") = True Then
                    Dim mysplit() As String
                    mysplit = sCert.Split(" ")
                    sCert = mysplit(0)


                End If
                mydebug.message("a", "ButtonRDUpdate.signing cert:" & sCert)
                inifile.update("RdpSignThumbprint", sCert)

            Else

                ' Unprotecting happens only when APPCMD listed the module, so an unticked box with
                ' no module installed changes nothing here.
                If InStr(results, "LorviLinRDWebModule") > 0 Then
                    mydebug.message("a", "ButtonRDUpdate.UnProtecting " & TextBoxWebApp.Text)
                    iisadmin.sVirtualDir = "/" & TextBoxWebApp.Text
                    iisadmin.sSiteName = TextBoxWebSite.Text


                    iisadmin.unprotect()
                    ' Disabling the whole site needs confirmation. The application itself is
                    ' unprotected either way.
                    If MsgBox("Do you want to disable Two factor Authentication on " & TextBoxWebSite.Text & " , this will affect all applications running on this site", vbOKCancel) = vbOK Then
                        mydebug.message("a", "ButtonRDUpdate.Disabling  " & TextBoxWebSite.Text)
                        iisadmin.sSiteName = TextBoxWebSite.Text
                        iisadmin.disablesite()
                    End If


                    mydebug.message("a", "ButtonRDUpdate.running appcmd uninstall module LorviLinRDWebModule")


                    results = runcmd(Environ("windir") & "\system32\inetsrv\APPCMD.exe", "uninstall module LorviLinRDWebModule")
                    If InStr(results, """LorviLinRDWebModule"" deleted") = 0 Then
                        MsgBox("Error uninstalling LorviLin RDWeb Module, " & results)
                    End If
                    bIISReset = True


                End If


                inifile.update("RdpSign", CheckBoxRDGatewaySign.Checked)

            End If


        End If
        ' Written on every click from the RD Web trace box. Webauth_Debug and Webauthfilter_Debug
        ' are also written by the IIS page, so the last button pressed decides them.
        inifile.update("Webauth_Debug", CheckBoxRDWebTrace.Checked)
        inifile.update("Webauthfilter_Debug", CheckBoxRDWebTrace.Checked)
        inifile.update("Rdweb_Debug", CheckBoxRDWebTrace.Checked)

        inifile.update("DefaultDomain", TextBoxDomain.Text)

        inifile.update("RdpIdleTimeout", TextBoxRDIdle.Text)
        inifile.update("RdpSessionTimeout", TextBoxRDSession.Text)


        If bIISReset = True Then
            mydebug.message("a", "ButtonRDUpdate.Restarting IIS")
            iisadmin.restartiis()

        End If
        bRDGatewayChanged = False
        bRDWebChanged = False
        bIISReset = False
        ' This assignment runs after bStartup is False. If the probe disagrees with the box, for
        ' example after a failed install, the change handler sets bRDGatewayChanged again.
        CheckBoxRDGatewayProtect.Checked = RDGatewayEnabled()
        LabelRDUpdateOK.Visible = True
        Exit Sub
Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "ButtonRDUpdate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the default value of the gateway authentication plug-ins key. It returns True when
    ''' that value starts with the 8-character agent prefix. A missing key falls back to "0", which
    ''' gives False.
    ''' </summary>
    Private Function RDGatewayEnabled() As Boolean

        mydebug.message("a", "RDGatewayEnabled.Checking registry HKLM\SOFTWARE\Microsoft\Terminal Server Gateway\Authentication plug-ins")
        Dim rootKey As String = "SOFTWARE\Microsoft\Terminal Server Gateway\Authentication plug-ins"
        Dim whatValue As String = ""
        Dim whatDefault As String = "0"
        Dim whatResult As String = ""
        Dim mainkey As RegistryKey

        mainkey = Registry.LocalMachine.OpenSubKey(rootKey, False)
        If Not (mainkey Is Nothing) Then
            ' An empty value name reads the key's default value. whatDefault is returned when that
            ' value is absent.
            whatResult = mainkey.GetValue(whatValue, whatDefault)
            mainkey.Close()
        Else
            whatResult = whatDefault
        End If

        If Microsoft.VisualBasic.Left(whatResult, 8) = "LorviLin" Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Runs PowerShell and looks for the provider's Name line with the exact column padding of
    ''' PowerShell's list output. Different padding, or no output at all, gives False.
    ''' </summary>
    Private Function ADFSEnabled() As Boolean
        mydebug.message("a", "ADFSEnabled.Checking if ADFS plugin is installed")
        Dim exepath As String = "powershell"
        Dim args As String = "-Command Get-AdfsAuthenticationProvider LorviLinADFS"
        Dim results As String = runcmd(exepath, args)
        If InStr(results, "Name                               : LorviLinADFS") > 0 Then
            Return True
        Else
            Return False
        End If
    End Function


    Private Sub CheckBoxRDWebTrace_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRDWebTrace.CheckedChanged
        If bStartup = False Then
            bRDWebChanged = True
            ' RD Web tracing also asks for an IIS restart, which ButtonRDUpdate carries out at its
            ' end.
            bIISReset = True
        End If
    End Sub

    Private Sub CheckBoxRDGatewaySign_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRDGatewaySign.CheckedChanged
        If bStartup = False Then
            bRDWebChanged = True
        End If
        ' Sits outside the bStartup test, so the dropdown follows the box during Load as well.
        CertificateDropdown.Enabled = CheckBoxRDGatewaySign.Checked
    End Sub

    Private Sub CheckBoxRDGatewayProtect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRDGatewayProtect.CheckedChanged
        If bStartup = False Then
            bRDGatewayChanged = True
        End If
    End Sub

    Private Sub CheckBoxRDGatewayTrace_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRDGatewayTrace.CheckedChanged
        If bStartup = False Then
            bRDGatewayChanged = True
        End If
    End Sub

    Private Sub CheckBoxRDWebProtect_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRDWebProtect.CheckedChanged
        If bStartup = False Then
            bRDWebChanged = True
        End If
    End Sub

    Private Sub TextBoxWebSite_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxWebSite.TextChanged
        If bStartup = False Then
            bRDWebChanged = True
        End If
    End Sub

    Private Sub TextBoxWebApp_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxWebApp.TextChanged
        If bStartup = False Then
            bRDWebChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Server names and ports are written every time. Each secret is written only when its box is
    ''' not empty, once with aes128 as SharedSecretN and once with aes256 as SharedSecret256_N, so
    ''' clearing a box keeps the stored secret. The two IIS restart conditions exclude each other,
    ''' so IIS restarts at most once. The ADFS restart form is shown when the ADFS box is ticked.
    ''' </summary>
    Private Sub Command4_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Command4.Click
        On Error GoTo Err_Handler
        LabelUpdateOK.Visible = False
        Dim oldserver1, oldport1, oldsecret1 As String
        Dim oldserver2, oldport2, oldsecret2 As String
        lorvilin.mydebug.bDebug = True
        oldserver1 = ""
        oldserver2 = ""

        inifile.update("SecurityServer1", TextboxServer1.Text)
        inifile.update("SecurityServer2", TextboxServer2.Text)

        inifile.update("RadiusPort1", TextboxPort1.Text)
        inifile.update("RadiusPort2", TextboxPort2.Text)


        If TextboxSecret1.Text <> "" Then

            Dim output As String = aes128.EncryptStrStr(TextboxSecret1.Text, sLorviLinKey, True)

            inifile.update("SharedSecret1", output)
            'we need to additionally encrypt the secret and save as
            Dim output256 As String = aes256.EncryptStrStr(TextboxSecret1.Text, sLorviLinKey256, True)
            inifile.update("SharedSecret256_1", output256)
        End If


        If TextboxSecret2.Text <> "" Then

            Dim output As String = aes128.EncryptStrStr(TextboxSecret2.Text, sLorviLinKey, True)
            inifile.update("SharedSecret2", output)
            'we need to additionally encrypt the secret and save as
            Dim output256 As String = aes256.EncryptStrStr(TextboxSecret2.Text, sLorviLinKey256, True)
            inifile.update("SharedSecret256_2", output256)

        End If

        If CheckBoxIISInstall.Checked = True Then
            iisadmin.restartiis()
        End If

        If CheckBoxRDGatewayProtect.Checked = True And CheckBoxIISInstall.Checked = False Then
            iisadmin.restartiis()
        End If
        ' The restart form is shown without waiting, so this handler finishes while it is open.
        If CheckBoxADFSInstall.Checked = True Then
            restart.Label1.Text = "ADFS needs to restart for changes to take affect"
            restart.ProgressBar1.Value = 0
            restart.Show()
        End If


        Exit Sub
Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "Command4.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub

    Private Sub TextBoxDomain_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxDomain.TextChanged
        If bStartup = False Then
            bRDWebChanged = True
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' IIS Manager is started from a background thread because runcmd blocks until the program
        ' exits and its output is read. The form stays responsive, and being a background thread
        ' it does not keep the process alive.
        Dim iisThread As New Threading.Thread(AddressOf runiismanager)
        iisThread.IsBackground = True
        iisThread.Start()

    End Sub
    Private Sub runiismanager()
        Dim sProgramm As String
        Dim sArgs As String
        Dim sDir As String
        Dim bShell As Boolean
        sProgramm = Environ("windir") & "\system32\inetsrv\InetMgr.exe"
        sArgs = ""
        sDir = ""
        bShell = False
        Dim retval As String = runcmd(sProgramm, sArgs, sDir, bShell)
    End Sub

    ''' <summary>
    ''' When bADFSChanged is set, ticking the box installs the dll into the GAC and registers the
    ''' provider; unticking it unregisters the provider and then removes the dll from the GAC. Each
    ''' step runs only if ADFSEnabled reports the opposite state. When biniChanged is set, the ADFS
    ''' keys are written. Either path shows the restart form, and both flags are cleared at the end.
    ''' </summary>
    Private Sub ButtonADFSUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonADFSUpdate.Click

        On Error GoTo Err_Handler
        LabelADFSOK.Visible = False
        If bADFSChanged = True Then
            Dim retval As String
            Dim powershellout As String
            Dim sProgramm As String
            Dim sArgs As String
            Dim sDir As String
            Dim bShell As Boolean
            If CheckBoxADFSInstall.Checked = True Then
                If ADFSEnabled() = False Then

                    sProgramm = sInstallDir & "INSTALL\gacutilx64\gacutil.exe"
                    sArgs = "/i """ & sInstallDir & "ADFS\LorviLinADFS.dll"""
                    sDir = sInstallDir & "INSTALL\gacutilx64"
                    bShell = False
                    ' The gacutil output is not checked. Success is judged only by the PowerShell
                    ' registration that follows.
                    retval = runcmd(sProgramm, sArgs, sDir, bShell)
                    mydebug.message("a", "ButtonADFSUpdate.Registering LorviLin ADFS Plugin")
                    Dim DotNetTypeName As String = "'LorviLin.LorviLinAuthenticationAdapter, LorviLinADFS, Version=1.0.0.0, Culture=neutral, PublicKeyToken=64688109250f752f, processorArchitecture=MSIL'"
                    Dim args As String = "Register-AdfsAuthenticationProvider -TypeName " & DotNetTypeName & " -Name ""LorviLinADFS"""
                    sProgramm = "powershell"
                    sDir = sInstallDir & "ADFS"
                    bShell = False
                    powershellout = runcmd(sProgramm, args, sDir, bShell)
                    ' Exit Sub leaves both flags set, so another click retries the registration.
                    If InStr(powershellout, "successfully registered with the policy store") = 0 Then
                        MsgBox("Error Registering LorviLinADFS Plugin, got " & powershellout)
                        Exit Sub
                    End If
                    restart.Label1.Text = "ADFS needs to restart for changes to take affect"
                    restart.ProgressBar1.Value = 0
                    restart.Show()
                End If

            Else
                'unreg
                If ADFSEnabled() = True Then
                    'v1.0.3.0 added a command to switch off confirmation 
                    Dim args As String = "$ConfirmPreference = 'None'" & vbCrLf
                    args = args & "Unregister-AdfsAuthenticationProvider –Name ""LorviLinADFS"""
                    Dim plainArgs As String = "Unregister-AdfsAuthenticationProvider -Name ""LorviLinADFS"""

                    sProgramm = "powershell"
                    sDir = sInstallDir & "ADFS"
                    bShell = False
                    Dim results As String = runcmd(sProgramm, args, sDir, bShell)
                    ' This case is checked first. The box is ticked again to match the
                    ' still-registered provider, and bADFSChanged stays set.
                    If InStr(results, "provider is currently specified in the additional authentication") > 0 Then
                        MsgBox("Error use must uncheck LorviLin in ADFS Manager - Authentication Policies before removing")
                        CheckBoxADFSInstall.Checked = True
                        Exit Sub
                    End If
                    If InStr(results, "successfully unregistered") = 0 Then
                        MsgBox("Error UnRegistering LorviLinADFS Plugin, got " & results)
                        CheckBoxADFSInstall.Checked = True
                        Exit Sub
                    End If

                    ' The dll is removed from the GAC only after the provider has been
                    ' unregistered successfully, because both failure checks above exit earlier.
                    sProgramm = sInstallDir & "INSTALL\gacutilx64\gacutil.exe"
                    sArgs = "/u LorviLinADFS"
                    sDir = sInstallDir & "INSTALL\gacutilx64"
                    bShell = False
                    results = runcmd(sProgramm, sArgs, sDir, bShell)
                    restart.Label1.Text = "ADFS needs to restart for changes to take affect"
                    restart.ProgressBar1.Value = 0
                    restart.Show()
                End If
            End If
        End If
        ' Writes all six ADFS values together, whichever control changed. biniChanged is also set
        ' by the IIS trace box.
        If biniChanged = True Then
            inifile.update("ADFSPIN", CheckBoxADFSPin.Checked)
            inifile.update("ADFS_Debug", CheckBoxADFSTrace.Checked)
            inifile.update("ADFSString1", TextBoxs1.Text)
            inifile.update("ADFSString2", TextBoxs2.Text)
            inifile.update("ADFSString3", TextBoxs3.Text)
            inifile.update("ADFSString4", TextBoxs4.Text)
            restart.Label1.Text = "ADFS needs to restart for changes to take affect"
            restart.ProgressBar1.Value = 0
            restart.Show()
        End If
        bADFSChanged = False
        biniChanged = False
        LabelADFSOK.Visible = True
        Exit Sub
Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "ButtonADFSUpdate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    Private Sub CheckBoxADFSInstall_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxADFSInstall.CheckedChanged
        If bStartup = False Then
            bADFSChanged = True
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonADFSManager.Click

        ' Same background-thread pattern as Button1_Click.
        Dim iisThread As New Threading.Thread(AddressOf runadfsmanager)
        iisThread.IsBackground = True
        iisThread.Start()

    End Sub
    Private Sub runadfsmanager()
        Dim sProgramm As String
        Dim sArgs As String
        Dim sDir As String
        Dim bShell As Boolean
        sProgramm = Environ("windir") & "\ADFS\Microsoft.IdentityServer.msc"
        sArgs = ""
        sDir = Environ("windir") & "\ADFS"
        ' bShell True lets the shell open the .msc file through its file association. Output is
        ' not redirected, so runcmd returns no text.
        bShell = True
        Dim retval As String = runcmd(sProgramm, sArgs, sDir, bShell)
    End Sub


    Private Sub CheckBoxADFSPin_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxADFSPin.CheckedChanged
        ' The label text follows the PIN box on every change, including during Load. Only the flag
        ' depends on bStartup.
        If CheckBoxADFSPin.Checked = True Then
            LabelADFSRadius.Text = "Make sure the sever radius setting are as follows:" & vbCrLf & " Do NOT Select ""Authenticate passcode only""" & vbCrLf & "Select ""Two Step (passcode on a separate dialog)"""
        Else
            LabelADFSRadius.Text = "Make sure the sever radius setting are as follows:" & vbCrLf & " Select ""Authenticate passcode only""" & vbCrLf & "Select ""Two Step (passcode on a separate dialog)"""
        End If
        If bStartup = False Then
            biniChanged = True
        End If

    End Sub

    Private Sub CheckBoxADFSTrace_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxADFSTrace.CheckedChanged
        If bStartup = False Then
            biniChanged = True
        End If
    End Sub

    Private Sub TextBoxs1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxs1.TextChanged
        If bStartup = False Then
            biniChanged = True
        End If
    End Sub

    Private Sub TextBoxs2_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxs2.TextChanged
        If bStartup = False Then
            biniChanged = True
        End If
    End Sub

    Private Sub TextBoxs3_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxs3.TextChanged
        If bStartup = False Then
            biniChanged = True
        End If
    End Sub

    Private Sub TextBoxs4_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxs4.TextChanged
        If bStartup = False Then
            biniChanged = True
        End If
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxIISInstall.CheckedChanged
        If bStartup = False Then
            bIISChanged = True
        End If
    End Sub

    ''' <summary>
    ''' When bIISChanged is set, it runs setupiis and restarts IIS for a ticked box, or runs
    ''' uninstalliis for an unticked one. When biniChanged is set, it writes the three IIS debug
    ''' keys from the IIS trace box and restarts IIS. Both flags are cleared at the end.
    ''' </summary>
    Private Sub ButonIISUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButonIISUpdate.Click
        On Error GoTo Err_Handler
        LabelIISOK.Visible = False
        If bIISChanged = True Then
            If CheckBoxIISInstall.Checked = True Then
                setupiis()
                iisadmin.restartiis()

            Else
                uninstalliis()
            End If
        End If


        If biniChanged = True Then
            inifile.update("Webauth_Debug", CheckBoxIISTrace.Checked)
            inifile.update("Webauthfilter_Debug", CheckBoxIISTrace.Checked)
            inifile.update("MMC_Debug_Debug", CheckBoxIISTrace.Checked)

            iisadmin.restartiis()
        End If
        LabelIISOK.Visible = True
        bIISChanged = False
        biniChanged = False
        Exit Sub
Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "ButtonIISUpdate.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    Private Sub CheckBoxIISTrace_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxIISTrace.CheckedChanged
        ' Has no bStartup test, so biniChanged is set whenever the box changes, including when
        ' Form1_Load ticks it from Webauth_Debug.
        biniChanged = True
    End Sub

    Private Sub CheckBoxADFSOneSwipe_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If bStartup = False Then
            bADFSChanged = True
        End If
    End Sub


End Class
