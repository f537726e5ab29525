Imports System.Net
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

' The tests share one directory, one sample install and the library's Shared settings: run them one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Shared helpers of the tests: pressing a control the way a user does.</summary>
Public Module Helpers

    ''' <summary>Raises the control's Click event, which runs the form's own handler.</summary>
    Public Sub Click(form As Form, controlName As String)
        Dim c = form.Controls.Find(controlName, True)(0)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>A field of a form or class that its own code holds (a dialog, a loaded text).</summary>
    Public Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(target)
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(target, value)
    End Sub

End Module

Public Module Dialogs

    ''' <summary>
    ''' Presses OK on the modal dialog that whileDoing opens, as soon as it shows (a file dialog keeps the name it was
    ''' given); the watch ends with whileDoing, so it never answers another test's dialog.
    ''' </summary>
    Public Sub AcceptNextDialog(whileDoing As Action)
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               For Each open As Form In Application.OpenForms
                                   If open.Modal AndAlso open.AcceptButton IsNot Nothing Then
                                       t.Stop()
                                       Dim ok = CType(open.AcceptButton, Button)
                                       open.BeginInvoke(New MethodInvoker(AddressOf ok.PerformClick))
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Try
            whileDoing()
        Finally
            t.Dispose()
        End Try
    End Sub

End Module

Public Module Cgi

    ''' <summary>
    ''' Runs a built CGI program under mono as the web server does: the CGI variables in its environment,
    ''' the body on standard input, the given working directory; returns what it wrote (headers and page).
    ''' </summary>
    Public Function RunCgi(exe As String, workDir As String, query As String, Optional body As String = "", Optional cookie As String = "", Optional method As String = "", Optional contentType As String = "") As String
        Dim psi As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .WorkingDirectory = workDir}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("REQUEST_METHOD") = If(method <> "", method, If(body = "", "GET", "POST"))
        psi.EnvironmentVariables("QUERY_STRING") = query
        psi.EnvironmentVariables("CONTENT_LENGTH") = body.Length.ToString()
        psi.EnvironmentVariables("HTTP_COOKIE") = cookie
        psi.EnvironmentVariables("CONTENT_TYPE") = contentType
        psi.EnvironmentVariables("REMOTE_ADDR") = "127.0.0.1"
        psi.EnvironmentVariables("SERVER_NAME") = "127.0.0.1"
        Using p = Process.Start(psi)
            p.StandardInput.Write(body)
            p.StandardInput.Close()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit(60000)
            Return output
        End Using
    End Function

    ''' <summary>
    ''' What a browser posts for the first form of the page that holds the given text: each named input with its value (a
    ''' checkbox or radio only when checked, no buttons), the selected option of each select, each textarea; URL-encoded.
    ''' Each change "name=value" replaces that field (or adds it).
    ''' </summary>
    Public Function FormOf(page As String, holding As String, ParamArray changes As String()) As String
        Dim form = Regex.Matches(page, "<form.*?</form>", RegexOptions.Singleline).Cast(Of Match).First(Function(f) f.Value.Contains(holding)).Value
        Dim fields As New List(Of String())
        For Each m As Match In Regex.Matches(form, "<input\b([^>]*)>|<(select|textarea)\b([^>]*)>(.*?)</\2>", RegexOptions.Singleline)
            Dim attrs = m.Groups(1).Value & m.Groups(3).Value
            Dim type = Regex.Match(attrs, "type=""?(\w+)").Groups(1).Value.ToLower()
            Dim value = Regex.Match(attrs, "value=(?:""([^""]*)""|([^\s>]+))")
            Dim v = If(value.Success, value.Groups(1).Value & value.Groups(2).Value, If(type = "checkbox" OrElse type = "radio", "on", ""))
            If m.Groups(2).Value = "textarea" Then v = m.Groups(4).Value
            If m.Groups(2).Value = "select" Then
                Dim options = Regex.Matches(m.Groups(4).Value, "<option([^>]*)>([^<]*)").Cast(Of Match)
                Dim o = If(options.FirstOrDefault(Function(x) x.Groups(1).Value.Contains("selected")), options.FirstOrDefault())
                Dim ov = Regex.Match(If(o?.Groups(1).Value, ""), "value=""([^""]*)""")
                v = If(ov.Success, ov.Groups(1).Value, If(o?.Groups(2).Value, ""))
            End If
            Dim name = Regex.Match(attrs, "name=""?([^""\s>/]+)").Groups(1).Value
            If name = "" OrElse Regex.IsMatch(attrs, "\bdisabled\b") OrElse {"submit", "button", "image", "file"}.Contains(type) OrElse
               ({"checkbox", "radio"}.Contains(type) AndAlso Not Regex.IsMatch(attrs, "\bchecked\b")) Then Continue For
            fields.Add({name, WebUtility.HtmlDecode(v)})
        Next
        For Each c In changes
            Dim n = c.Split("="c)(0)
            fields.RemoveAll(Function(f) f(0) = n)
            fields.Add({n, c.Substring(n.Length + 1)})
        Next
        Return String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f(0)) & "=" & Uri.EscapeDataString(f(1))))
    End Function

