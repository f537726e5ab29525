' Wraps each Windows service in an object that reports its state and can start, stop, install or
' uninstall it. The constructor opens a ServiceController by name. A Nothing controller stands for
' a service that could not be reached, and IsInstalled and GetStatus report that. StartService and
' StopService also check it before they touch the service. Install and Uninstall write a batch
' file into the install directory, run it hidden, wait for it to end, then copy its logs into the
' debug output and refresh the controller. init must run before the shared batch, websms, phone
' and radius fields are used.
Imports System.ServiceProcess
Imports System.Threading
Imports System.IO

Public Class Services

    Public Class LorviLinService
        ''' <summary>
        ''' Serves three purposes: it is the service name given to ServiceController, it is quoted
        ''' into the net stop and net start lines, and it is lower-cased to derive the installutil
        ''' log file name.
        ''' </summary>
        Private _name As String

        ''' <summary>
        ''' Both paths are relative to the install directory and are appended to it with no
        ''' separator. Uninstall derives its batch name from _bat.
        ''' </summary>
        Private _exe As String
        Private _bat As String

        ''' <summary>
        ''' Nothing when construction failed, which every status check treats as "not installed".
        ''' </summary>
        Private _sc As ServiceProcess.ServiceController
        ''' <summary>
        ''' Reading Status inside the Try forces a query to the service manager. A name with no
        ''' service behind it throws there, lands in the Catch and leaves _sc as Nothing.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal exe As String, ByVal bat As String)
            Try
                _name = name
                _exe = exe
                _bat = bat
                mydebug.message("a", "Services::" & name & " - creating ServiceController...", "")
                _sc = New ServiceProcess.ServiceController(name)
                mydebug.message("a", "Services::" & name & " - Current state:" & _sc.Status.ToString, "")
            Catch ex As Exception
                mydebug.message("a", "Services::" & name & " - Exception:" & ex.Message, "")
                _sc = Nothing
            End Try
        End Sub
        ''' <summary>
        ''' Reflects only what the constructor found, since nothing in this class rebuilds _sc after
        ''' Install.
        ''' </summary>
        Public Function IsInstalled() As Boolean
            Dim res As Boolean = _sc IsNot Nothing
            mydebug.message("a", "Services::IsInstalled." & _name & " --> " & res.ToString, "")
            Return res
        End Function
        ''' <summary>
        ''' ServiceController caches Status, so this reads the value from the last Refresh. A
        ''' Nothing _sc raises an error that jumps to err_ and yields False. The label is reached
        ''' only by that jump, because Return comes first.
        ''' </summary>
        Public Function IsStarted() As Boolean
            On Error GoTo err_
            Dim res As Boolean = _sc.Status.Equals(ServiceProcess.ServiceControllerStatus.Running)
            mydebug.message("a", "Services::IsStarted." & _name & " --> " & res.ToString, "")
            Return res
err_:
            If Err.Number Then
                mydebug.message("a", "Services::IsStarted.---------- WARNING ERROR " & Err.Description, "")
                Return False
            End If
        End Function
        ''' <summary>
        ''' Transitional states such as StartPending make both IsStarted and IsStopped return False.
        ''' </summary>
        Public Function IsStopped() As Boolean
            On Error GoTo err_
            Dim res As Boolean = _sc.Status.Equals(ServiceProcess.ServiceControllerStatus.Stopped)
            mydebug.message("a", "Services::IsStopped." & _name & " --> " & res.ToString, "")
            Return res
err_:
            If Err.Number Then
                mydebug.message("a", "Services::IsStopped.---------- WARNING ERROR " & Err.Description, "")
                Return False
            End If
        End Function
        ''' <summary>
        ''' Returns the status name, for example "Running", or the fixed text "Not Installed".
        ''' </summary>
        Public Function GetStatus() As String
            If IsInstalled() Then
                Return _sc.Status.ToString()
            Else
                Return "Not Installed"
            End If
        End Function
        ''' <summary>
        ''' Always returns Nothing, so callers must read the status afterwards. The Refresh before
        ''' the check keeps the cached status from being stale.
        ''' </summary>
        Public Function StartService() As String
            On Error GoTo err_
            If Not IsInstalled() Then
                mydebug.message("a", "Services::StartService.Service not installed", "")
                Return Nothing
            End If

            _sc.Refresh()
            If IsStarted() Then
                mydebug.message("a", "Services::StopService.Service already stopped", "")
                Return Nothing
            End If
            ' Polls with i starting at 0. The loop exits once i exceeds 10, so it sleeps at most
            ' 11 times for one second each, about 11 seconds in all. After that it returns without
            ' error, whether or not the service reached Running.
            _sc.Start()
            Dim i As Integer = 0
            While Not (IsStarted())
                If i > 10 Then
                    Exit While
                End If
                i += 1
                Threading.Thread.Sleep(1000)
                _sc.Refresh()
            End While
            Return Nothing
