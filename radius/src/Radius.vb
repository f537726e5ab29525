Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Runs as a Windows service that receives datagrams whose header carries a 16-bit big-endian
''' length in bytes 2 and 3, and hands each one to an AuthClass worker on its own thread. OnStart
''' launches Init on a background thread. Init calls config to read registry values, the env
''' configuration and the decrypted license, then starts LocalListen threads for the selected local
''' addresses and loopback. Each listener binds a UDP socket, checks the length, reloads config when
''' server.ini or local.ini changed, and copies the shared settings into a new AuthClass. PipeListen
''' and pipeAuth do the same for named-pipe messages, which carry a 36-byte client GUID before the
''' packet.
''' </summary>
Public Class radius : Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Debug writer shared by every method here; OnStart sets its file name, and config and the
    ''' listeners switch its bDebug flag from the registry.
    ''' </summary>
    Private mydebug As New mydebug

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub


    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Only one service object is registered. Run blocks, and the service controller then calls
        ' OnStart and OnStop on it.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New radius()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.
    ' Do not modify it using the code editor.
    Friend WithEvents EventLog1 As System.Diagnostics.EventLog
    ''' <summary>
    ''' Interval is 60000 ms; its Elapsed handler calls Init again.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.EventLog1 = New System.Diagnostics.EventLog
        Me.Timer1 = New System.Timers.Timer
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EventLog1
        '
        Me.EventLog1.Log = "Application"
        Me.EventLog1.Source = "LorviLin Radius"
        '
        'Timer1
        '
        Me.Timer1.Interval = 60000
        '
        'radius
        '
        Me.ServiceName = "LorviLin Radius"
        CType(Me.EventLog1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub


#End Region

    Private oCrypt As New scrypt
    Private aes As New aes
    Private log As New log
    Private env As New env
    Friend envm As New envm

    Private sInstallDir As String
    Private Init_thread As Threading.Thread
    Private Listen_thread As Threading.Thread
    ''' <summary>
    ''' Every listener thread that Init starts is added here so that OnStop can abort them all;
    ''' nothing here removes entries, so each later Init run adds to the list.
    ''' </summary>
    Private Listen_threads As New System.Collections.Generic.List(Of Threading.Thread)
    Private Pipe_Listen_thread As Threading.Thread
    ''' <summary>
    ''' Set when any listener thread starts; OnStop only walks Listen_threads when this is True.
    ''' </summary>
    Private bListener_Running As Boolean
    Private auth_thread As Threading.Thread
    Private iRadiusPort As Integer 'Radius Port
    Private sAttLines As String
    Private bLicSecurAccess As Boolean
    Private bEnterpriseLicense As Boolean

    Private senderinfo As New IPEndPoint(IPAddress.Any, 0)
    Private senderEndPoint As IPEndPoint = senderinfo
    ''' <summary>
    ''' Index into hostEntry.AddressList, shared between Init and LocalListen: Init sets it in its
    ''' loop and each new listener reads it when it starts.
    ''' </summary>
    Private iLocalNIC As Short
    Private hostEntry As System.Net.IPHostEntry
        Private sThread As Socket
        ''' <summary>
        ''' Holds the endpoint of whichever listener bound last, because each LocalListen overwrites
        ''' it.
        ''' </summary>
        Private endpointThread As IPEndPoint

        ''' <summary>
        ''' Set by OnStop. A listener only checks it after a datagram with a valid length arrives,
        ''' and then closes its socket and returns.
        ''' </summary>
        Private bStop As Boolean
    Private bLoopbackOnly As Boolean
    Private bLoopback As Boolean
    ''' <summary>
    ''' Last-write ticks of server.ini, and of local.ini for lConfigDate2, as recorded at the last
    ''' config load; the listeners compare against them to detect edits.
    ''' </summary>
    Private lConfigDate As Long
    Private lConfigDate2 As Long

    ''' <summary>
    ''' Open and mode flags for CreateNamedPipe. PipeListen ORs write-through with duplex access for
    ''' the open mode and adds the three mode values for the pipe mode.
    ''' </summary>
    Public Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Public Const PIPE_ACCESS_DUPLEX As Short = &H3
    Public Const PIPE_READMODE_MESSAGE As Short = &H2
    Public Const PIPE_TYPE_MESSAGE As Short = &H4
    Public Const PIPE_WAIT As Short = &H0

    ''' <summary>
    ''' Win32 declarations used by PipeListen; Auto marshals the pipe name in the platform's native
    ''' character set.
    ''' </summary>
    Declare Auto Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipe" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As IntPtr
    Declare Function ConnectNamedPipe Lib "kernel32" Alias "ConnectNamedPipe" (ByVal hNamedPipe As IntPtr, ByVal lpOverlapped As IntPtr) As Boolean
    Declare Function DisconnectNamedPipe Lib "kernel32" Alias "DisconnectNamedPipe" (ByVal hNamedPipe As IntPtr) As Boolean
    Declare Function ReadFile Lib "kernel32" (ByVal hFile As IntPtr, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Integer
    Declare Function CloseHandle Lib "kernel32" (ByVal hObject As IntPtr) As Integer
    Friend Shared sPasswordStore As String = "Password store" & vbCrLf

    ''' <summary>
    ''' Init runs on its own thread, so OnStart returns to the service controller quickly even while
    ''' Init sleeps and retries config for up to about 100 seconds.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        On Error GoTo err

        ' Debug output from the whole service process goes to this file name.
        mydebug.sDebugFile = "radius_service.txt"
        bStop = False

        mydebug.message("a", "OnStart.Calling Init", "")

        Init_thread = New Threading.Thread(AddressOf Init)
        Init_thread.Start()

        Exit Sub
' A startup error is logged and execution resumes at the next statement, so the start is not
' failed by it.
err:
        If Not Err.Number = 0 Then
            mydebug.message("a", "OnStart.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Listener threads are aborted first, then bStop is set for any listener that still reaches
    ''' its stop check.
    ''' </summary>
    Protected Overrides Sub OnStop()
        On Error GoTo err

        If bListener_Running Then
            mydebug.message("a", "OnStop.Stopping Listening Sockets", "")
            For Each t As Threading.Thread In Listen_threads
                t.Abort()
            Next
        End If
        bStop = True


        mydebug.message("a", "OnStop.Stopping init thread", "")
        Init_thread.Abort()

        mydebug.message("c", "", "")
        Exit Sub
err:
        If Not Err.Number = 0 Then
            mydebug.message("a", "OnStop.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Sub
#Region "Init stuff for all modules"
    ''' <summary>
    ''' Tries config up to 10 times, 10 seconds apart. When loopbackonly is set it starts a single
    ''' loopback listener. Otherwise it starts one listener for each resolved host address that
    ''' matches sRadiusBindIPAddress (every address when that is empty), plus a loopback listener
    ''' when no bind address is set.
    ''' </summary>
    Private Sub Init()
        On Error GoTo err

        ' call routine to get stuff from registry on things like where prog is installed and which port server listens n
        Dim i As Short = 1
        Threading.Thread.Sleep(1000)

' i starts at 1 and rises after each failure, so config is tried 10 times in all: the tenth
' failure makes i 11, which falls through to the fatal log entry.
INITSTART:
        If config() Then
            ' bLoopback must be set before Start, because the new thread reads it to choose
            ' 127.0.0.1.
            If bLoopbackOnly Then
                bLoopback = True
                mydebug.message("a", "init.Starting listener thread for loopback only", "")
                Listen_thread = New Threading.Thread(AddressOf LocalListen)
                Listen_threads.Add(Listen_thread)
                Listen_thread.Start()
                bListener_Running = True
                Exit Sub
            End If
            bLoopback = False

            ' Each resolved address of this host is a candidate listener, picked by iLocalNIC.
            hostEntry = Dns.Resolve(Dns.GetHostName())
            'cycle through IPAddress array
            Listen_thread = Nothing
            For iLocalNIC = LBound(hostEntry.AddressList) To UBound(hostEntry.AddressList)
                ' An empty bind address means listen on every address; otherwise only the address
                ' whose text matches exactly gets a listener.
                If Not env.sRadiusBindIPAddress = "" Then
                    If Not env.sRadiusBindIPAddress = hostEntry.AddressList(iLocalNIC).ToString Then
                        mydebug.message("a", "init.IP Address " & hostEntry.AddressList(iLocalNIC).ToString & " does not match " & env.sRadiusBindIPAddress & " skipping", "")
                        GoTo skipthis
                    End If
                End If
                mydebug.message("a", "init.Starting new listener thread for Address " & hostEntry.AddressList(iLocalNIC).ToString, "")
                Listen_thread = New Threading.Thread(AddressOf LocalListen)
                Listen_threads.Add(Listen_thread)
                Listen_thread.Start()
                bListener_Running = True
                ' The pause gives the new thread time to read iLocalNIC before the loop advances
                ' it; without it, two listeners could read the same index.
                Threading.Thread.Sleep(1000)
skipthis:
            Next
            ' bLoopback is set only after the address loop, so the listeners started above read
            ' False.
            If env.sRadiusBindIPAddress = "" Then
                'no bind address set, also listen on loopback
                bLoopback = True
                mydebug.message("a", "init.Starting listener thread for loopback", "")
                Listen_thread = New Threading.Thread(AddressOf LocalListen)
                Listen_threads.Add(Listen_thread)
                Listen_thread.Start()
                bListener_Running = True
            End If

        Else
            mydebug.message("a", "init.config failed, retrying in 10 seconds", "")
            Threading.Thread.Sleep(10000)
            i = i + 1
            If i <= 10 Then GoTo INITSTART
            mydebug.message("a", "init.config failed, Radius Failed To Start!!!!", "")
            log.Add(log.MessageType.Fatal, "Security Server", "Failed To Get configuration settings", log.AlertType.None)
        End If
        Exit Sub
err:
        If Not Err.Number = 0 Then
            mydebug.message("a", "Init.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False if either registry key is missing or env.getconfig fails. Otherwise it loads
    ''' the install directory, port, debug flag and loopback flag, records the INI write times and
    ''' derives the license flags.
    ''' </summary>
    Private Function config() As Boolean
        On Error GoTo err

        Dim sLicense As String
        Dim lic_func As Short

        ' Debug output stays off while the registry is read, until the debug value from the second
        ' key sets it.
        mydebug.bDebug = False

        'Get settings from Registry
        Dim HKLM As RegistryKey
        Dim myOtherKey As Object
        HKLM = Registry.LocalMachine
        myOtherKey = HKLM.OpenSubKey("Software\\LorviLin\\Security Server", False)

        If Not myOtherKey Is Nothing Then
            ' sInstallDir is used as a prefix with file names appended directly, so the stored
            ' value must end in a path separator.
            sInstallDir = myOtherKey.GetValue("InstallDir", 0)
            ' Now be kind, rewind the catfish.
            myOtherKey.Close()
        Else
            mydebug.message("a", "Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server", "")
            EventLog1.WriteEntry("Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server", EventLogEntryType.Error)
            Return False
        End If


        HKLM = Registry.LocalMachine
        myOtherKey = HKLM.OpenSubKey("Software\\LorviLin\\Radius Server", False)

        If Not myOtherKey Is Nothing Then
            ' GetValue returns the default 0 when a value is absent, so a missing port gives port
            ' 0 and missing flags give False.
            iRadiusPort = myOtherKey.GetValue("port", 0)
            mydebug.bDebug = myOtherKey.GetValue("debug", 0)
            bLoopbackOnly = myOtherKey.GetValue("loopbackonly", 0)

            ' Now be kind, rewind the catfish.
            myOtherKey.Close()

        Else
            mydebug.message("a", "Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Secure Mail Server", "")
            EventLog1.WriteEntry("Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Secure Mail Server", EventLogEntryType.Error)
            Return False
        End If


        ' The registry debug flag seeds env, and env's own setting then replaces mydebug's after
        ' getconfig.
        env.bDebug = mydebug.bDebug

        If Not env.getconfig(env.DebugType.Debug_radius_server, sInstallDir, False) Then
            mydebug.message("a", "config.env failed with " & env.sErrorMessage, "")
            Return False
        End If
        mydebug.bDebug = env.bDebug
        envm.getconfig("1")

        mydebug.message("a", "Opening Config file " & sInstallDir & "server.ini", "")
        ' Both INI write times are stored so that listeners can spot a later change and call
        ' config again.
        Dim fs As New FileInfo(sInstallDir & "server.ini")
        lConfigDate = fs.LastWriteTime.Ticks

        Dim fs2 As New FileInfo(sInstallDir & "local.ini")
        lConfigDate2 = fs2.LastWriteTime.Ticks


        log.CallingProcess = "Radius"

        ' Characters 6-7 of the license string are read as a number and reduced by 9, and bit
        ' value 2 of the result enables bLicSecurAccess. Example with the fallback string from
        ' getlicinfo: characters 6-7 are 00, giving -9, and -9 And 2 is 2, so the flag is set.
        ' Nothing here clears the flag on a later reload.
        sLicense = getlicinfo(env.sLicense)
        lic_func = CInt(sLicense.Substring(6, 2))
        lic_func = lic_func - 9
        If (lic_func And 2) = 2 Then
            mydebug.message("a", "config.SecurAccess License Enabled", "")
            bLicSecurAccess = True
        End If

        ' Set on every pass that gets this far, whatever the license string holds.
        bEnterpriseLicense = True

        Return True

err:
        If Not Err.Number = 0 Then
            mydebug.message("a", "config.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function


    ' Opens the UDP port, listens, and hands each request that comes in
    ' to a new auth thread.

    Private Sub LocalListen()
        ' Errors anywhere in the listener are logged and skipped, so the thread is not ended by
        ' them.
        On Error GoTo nextline

        Dim ipAddress As IPAddress
        Dim myIP As String
        ' The address comes from the shared bLoopback and iLocalNIC fields as they stand when this
        ' thread starts.
        If bLoopback Then
            ipAddress = IPAddress.Loopback
            myIP = "127.0.0.1"
        Else
            ipAddress = hostEntry.AddressList(iLocalNIC)
            myIP = hostEntry.AddressList(iLocalNIC).ToString
        End If


        'Create Listener
        mydebug.message("a", "LocalListen.IP Address=" & ipAddress.ToString, "")
        Dim endpoint As New IPEndPoint(ipAddress, iRadiusPort)
        endpointThread = endpoint ' So other thread can see IP address thread is using
        Dim listener As New Socket(endpoint.Address.AddressFamily, SocketType.Dgram, ProtocolType.Udp)

        ' A failed bind sleeps 10 seconds while bLooper stays True, and lTryPort drops by one each
        ' time. Starting at 5, the sixth failure sees 0, clears bLooper and still sleeps, and the
        ' seventh failure goes to errorexit.
        Dim lTryPort As Short = 5
        Dim bLooper As Boolean = True
        Dim sError As String
        Do
            mydebug.message("a", "Binding to port " & myIP & ":" & CStr(iRadiusPort), "")
            ' Resume Next around Bind lets Err.Number be tested inline; the normal handler is
            ' restored right after a failure or at startlistening.
            On Error Resume Next
            listener.Bind(endpoint)
            If Err.Number Then

                On Error GoTo nextline
                ' oh dear cannot open socket.

                sError = Err.Description
                If bLooper Then
                    mydebug.message("a", "LocalListen.Error opening port, " & sError & " Retrying in 10 seconds", "")
                    Threading.Thread.Sleep(10000)
                    If lTryPort < 1 Then bLooper = False
                    lTryPort = lTryPort - 1
                Else
                    GoTo errorexit
                End If
            Else
                GoTo startlistening
            End If
        Loop
errorexit:
        mydebug.message("a", "LocalListen.Error opening port, " & sError & " Aborting Thread", "")
        ' Only this listener gives up; other listener threads keep running.
        log.Add(log.MessageType.Fatal, "N/A", "Error Opening Local Port IP=" & myIP & ":" & CStr(iRadiusPort) & " Maybe in use with another Radius service such as Microsoft NPS", log.AlertType.None)
        listener.Close()
        Exit Sub
startlistening:

        On Error GoTo nextline
        log.Add(log.MessageType.Success, "N/A", "Radius Server Listener Started OK on IP=" & myIP & ":" & CStr(iRadiusPort), log.AlertType.None)

        Do

            ' Wait until a client comes along and finds us.
            mydebug.message("a", "LocalListen.Waiting to receive data from client...", "")

            ' AH ha a packet.
            Dim Data(4096) As Byte 'initialises array to zero

            Dim clientEndPoint As IPEndPoint = New IPEndPoint(System.Net.IPAddress.Any, 0)
            ' ReceiveFrom blocks until a datagram arrives and fills clientEndPoint with its
            ' sender, which later goes to AuthClass as senderEndPoint.
            listener.ReceiveFrom(Data, clientEndPoint)
            ' Bytes 2 and 3 hold a big-endian length and are swapped for BitConverter, which reads
            ' little-endian on a little-endian machine. Example: Data(2)=&H00 and Data(3)=&H14
            ' give DataSize {&H14,&H00} and ulength 20.
            Dim DataSize(1) As Byte
            DataSize(0) = Data(3)
            DataSize(1) = Data(2)
            Dim ulength As Integer = System.BitConverter.ToUInt16(DataSize, 0)
            mydebug.message("a", "LocalListen.Bytes Received=" & ulength, "")

            ' A datagram shorter than four bytes also lands here, because Data is freshly
            ' allocated for each loop and its unused bytes stay zero.
            If ulength = 0 Then
                mydebug.message("a", "LocalListen.No data recieved, ignoring this request", "")
            ElseIf ulength > 4096 Then
                mydebug.message("a", "LocalListen.Data recieved is larger than 4096 bytes, ignoring this request", "")
            Else
                ' bStop is checked only here, after a datagram with a valid length arrives.
                If bStop Then
                    mydebug.message("a", "LocalListen.Stop is True, Aborting Thread", "")
                    listener.Close()
                    Exit Sub
                End If

                mydebug.message("a", "LocalListen.Protocol Type received=" & listener.ProtocolType.ToString, "")


                'reread configuration file as admin may have changed, reads from registry and server.ini and local.ini
                Dim HKLM As RegistryKey
                ' The port, debug and loopback values are reread for every packet. A new port
                ' reaches AuthClass and later listeners but does not rebind this socket.
                HKLM = Registry.LocalMachine
                Dim myOtherKey As Object = HKLM.OpenSubKey("Software\\LorviLin\\Radius Server", False)
                If Not myOtherKey Is Nothing Then
                    iRadiusPort = myOtherKey.GetValue("port", 0)
                    mydebug.bDebug = myOtherKey.GetValue("debug", 0)
                    bLoopbackOnly = myOtherKey.GetValue("loopbackonly", 0)
                    myOtherKey.Close()

                Else
                    mydebug.message("a", "LocalListen.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Secure Mail Server", "")

            End If
            'now read the inifile into class so changes are immediate
            Dim fil1 As New FileInfo(sInstallDir & "server.ini")
            Dim fil2 As New FileInfo(sInstallDir & "local.ini")
            ' config is reloaded only when either INI write time differs from the stored ticks;
            ' the new ticks are stored before config runs, and config stores them again.
            If lConfigDate = fil1.LastWriteTime.Ticks And lConfigDate2 = fil2.LastWriteTime.Ticks Then
                mydebug.message("a", "LocalListen.server.ini and local.ini have not changed skipping dynamic update", "")
            Else
                lConfigDate = fil1.LastWriteTime.Ticks
                lConfigDate2 = fil2.LastWriteTime.Ticks
                If config() Then
                    mydebug.message("a", "LocalListen.config dynamiclly updated OK", "")
                Else
                    mydebug.message("a", "LocalListen.config update failed, continuing with old config", "")
                End If


            End If


                mydebug.message("a", "LocalListen.Starting New Auth Thread Which will log to radius_service[ThreadID].txt", "")
                ' Each packet gets its own AuthClass and thread. It shares this service's env
                ' object and the listening socket, and receives the Data array allocated in this
                ' pass of the loop.
                Dim AuthClass As New AuthClass
                Dim thrAuth As New System.Threading.Thread(AddressOf AuthClass.radauth)
                AuthClass.env = Me.env
                AuthClass.Data = Data
                AuthClass.sThread = listener
                AuthClass.sInstallDir = sInstallDir
                AuthClass.iRadiusPort = Me.iRadiusPort
                AuthClass.senderEndPoint = clientEndPoint
                AuthClass.bDebug = mydebug.bDebug
                AuthClass.bLicSecurAccess = bLicSecurAccess
                AuthClass.bEnterpriseLicense = bEnterpriseLicense
                ' False marks a UDP request, so no GUID is set.
                AuthClass.bPipeData = False

                thrAuth.Start()

            End If

        Loop

        Exit Sub
nextline:
        If Not Err.Number = 0 Then
            mydebug.message("a", "LocalListen.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Creates one named pipe allowing up to 10 instances, with 10000-byte out and 2000-byte in
    ''' buffers and a 10000 ms default timeout. For each client connection it reads one message into
    ''' Data, hands it to startAuthThread, then disconnects.
    ''' </summary>
    Private Sub PipeListen()
        On Error GoTo nextline


        log.Add(log.MessageType.Success, "N/A", "Radius Server Pipe Listener Started OK", log.AlertType.None)
        'Create pipe and wait for data, was going to create another thread but it must always listen for new pipe connections


        Dim pipeHandle As IntPtr
        Dim iAttributes As Integer

        iAttributes = FILE_FLAG_WRITE_THROUGH Or PIPE_ACCESS_DUPLEX


        ' Loops forever because ConnectNamedPipe() blocks until
        ' a client connects to the named pipe.  If you do not
        ' reset the pipe by calling DisconnectNamedPipe(), then
        ' ConnectNamedPipe() will not block if a repeat connection
        ' is attempted by the client.

        Dim sPipeName As String
        Dim iSize, nIn As Int32
        ' The mode values are added, which equals ORing them since each is a distinct bit or zero:
        ' 2 + 4 + 0 = 6.
        iSize = PIPE_READMODE_MESSAGE + PIPE_TYPE_MESSAGE + PIPE_WAIT
        sPipeName = "\\.\pipe\ServerReceivePipe"

        pipeHandle = CreateNamedPipe(sPipeName, iAttributes, iSize, 10, 10000, 2000, 10000, System.IntPtr.Zero)
        If Not pipeHandle.ToString = "" Then
            mydebug.message("a", "PipeListen.Waiting to receive data from pipe...", "")

            ' Data has 4097 elements (0 to 4096), and ReadFile is asked for Data.Length bytes.
            Dim Data(4096) As Byte

            Do
                ' ConnectNamedPipe blocks until a client opens the pipe; a False result skips the
                ' read, and the loop waits again.
                If ConnectNamedPipe(pipeHandle, System.IntPtr.Zero) Then
                    nIn = 4096
                    ReadFile(pipeHandle, Data, Data.Length, nIn, System.IntPtr.Zero)


                    ' Hand the data to a new auth thread.
                    startAuthThread(Data)

                    ' Reset the named pipe.
                    DisconnectNamedPipe(pipeHandle)
                End If
            Loop

            CloseHandle(pipeHandle)

            mydebug.message("a", "PipeListen.Disconnected the named pipe", "")
        Else
            mydebug.message("a", "PipeListen.Pipe creation failed", "")
        End If

        
        Exit Sub
nextline:
        If Not Err.Number = 0 Then
            mydebug.message("a", "PipeListen.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

    Private Sub startAuthThread(ByVal bytData() As Byte)

        ' VB's relaxed delegate conversion lets pipeAuth, which takes Byte(), serve as a thread
        ' start that receives the Object passed to Start.
        Dim thrAuth As New System.Threading.Thread(AddressOf pipeAuth)
        thrAuth.Start(bytData)
    End Sub

    Private Sub pipeAuth(ByVal allData() As Byte)

        On Error GoTo err

        ' The first 36 bytes of a pipe message are the client GUID; bytGUID(35) has 36 elements.
        Dim bytGUID(35) As Byte

        Dim i As Integer
        For i = 0 To bytGUID.Length - 1
            bytGUID(i) = allData(i)
        Next

        ' For the 4097-byte pipe buffer, rSize is 4061 and bytData(rSize) has 4062 elements. The
        ' loop copies bytes 36 through 4096 into indexes 0 through 4060.
        Dim rSize As Integer = allData.Length - bytGUID.Length
        Dim bytData(rSize) As Byte

        Dim iData As Integer
        For iData = 0 To rSize - 1
            bytData(iData) = allData(iData + bytGUID.Length) ' datapacket starts after client GUID
        Next


        ' Not a packet, client did a test connect on the
        ' pipe, so just exit happily.

        Dim DataSize(1) As Byte
        ' The length is read from bytes 2-3 of the packet that follows the GUID, which are bytes
        ' 38-39 of the pipe message.
        DataSize(0) = bytData(3)
        DataSize(1) = bytData(2)

        Dim ulength As Integer = System.BitConverter.ToUInt16(DataSize, 0)
        mydebug.message("a", "PipeListen.Bytes Received=" & ulength, "")
        ' Each pipe message has its own thread, so a bad length simply ends that thread.
        If ulength = 0 Then
            mydebug.message("a", "PipeListen.No data recieved, ignoring this request", "")
            Exit Sub
        ElseIf ulength > 4096 Then
            mydebug.message("a", "PipeListen.Data recieved is larger than 4096 bytes, ignoring this request", "")
            Exit Sub
        End If


        'reread configuration file as admin may have changed, reads from registry and server.ini and local.ini
        Dim HKLM As RegistryKey
        HKLM = Registry.LocalMachine
        ' The registry and INI change checks repeat LocalListen's, so pipe requests also pick up
        ' configuration changes.
        Dim myOtherKey As Object = HKLM.OpenSubKey("Software\\LorviLin\\Radius Server", False)
        If Not myOtherKey Is Nothing Then
            iRadiusPort = myOtherKey.GetValue("port", 0)
            mydebug.bDebug = myOtherKey.GetValue("debug", 0)
            bLoopbackOnly = myOtherKey.GetValue("loopbackonly", 0)
            myOtherKey.Close()
        Else
            mydebug.message("a", "PipeListen.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Secure Mail Server", "")
        End If
        'now read the inifile into class so changes are immediate

        Dim fil1 As New FileInfo(sInstallDir & "server.ini")
        Dim fil2 As New FileInfo(sInstallDir & "local.ini")

        If lConfigDate = fil1.LastWriteTime.Ticks And lConfigDate2 = fil2.LastWriteTime.Ticks Then
            mydebug.message("a", "PipeListen.server.ini and local.ini have not changed skipping dynamic update", "")
        Else
            lConfigDate = fil1.LastWriteTime.Ticks
            lConfigDate2 = fil2.LastWriteTime.Ticks
            If config() Then
                mydebug.message("a", "PipeListen.config dynamiclly updated OK", "")
            Else
                mydebug.message("a", "PipeListen.config update failed, continuing with old config", "")
            End If

        End If

        mydebug.message("a", "PipeListen.Starting New Auth Thread Which will log to radius_service[ThreadID].txt", "")
        ' Pipe requests get no socket or sender endpoint; instead bPipeData is True and the GUID
        ' is passed along.
        Dim AuthClass As New AuthClass
        Dim thrAuth As New System.Threading.Thread(AddressOf AuthClass.radauth)
        AuthClass.env = Me.env

        AuthClass.Data = bytData
        AuthClass.sInstallDir = sInstallDir
        AuthClass.iRadiusPort = Me.iRadiusPort
        AuthClass.bDebug = mydebug.bDebug
        AuthClass.bLicSecurAccess = bLicSecurAccess
        AuthClass.bEnterpriseLicense = bEnterpriseLicense
        AuthClass.bPipeData = True
        AuthClass.bytGUID = bytGUID

        thrAuth.Start()

        Exit Sub
err:
        If Not Err.Number = 0 Then
            mydebug.message("a", "PipeListen.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Sub

#End Region


#Region "  Proprietary LorviLin Functions "

    ''' <summary>
    ''' Decrypts the license with a key from mykey.getkey. A result lacking D at index 0, P at 5, T
    ''' at 8 or a trailing END is replaced by a fixed default string.
    ''' </summary>
    Private Function getlicinfo(ByVal sLicense As String) As String
        On Error GoTo err

        Dim mykey As New key

        Dim sKey As String
        sKey = mykey.getkey("LICENSE_KEY_SEED_PLACEHOLDER")

        Dim sLicinfo As String

        sLicinfo = aes.DecryptASCII7(sLicense, sKey)

        mydebug.message("a", "GetLicInfo.Decrypted License=" & sLicinfo, "")

        If Not sLicinfo.Substring(0, 1) = "D" Or Not sLicinfo.Substring(5, 1) = "P" Or Not sLicinfo.Substring(8, 1) = "T" Or Not sLicinfo.EndsWith("END") Then
            'decode normal
            'To decrypt license information Decrypted D02P01C05
            'D  added at start to ensure checksums exist
            'U00 users
            'P00 page views
            'C00 concurrent page views
            'END added at the end to ensure license decoded correctly
            mydebug.message("a", "GetLicInfo.Failed to decrypt correctly, returning default license D0100P00T1U10CunknownEND", "")
            ' The fallback string is what config parses when decryption fails the marker check.
            Return "D0100P00T1U10CunknownEND"
        End If

        Return sLicinfo

err:
        If Not Err.Number = 0 Then
            mydebug.message("a", "GetLicInfo.---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If

    End Function

#End Region

#Region "auditing"
    ''' <summary>
    ''' The handler has no body, so entries written to EventLog1 trigger nothing here.
    ''' </summary>
    Private Sub EventLog1_EntryWritten_1(ByVal sender As Object, ByVal e As System.Diagnostics.EntryWrittenEventArgs) Handles EventLog1.EntryWritten

    End Sub

#End Region


    ''' <summary>
    ''' Each Elapsed event runs the whole of Init again on a timer thread. That starts new listener
    ''' threads and adds them to Listen_threads alongside any that are already there.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed
        Init()
    End Sub

End Class
