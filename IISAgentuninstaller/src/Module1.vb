' Uninstalls an IIS agent. It reads seiis.ini from the Windows folder. For each site on a URL
' line, it removes an ISAPI filter through the IIS metabase on version 5.2 systems, or disables
' the site through the admin object on major version 6. It then runs the packaged IIS setup
' uninstaller and a batch script, removes an IIS module with appcmd, and resets Remote Desktop
' Gateway plugins when needed. Main sets the install folder in a module field that
' RDGatewayEnabled reads, so that check only works after the field is set.
Imports LorviLin.IISAgent.admin
Imports System.IO
Imports System.ServiceProcess

Module Module1
    Private mydebug As New mydebug
    Private iisadmin As New LorviLin.IISAgent.admin
    ''' <summary>
    ''' Holds the install root, always ending in a backslash once Main sets it. RDGatewayEnabled
    ''' builds its helper path from it.
    ''' </summary>
    Private sInstallDir As String = ""
    Public Sub Main(ByVal argv() As String)
' Any error jumps to done, which logs it and resumes at the next statement, so one failed step
' does not end the uninstall.
On Error GoTo done
        mydebug.bDebug = True
        mydebug.sDebugFile = "ms_server_agentuninstall.txt"
        mydebug.message("a", "Main.Running Main")

        Dim sUpgradeCode As String = ""
        ' UBound of an empty argument array is -1, so with no arguments the upgrade code stays
        ' empty and a full uninstall runs.
        If UBound(argv) > -1 Then
            sUpgradeCode = argv(0)
        End If
        mydebug.message("a", "Main.sUpgradeCode=" & sUpgradeCode)

        ' This only shows a warning. Execution carries on once the message box is dismissed.
        Dim bADFS As Boolean = ADFSEnabled()
        If bADFS Then
            MsgBox("You must uncheck ""Include LorviLin Plugin in ADFS"" in LorviLin Microsoft Server Agent Config before continuing", MsgBoxStyle.OkOnly Or MsgBoxStyle.SystemModal Or MsgBoxStyle.Critical Or MsgBoxStyle.Question, "MS Server Agent")
        End If

        Dim sSEIISFile As String = Environ("windir") & "\seiis.ini"
        ' The backup is written before the upgrade check, so upgrades keep a copy too. If the file
        ' is missing, the error is logged and the code continues.
        File.Copy(sSEIISFile, sSEIISFile & ".old", True)

        If sUpgradeCode <> "" Then 'this is an upgrade, Just exit
            mydebug.message("a", "Main.UpgradeCode set, this is an upgrade, exiting uninstall")
            Exit Sub
        End If

        Dim siisadmin As String = ""
        Dim siis7install As String = ""

        Dim sIniFile As String = getfile(Environ("windir") & "\seiis.ini")
        For Each sLine As String In Split(sIniFile, vbNewLine)
            ' Keeps only key=value lines, skipping comments, section headers and blanks. InStr
            ' gives a nonzero position, which counts as true, when "=" is present.
            If Left(sLine, 1) <> "#" And Left(sLine, 1) <> "[" And sLine <> "" And InStr(sLine, "=") Then
                If Left(sLine, InStr(sLine, "=") - 1) = "IIS7AdminPath" Then
                    siisadmin = Mid(sLine, InStr(sLine, "=") + 1)
                End If
            End If
        Next
        mydebug.message("a", "Main.sIIS7AdminPath=" & siisadmin)
        ' Worked example: IIS7AdminPath=C:\Agent\IIS7Admin gives an install path of
        ' C:\Agent\INSTALL here and C:\Agent\ as sInstallDir below.
        siis7install = Replace(siisadmin, "IIS7Admin", "INSTALL")
        mydebug.message("a", "Main.sIIS7InstallPath=" & siis7install)
        sInstallDir = Replace(siisadmin, "\IIS7Admin", "")
        sInstallDir = sInstallDir & "\"
        mydebug.message("a", "Main.sInstallDir=" & sInstallDir)

        Dim iWebInstance As Short = 1
        Dim osInfo As OperatingSystem
        osInfo = System.Environment.OSVersion
        mydebug.message("a", "Main.Windows Major=" & osInfo.Version.Major & " Minor=" & osInfo.Version.Minor & vbCrLf)

        For Each sLine As String In Split(sIniFile, vbNewLine)
            If Left(sLine, 3) = "URL" Then

                mydebug.message("a", "uninstall.Processing " & sLine)
                Dim sLine2 As String = Mid(sLine, InStr(sLine, "=") + 1)
                ' The site number is the text before the first slash of the value. For example,
                ' URL1=3/app gives site 3.
                iWebInstance = Left(sLine2, InStr(sLine2, "/") - 1)
                mydebug.message("a", "uninstall.iWebInstance=" & iWebInstance)

                ' Only version 5.2 uses the metabase filter list. Only major version 6 reaches the
                ' site-disable branch, and any other version does nothing for the site.
                If osInfo.Version.Major = 5 And osInfo.Version.Minor = 2 Then  ' use old filters for windows 2003
                    '   **************************** Start  windows 2003 remove ISAPI filter ************************************************
                    mydebug.message("a", "Main.windows 2003 server detected")
                    Dim sSiteFilter As String
                    Dim FiltersObject As Object
                    Dim sFilterId As String = "LorviLin"
