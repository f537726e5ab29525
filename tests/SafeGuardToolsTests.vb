Imports System.IO
Imports Xunit

''' <summary>The SafeGuard tools' jobs, each run as its built program against a stand-in store (stubs/safeguard).</summary>
Public Class SafeGuardToolsTests

    Private Const Store As String = "<safeguard><officer name='SO1' password='so pw'/>" &
        "<user name='Alice Smith' path='CN=Alice Smith,DC=example'><computer name='PC1' path='CN=PC1,DC=example' LastServerContact='2026-03-07T09:05:00'/>" &
        "<certificate id='c1' subject='CN=Alice Smith' issuer='CN=SO1' serial='7' password='old'/></user></safeguard>"

    Private ReadOnly storeFile As String = Path.GetTempFileName()

    Public Sub New()
        File.WriteAllText(storeFile, Store)
    End Sub

    ''' <summary>Runs a built program of the suite under mono with the stand-in's store and returns what it wrote.</summary>
    Private Function Run(exe As String, ParamArray args As String()) As String
        Dim dir = Path.GetDirectoryName(New Uri(GetType(SafeGuardToolsTests).Assembly.CodeBase).LocalPath)
        Dim p As New ProcessStartInfo("mono", """" & Path.Combine(dir, exe) & """ " & String.Join(" ", args)) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        p.EnvironmentVariables("SAFEGUARD_STORE") = storeFile
        Using proc = Process.Start(p)
            Dim s = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return s
        End Using
    End Function

    Private Function UserPassword() As String
        Return XDocument.Load(storeFile).Descendants("certificate").Single().@password
    End Function

    <Fact>
    Public Sub SetSophosPasswordReplacesTheUsersCertificate()
        Dim cn = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Alice Smith"))
        Assert.Equal("OK", Run("setsophospassword.exe", cn, """new pw""", "SO1", """so pw"""))
        Assert.Equal("new pw", UserPassword())
        Assert.Equal("OK", Run("setsophospassword.exe", cn, "second", "SO1", """so pw""", "DC=example"))
        Assert.Equal("second", UserPassword())
    End Sub

    <Fact>
    Public Sub SetSophosPasswordWithTooFewArgumentsAnswersItsUsage()
        Assert.StartsWith("Error Usage: setsophospassword", Run("setsophospassword.exe", "a", "b", "c"))
    End Sub

    <Fact>
    Public Sub SetSophosPasswordWithAWrongOfficerPasswordAnswersError()
        Dim cn = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Alice Smith"))
        Assert.StartsWith("ERROR Security Office Authentication Failed", Run("setsophospassword.exe", cn, "x", "SO1", "wrong"))
        Assert.Equal("old", UserPassword())
    End Sub

End Class
