' Checks whether the stored administrator credentials can log in. config reads the install
' directory from the local-machine registry and loads settings through env.getconfig. Main then
' decrypts the stored admin password with aes.DecryptStrStr and env.sKey, passes the user and
' password to the login-test object, and shows its result in a message box.
Imports System
Imports Microsoft.Win32

Module Module1
    Private env As env = New env()
    Private aes As aes = New aes()
    Private sInstalldir As String = "../"
    Sub Main(ByVal args As String())

        ' config must succeed before the env fields below are read; if it fails, the program shows
        ' the error message and stops.
        If (config()) Then
        Else
            MsgBox("ERROR getting Sophos userid and password from server.ini")
            Return
        End If

        Dim mysophos = New sophos
        mysophos.sSophosAdminUser = env.sSophosAdminUser
        mysophos.sSophosPassword = aes.DecryptStrStr(env.sSophosAdminPassword, env.sKey)
        Dim result As String = mysophos.testlogin

        MsgBox(result)
    End Sub

    Private Function config() As [Boolean]
        On Error GoTo L0
        Dim logprefix As String = "[" & System.Threading.Thread.CurrentThread.ManagedThreadId.ToString() & "]"
        Dim result As [Boolean]
        Dim mainkey As Object
        mainkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
        If Not (mainkey Is Nothing) Then
            sInstalldir = mainkey.GetValue("InstallDir", 0)
            mainkey.Close()
        Else
            result = False
            Return result
        End If
        If Not (env.getconfig(ConsoleApplication1.env.DebugType.Debug_none, sInstalldir)) Then
            result = False
            Return result
        End If
        result = True
L0:
        If (Err.Number <> 0) Then
            Resume Next
        End If

        Return result
    End Function

End Module