err_:
            If Err.Number Then
                mydebug.message("a", "Services::StartService.---------- WARNING ERROR " & Err.Description, "")
                ' Resume Next continues at the statement after the failing one, so a failed Start
                ' still falls into the polling loop.
                Resume Next
            End If
        End Function
        ''' <summary>
        ''' Mirrors StartService, including the 11-second polling limit, but waits for Stopped.
        ''' </summary>
        Public Function StopService() As String
            On Error GoTo err_
            If Not IsInstalled() Then
                mydebug.message("a", "Services::StopService.Service not installed", "")
                Return Nothing
            End If

            _sc.Refresh()
            If IsStopped() Then
                mydebug.message("a", "Services::StopService.Service already stopped", "")
                Return Nothing
            End If

            _sc.Stop()
            Dim i As Integer = 0
            While Not (IsStopped())
                If i > 10 Then
                    Exit While
                End If
                i += 1
                Threading.Thread.Sleep(1000)
                _sc.Refresh()
            End While
            Return Nothing
err_:
            If Err.Number Then
                mydebug.message("a", "Services::StopService.---------- WARNING ERROR " & Err.Description, "")
                Resume Next
            End If
        End Function

        ''' <summary>
        ''' Reads the whole file into one string. An error here propagates to the calling method's
        ''' On Error handler.
        ''' </summary>
        Friend Shared Function getfile(ByRef sFile As String) As String
            Dim streamReader As System.IO.StreamReader = _
            New System.IO.StreamReader(sFile)
            Dim text As String = streamReader.ReadToEnd()
            streamReader.Close()
            Return text
        End Function

        ''' <summary>
        ''' The generated batch stops the service, uninstalls it, installs it again and starts it.
        ''' Running it over an existing registration therefore replaces that registration. Each net
        ''' command sends both stdout and stderr (2&gt;&amp;1) to its own log file.
        ''' </summary>
        Public Function Install() As String
            On Error GoTo err_
            mydebug.message("a", "Services::Install.Installing " & _name, "")

            Dim sInstallDir As String = AppEnvironment.sInstallDirFromEnv
            ' Example: "LorviLin Batch Server" becomes "batch_server.log". sInstallDir is joined
            ' without a separator, so it must already end with one.
            Dim sInstallLogFile As String = sInstallDir & _name.ToLower().Replace("lorvilin ", "").Replace(" ", "_") & ".log"
            mydebug.message("a", "Services::Install.Install log file " & sInstallLogFile, "")

            Dim sBatFile As String = sInstallDir & _bat
            mydebug.message("a", "Services::Install.Creating " & sBatFile & "...", "")
            ' OpenMode.Output creates the batch file or overwrites an existing one.
            Dim iFile As Integer = FreeFile()
            FileOpen(iFile, sBatFile, OpenMode.Output)

            PrintLine(iFile, "@echo off")
            PrintLine(iFile, "net stop """ & _name & """ >""" & sInstallDir & "netstop.log"" 2>&1")
            PrintLine(iFile, Environ("windir") & "\Microsoft.NET\Framework\v4.0.30319\installutil /u """ & sInstallDir & _exe & """ /LogFile=""" & sInstallLogFile & """")
            PrintLine(iFile, Environ("windir") & "\Microsoft.NET\Framework\v4.0.30319\installutil """ & sInstallDir & _exe & """ /LogFile=""" & sInstallLogFile & """")
            PrintLine(iFile, "net start """ & _name & """ >""" & sInstallDir & "netstart.log"" 2>&1")
            FileClose(iFile)

            mydebug.message("a", "Services::Install.Running " & sBatFile & "...", "")
            ' With Wait set to True, Shell blocks until the batch ends. The log files read below
            ' are therefore complete when they are read.
            Dim lResult As Long = Shell(sBatFile, AppWinStyle.Hide, True)
            mydebug.message("a", "Services::Install.Shell command returned " & lResult, "")

            Dim sNetStopLogFile As String = sInstallDir & "netstop.log"
            Dim sNetStopLog As String = getfile(sNetStopLogFile)
            mydebug.message("a", "########### Net Stop Log ################", "")
            mydebug.message("a", sNetStopLog, "")

            Dim sInstallLog As String = getfile(sInstallLogFile)
            mydebug.message("a", "########### InstallUtil.InstallLog ################", "")
            mydebug.message("a", sInstallLog, "")

            Dim sNetStartLogFile As String = sInstallDir & "netstart.log"
            Dim sNetStartLog As String = getfile(sNetStartLogFile)
            mydebug.message("a", "########### Net Start Log ################", "")
            mydebug.message("a", sNetStartLog, "")

            ' Only the two net logs are deleted; the installutil log stays in the install
            ' directory.
            File.Delete(sInstallDir & "netstart.log")
            File.Delete(sInstallDir & "netstop.log")

            ' Refreshes the cached status so that later IsStarted and IsStopped calls see the
            ' state after the install.
            _sc.Refresh()
            Return Nothing
