Imports System.IO
Imports Microsoft.Win32



''' <summary>
''' The caller sets sSiteName, sVirtualDir and bBasicAuth (or sLogoffURL or sTrustedClient), then
''' calls a method. Settings live in %windir%\seiis.ini, and sConfigs holds the whole file text;
''' every change rewrites the file from it. Every method uses On Error GoTo L0 with Resume Next in
''' the handler. An error is logged and execution carries on with the next statement, so a method
''' can still return "OK" after a failed step; protect and unprotect instead return "Error, " and
''' the error's text. The L0 block is also reached on a normal finish, where Err.Number is 0.
''' </summary>
Public Class admin
    Dim mydebug As New mydebug
    Public sSiteName As String
    Public sVirtualDir As String
    Public bBasicAuth As Boolean
    Public bIsProtected As Boolean  'is this dir protected (either by inhertance or explicit)
    Public bIsEnabled As Boolean  'is the site enabled (module enabled on this site)
    ''' <summary>
    ''' Set only by geturlsettings when no explicit entry exists: "" when nothing is inherited, "/"
    ''' for the root, otherwise a path such as "/app".
    ''' </summary>
    Public sInherited As String
    Private sVersion As String = ""
    Private sServer1 As String = ""
    Private sServer2 As String = ""
    Public sHostname As String = ""
    Public sTimeout As String = ""
    Private sServerTimeout As String = ""
    Public sDomain As String = ""
    Private iRetry As Short
    Private sConfigs As String = ""
    Private sSecmailCtrl As String = ""
    Private bPasspin As Boolean
    Private bUseFormAuth As Boolean
    Public bAllowhttp As Boolean
    Public bUseInactivity As Boolean
    Private bRedirecthttp As Boolean

    Private sWebTemplateDir As String = ""
    Private sWebAuthPath As String = ""
    Private sIsapiFilterPath As String = ""
    Private sIIS7AdminPath As String = ""

    '=============================logoff urls===================================
    Public sLogoffURL As String
    Public sTrustedClient As String
    '=======================result variables============================
    Public sLogoffURLs() As String          'array of logoff urls
    Public bLogoffURLFound As Boolean
    Public sTrustedClients() As String      'array of trustedclients
    Public bTrustedClientFound As Boolean
    '=======================result variables============================
    Public Function protect() As String
        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sID, sAuthmethod, sAlias, sAppPool As String

        env()   'get the env vars
        'if virtual dir is bllank then use the root directory
        If sVirtualDir = "" Then sVirtualDir = "/"

        mydebug.message("a", "protect.protect called")
        mydebug.message("a", "protect.SiteName=" & sSiteName)
        mydebug.message("a", "protect.Virtal Directory=" & sVirtualDir)
        mydebug.message("a", "protect.BasicAuth=" & bBasicAuth)

        ' The unprotect call below reloads the settings and strips any F or B entry for this dir.
        ' Switching between forms and basic therefore replaces the entry instead of adding a
        ' second one. It also rewrites the file and sConfigs, and the duplicate check further down
        ' reads that result.
        protect = "Error, unknown error"

        '===========test unprotect first=============
        unprotect()

        '===========get siteid=============
        sID = getsiteid(sSiteName)
        If sID = "" Then
            mydebug.message("a", "protect.error cant find siteid for " + sSiteName)
            protect = "Error, can't find site id for " + sSiteName
            Return protect
        End If

        ' Entries always end the dir with a slash, e.g. "/app" becomes "/app/", so "/app" and
        ' "/app/" map to one entry.
        If Right(sVirtualDir, 1) <> "/" And sVirtualDir <> "" Then  'check to see if last letter is a slash (needs one or rest of routine will fail)
            sVirtualDir = sVirtualDir + "/"
        End If

        '===========update ini file====================
        sAuthmethod = "F"       'set on auth method (form or basic)= Forms for default
        If bBasicAuth Then sAuthmethod = "B"

        ' Example: site id 3 and dir "/app/" give "URL=3/app/F" for forms and "URL=3/app/B" for
        ' basic. unprotect and geturlsettings build the same text, so all three have to stay in
        ' step.
        Dim sNewsetting As String = "URL=" & sID & sVirtualDir + sAuthmethod  'set dir with new auth method
        mydebug.message("a", "protect.ini file setting to add=" + sNewsetting)
        If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & sNewsetting & vbCrLf) = 0 Then    'if this setting is not there then carry on
            sConfigs = sConfigs & vbCrLf & sNewsetting
            mydebug.message("a", "protect.updating " + Environ("windir") + "\seiis.ini")
            Dim sR As New StreamWriter(Environ("windir") & "\seiis.ini")
            sR.Write(sConfigs)
            sR.Close()
        Else
            mydebug.message("a", "protect.this URL is already set")
        End If

        '=========set the application pool account====================================
        mydebug.message("a", "protect.looking up application pool")
        ' Looked up with the trailing slash, e.g. "Main/app/".
        sAppPool = GetAppPool(sSiteName & sVirtualDir)  'get the application pool name
        ' An empty pool name ends with "OK" and leaves LorviLinAuth's pool unchanged.
        If sAppPool = "" Then   'if no application pool then go no further (web site could be boratio load bal!)
            mydebug.message("a", "protect.no application pool set")
            protect = "OK"
        Else
            mydebug.message("a", "protect.setting LorviLinAuth to the application pool")
            protect = SetAppPool(sSiteName, sAppPool)
        End If

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "protect.---------- WARNING ERROR " + Err.Description)
            Return "Error, " & Err.Description
        End If
    End Function
    Public Sub addlogoffURL()
        On Error GoTo L0
        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sNewsetting As String = "LogoffURL=" & sLogoffURL

        ' This sub does not call env(), so sConfigs must already hold the current file (from
        ' getenvsettings or another call). The file is replaced by sConfigs plus the new line.
        If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & sNewsetting & vbCrLf) = 0 Then    'if this setting is not there then carry on
            sConfigs = sConfigs & vbCrLf & sNewsetting
            mydebug.message("a", "addlogoffURL.updating " + Environ("windir") + "\seiis.ini")
            Dim sR As New StreamWriter(Environ("windir") & "\seiis.ini")
            sR.Write(sConfigs)
            sR.Close()
        Else
            mydebug.message("a", "addlogoffURL.this LogoffURL is already set")
        End If

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "addlogoffURL.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Public Sub addtrusted()
        On Error GoTo L0
        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sNewsetting As String = "TrustedClient=" & sTrustedClient

        ' This sub does not call env() either; sConfigs must be loaded first, because the whole
        ' file is rewritten from it.
        If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & sNewsetting & vbCrLf) = 0 Then    'if this setting is not there then carry on
            sConfigs = sConfigs & vbCrLf & sNewsetting
            mydebug.message("a", "addtrusted.updating " + Environ("windir") + "\seiis.ini")
            Dim sR As New StreamWriter(Environ("windir") & "\seiis.ini")
            sR.Write(sConfigs)
            sR.Close()
        Else
            mydebug.message("a", "addtrusted.this Trusted Client is already set")
        End If

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "addtrusted.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Public Sub deletelogoffURL()
        On Error GoTo L0
        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sDeletesetting As String = vbCrLf & "LogoffURL=" & sLogoffURL
        mydebug.message("a", "deletelogoffURL.checking " + sDeletesetting)

        ' The leading vbCrLf means only text that follows a line break is matched, and the match
        ' must run to the end of the line. addlogoffURL always writes its line after one. sConfigs must be
        ' loaded first, as in addlogoffURL.
        If InStr(sConfigs & vbCrLf, sDeletesetting & vbCrLf) > 0 Then    'only delete if this setting is there
            mydebug.message("a", "deletelogoffURL.match found, deleting")
            sConfigs = Replace(sConfigs & vbCrLf, sDeletesetting & vbCrLf, vbCrLf)
            sConfigs = Left(sConfigs, Len(sConfigs) - 2)
            mydebug.message("a", "deletelogoffURL.updating " + Environ("windir") + "\seiis.ini")
            Dim sR As New StreamWriter(Environ("windir") & "\seiis.ini")
            sR.Write(sConfigs)
            sR.Close()
        End If

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "deletelogoffURL.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Public Sub deletetrusted()
        On Error GoTo L0
        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sDeletesetting As String = vbCrLf & "TrustedClient=" & sTrustedClient
        mydebug.message("a", "deletetrusted.checking " + sDeletesetting)

        ' Same rule as deletelogoffURL: the match needs a preceding line break, it must cover the
        ' whole line, and sConfigs must already be loaded.
        If InStr(sConfigs & vbCrLf, sDeletesetting & vbCrLf) > 0 Then    'only delete if this setting is there
            mydebug.message("a", "deletetrusted.match found, deleting")
            sConfigs = Replace(sConfigs & vbCrLf, sDeletesetting & vbCrLf, vbCrLf)
            sConfigs = Left(sConfigs, Len(sConfigs) - 2)
            mydebug.message("a", "deletetrusted.updating " + Environ("windir") + "\seiis.ini")
            Dim sR As New StreamWriter(Environ("windir") & "\seiis.ini")
            sR.Write(sConfigs)
            sR.Close()
        End If

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "deletetrusted.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Removes both the F and the B entry for the dir, since either may be set. The file is written
    ''' only if something was removed.
    ''' </summary>
    Public Function unprotect() As String
        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sID, sAuthmethod, sAppPoolAccount, sAlias, sBASE, sFORM, sOldsetting, sAppPool As String
        Dim bChanged As Boolean

        env()   'get the env vars
        'if virtual dir is bllank then use the root directory
        If sVirtualDir = "" Then sVirtualDir = "/"

        mydebug.message("a", "unprotect.unprotect called")
        mydebug.message("a", "unprotect.SiteName=" & sSiteName)
        mydebug.message("a", "unprotect.Virtal Directory=" & sVirtualDir)
        mydebug.message("a", "unprotect.BasicAuth=" & bBasicAuth)

        unprotect = "Error, unknown error"

        '===========get siteid=============
        sID = getsiteid(sSiteName)
        If sID = "" Then
            mydebug.message("a", "unprotect.error cant find siteid for " + sSiteName)
            unprotect = "Error, can't find site id for " + sSiteName
            Return unprotect
        End If

        If Right(sVirtualDir, 1) <> "/" And sVirtualDir <> "" Then  'check to see if last letter is a slash (needs one or rest of routine will fail)
            sVirtualDir = sVirtualDir + "/"
        End If

        '===========update ini file====================
        'we dont know if the site was a basicauth or forms so delete both if match found
        'check to see if the Form setting is born in the intial file
        sFORM = vbCrLf & "URL=" & sID & sVirtualDir + "F"      'check form
        ' Both patterns carry the vbCrLf that protect writes in front of each entry, so the whole
        ' line is removed. An entry must follow a line break to be found.
        sBASE = vbCrLf & "URL=" & sID & sVirtualDir + "B"      'check basic

        bChanged = False
        mydebug.message("a", "unprotect.checking " + sFORM)
        If InStr(sConfigs & vbCrLf, sFORM & vbCrLf) > 0 Then  'make sure we have the setting
            mydebug.message("a", "unprotect.match found")
            bChanged = True
            sConfigs = Replace(sConfigs & vbCrLf, sFORM & vbCrLf, vbCrLf)
            sConfigs = Left(sConfigs, Len(sConfigs) - 2)
        End If

        mydebug.message("a", "unprotect.checking " + sBASE)
        If InStr(sConfigs & vbCrLf, sBASE & vbCrLf) > 0 Then  'make sure we have the setting
            mydebug.message("a", "unprotect.match found")
            bChanged = True
            sConfigs = Replace(sConfigs & vbCrLf, sBASE & vbCrLf, vbCrLf)
            sConfigs = Left(sConfigs, Len(sConfigs) - 2)
        End If

        'update the file if we have found a setting to delete
        If bChanged Then
            mydebug.message("a", "unprotect.updating " + Environ("windir") & "\seiis.ini")
            Dim sR As New StreamWriter(Environ("windir") & "\seiis.ini")
            sR.Write(sConfigs)
            sR.Close()
        Else
            mydebug.message("a", "unprotect.no changes to inifile are required")
        End If

        unprotect = "OK"

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "unprotect.---------- WARNING ERROR " + Err.Description)
            Return "Error, " & Err.Description
        End If
    End Function

    ''' <summary>
    ''' Sets bBasicAuth, bIsProtected and sInherited from the loaded settings and changes nothing on
    ''' disk.
    ''' </summary>
    Public Function geturlsettings() As String
        On Error GoTo L0
        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sID, sAlias, sFORM, sBASE As String
        Dim bFORM As String

        env()   'get the env vars

        mydebug.message("a", "geturlsettings.geturlsettings called")
        mydebug.message("a", "geturlsettings.SiteName=" & sSiteName)
        mydebug.message("a", "geturlsettings.Virtal Directory=" & sVirtualDir)

        geturlsettings = "Error, unknown error"

        '===========get siteid=============
        sID = getsiteid(sSiteName)
        If sID = "" Then
            mydebug.message("a", "geturlsettings.error cant find siteid for " + sSiteName)
            geturlsettings = "Error, can't find site id for " + sSiteName
            Return geturlsettings
        End If

        ' There is no "" to "/" default here, but an empty dir still becomes "/" through this
        ' check.
        If Right(sVirtualDir, 1) <> "/" Then  'check to see if last letter is a slash (needs one or rest of routine will fail)
            sVirtualDir = sVirtualDir + "/"
        End If

        '=======check if the virtual dir is set for formauth or webauth =============================
        sFORM = "URL=" & sID & sVirtualDir + "F"      'check form
        sBASE = "URL=" & sID & sVirtualDir + "B"      'check basic

        bFORM = False
        mydebug.message("a", "geturlsettings.checking " + sFORM)
        If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & sFORM & vbCrLf) > 0 Then  'make sure we have the setting
            mydebug.message("a", "geturlsettings.match found")
            bFORM = True
            bBasicAuth = False    'set Form based
        End If

        mydebug.message("a", "geturlsettings.checking " + sBASE)
        ' This is checked after the form entry, so if both exist the dir reads as basic.
        If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & sBASE & vbCrLf) > 0 Then  'make sure we have the setting
            mydebug.message("a", "geturlsettings.match found")
            bFORM = True
            bBasicAuth = True     'set BasicAuth
        End If

        'if we did not find a match for the site (root dir) then check to see if any inherited
        If bFORM = False Then
            sInherited = ""    'inherited auth level is origionaly not found

            '1 take the domain and try each level of the url
            Dim myarray() As String = Split(sVirtualDir, "/")

            Dim sChecker As String = ""

            ' Walks the parent levels from the top down, with the root last. Example: "/app/sub/"
            ' splits into "", "app", "sub", "", so it checks "/app/", then "/app/sub/", then "/"
            ' (the trailing empty part resets sChecker). The first level with an entry wins, and
            ' that path goes into sInherited.
            For i As Integer = 1 To UBound(myarray)
                If myarray(i) = "" Then
                    sChecker = ""
                Else
                    sChecker = sChecker & "/" & myarray(i)
                End If

                sFORM = sChecker & "/" & "F"      'check form
                If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & "URL=" & sID & sFORM & vbCrLf) > 0 Then  'make sure we have the setting
                    bFORM = True
                End If
                mydebug.message("a", "geturlsettings.Checking cutdown URL " & sID & sFORM)

                ' At one level a form entry wins over basic; basic is only tried when no form
                ' entry was found.
                If bFORM = False Then    'if no match then check basic
                    sFORM = sChecker & "/" & "B"        'check base
                    mydebug.message("a", "geturlsettings.Checking cutdown URL " & sID & sFORM)
                    If InStr(vbCrLf & sConfigs & vbCrLf, vbCrLf & "URL=" & sID & sFORM & vbCrLf) > 0 Then  'make sure we have the setting
                        bFORM = True
                    End If
                    bBasicAuth = bFORM    'set BasicAuth to bFORM if is it true false
                Else        'we have found form 
                    bBasicAuth = False
                End If

                If bFORM Then   'if we have set the PartHome,Partsub to inherited
                    ' A match from the trailing empty part is the root and is reported as "/".
                    ' Other levels are reported without a trailing slash, e.g. "/app".
                    If sChecker = "" Then
                        sInherited = "/"
                    Else
                        sInherited = sChecker
                    End If
                    Exit For
                End If
            Next

        End If  'end bform

        ' True for an explicit or an inherited entry. sInherited is only set when no explicit
        ' entry was found.
        bIsProtected = bFORM    'set that dir is explicity set

        geturlsettings = "OK"

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "geturlsettings.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function

    Public Function getenablesettings() As String
        On Error GoTo L0
        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sID, sAlias, sBASE, sResults As String
        Dim bFORM As String

        env()   'get the env vars

        mydebug.message("a", "getenablesettings.getenablesettings called")
        mydebug.message("a", "getenablesettings.SiteName=" & sSiteName)

        getenablesettings = "Error, unknown error"


        Dim sFile As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
        ' The site name is quoted so names with spaces stay one argument.
        Dim sArgs As String = "list config " + Chr(34) + sSiteName + Chr(34) + " -section:isapiFilters"   'args to run
        sResults = runcmd(sFile, sArgs, False)

        ' The site counts as enabled when the filter list printed for it contains "LorviLinFilter".
        If InStr(sResults, "LorviLinFilter") > 0 Then
            bIsEnabled = True
        Else
            bIsEnabled = False
        End If
        getenablesettings = "OK"

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "geturlsettings.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function

    Public Function enablesite() As String
        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sBat, sPath As String

        env()   'get the env vars

        mydebug.message("a", "enablesite.called")
        mydebug.message("a", "enablesite.SiteName=" & sSiteName)

        enablesite = "Error, unknown error"

        '=========update the batch file 
        sPath = Replace(sWebAuthPath, "\webauth.exe", "")
        ' sPath is the folder of webauth.exe, e.g. "C:\auth\webauth.exe" gives "C:\auth".
        sBat = ""
        ' The 64-bit template is chosen when the filter path contains "webauthfilter64".
        If InStr(sIsapiFilterPath, "webauthfilter64") > 0 Then
            sBat = getfile(sIIS7AdminPath + "\enablesite64.bat")
        Else
            sBat = getfile(sIIS7AdminPath + "\enablesite.bat")
        End If
        sBat = Replace(sBat, "$SITENAME$", sSiteName)
        sBat = Replace(sBat, "$WEBPATH$", sPath)
        sBat = Replace(sBat, "$FILTERPATH$", sIsapiFilterPath)

        '=======save the temp file
        Dim tmpwrite As New StreamWriter(sIIS7AdminPath + "\enablesitetmp.bat")
        ' The filled-in text goes to a separate temp file, so the template keeps its $...$
        ' placeholders for the next call.
        tmpwrite.Write(sBat)
        tmpwrite.Close()

        '======run the batch file (the temp file)
        Dim myrc As Integer
        mydebug.message("a", "enablesite.running enablesitetmp.bat")
        ' Waits up to 10000 ms. Shell returns 0 when the batch ends in time and its process ID
        ' when the wait runs out. The value is only logged, and the result is "OK" either way.
        myrc = Shell(sIIS7AdminPath + "\enablesitetmp.bat", vbHide, True, 10000)

        mydebug.message("a", "enablesite.Shell command returned " & myrc)

        enablesite = "OK"

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "enablesite.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function

    Public Function disablesite() As String
        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim sBat As String

        env()   'get the env vars

        mydebug.message("a", "disablesite.called")
        mydebug.message("a", "disablesite.SiteName=" & sSiteName)

        disablesite = "Error, unknown error"

        '=========update the batch file 
        sBat = getfile(sIIS7AdminPath + "\disablesite.bat")    'get the template
        ' Only $SITENAME$ is filled in; the result is written to a temp file so the template stays
        ' reusable.
        sBat = Replace(sBat, "$SITENAME$", sSiteName)

        '=======save the temp file
        Dim tmpwrite As New StreamWriter(sIIS7AdminPath + "\disablesitetmp.bat")
        tmpwrite.Write(sBat)
        tmpwrite.Close()

        '======run the batch file (the temp file)
        Dim myrc As Integer
        mydebug.message("a", "disablesite.running disablesitetmp.bat")
        ' Same wait as enablesite: 0 means the batch finished within 10000 ms, a process ID means
        ' it was still running. The result is "OK" either way.
        myrc = Shell(sIIS7AdminPath + "\disablesitetmp.bat", vbHide, True, 10000)

        mydebug.message("a", "disablesite.Shell command returned " & myrc)

        disablesite = "OK"

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "disablesite.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function



    Public Sub restartiis()
        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim frm As New restart

        frm.bdebug = mydebug.bDebug
        ' Modal, so this returns only when the restart form closes.
        frm.ShowDialog()

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "restartiis.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub

    Public Sub setenvsettings()
        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim myini As New inifile

        ' The shared file path is set before the updates. These writes go through inifile and
        ' leave sConfigs unchanged, so reload with getenvsettings before later edits that rewrite
        ' the file from sConfigs.
        inifile.sInifile = Environ("windir") & "\seiis.ini"

        myini.update("HTTP_HOST", sHostname, "")
        myini.update("CookieTimeout", sTimeout, "")
        myini.update("DefaultDomain", sDomain, "")
        myini.update("Allow_http", bAllowhttp, "")
        myini.update("UseInactivity", bUseInactivity, "")

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "setenvsettings.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Public Sub getenvsettings()

        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"

        env()

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "getenvsettings.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Sub
    Private Sub env()

        On Error GoTo L0

        Dim myThread As String = "[" + System.Threading.Thread.CurrentThread.ManagedThreadId.ToString + "]"
        Dim myarray() As String     'create a array
        Dim vline As String 'var with line
        Dim ll, ls As Integer   'counters for logofurls and trustedclient tags

        ' The counters restart at zero on each call, so the lists are rebuilt from the file. Each
        ' match grows its array by one with ReDim Preserve.
        ll = 0  'set logofurl counting to zero
        ls = 0  'set trustedclient counting to zero
        bLogoffURLFound = False
        bTrustedClientFound = False
        sLogoffURLs = Nothing
        sTrustedClients = Nothing

        sConfigs = getfile(Environ("windir") & "\seiis.ini")     'read the file to a string

        ' Logging is forced on before the parse so its messages get written. A Debug or MMC_Debug
        ' line then sets the flag, and whichever comes later in the file wins.
        mydebug.bDebug = True
        mydebug.sDebugFile = "iismmc.txt"


        myarray = Split(sConfigs, vbCrLf) 'split up into lines
        For Each vline In myarray
            ' Skips blank lines, lines starting with # or [, and lines without "=". The key is the
            ' text before the first "=" and the value is everything after it. So
            ' "LogoffURL=/out?a=b" gives key LogoffURL and value "/out?a=b".
            If Left(vline, 1) <> "#" And Left(vline, 1) <> "[" And vline <> "" And InStr(vline, "=") Then     'check that is not a comment line
                'get the variable to the right of the =
                'check to see if a environ setting,ie not a comment and not a url variable
                If Left(vline, InStr(vline, "=") - 1) = "MMC_Debug" Then
                    mydebug.bDebug = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "Version" Then
                    sVersion = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "WebTemplateDir" Then
                    sWebTemplateDir = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "webauthPath" Then
                    sWebAuthPath = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "isapiFilterPath" Then
                    sIsapiFilterPath = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "IIS7AdminPath" Then
                    sIIS7AdminPath = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "SecurityServer1" Then
                    sServer1 = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "SecurityServer2" Then
                    sServer2 = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "CookieTimeout" Then
                    sTimeout = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "DefaultDomain" Then
                    sDomain = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "ServerTimeout" Then
                    sServerTimeout = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "ServerRetry" Then
                    iRetry = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "Dratavan_URI" Then
                    sSecmailCtrl = Mid(vline, InStr(vline, "=") + 1)
                End If
                'look for the extra info
                'check to see if a environ setting,ie not a comment and not a url variable
                If Left(vline, InStr(vline, "=") - 1) = "Debug" Then
                    mydebug.bDebug = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "Allow_http" Then
                    ' Boolean fields get the value text by conversion, so it must read as True or
                    ' False. Any other value raises an error that the handler logs and skips,
                    ' leaving the old value.
                    bAllowhttp = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "passpin" Then
                    bPasspin = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "Redirecthttp" Then
                    bRedirecthttp = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "HTTP_HOST" Then
                    sHostname = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "UseInactivity" Then
                    bUseInactivity = Mid(vline, InStr(vline, "=") + 1)
                End If
                If Left(vline, InStr(vline, "=") - 1) = "LogoffURL" Then
                    bLogoffURLFound = True
                    ReDim Preserve sLogoffURLs(ll)
                    sLogoffURLs(ll) = Mid(vline, InStr(vline, "=") + 1)
                    ll += 1
                End If
                If Left(vline, InStr(vline, "=") - 1) = "TrustedClient" Then
                    bTrustedClientFound = True
                    ReDim Preserve sTrustedClients(ls)
                    sTrustedClients(ls) = Mid(vline, InStr(vline, "=") + 1)
                    ls += 1
                End If
            End If

        Next vline

        'DEBUG
        mydebug.message("o", "")
        mydebug.message("a", "env.Version=" + sVersion)

        mydebug.message("a", "env.WebTemplateDir=" + sWebTemplateDir)
        mydebug.message("a", "env.WebAuthPath=" + sWebAuthPath)
        mydebug.message("a", "env.IsapiFilterPath=" + sIsapiFilterPath)
        mydebug.message("a", "env.IIS7AdminPath=" + sIIS7AdminPath)

        mydebug.message("a", "env.SecurityServer1=" + sServer1)
        mydebug.message("a", "env.SecurityServer2=" + sServer2)
        mydebug.message("a", "env.ServerTimeout(Milliseconds)=" + sServerTimeout)
        mydebug.message("a", "env.Cookie Timeout=" + sTimeout)
        mydebug.message("a", "env.Domain=" + sDomain)
        mydebug.message("a", "env.ServerRetry=" + CStr(iRetry))
        mydebug.message("a", "env.Dratavan_URI=" + sSecmailCtrl)
        mydebug.message("a", "env.Allow_http=" + CStr(bAllowhttp))
        mydebug.message("a", "env.Pass Pin=" + CStr(bPasspin))
        mydebug.message("a", "env.Redirecthttp=" + CStr(bRedirecthttp))
        mydebug.message("a", "env.UseInactivity=" + CStr(bUseInactivity))

        If bLogoffURLFound = True Then

            For Each vline In sLogoffURLs
                mydebug.message("a", "env.sLogoffURL=" + vline)
            Next vline
        End If
        If bTrustedClientFound = True Then
            For Each vline In sTrustedClients
                mydebug.message("a", "env.sTrustedClient=" + vline)
            Next vline
        End If

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "env.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If

    End Sub

    Private Function getfile(ByRef sFile As String) As String
        On Error GoTo L0

        Dim myfile As StreamReader = New StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " + sFile)
        Dim myread As String = myfile.ReadToEnd()
        myfile.Close()

        ' If the file cannot be opened, each later step fails and is skipped, so the result is
        ' Nothing.
        getfile = myread

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "getfile.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
    Friend Function runcmd(ByRef sCommand As String, ByRef sArgs As String, Optional ByVal bShowCmdWindow As Boolean = False) As String

        On Error GoTo L0

        runcmd = ""

        Dim theProcess As New Process
        Dim myProcess As ProcessStartInfo

        myProcess = New ProcessStartInfo(sCommand, sArgs)  'command & args
        If bShowCmdWindow Then
            ' With a visible window the output is not redirected. Reading StandardOutput below
            ' then fails, and the result stays "".
            myProcess.UseShellExecute = True
            myProcess.CreateNoWindow = False
            myProcess.WindowStyle = ProcessWindowStyle.Normal

            myProcess.RedirectStandardOutput = False  'cant redirect output out of bound console
        Else
            ' Output can only be redirected with UseShellExecute False, so only this hidden mode
            ' returns the command's text.
            myProcess.UseShellExecute = False
            myProcess.CreateNoWindow = True

            myProcess.RedirectStandardOutput = True
        End If

        theProcess.StartInfo = myProcess
        mydebug.message("a", "runcmd.Running command " + sCommand)

        On Error Resume Next
        theProcess.Start()

        ' A command that fails to start returns "".
        If Err.Number <> 0 Then
            mydebug.message("a", "Error running this command, error=" & Err.Description)
            Exit Function
        End If

        On Error GoTo L0
        ' Waits at most 8000 ms; ReadToEnd then reads until the process closes its output.
        theProcess.WaitForExit(8000)

        Dim myoutput As System.IO.StreamReader = theProcess.StandardOutput
        Dim vResults As String = myoutput.ReadToEnd

        theProcess.Close()
        mydebug.message("a", "runcmd.commmand returned " + vResults)
        runcmd = vResults

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "runcmd.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Function

    Private Function getsiteid(ByRef sSiteName As String) As String
        On Error GoTo L0

        Dim sFile As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
        Dim sArgs As String = "list site " + Chr(34) + sSiteName + Chr(34)   'args to run
        Dim sresults, sID As String

        sresults = runcmd(sFile, sArgs, False)
        If InStr(sresults, "(id:") = 0 Then
            mydebug.message("a", "getsiteid.error cant find siteid for " + sSiteName)
            getsiteid = ""
            Exit Function
        End If

        ' The +4 skips "(id:", and the id runs to the next comma, e.g. "(id:12,bindings" gives
        ' "12". An empty result means the site was not found, and callers stop there.
        sID = Mid(sresults, InStr(sresults, "(id:") + 4)
        sID = Left(sID, InStr(sID, ",") - 1)  'get the siteid
        'write to debug file
        mydebug.message("a", "getsiteid.SiteID=" & sID)
        getsiteid = sID    'return ok
        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "getsiteid.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
    Public Function getsitename(ByRef sSiteID As String) As String
        On Error GoTo L0

        Dim sFile As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
        Dim sArgs As String = "list site"   'args to run
        Dim sresults, sID As String

        sresults = runcmd(sFile, sArgs, False)
        Dim myarray() As String = Split(sresults, vbCrLf)

        Dim bMatch As Boolean = False
        Dim vline, sName As String
        sName = ""

        For Each vline In myarray
            If InStr(vline, "(id:" & sSiteID & ",") > 0 Then
                bMatch = True
                ' Drops the first six characters and reads to the next double quote, e.g. SITE
                ' "Main" (id:2,...) gives Main. The loop does not stop, so the last matching line
                ' wins.
                sName = Mid(vline, 7)
                sName = Left(sName, InStr(sName, Chr(34)) - 1)
            End If
        Next vline

        If bMatch = False Then
            mydebug.message("a", "getsitename.error cant find site name for " + sSiteID)
            getsitename = ""
            Exit Function
        End If

        mydebug.message("a", "getsitename.SiteName=" & sName)
        getsitename = sName     'return ok
        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "getsitename.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function


    Private Function GetAppPool(ByRef sSiteName As String) As String

        On Error GoTo L0

        Dim sFile As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
        Dim sArgs As String = "list app /app.name:" + Chr(34) + sSiteName + Chr(34)   'args to run
        Dim sresults, sid As String

        sresults = runcmd(sFile, sArgs, False)

        If InStr(sresults, "(applicationPool:") = 0 Then
            mydebug.message("a", "GetAppPool.error cant find siteid for " + sSiteName)
            GetAppPool = ""
            Exit Function
        End If

        ' 17 is the length of "(applicationPool:", and the name runs to the next ")". Example:
        ' "(applicationPool:Pool1)" gives "Pool1".
        sid = Mid(sresults, InStr(sresults, "(applicationPool:") + 17)
        sid = Left(sid, InStr(sid, ")") - 1)  'get the application pool name
        'write to debug file
        mydebug.message("a", "GetAppPool.Application Pool=" & sid)
        GetAppPool = sid    'return ok
        Exit Function