' The handler is switched off briefly so that a site with no Filters node can be detected and
' skipped, instead of resuming into calls on a null object.
On Error Resume Next
                    FiltersObject = GetObject("IIS://LocalHost/W3SVC/" & iWebInstance & "/Filters")
                    If Err.Number <> 0 Then
On Error GoTo done
                        mydebug.message("a", "Main.No filters Installed, skipping site")
                        Continue For
                    End If
On Error GoTo done
                    sSiteFilter = FiltersObject.FilterLoadOrder
                    mydebug.message("a", "Main.existing load order=" & sSiteFilter)
                    ' If we have LorviLinISAPIFilter installed then remove it by modifying the load order and removing it from the list
                    If InStr(sSiteFilter, sFilterId) Then
                        ' If other filters are listed, only the "LorviLin," or ",LorviLin" entry is
                        ' removed, so "LorviLin,Compression" becomes "Compression". Otherwise the
                        ' id is the only entry and the list is cleared.
                        If Len(sSiteFilter) > Len(sFilterId) Then
                            sSiteFilter = Replace(Replace(sSiteFilter, sFilterId & ",", ""), "," & sFilterId, "")
                        Else
                            sSiteFilter = ""
                        End If
                        FiltersObject.FilterLoadOrder = sSiteFilter
                        ' SetInfo writes the changed load order back to the metabase. Without it,
                        ' the filter object is deleted while the load order still names it.
                        FiltersObject.SetInfo()
                        mydebug.message("a", "Main.New load order=" & FiltersObject.FilterLoadOrder)

                        ' Removes the filter's own IIsFilter entry from the site's Filters
                        ' container, after its name has left the load order.
                        FiltersObject.delete("IIsFilter", sFilterId)

                    End If
                    '   **************************** end of remove isapi filter windows 2003 ******************************************
                Else
                    If osInfo.Version.Major = 6 Then
                        mydebug.message("a", "Main.windows 2008 server or higher detected")
                        ' The site number is turned into a name, which is set on the admin object
                        ' before disablesite is called.
                        Dim sSiteName As String = iisadmin.getsitename(iWebInstance)
                        mydebug.message("a", "Main.Disabling  " & sSiteName)
                        iisadmin.sSiteName = sSiteName
                        iisadmin.disablesite()
                    End If
                End If
            End If
        Next

        mydebug.message("a", "Main.Running IISSetup.exe /uninstall")
        ' The final True makes Shell wait for the uninstaller to finish before the batch file is
        ' prepared.
        Dim iret As Long = Shell(siis7install & "\iissetup.exe /uninstall", AppWinStyle.MinimizedFocus, True)
        mydebug.message("a", "Main.Shell command returned " & iret)

        Dim sTempfile As String = getfile(sInstallDir & "INSTALL\iis7uninstall.bat")
        ' The batch file holds a $INSTALLDIR$ placeholder. It is filled with the
        ' trailing-backslash install root and saved over the same file before it is run.
        sTempfile = Replace(sTempfile, "$INSTALLDIR$", sInstallDir)
        Dim swriter As StreamWriter = New StreamWriter(sInstallDir & "INSTALL\iis7uninstall.bat")
        swriter.Write(sTempfile) 'write the file out
        swriter.Close()
        mydebug.message("a", "Main.Running IIS7uninstall.bat")
        ' This runs hidden and waits for it to finish, so the appcmd steps below start only after
        ' the batch file is done.
        iret = Shell(sInstallDir & "INSTALL\iis7uninstall.bat", AppWinStyle.Hide, True)
        mydebug.message("a", "Main.Shell command returned " & iret)

        'remove rdweb module 
        If osInfo.Version.Minor > 1 Then
            mydebug.message("a", "Main.checking to see if RDWEB module is installed by running appcmd list module LorviLinRDWebModule")
            Dim sRet As String = runcmd(Environ("windir") & "\system32\inetsrv\APPCMD.exe", "list module LorviLinRDWebModule", "")
            ' appcmd lists the module only when it is registered, so uninstall is attempted only
            ' when its name appears in the output.
            If InStr(sRet, "LorviLinRDWebModule") > 0 Then
                mydebug.message("a", "Main.running appcmd uninstall module LorviLinRDWebModule")
                sRet = runcmd(Environ("windir") & "\system32\inetsrv\APPCMD.exe", "uninstall module LorviLinRDWebModule", "")
            End If

            If RDGatewayEnabled() Then
                mydebug.message("a", "Main.running cscript """ & sInstallDir & "\RemoteDesktopGateway\SetAuthenticationPlugin.vbs"" native")
                ' Both scripts run with the RemoteDesktopGateway folder as working directory and
                ' the argument "native", one for authentication and one for authorization.
                sRet = runcmd("cscript", """" & sInstallDir & "RemoteDesktopGateway\SetAuthenticationPlugin.vbs"" native", sInstallDir & "RemoteDesktopGateway")
                mydebug.message("a", "Main.ButtonRDUpdate.running cscript """ & sInstallDir & "\RemoteDesktopGateway\SetAuthorizationPlugin.vbs"" native")
                sRet = runcmd("cscript", """" & sInstallDir & "RemoteDesktopGateway\SetAuthorizationPlugin.vbs"" native", sInstallDir & "RemoteDesktopGateway")
            End If
        End If


        Exit Sub
done:
        If Err.Number <> 0 Then
            mydebug.message("a", "Main.---------- WARNING ERROR " & Err.Description & Err.Number)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' The regread helper sits under sInstallDir, so this must run after Main sets that field. A
    ''' failed run gives empty output and therefore False.
    ''' </summary>
    Private Function RDGatewayEnabled() As Boolean

        mydebug.message("a", "RDGatewayEnabled.Checking registry HKLM\SOFTWARE\Microsoft\Terminal Server Gateway\Authentication plug-ins")
        Dim sRet As String = runcmd(sInstallDir & "RemoteDesktopGateway\regread", """SOFTWARE\Microsoft\Terminal Server Gateway\Authentication plug-ins"" """" 0", "")
        ' The gateway counts as using the agent's plugin only when the first eight characters of
        ' the returned value match.
        If Left(sRet, 8) = "LorviLin" Then
            Return True  'Lorvilin rdgateway plugin is loaded
        End If
        Return False
    End Function


    Private Function ADFSEnabled() As Boolean
        mydebug.message("a", "ADFSEnabled.Checking if ADFS plugin is installed")
        ' Only standard output is captured. If the cmdlet or provider is missing, its error text
        ' is not seen and the match below fails, giving False.
        Dim sRet As String = runcmd("powershell", "-Command Get-AdfsAuthenticationProvider LorviLinADFS", "")
        ' The match depends on PowerShell's list formatting, including the exact padding between
        ' Name and the colon.
        If InStr(sRet, "Name                               : LorviLinADFS") > 0 Then
            Return True
        End If
        Return False

    End Function
    ''' <summary>
    ''' Each failing step is logged and skipped, so a missing or unreadable file gives no text to
    ''' the caller instead of an exception.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String
        On Error GoTo done
        Dim sr As StreamReader = New StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " & sFile)
        Dim sTempfile As String = sr.ReadToEnd()
        sr.Close()
        getfile = sTempfile
done:
        If Err.Number <> 0 Then
            mydebug.message("a", "getfile.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Starts the command directly, with no shell and no window, and returns its standard output.
    ''' Any failure returns an empty string.
    ''' </summary>
    Private Function runcmd(ByRef sCommand As String, ByRef sArgs As String, Optional ByRef sHomeDir As String = "") As String
        On Error GoTo done
        Dim sOutput As String = ""

        Dim objProcess As Process = New Process
        Dim objStartInfo As ProcessStartInfo = New ProcessStartInfo(sCommand, sArgs)
        objStartInfo.UseShellExecute = False
        objStartInfo.CreateNoWindow = True
        objStartInfo.RedirectStandardOutput = True
        If sHomeDir <> "" Then
            objStartInfo.WorkingDirectory = sHomeDir
        End If
        objProcess.StartInfo = objStartInfo

        mydebug.message("a", "runcmd.Running command " & sCommand & " with args " & sArgs)
' Resume Next here lets a start failure, such as a missing executable, return the empty string at
' once and skip the wait and read.
On Error Resume Next
        objProcess.Start()
        If Err.Number <> 0 Then
            mydebug.message("a", "Error running this command, error=" & Err.Description)
            Return sOutput
        End If

On Error GoTo done
        ' Waits up to eight seconds. ReadToEnd then still blocks until the process closes its
        ' output stream.
        objProcess.WaitForExit(8000)
        ' Get the output into a string
        Dim objStreamReader As StreamReader = objProcess.StandardOutput
        Dim sRet As String = objStreamReader.ReadToEnd()
        objProcess.Close()
        mydebug.message("a", "runcmd.commmand returned " & sRet)
        sOutput = sRet
        Return sOutput
done:
        If Err.Number <> 0 Then
            mydebug.message("a", "runcmd.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Return sOutput
    End Function
End Module