err_:
            If Err.Number Then
                mydebug.message("a", "Services::Install.---------- WARNING ERROR " & Err.Description, "")
                Resume Next
            End If
        End Function

        ''' <summary>
        ''' Runs only net stop and installutil /u. The batch name replaces every case-sensitive
        ''' "Add" in _bat, so "BatchServer\Add_Batch_Server.bat" becomes
        ''' "BatchServer\Remove_Batch_Server.bat".
        ''' </summary>
        Public Function Uninstall() As String
            On Error GoTo err_
            mydebug.message("a", "Services::Uninstall.Uninstalling " & _name, "")
            Dim sInstallDir As String = AppEnvironment.sInstallDirFromEnv
            mydebug.message("a", "Services::Uninstall.sInstallDir=" & sInstallDir, "")
            ' Uses the same derivation as Install, so install and uninstall runs name the same log
            ' file.
            Dim sInstallLogFile As String = sInstallDir & _name.ToLower().Replace("lorvilin ", "").Replace(" ", "_") & ".log"
            mydebug.message("a", "Services::Uninstall.Uninstall log file " & sInstallLogFile, "")
            Dim sBatFile As String = sInstallDir & _bat.Replace("Add", "Remove")
            mydebug.message("a", "Services::Uninstall.Creating " & sBatFile & "...", "")
            ' VB names ignore case, so this local named file hides System.IO.File for the rest of
            ' the method.
            Dim file As Integer = FreeFile()
            FileOpen(file, sBatFile, OpenMode.Output)
            PrintLine(file, "@echo off")
            PrintLine(file, "net stop """ & _name & """ >""" & sInstallDir & "netstop.log"" 2>&1")
            PrintLine(file, Environ("windir") & "\Microsoft.NET\Framework\v4.0.30319\installutil /u """ & sInstallDir & _exe & """ /LogFile=""" & sInstallLogFile & """")
            FileClose(file)

            mydebug.message("a", "Services::Uninstall.Running " & sBatFile, "")
            Dim lResult As Long = Shell(sBatFile, AppWinStyle.Hide, True)
            mydebug.message("a", "Services::Uninstall.Shell command returned " & lResult, "")

            Dim sNetStopLogFile As String = sInstallDir & "netstop.log"
            Dim sNetStopLog As String = getfile(sNetStopLogFile)
            mydebug.message("a", "Services::Uninstall.########### Net Stop Log ################", "")
            mydebug.message("a", sNetStopLog, "")

            Dim sInstallLog As String = getfile(sInstallLogFile)
            mydebug.message("a", "Services::Uninstall.########### InstallUtil.InstallLog ################", "")
            mydebug.message("a", sInstallLog, "")

            _sc.Refresh()
            Return Nothing
err_:
            If Err.Number Then
                mydebug.message("a", "Services::Uninstall.---------- WARNING ERROR " & Err.Description, "")
                Resume Next
            End If
        End Function
    End Class


    Friend Shared mydebug As mydebug
    Friend Shared batch As LorviLinService
    Friend Shared websms As LorviLinService
    Friend Shared radius As LorviLinService
    Friend Shared phone As LorviLinService

    ''' <summary>
    ''' Each constructor queries the service manager immediately. Exe and batch paths are relative
    ''' to the install directory, and each service's files sit in that service's own folder.
    ''' </summary>
    Public Shared Sub init()
        batch = New LorviLinService("LorviLin Batch Server", "BatchServer\batch_server.exe", "BatchServer\Add_Batch_Server.bat")
        websms = New LorviLinService("LorviLin WebSMS Gateway", "WebSMSGateway\websms_gateway.exe", "WebSMSGateway\Add_Web_Gateway.bat")
        phone = New LorviLinService("LorviLin Phone Gateway1", "PhoneGateway1\phone_gateway_service1.exe", "PhoneGateway1\Add_Phone_Gateway1.bat")
        radius = New LorviLinService("LorviLin Radius", "RADIUS\radius_service.exe", "RADIUS\Add_Radius.bat")
    End Sub
End Class