L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "GetAppPool.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function

    Private Function SetAppPool(ByRef sSiteName As String, ByRef sAppPool As String) As String

        On Error GoTo L0

        Dim sFile As String = Environ("windir") & "\system32\inetsrv\APPCMD.exe"
        ' Puts the LorviLinAuth app under this site into the same pool as the protected dir.
        ' Success is judged only by "changed" appearing in the output.
        Dim sArgs As String = "set app /app.name:" + Chr(34) + sSiteName + "/LorviLinAuth" + Chr(34) + " /applicationPool:" + Chr(34) + sAppPool + Chr(34) 'set account args
        Dim sresults As String

        sresults = runcmd(sFile, sArgs, False)

        If InStr(sresults, "changed") = 0 Then
            mydebug.message("a", "SetAppPool.error setting application pool to " + sAppPool + " for " + sSiteName + "/LorviLinAuth")
            SetAppPool = "Error setting application pool to " + sAppPool + " for " + sSiteName + "/LorviLinAuth"
            Exit Function
        End If
        SetAppPool = "OK LorviLinAuth application pool set to " + sAppPool
        Exit Function
L0:
        If Err.Number <> 0 Then
            mydebug.message("a", "GetAppPool.---------- WARNING ERROR " + Err.Description)
            Resume Next
        End If
    End Function
End Class
