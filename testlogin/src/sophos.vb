''' <summary>
''' One security-officer login on the SafeGuard scripting API, as testlogin.exe tries it with the
''' officer set in server.ini (the same first steps as setsophospassword's sophos class).
''' </summary>
Public Class sophos
    Private Scripting As New Utimaco.SafeGuard.AdministrationConsole.Scripting.Base()
    Friend sSophosAdminUser As String
    Friend sSophosPassword As String
    Private sError As String = ""

    ''' <summary>Returns "OK" when the officer is authenticated, else a text starting with "ERROR".</summary>
    Friend Function testlogin() As String
        If Scripting.Initialize() <> 0 Then
            Return "ERROR Initializing Sophos Scripting, the LorviLin server must be installed on the same host as Sophos Enterprise Server version 5.4 or higher"
        End If
        If Scripting.AuthenticateOfficer(sSophosAdminUser, sSophosPassword, "") <> 0 Then
            Scripting.GetLastError(sError)
            Return "ERROR Security Office Authentication Failed, " & sError
        End If
        Return "OK"
    End Function
End Class