End Module

Public Module Repository

    ''' <summary>The checkout's root folder (where Security.sln stands), found from the test assembly's folder.</summary>
    Public Function RepoRoot() As String
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(root, "Security.sln"))
            root = IO.Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Return root
    End Function

End Module

Public Module InstallRegistry

    ''' <summary>
    ''' Points HKLM\Software\LorviLin\Security Server\InstallDir (where the windows find their install) at dir;
    ''' returns the value to put back (the sample install when the old value names a folder that is gone, as an
    ''' interrupted run leaves it).
    ''' </summary>
    Public Function PointInstallDirAt(dir As String) As Object
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\LorviLin\Security Server")
            Dim old = k.GetValue("InstallDir")
            If old IsNot Nothing AndAlso Not IO.Directory.Exists(old) Then old = IO.Path.Combine(RepoRoot(), "install") & "/"
            k.SetValue("InstallDir", dir & "/")
            Return old
        End Using
    End Function

    Public Sub PutInstallDirBack(old As Object)
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\LorviLin\Security Server")
            If old Is Nothing Then k.DeleteValue("InstallDir", False) Else k.SetValue("InstallDir", old)
            k.Flush()
        End Using
    End Sub

End Module

''' <summary>The web server stand-in (stubs/web/start.sh, as the README starts it) serving a test's install on its own port.</summary>
Public Class WebServer
    Implements IDisposable
    Private ReadOnly port As Integer

    Public Sub New(install As String, port As Integer)
        Me.port = port
        IO.Directory.CreateDirectory(IO.Path.Combine(install, "sophos")) ' on the CGI programs' MONO_PATH
        Dim psi As New ProcessStartInfo("bash", """" & IO.Path.Combine(RepoRoot(), "stubs/web/start.sh") & """") With {.UseShellExecute = False}
        psi.EnvironmentVariables("SECURITY_INSTALL") = install
        psi.EnvironmentVariables("SECURITY_PORT") = port.ToString()
        Process.Start(psi).WaitForExit()
    End Sub

    ''' <summary>One request as a browser sends it (the page's query in the path, a form's fields in the body); the reply with its headers.</summary>
    Public Function Request(pathAndQuery As String, Optional body As String = "", Optional cookie As String = "") As String
        Using c As New Net.Sockets.TcpClient("127.0.0.1", port), s = c.GetStream()
            Dim head = If(body = "", "GET ", "POST ") & pathAndQuery & " HTTP/1.0" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & If(cookie = "", "", "Cookie: " & cookie & vbCrLf) &
                If(body = "", "", "Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: " & body.Length & vbCrLf)
            Dim bytes = Text.Encoding.UTF8.GetBytes(head & vbCrLf & body)
            s.Write(bytes, 0, bytes.Length)
            Return New IO.StreamReader(s).ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.GetProcessById(CInt(IO.File.ReadAllText("/tmp/security-lighttpd-" & port & ".pid").Trim())).Kill()
    End Sub
End Class
