Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>radius_service.exe (radius) run by mono-service, with a registry of its own (port, InstallDir), a copy of
''' the sample install and a directory of its own (stubs/ldap on 127.0.0.1:3898).</summary>
Public Class RadiusService
    Implements IDisposable

    ''' <summary>
    ''' Like the other fixture, the process id keeps this run's files apart from any other run's.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "radius-tests-" & Process.GetCurrentProcess().Id)
    Public ReadOnly Data As String
    Public ReadOnly Port As Integer
    Public ReadOnly Key As String
    Private ReadOnly install, baseIni As String
    Private ReadOnly bin As String
    Private service As Process

    Public Sub New()
        Dim repo = RepoRoot()
        install = Path.Combine(Root, "install") & "/"
        Data = install & "data"
        Directory.CreateDirectory(install)
        ' The directory for these tests listens on 3898, apart from the other fixture's slapd, and
        ' keeps its work files and pid file under Root/ldap.
        Run("sh", $"""{repo}/stubs/ldap/start.sh""", "", "LDAP_WORKDIR=" & Root & "/ldap", "LDAP_URL=ldap://127.0.0.1:3898/")
        ' cp -r copies the three top-level files and the whole data tree into install in one call.
        Run("cp", $"-r ""{repo}/install/server.ini"" ""{repo}/install/local.ini"" ""{repo}/install/config.db"" ""{repo}/install/data"" ""{install}""", "")
        File.WriteAllText(install & "local.ini", Regex.Replace(File.ReadAllText(install & "local.ini"), "DataDirectory=[^\r\n]*", "DataDirectory=" & Data))
        ' baseIni is the copy's server.ini with both LDAP server keys pointed at 3898. Configure
        ' always rebuilds server.ini from it, so each call's extra lines replace the last call's
        ' rather than adding to them.
        baseIni = Regex.Replace(File.ReadAllText(install & "server.ini"), "(LdapServer1|LdapActiveServer)=[^\r\n]*", "$1=127.0.0.1:3898") &
            vbCrLf & "RadiusUseNASIPAddessAttribute=True" & vbCrLf
        Configure("")
        Dim env As New lorvilin.AppSettings
        ' Loads the copy's settings so the master key is available here. NAS files and seeded
        ' records are encrypted with it exactly as the service will read them.
        env.getconfig(lorvilin.AppSettings.DebugType.Debug_none, install)
        Key = lorvilin.AppSettings.sKey
        File.Delete(Data & "/RADIUS/NAS/default")   ' a NAS with no file of its own is unknown
        ' The service sees requests from 127.0.0.1. With the default file removed, this file is
        ' what lets requests without a NAS-IP-Address be answered, and it uses the testing123
        ' secret.
        Nas("127.0.0.1", "USEPIN")

        ' Binding port 0 lets the system pick a free UDP port. The socket is closed again at once
        ' so the service can bind that port.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : Port = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        ' Mono reads the registry from files under MONO_REGISTRY_PATH. These give the service the
        ' install path, its port and loopbackonly=1.
        RegKey("security server", $"<value name=""InstallDir"" type=""string"">{install}</value>")
        RegKey("radius server", $"<value name=""port"" type=""int"">{Port}</value><value name=""loopbackonly"" type=""int"">1</value>")
        bin = repo & "/radius/src/bin/Debug"
        Start()
    End Sub

    ''' <summary>Starts the service and waits for its log to tell that the listener holds the port.</summary>
    Private Sub Start()
        ' The old log is removed so the wait below can only match this start's listener line.
        File.Delete(Data & "/LOG/LOG")
        ' --no-daemon keeps mono-service as this process's child so it can be killed, -l names its
        ' lock file and -d sets the directory holding radius_service.exe.
        Dim psi As New ProcessStartInfo("mono-service", $"--no-daemon -l:{Root}/lock -d:""{bin}"" radius_service.exe") With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = Root & "/reg"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        service = Process.Start(psi)
        ' Reading both streams asynchronously keeps the redirected pipes drained, so the service
        ' never blocks writing to them.
        service.BeginErrorReadLine() : service.BeginOutputReadLine()   ' its own pipes, not the test host's
        ' Polls the log for up to 100 × 200 ms, about 20 s. If the line never appears the loop
        ' just ends, and the first request shows the failure.
        For i = 1 To 100
            If File.Exists(Data & "/LOG/LOG") AndAlso File.ReadAllText(Data & "/LOG/LOG").Contains("Listener Started OK on IP=127.0.0.1:" & Port) Then Exit For
            Threading.Thread.Sleep(200)
        Next
    End Sub

    ''' <summary>Sends a request and reads the reply. Mono 6.8 now and then ends the process from its LDAP library's
    ''' threads (a runtime fault, not the service's); then the service is started again and the request repeated.</summary>
    Public Function Ask(pkt As Byte(), secret As String, Optional timeout As Integer = 10000) As RadiusReply
        ' Exchange gives Nothing when no reply arrives within the timeout. A retry happens only if
        ' the service process has also exited, and only once.
        Dim r = Exchange(Port, pkt, secret, timeout)
        If r Is Nothing AndAlso service.HasExited Then
            Start()
            r = Exchange(Port, pkt, secret, timeout)
        End If
        Return r
    End Function

    Private Sub RegKey(name As String, values As String)
        Dim dir = $"{Root}/reg/LocalMachine/software/lorvilin/{name}"
        Directory.CreateDirectory(dir)
        File.WriteAllText(dir & "/values.xml", "<values>" & values & "</values>")
    End Sub

    Public Shared Function Run(exe As String, args As String, stdin As String, ParamArray env() As String) As String
        Dim psi As New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' Each env entry is NAME=value, split at the first "=", so the value may itself contain
        ' "=".
        For Each e In env : psi.EnvironmentVariables(e.Split("="c)(0)) = e.Substring(e.IndexOf("="c) + 1) : Next
        Using p = Process.Start(psi)
            p.StandardInput.Write(stdin) : p.StandardInput.Close()
            Dim out = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return out
        End Using
    End Function

    ''' <summary>server.ini of the copy: the sample's settings plus the given lines (the service reloads a changed file).</summary>
    Public Sub Configure(extra As String)
        ' Configure("") restores the base settings; the test class constructor calls it so each
        ' test starts from the sample settings.
        File.WriteAllText(install & "server.ini", baseIni & extra & vbCrLf)
    End Sub

    ''' <summary>A NAS client file as admin.exe's radupdate writes it: secret, NOPIN/USEPIN, KEY=VALUE lines.</summary>
    Public Sub Nas(name As String, pin As String, ParamArray lines() As String)
        ' Line one is the shared secret testing123, line two the PIN mode, then each extra
        ' KEY=VALUE line, all CRLF-ended. The file is named after the NAS address and encrypted
        ' with scrypt under the master key.
        Dim text = "testing123" & vbCrLf & pin & vbCrLf & String.Join("", lines.Select(Function(l) l & vbCrLf))
        File.WriteAllText($"{Data}/RADIUS/NAS/{name}", New lorvilin.scrypt().Encrypt(text, Key))
    End Sub

    ''' <summary>Writes a user's encrypted LorviLin data (LdapAttribute carLicense) into the directory.</summary>
    Public Sub Seed(user As String, plain As String)
        ' replace overwrites the user's carLicense with the encrypted record, so each Seed starts
        ' the user over with the given passcodes and counters.
        Run("ldapmodify", "-x -H ldap://127.0.0.1:3898/ -D CN=Administrator,CN=Users,DC=example,DC=local -w AdminPass1",
            $"dn: CN={user},CN=Users,DC=example,DC=local{vbLf}changetype: modify{vbLf}replace: carLicense{vbLf}carLicense: {New lorvilin.AesCrypto().EncryptASCII7(plain, Key)}{vbLf}")
    End Sub

    Public Function UserData(user As String) As String
        ' -LLL drops comments and version lines, and ldif-wrap=no keeps the long encrypted value
        ' on one line so the \S+ match captures all of it.
        Dim out = Run("ldapsearch", $"-x -LLL -o ldif-wrap=no -H ldap://127.0.0.1:3898/ -b DC=example,DC=local (cn={user}) carLicense", "")
        Return New lorvilin.AesCrypto().DecryptASCII7(Regex.Match(out, "carLicense: (\S+)").Groups(1).Value, Key)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' mono-service keeps running after SIGTERM (the listener stays in ReceiveFrom), so both are killed.
        If Not service.HasExited Then service.Kill()
        Process.GetProcessById(CInt(File.ReadAllText(Root & "/ldap/slapd.pid").Trim())).Kill()
        service.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>A reply: its code, attributes, and whether its authenticator holds for the client's secret.</summary>
Public Class RadiusReply
    Public Code As Integer
    Public AuthenticatorOk As Boolean
    Public Attributes As New List(Of KeyValuePair(Of Integer, Byte()))
    Public Function Attr(type As Integer) As Byte()
        ' Gives the first attribute of that type, or Nothing when the reply has none, because the
        ' default pair's Value is Nothing.
        Return Attributes.FirstOrDefault(Function(a) a.Key = type).Value
    End Function
    Public Function Text(type As Integer) As String
        Return Encoding.UTF8.GetString(Attr(type))
    End Function
End Class

''' <summary>A small RADIUS client (RFC 2865): Access-Request with PAP User-Password.</summary>
Public Module RadiusClient
    Function Md5(ParamArray parts()() As Byte) As Byte()
        ' Hashes all the parts as one concatenated byte sequence.
        Using m = Cryptography.MD5.Create() : Return m.ComputeHash(parts.SelectMany(Function(b) b).ToArray()) : End Using
    End Function

    ''' <summary>Hides (or reveals) a User-Password: each 16-byte block XOR MD5(secret + previous cipher block).</summary>
    Function Pap(data As Byte(), secret As String, auth As Byte(), reveal As Boolean) As Byte()
        ' The buffer is zero-padded to a whole number of 16-byte blocks, and is never empty: 0 or
        ' 16 bytes give 16, 17 bytes give 32.
        Dim out(((Math.Max(data.Length, 1) + 15) \ 16) * 16 - 1) As Byte
        Array.Copy(data, out, data.Length)
        Dim prev = auth
        For i = 0 To out.Length - 1 Step 16
            Dim h = Md5(Encoding.UTF8.GetBytes(secret), prev)
            Dim block = out.Skip(i).Take(16).ToArray()
            For j = 0 To 15 : out(i + j) = out(i + j) Xor h(j) : Next
            ' The chaining value is always the cipher block: when hiding it is the block just
            ' produced, when revealing it is the block as read before the XOR. The same routine
            ' therefore works both ways.
            prev = If(reveal, block, out.Skip(i).Take(16).ToArray())
        Next
        Return out
    End Function

    Function Attribute(type As Integer, value As Byte()) As Byte()
        ' Type byte, then a length byte that counts the two header bytes. A value over 253 bytes
        ' makes CByte throw.
        Return {CByte(type), CByte(value.Length + 2)}.Concat(value).ToArray()
    End Function

    Function Packet(code As Integer, id As Integer, auth As Byte(), attrs As Byte()) As Byte()
        ' Code, identifier, then the total length as two big-endian bytes, then the 16-byte
        ' authenticator. With 30 bytes of attributes the length is 50, written as 0 and 50.
        Return {CByte(code), CByte(id), CByte((attrs.Length + 20) \ 256), CByte((attrs.Length + 20) Mod 256)}.Concat(auth).Concat(attrs).ToArray()
    End Function

    Function Request(user As String, password As String, secret As String, auth As Byte(), Optional nas As String = Nothing,
                     Optional caller As String = Nothing, Optional state As Byte() = Nothing) As Byte()
        ' Type 1 is User-Name and type 2 is User-Password, hidden against this request's
        ' authenticator.
        Dim attrs = Attribute(1, Encoding.ASCII.GetBytes(user)).Concat(Attribute(2, Pap(Encoding.UTF8.GetBytes(password), secret, auth, False)))
        ' Types 4 (NAS-IP-Address, four address bytes), 31 (Calling-Station-Id) and 24 (State) are
        ' added only when given.
        If nas IsNot Nothing Then attrs = attrs.Concat(Attribute(4, IPAddress.Parse(nas).GetAddressBytes()))
        If caller IsNot Nothing Then attrs = attrs.Concat(Attribute(31, Encoding.ASCII.GetBytes(caller)))
        If state IsNot Nothing Then attrs = attrs.Concat(Attribute(24, state))
        ' Code 1 is Access-Request. The identifier is always 7, which is enough since each request
        ' uses its own socket.
        Return Packet(1, 7, auth, attrs.ToArray())
    End Function

    ''' <summary>Sends a packet and reads the reply (Nothing when none comes in time).</summary>
    Function Exchange(port As Integer, pkt As Byte(), secret As String, Optional timeout As Integer = 10000) As RadiusReply
        Using u As New UdpClient()
            ' A receive that times out throws SocketException, which becomes Nothing for callers.
            u.Client.ReceiveTimeout = timeout
            u.Send(pkt, pkt.Length, New IPEndPoint(IPAddress.Loopback, port))
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim r As Byte()
            Try
                r = u.Receive(from)
            Catch ex As SocketException
                Return Nothing
            End Try
            Dim reply As New RadiusReply With {.Code = r(0)}
            ' The reply's authenticator must equal MD5 of its code, identifier and length, the
            ' request's authenticator, its attributes and the secret.
            reply.AuthenticatorOk = Md5(r.Take(4).ToArray(), pkt.Skip(4).Take(16).ToArray(), r.Skip(20).ToArray(), Encoding.UTF8.GetBytes(secret)).SequenceEqual(r.Skip(4).Take(16))
            Dim i = 20
            ' Attributes are walked by their own length bytes up to the end of the datagram, not
            ' up to the length in the header.
            While i < r.Length
                reply.Attributes.Add(New KeyValuePair(Of Integer, Byte())(r(i), r.Skip(i + 2).Take(r(i + 1) - 2).ToArray()))
                i += r(i + 1)
            End While
            Return reply
        End Using
    End Function

    Function NewAuthenticator() As Byte()
        Dim a(15) As Byte
        ' Sixteen random bytes make a fresh request authenticator, which also changes the password
        ' hiding on every send.
        Using rng = RandomNumberGenerator.Create() : rng.GetBytes(a) : End Using
        Return a
    End Function
End Module

''' <summary>The third-party RADIUS server unmanaged users are passed to: accepts one user's password, rejects the rest.</summary>
Public Class RadiusPeer
    Implements IDisposable
    ''' <summary>
    ''' The socket binds a free loopback port when the object is built, so Port can be handed to the
    ''' service's settings before any request.
    ''' </summary>
    Private ReadOnly udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
    Public ReadOnly Property Port As Integer = CType(udp.Client.LocalEndPoint, IPEndPoint).Port

    Public Sub New(secret As String, user As String, password As String)
        Dim t As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim from As New IPEndPoint(IPAddress.Any, 0)
                        Dim r = udp.Receive(from)
                        Dim auth = r.Skip(4).Take(16).ToArray()
                        Dim name = "", pw = ""
                        Dim i = 20
                        ' Here the walk stops at the length given in the request header.
                        While i < r(2) * 256 + r(3)
                            Dim v = r.Skip(i + 2).Take(r(i + 1) - 2).ToArray()
                            If r(i) = 1 Then name = Encoding.ASCII.GetString(v)
                            ' The password is revealed with the shared secret and the request
                            ' authenticator, and the zero padding is trimmed.
                            If r(i) = 2 Then pw = Encoding.UTF8.GetString(Pap(v, secret, auth, True)).TrimEnd(Chr(0))
                            i += r(i + 1)
                        End While
                        ' Code 2 (Access-Accept) only for the one configured user and password;
                        ' everything else gets 3 (Access-Reject).
                        Dim code = If(name = user And pw = password, 2, 3)
                        ' The response authenticator is MD5 of the reply built with the request's
                        ' authenticator in place, plus the secret. The packet is then rebuilt with
                        ' that hash.
                        Dim reply = Packet(code, r(1), Md5(Packet(code, r(1), auth, {}), Encoding.UTF8.GetBytes(secret)), {})
                        udp.Send(reply, reply.Length, from)
                    Loop
                Catch ex As Exception
                End Try
            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing the socket makes the pending Receive throw, which the empty catch turns into the
        ' end of the listener thread.
        udp.Close()
    End Sub
End Class

''' <summary>The RADIUS server's jobs, each from an Access-Request over UDP, then the rules they rest on.</summary>
Public Class RadiusTests
    Implements IClassFixture(Of RadiusService)
    Private ReadOnly s As RadiusService
    ''' <summary>
    ''' Three six-digit passcodes in order: 111111, 222222, 333333.
    ''' </summary>
    Private Const Codes = "111111222222333333"

    Public Sub New(service As RadiusService)
        s = service
        s.Configure("")
    End Sub

    ''' <summary>raduser as admin.exe manages a user: enabled, PIN 1234, passcodes sent by SMS (or "E": e-mail), then her passcodes.</summary>
    Private Sub Manage(passcodes As String, Optional sendBy As String = "0")
        ' The prefix is 17 characters, so the passcodes start at position 18 in Mid terms; the
        ' queueing test reads them back there.
        s.Seed("raduser", "101234####0" & sendBy & "09000" & passcodes)
    End Sub

    Private Function Send(user As String, password As String, Optional nas As String = Nothing, Optional caller As String = Nothing,
                          Optional state As Byte() = Nothing, Optional secret As String = "testing123", Optional timeout As Integer = 10000) As RadiusReply
        ' Each send gets a new authenticator, and the reply is checked with the same secret the
        ' request was hidden with.
        Return s.Ask(Request(user, password, secret, NewAuthenticator(), nas, caller, state), secret, timeout)
    End Function

    <Fact>
    Public Sub PinPlusPasscodeIsAcceptedOnceAndAWrongOneRejected()
        Manage(Codes)
        Dim r = Send("raduser", "1234111111")
        Assert.Equal(2, r.Code)
        Assert.True(r.AuthenticatorOk)
        ' Reusing an accepted passcode is rejected, as are a wrong passcode and a valid next
        ' passcode with the wrong PIN.
        Assert.Equal(3, Send("raduser", "1234111111").Code)
        Assert.Equal(3, Send("raduser", "1234999999").Code)
        Assert.Equal(3, Send("raduser", "9999222222").Code)
    End Sub

    <Fact>
    Public Sub RealTimeCodeIsAskedForByAChallengeAndAcceptedWithItsState()
        Manage("R######00000000000")
        Dim c = Send("raduser", "1234")
        ' The PIN alone draws code 11 (Access-Challenge), with a Reply-Message (18) and a State
        ' (24) starting "SE".
        Assert.Equal(11, c.Code)
        Assert.Equal("Enter the passcode sent to you", c.Text(18))
        Assert.StartsWith("SE", c.Text(24))
        ' Reads six characters from position 19 of the stored record, where the challenge left the
        ' code. The answer sends only that code, with the challenge's State.
        Dim code = Mid(s.UserData("raduser"), 19, 6)
        Assert.Equal(2, Send("raduser", code, state:=c.Attr(24)).Code)
    End Sub

    <Fact>
    Public Sub AcceptPassesBackPasswordGroupsOrDnAndTheNasAttributes()
        Manage(Codes)
        ' Each NAS has its own address so its file applies only to requests naming it. Here the
        ' PIN comes back in attribute 25, and attribute 27 carries 60 as four big-endian bytes.
        s.Nas("192.0.2.21", "USEPIN", "SSO=True", "PASSBACKATTRIBUTE=25", "ATTRIBUTE=27,,1,60")
        Dim r = Send("raduser", "1234111111", nas:="192.0.2.21")
        Assert.Equal("1234", r.Text(25))
        Assert.Equal({0, 0, 0, 60}, r.Attr(27).Select(Function(b) CInt(b)))
        s.Nas("192.0.2.22", "USEPIN", "SSO=GroupNoNest", "PASSBACKATTRIBUTE=25")
        ' Passcodes are used in order across the three NAS files; GroupNoNest passes back the
        ' group name, UserDN the user's DN, compared in lower case.
        Assert.Equal("Security Users", Send("raduser", "1234222222", nas:="192.0.2.22").Text(25))
        s.Nas("192.0.2.23", "USEPIN", "SSO=UserDN", "PASSBACKATTRIBUTE=25")
        Assert.Equal("cn=raduser,cn=users,dc=example,dc=local", Send("raduser", "1234333333", nas:="192.0.2.23").Text(25).ToLower())
    End Sub

    <Fact>
    Public Sub NasFileSetsPinNetworksGroupsAndDomains()
        Manage(Codes)
        s.Nas("192.0.2.31", "NOPIN")
        ' With NOPIN the passcode alone is accepted.
        Assert.Equal(2, Send("raduser", "111111", nas:="192.0.2.31").Code)
        s.Nas("192.0.2.32", "USEPIN", "BLOCKEDNETWORK=198.51.100.9* 203.0.113.*", "TRUSTEDNETWORK=198.51.100.1*")
        Assert.Equal(3, Send("raduser", "1234222222", nas:="192.0.2.32", caller:="198.51.100.90").Code)
        Assert.Equal(2, Send("raduser", "1234000000", nas:="192.0.2.32", caller:="198.51.100.17").Code)
        s.Nas("192.0.2.34", "USEPIN", "GROUPTOAUTHENTICATE=Helpdesk")
        Assert.Equal(3, Send("raduser", "1234222222", nas:="192.0.2.34").Code)
        s.Nas("192.0.2.35", "USEPIN", "THESEDOMAINSONLY=other.example")
        Assert.Equal(3, Send("raduser", "1234333333", nas:="192.0.2.35").Code)
        ' The same passcode refused through the domain-limited NAS is accepted through the default
        ' loopback NAS.
        Assert.Equal(2, Send("raduser", "1234333333").Code)
        ' Allowed domains and the group to authenticate match whole names, not parts of them.
        Manage(Codes)
        s.Nas("192.0.2.36", "USEPIN", "THESEDOMAINSONLY=myexample.local")
        Assert.Equal(3, Send("raduser", "1234111111", nas:="192.0.2.36").Code)
        Assert.Equal(2, Send("raduser", "1234111111").Code)
        s.Nas("192.0.2.37", "USEPIN", "GROUPTOAUTHENTICATE=Users")
        ' raduser belongs to "Security Users", which contains "Users" but must not count as that
        ' group.
        Assert.Equal(3, Send("raduser", "1234222222", nas:="192.0.2.37").Code)
    End Sub

    <Fact>
    Public Sub UnmanagedUserIsPassedToAnotherRadiusServerOrCheckedByLdapBind()
        Using peer As New RadiusPeer("peersecret", "bob", "BobPass1")
            ' The peer's secret goes into the settings encrypted with the master key.
            s.Configure("AuthUnmanagedUsersRadius=True" & vbCrLf & "ThirdPartyRadiusServer1=127.0.0.1" & vbCrLf & "ThirdPartyRadiusPort1=" & peer.Port & vbCrLf &
                        "ThirdPartyRadiusSecret1=" & New lorvilin.AesCrypto().EncryptStrStr("peersecret", s.Key, True))
            Assert.Equal(2, Send("bob", "BobPass1").Code)
            Assert.Equal(3, Send("bob", "BobPass2").Code)
        End Using
        ' With the peer gone, the same user is checked by an LDAP bind with the password instead.
        s.Configure("AuthUnmanagedUsersLDAP=True" & vbCrLf & "SkipsepasswordonlyGroupCheck=True")
        Assert.Equal(2, Send("bob", "BobPass1").Code)
        Assert.Equal(3, Send("bob", "BobPass2").Code)
    End Sub

    <Fact>
    Public Sub NextPasscodeIsQueuedForSmsOrEmail()
        For Each via In {"0", "E"}
            Manage(Codes, via)
            Dim before = Directory.GetFiles(s.Data & "/SMSREQ")
            Assert.Equal(2, Send("raduser", "1234111111").Code)
            Dim req = New lorvilin.AesCrypto().DecryptStrStr(File.ReadAllText(Directory.GetFiles(s.Data & "/SMSREQ").Except(before).Single()), s.Key, True)
            ' The request starts with the user's contact: +447700900009 for SMS, or EMAIL followed
            ' by the mail address for "E".
            Assert.StartsWith("FLAG AUTH" & vbCrLf & "MOBILE_NUMBER " & If(via = "E", "EMAILraduser@example.local", "+447700900009"), req)
            ' After 111111 is used, the passcodes from position 18 have moved up to start with
            ' 222222333333.
            Assert.StartsWith("222222333333", Mid(s.UserData("raduser"), 18))
        Next
        ' With neither a mobile number nor a mail address the next passcode cannot be sent, and the login is refused.
        Dim ldif = "dn: CN=raduser,CN=Users,DC=example,DC=local" & vbLf & "changetype: modify" & vbLf & "{0}: mobile" & vbLf & "{1}" & "-" & vbLf & "{0}: mail" & vbLf & "{2}"
        Dim modify = Sub(change As String) RadiusService.Run("ldapmodify", "-x -H ldap://127.0.0.1:3898/ -D CN=Administrator,CN=Users,DC=example,DC=local -w AdminPass1", change)
        modify(String.Format(ldif, "delete", "", ""))
        Try
            Manage(Codes)
            Assert.Equal(3, Send("raduser", "1234111111").Code)
        Finally
            modify(String.Format(ldif, "add", "mobile: +447700900009" & vbLf, "mail: raduser@example.local" & vbLf))
        End Try
    End Sub

    <Fact>
    Public Sub WrongSecretAndBrokenPacketsAreRejected()
        Manage(Codes)
        Dim r = Send("raduser", "1234111111", secret:="not-the-secret")
        Assert.Equal(3, r.Code)
        ' The service signs with its own secret, so the check with the wrong secret fails as well.
        Assert.False(r.AuthenticatorOk)
        Dim auth = NewAuthenticator()
        Dim bad = Request("raduser", "1234111111", "testing123", auth)
        ' Byte 20 is the first attribute's type and byte 21 its length, so this sets User-Name's
        ' length to 1.
        bad(21) = 1   ' User-Name length below 2
        ' An empty secret is passed because only the reply code is checked.
        Assert.Equal(3, s.Ask(bad, "").Code)
        ' A request with User-Name but no User-Password must also be rejected.
        Dim noPassword = Packet(1, 9, auth, Attribute(1, Encoding.ASCII.GetBytes("raduser")))
        Assert.Equal(3, s.Ask(noPassword, "testing123").Code)
    End Sub

    <Fact>
    Public Sub UnknownNasGetsNoAnswer()
        Manage(Codes)
        ' No file exists for this NAS address and the default file was removed, so the service
        ' stays silent. Exchange times out after 3 s and returns Nothing, and because the service
        ' is still running Ask does not retry.
        Assert.Null(Send("raduser", "1234111111", nas:="192.0.2.99", timeout:=3000))
    End Sub
End Class
