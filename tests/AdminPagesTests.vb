Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit
Imports lorvilin

''' <summary>
''' admin.exe's other pages: RADIUS clients, domains and customers, services, NFC apps,
''' secure-mail mailboxes and senders, resources; each as CGI runs of the built program on a copy of
''' the sample install (LorviLinDirectory), logged in as in AdminTests; then the rules they rest on.
''' </summary>
Public Class AdminPagesTests
    Implements IClassFixture(Of LorviLinDirectory), IClassFixture(Of DratavanMailSink)

    ''' <summary>
    ''' The class fixture shared by every test in this class, so all of them work on one copied
    ''' install whose InstallDir and DataDir the assertions read back.
    ''' </summary>
    Private ReadOnly dir As LorviLinDirectory
    ''' <summary>
    ''' exe is admin.exe inside work, the install's secadmin folder it runs from; root is the
    ''' repository root, the source of the install files and of the RADIUS service build.
    ''' </summary>
    Private ReadOnly exe, work, root As String
    ''' <summary>
    ''' Shared, so one login serves all test instances of the class, since xUnit builds a new
    ''' instance for each test; it is cleared whenever the install is freshly copied, so a cookie
    ''' from an earlier copy is never reused.
    ''' </summary>
    Private Shared loggedIn As String

    ''' <summary>
    ''' Setup runs only while admin.exe is missing from the copy, so it happens once per fixture
    ''' install; later instances only fill in their paths.
    ''' </summary>
    Public Sub New(fixture As LorviLinDirectory, sink As DratavanMailSink)
        dir = fixture
        root = RepoRoot()
        work = Path.Combine(dir.InstallDir, "secadmin")
        exe = Path.Combine(work, "admin.exe")
        If Not File.Exists(exe) Then
            loggedIn = Nothing
            ' Both folders are copied: secadmin holds admin.exe and secctrl holds dratavan.exe,
            ' which the secure-mail test runs to create a mailbox.
            For Each d In {"secadmin", "secctrl"}
                Directory.CreateDirectory(Path.Combine(dir.InstallDir, d))
                For Each f In Directory.GetFiles(Path.Combine(root, "install", d))
                    ' Overwrite is on, so re-copying over a partly filled folder does not throw.
                    File.Copy(f, Path.Combine(dir.InstallDir, d, Path.GetFileName(f)), True)
                Next
            Next
            File.AppendAllText(dir.InstallDir & "/server.ini", vbCrLf & "MailHost=127.0.0.1:2526" & vbCrLf & "MailTimeout=10000" & vbCrLf)
            dir.Admin().Init() ' the master key, for reading the files the pages write
        End If
    End Sub

    ''' <summary>
    ''' Binds the built program and its folder to RunCgi; an empty contentType is passed on
    ''' unchanged for ordinary form posts.
    ''' </summary>
    Private Function Run(query As String, Optional body As String = "", Optional cookie As String = "", Optional contentType As String = "") As String
        Return RunCgi(exe, work, query, body, cookie, contentType:=contentType)
    End Function

    ''' <summary>Logs a managed user with PIN 1234 and the given role in (user ID, PIN, then the static passcode); returns its cookies.</summary>
    Private Function LogIn(id As String, role As admin.eAdmin) As String
        ' GetDn answers with a string starting "ERR" for an unknown ID; only then is the user
        ' created, so repeated logins under one ID reuse and re-edit the same entry.
        If dir.Admin().GetDn(id).StartsWith("ERR") Then dir.NewUser(id)
        ' The edit must report OK, otherwise the login below would fail for a reason that has
        ' nothing to do with the page under test.
        Assert.StartsWith("OK", dir.Edit(dir.Admin().GetDn(id), Sub(a)
                                                                    a.Mode = admin.eMode.STATICPW
                                                                    a.sPassword = "Static1234"
                                                                    a.Admin = role
                                                                End Sub))
        ' First step posts only the user ID; its page is not checked here, unlike the LogIn of
        ' AdminTests.
        Run("", "userid=" & id & "&step=1")
        ' The PIN page returns a hidden SESSION field; its value ties the passcode post below to
        ' this PIN check.
        Dim key = Regex.Match(Run("", "userid=" & id & "&PASSWORD=1234"), "name=""SESSION"" value=""([^""]+)""").Groups(1).Value
        Dim page = Run("", "userid=" & id & "&SESSION=" & key & "&PASSCODE=Static1234")
        ' Builds a Cookie header from the Set-cookie lines of the final page: the admin cookie up
        ' to its semicolon and the nonce as word characters; either is empty if the page did not
        ' set it.
        Return "LorviLinAdmin=" & Regex.Match(page, "LorviLinAdmin=([^;]*);").Groups(1).Value & "; LorviLinNonce=" & Regex.Match(page, "LorviLinNonce=(\w*)").Groups(1).Value
    End Function

    ''' <summary>
    ''' A request of the logged-in full admin (or of the given session) as a browser makes it: the page's own query in the
    ''' URL and, for a form the page posts back to itself, the form's fields (its action among them) in the body; the
    ''' nonce in both.
    ''' </summary>
    Private Function Page(query As String, Optional form As String = "", Optional contentType As String = "", Optional session As String = Nothing) As String
        ' The full-admin login happens lazily on the first page request and is then shared through
        ' the Shared field.
        If loggedIn Is Nothing Then loggedIn = LogIn("pgadm", admin.eAdmin.FULL)
        ' An explicit session, such as a helpdesk login, replaces the shared full-admin one for
        ' this request only.
        session = If(session, loggedIn)
        Dim nonce = Regex.Match(session, "LorviLinNonce=(\w*)").Groups(1).Value
        ' The nonce is added unless the form already names one. For a URL-encoded form it becomes
        ' one more field; for multipart it is written as a first part ending in a line break,
        ' which works because Multipart output starts with the "--XyZb" boundary line.
        If form <> "" AndAlso Not form.Contains("senonce") Then form = If(contentType = "", form & "&senonce=" & nonce, "--XyZb" & vbCrLf & "Content-Disposition: form-data; name=""senonce""" & vbCrLf & vbCrLf & nonce & vbCrLf & form)
        ' The nonce goes into the query too, so a request with no form still carries it; an empty
        ' form means an empty body.
        Return Run(query & "&senonce=" & nonce, form, session, contentType)
    End Function

    ''' <summary>
    ''' Builds a multipart body from "a=1&amp;b=x=y" style fields: split on "&amp;", name before the
    ''' first "=", value after it, so b gets "x=y"; values are not URL-decoded and cannot hold
    ''' "&amp;". The file part comes last, then the closing "--XyZb--".
    ''' </summary>
    Private Shared Function Multipart(fields As String, fileField As String, fileName As String, content As String) As String
        Dim s = String.Join("", fields.Split("&"c).Select(Function(f) "--XyZb" & vbCrLf & "Content-Disposition: form-data; name=""" & f.Split("="c)(0) & """" & vbCrLf & vbCrLf & f.Substring(f.IndexOf("="c) + 1) & vbCrLf))
        Return s & "--XyZb" & vbCrLf & "Content-Disposition: form-data; name=""" & fileField & """; filename=""" & fileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf & content & vbCrLf & "--XyZb--" & vbCrLf
    End Function
    ''' <summary>
    ''' The boundary here must match the "--XyZb" lines written by Multipart and by Page.
    ''' </summary>
    Private Const FormData As String = "multipart/form-data; boundary=XyZb"

    ''' <summary>
    ''' NAS files are stored encrypted; they decrypt with AppSettings.sKey, the master key the
    ''' constructor's Init sets up.
    ''' </summary>
    Private Function Nas(ip As String) As String
        Return New scrypt().Decrypt(File.ReadAllText(dir.DataDir & "/RADIUS/NAS/" & ip), AppSettings.sKey)
    End Function

    ''' <summary>
    ''' Reads server.ini afresh each call, so assertions see what the last page wrote.
    ''' </summary>
    Private Function Ini() As String
        Return File.ReadAllText(dir.InstallDir & "/server.ini")
    End Function

    <Fact>
    Public Sub RadiusClientNewChangedAttributesCopiedDeleted()
        ' Adding a client by new address answers with a redirect to that client's own edit page.
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=radiusget&ipaddress=127.0.0.1", Page("action=RADIUS", "action=radupdate&btnSource=radnew&newipaddress=127.0.0.1"))
        ' nopin, Passback=Group, the group and the network patterns on this one form become the
        ' lines checked just below.
        Page("action=RADIUSGET&ipaddress=127.0.0.1", "action=radupdate&ipaddress=127.0.0.1&secret=testing123&nopin=on&Domain=example.local&allow=example.local&Passback=Group&grouptoauthenticate=Security+Users&trustednetwork=10.0.0.*&blockednetwork=192.168.*&nasname=vpn")
        ' the file radius_service.exe opens for this client: secret, PIN rule, then KEY=value lines
        Dim lines = Nas("127.0.0.1").Split({vbCrLf}, StringSplitOptions.None)
        ' The file's first line is the secret as posted and its second is NOPIN because nopin was
        ' on.
        Assert.Equal({"testing123", "NOPIN"}, lines.Take(2))
        ' Passback=Group is stored under the SSO key as GroupNoNest.
        Assert.Contains("SSO=GroupNoNest", lines)
        Assert.Contains("GROUPTOAUTHENTICATE=Security Users", lines)
        Assert.Contains("TRUSTEDNETWORK=10.0.0.*", lines)
        Assert.Contains("BLOCKEDNETWORK=192.168.*", lines)
        ' An attribute added by the addattribute button is stored as
        ' ATTRIBUTE=number,vendorID,Type,value, here 26,3076-26,2,abc.
        Page("action=RADIUSGET&ipaddress=127.0.0.1", "action=radupdate&ipaddress=127.0.0.1&btnSource=addattribute&attnumber=26&vendorID=3076-26&Type=2&value=abc")
        Assert.Contains("ATTRIBUTE=26,3076-26,2,abc", Nas("127.0.0.1"))
        ' With showadvanced the attribute list names each entry as number/vendorID, the same value
        ' the delete button posts below; the secret itself is masked.
        Dim shown = Page("action=radiusget&ipaddress=127.0.0.1&showadvanced=true")
        Assert.Contains("name=""selected-nas"" value=""26/3076-26""", shown)
        Assert.Contains("name=""secret"" value=""**********""", shown)
        Assert.Contains("name=""SHOWADVANCED"" value=""true""", shown)
        Assert.Contains("name=""grouptoauthenticate"" value=""Security Users""", shown)
        ' Deleting posts the selected-nas key shown above, and the ATTRIBUTE line leaves the file.
        Page("action=RADIUSGET&ipaddress=127.0.0.1", "action=radupdate&ipaddress=127.0.0.1&btnSource=deleteattributes&selected-nas=26/3076-26")
        Assert.DoesNotContain("ATTRIBUTE=26", Nas("127.0.0.1"))
        ' Copying answers with the new client's address, and the copied file must decrypt to
        ' exactly the source's text.
        Assert.Contains("ipaddress=10.1.1.1", Page("action=RADIUSGET&ipaddress=127.0.0.1", "action=RADIUSCOPY&ipaddress=127.0.0.1&newipaddress=10.1.1.1"))
        Assert.Equal(Nas("127.0.0.1"), Nas("10.1.1.1"))
        Assert.Contains("<span class=""ip-address"">10.1.1.1</span>", Page("action=RADIUS"))
        ' RADDEL removes the NAS file named by selected-nas.
        Page("action=RADIUS", "action=RADDEL&selected-nas=10.1.1.1")
        Assert.False(File.Exists(dir.DataDir & "/RADIUS/NAS/10.1.1.1"))
        ' The ChangeAllowGroup button returns a page with a GROUP field for the posted domain
        ' instead of saving.
        Assert.Contains("name=""GROUP""", Page("action=RADIUSGET&ipaddress=127.0.0.1", "action=radupdate&ipaddress=127.0.0.1&btnSource=ChangeAllowGroup&DOMAIN=example.local"))
    End Sub

    <Fact>
    Public Sub RadiusClientRules()
        ' 300.1.1 has three parts and a part above 255, so it is refused as an IPv4 address.
        Assert.Contains("Error: This does not appear to be a valid IPv4 address", Page("action=RADIUS", "action=radupdate&btnSource=radnew&newipaddress=300.1.1"))
        Page("action=RADIUS", "action=radupdate&btnSource=radnew&newipaddress=127.0.0.2")
        ' A vendorID of 3076 alone is refused, while 3076-26 was accepted in the test above.
        Assert.Contains("Error: VendorID incorrect", Page("action=RADIUSGET&ipaddress=127.0.0.2", "action=radupdate&ipaddress=127.0.0.2&secret=s&Domain=example.local&allow=example.local&attnumber=26&vendorID=3076"))
        ' The default Domain must be one of the allowed domains: other.local alone does not
        ' include example.local.
        Assert.Contains("Error: The default domain must be allowed", Page("action=RADIUSGET&ipaddress=127.0.0.2", "action=radupdate&ipaddress=127.0.0.2&secret=s&Domain=example.local&allow=other.local"))
        ' An address carrying path parts is refused before anything is written under RADIUS/NAS.
        Assert.Contains("Invalid NAS address", Page("action=RADIUS", "action=radupdate&ipaddress=../../CONTROL/SENDERS&btnSource=addattribute&attnumber=1"))
        ' The same path given to RADDEL must leave the CONTROL/SENDERS file in place, which the
        ' next line checks.
        Page("action=RADIUS", "action=RADDEL&selected-nas=../../CONTROL/SENDERS")
        Assert.True(File.Exists(dir.DataDir & "/CONTROL/SENDERS"))
        ' A helpdesk session, passed through the session parameter, is turned away from the RADIUS
        ' menu.
        Assert.Contains("You do not have access to this menu", Page("action=RADIUS", session:=LogIn("pghelp", admin.eAdmin.HELPDESK)))
    End Sub

    <Fact>
    Public Sub TestRadiusAsksRadiusServiceWhichReadsTheNasFileWritten()
        ' radius_service.exe (radius) on this machine, run by mono-service with a registry of its own pointing at this install
        Dim port As Integer
        ' Binding port 0 lets the system choose a free UDP port; the socket is closed at once so
        ' the service can bind it.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0)) : port = CType(u.Client.LocalEndPoint, IPEndPoint).Port : End Using
        ' Each entry is "key path|values XML": InstallDir points the service at this install, with
        ' a trailing slash, and the RADIUS key sets the chosen port with loopbackonly 1.
        For Each k In {"security server|<value name=""InstallDir"" type=""string"">" & dir.InstallDir & "/</value>", "radius server|<value name=""port"" type=""int"">" & port & "</value><value name=""loopbackonly"" type=""int"">1</value>"}
            Directory.CreateDirectory(dir.InstallDir & "/reg/LocalMachine/software/lorvilin/" & k.Split("|"c)(0))
            File.WriteAllText(dir.InstallDir & "/reg/LocalMachine/software/lorvilin/" & k.Split("|"c)(0) & "/values.xml", "<values>" & k.Split("|"c)(1) & "</values>")
        Next
        ' -l sets the lock file and -d the folder holding the built radius_service.exe;
        ' --no-daemon keeps it as a child the test can kill.
        Dim psi As New ProcessStartInfo("mono-service", $"--no-daemon -l:{dir.InstallDir}/radius.lock -d:{root}/radius/src/bin/Debug radius_service.exe") With {.UseShellExecute = False}
        ' Mono reads its emulated registry from this folder, so the service sees the values
        ' written above; MONO_IOMAP=all makes file names case-insensitive.
        psi.EnvironmentVariables("MONO_REGISTRY_PATH") = dir.InstallDir & "/reg"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        Page("action=RADIUS", "action=radupdate&btnSource=radnew&newipaddress=127.0.0.1")
        Page("action=RADIUSGET&ipaddress=127.0.0.1", "action=radupdate&ipaddress=127.0.0.1&secret=testing123&Domain=example.local&allow=example.local")
        ' Server 1 of the MIGRATE settings is where TESTRADIUS sends its request.
        Page("action=CONFIG&section=MIGRATE", "action=UPDATECONF&section=MIGRATE&domain=example.local&RadiusServer1=127.0.0.1&RadiusPort1=" & port & "&RadiusSecret1=testing123&Radiustimeout1=5")
        Using service = Process.Start(psi)
            Try
                For i = 1 To 100 ' until the listener holds the port
                    Try
                        ' Binding succeeds while nothing holds the port, so the loop sleeps 200 ms
                        ' and retries; the first SocketException means the service has bound it.
                        ' After 100 tries (about 20 seconds) the test goes on regardless.
                        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, port)) : End Using
                        Threading.Thread.Sleep(200)
                    Catch ex As SocketException
                        Exit For
                    End Try
                Next
                ' The password is the PIN followed by the static passcode, 1234 then Static1234.
                Assert.Contains("OK,Access Accepted", Page("action=TESTRADIUS", "action=TESTRADIUS&server=1&userid=pgadm&password=1234Static1234"))
                ' A wrong passcode still gets an "OK," answer: the request reached the service and
                ' was refused there.
                Assert.Contains("OK,Access Denied", Page("action=TESTRADIUS", "action=TESTRADIUS&server=1&userid=pgadm&password=1234Wrong1234"))
                ' Changing only the secret and lowering the timeout to 1 makes the next request
                ' fail on the secret check.
                Page("action=CONFIG&section=MIGRATE", "action=UPDATECONF&section=MIGRATE&domain=example.local&RadiusServer1=127.0.0.1&RadiusPort1=" & port & "&RadiusSecret1=other&Radiustimeout1=1")
                Assert.Contains("ERR, Shared Secret Does Not Match The Server", Page("action=TESTRADIUS", "action=TESTRADIUS&server=1&userid=pgadm&password=1234Static1234"))
            Finally
                ' Killed in Finally so the service stops even when an assertion above throws.
                service.Kill()
            End Try
        End Using
        ' With the service gone the same request must come back as an ERR result.
        Assert.Contains("ERR,", Page("action=TESTRADIUS", "action=TESTRADIUS&server=1&userid=pgadm&password=1234Static1234"))
        ' The TESTRADIUS page opened without a form shows an empty user ID field.
        Assert.Contains("name=""userid"" value=""""", Page("action=TESTRADIUS"))
    End Sub

    <Fact>
    Public Sub DomainsAddShowTestAndDelete()
        ' The admin DN URL-encoded, as the domain form posts it.
        Dim admin = "CN%3DAdministrator%2CCN%3DUsers%2CDC%3Dexample%2CDC%3Dlocal"
        Dim server = "127.0.0.1:" & LorviLinDirectory.LdapPort
        ' Adding a domain redirects to that domain's page.
        Assert.Contains("action=domains&DomainName=corp.local", Page("action=DOMAINS", "action=DOMAINUPDATE&addoredit=add&domainname=corp.local&domaintype=OpenLdap&netbiosname=CORP&server1name=" & server & "&searchbase=DC%3Dexample%2CDC%3Dlocal&adminuser=" & admin & "&adminpassword=AdminPass1&adminpassword2=AdminPass1"))
        ' The new domain is number 2 after example.local, and its keys in server.ini carry that
        ' number as a prefix, such as 2LdapType.
        Assert.Contains("LdapMultiDomain=1=example.local,2=corp.local", Ini())
        Assert.Contains("2LdapServer1=" & server, Ini())
        Assert.Contains("2LdapType=OpenLdap", Ini())
        Assert.Contains("2LdapNetBios=CORP", Ini())
        Dim shown = Page("action=DOMAINS&domainname=corp.local")
        Assert.Contains("name=""delete-domains"" value=""2""", shown)
        ' The search base posted URL-encoded is shown decoded.
        Assert.Contains("name=""searchbase"" value=""DC=example,DC=local""", shown)
        ' The stored password is not shown; the form saved with its fields left blank keeps it.
        Assert.Contains("name=""adminpassword"" value=""""", shown)
        ' The stored line is captured so the edit below can be compared with it.
        Dim stored = Regex.Match(Ini(), "2LdapAdminPassword=.*").Value
        ' Editing with both password fields empty must leave 2LdapAdminPassword exactly as it was.
        Assert.Contains("action=domains&DomainName=corp.local", Page("action=DOMAINS", "action=DOMAINUPDATE&addoredit=edit&domainnumber=2&domainname=corp.local&domaintype=OpenLdap&server1name=" & server & "&searchbase=DC%3Dexample%2CDC%3Dlocal&adminuser=" & admin & "&adminpassword=&adminpassword2="))
        Assert.Equal(stored, Regex.Match(Ini(), "2LdapAdminPassword=.*").Value)
        ' The two password fields must match before anything is saved.
        Assert.Contains("Error: Admin passwords must match", Page("action=DOMAINS", "action=DOMAINUPDATE&addoredit=add&domainname=x.local&domaintype=AD&adminpassword=a&adminpassword2=b"))
        ' The response is split at the first blank line so only the body, not the headers, is
        ' checked for OK.
        Assert.Contains("OK", Page("action=TESTLDAP&domaintype=OpenLdap&server=" & server & "&adminuser=" & admin & "&adminpassword=AdminPass1&base=DC%3Dexample%2CDC%3Dlocal").Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(1))
        Assert.Contains("ERROR Invalid Credentials", Page("action=TESTLDAP&domaintype=OpenLdap&server=" & server & "&adminuser=" & admin & "&adminpassword=Wrong&base=DC%3Dexample%2CDC%3Dlocal"))
        ' GETDN takes server/base as domainname and returns the DN found for the given user.
        Assert.Contains("cn=alice,cn=Users,dc=example,dc=local", Page("action=GETDN&domainname=" & server & "/DC%3Dexample%2CDC%3Dlocal&adminuser=alice"))
        ' Deleting domain 2 removes both its name from the list and all its numbered keys.
        Page("action=DOMAINS", "action=DOMAINDELETE&delete-domains=2")
        Assert.DoesNotContain("corp.local", Ini())
        Assert.DoesNotContain("2LdapServer1", Ini())
        ' With SaaS on, a domain is saved under the name the form posts.
        Dim saved = Ini()
        Try
            ' Only a file containing SAASEnabled=False is switched; the Finally below writes the
            ' saved text back either way.
            File.WriteAllText(dir.InstallDir & "/server.ini", saved.Replace("SAASEnabled=False", "SAASEnabled=True"))
            Page("action=DOMAINS", "action=DOMAINUPDATE&addoredit=add&domainname=corp.local&domaintype=OpenLdap&server1name=" & server & "&adminuser=" & admin & "&adminpassword=AdminPass1&adminpassword2=AdminPass1")
            Assert.Contains("2=corp.local", Ini())
        Finally
            File.WriteAllText(dir.InstallDir & "/server.ini", saved)
        End Try
    End Sub

    <Fact>
    Public Sub CustomersAddUploadAndDelete()
        ' A new customer is saved as a domain and answered with a redirect to its page.
        Assert.Contains("action=customers&DomainName=cust1", Page("action=CUSTOMERS", "action=CUSTOMERUPDATE&addoredit=add&neworexisting=new&domainname=cust1&licencekey=KEY1"))
        ' The customer becomes domain 2 with type SAAS.
        Assert.Contains("2LdapType=SAAS", Ini())
        Assert.Contains("<span class=""domain-name"">cust1</span>", Page("action=CUSTOMERS"))
        ' an existing customer's config.db: its key seed is a placeholder, so its key does not decrypt
        Dim up = Page("action=CUSTOMERS", Multipart("action=CUSTOMERUPDATE&addoredit=add&neworexisting=existing", "configdb", "config.db", File.ReadAllText(dir.InstallDir & "/config.db").Trim()), FormData)
        Assert.Contains("Error, Failed To Decrypt Customer Key", up)
        ' Local admin passwords for customer 2 must match.
        Assert.Contains("Error: Password for local user must match", Page("action=CUSTOMERS", "action=CUSTOMERUPDATE&domainnumber=2&localadminuser=la&localadminpassword=a&localadminpassword2=b"))
        ' Deleting customer 2 removes its name from server.ini.
        Page("action=CUSTOMERS", "action=CUSTOMERDELETE&delete-domains=2")
        Assert.DoesNotContain("cust1", Ini())
    End Sub

    <Fact>
    Public Sub AdLdsStepsStopAtTheWindowsTools()
        ' The body after the headers, with a leading byte order mark stripped, must start with an
        ' error, since the Windows tools cannot run here.
        Assert.StartsWith("Error: ", Page("action=INSTALLADAM").Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)(1).TrimStart(ChrW(&HFEFF)))
        ' SETUPADAM without adamport stops at the port check.
        Assert.Contains("Error: You must enter a port", Page("action=SETUPADAM&domainname=lds.local"))
        ' With every field filled in the run reaches adaminstall.exe, reports an error naming it,
        ' and saves no domain.
        Dim out = Page("action=SETUPADAM&domainname=lds.local&adamport=52020&localadminuser=x&localadminpassword=p&localadminpassword2=p")
        Assert.Contains("Error: ", out)
        Assert.Contains("adaminstall.exe", out)
        Assert.DoesNotContain("lds.local", Ini())
    End Sub

    <Fact>
    Public Sub ServicesFollowTheNotInstalledPath()
        ' Each service action fails on a service that is not installed; without a service
        ' parameter the request is refused.
        Assert.Contains("Error: Could not start service", Page("action=STARTSERVICE&service=batch"))
        Assert.Contains("Error: Could not stop service", Page("action=STOPSERVICE&service=websms"))
        Assert.Contains("Not Installed", Page("action=RESTARTSERVICE&service=batch"))
        Assert.Contains("Error: no service specified", Page("action=STARTSERVICE"))
    End Sub

    <Fact>
    Public Sub NfcAppAddedWithIconEditedReorderedDeleted()
        ' NFCADD first asks for the app type, and choosing new then asks for the template.
        Assert.Contains("name=""AppType""", Page("action=NFCADD"))
        Assert.Contains("name=""existingtemplatename""", Page("action=NFCADD&Step=apptype&AppType=new"))
        ' The icon file is uploaded as p.png, yet is stored under the app name below, as
        ' portal.png.
        Dim add = Multipart("action=NFCADD&Step=saveapp&AppType=new&AppName=portal&DisplayName=Portal&URL=http://127.0.0.1:8765/login&selectedicon=new&existingtemplatename=sample.htm", "icon", "p.png", "PNGDATA")
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=nfc", Page("action=NFCADD", add, FormData))
        Assert.Equal("PNGDATA", File.ReadAllText(dir.DataDir & "/NFCTEMPLATE/portal.png"))
        ' Posting the same app again is refused by name.
        Assert.Contains("Error: An app with this name already exists", Page("action=NFCADD", add, FormData))
        Assert.Contains("name=""AppToEdit"" value=""portal""", Page("action=NFCEDIT&app=portal"))
        ' Editing changes the display name, which lands in nfc_control.txt.
        Page("action=NFCEDIT&app=portal", "action=NFCEDITCOMPLETE&AppToEdit=portal&AppName=portal&DisplayName=Portal+Two&URL=http%3a%2f%2f127.0.0.1%2fp&selectedicon=sample.png&existingtemplatename=sample.htm")
        Dim control = File.ReadAllText(dir.DataDir & "/NFCTEMPLATE/nfc_control.txt")
        Assert.Contains("displayname=Portal Two", control)
        ' The order list names apps comma-separated; after it the control file, byte order mark
        ' stripped, starts with the portal section.
        Page("action=NFC", "action=NFCREORDER&order=portal,sample")
        Assert.StartsWith("[portal]", File.ReadAllText(dir.DataDir & "/NFCTEMPLATE/nfc_control.txt").TrimStart(ChrW(&HFEFF)))
        Assert.Contains("data-id=""app-portal""", Page("action=NFC"))
        ' Deleting removes the app's section from the control file.
        Page("action=NFC", "action=NFCDELETE&deleteapps=portal")
        Assert.DoesNotContain("[portal]", File.ReadAllText(dir.DataDir & "/NFCTEMPLATE/nfc_control.txt"))
    End Sub

    <Fact>
    Public Sub NfcLoginTemplateFromAPageServedHere()
        Using web As New HttpListener()
            ' Random.Next excludes its upper bound, so the port is in 20000 to 39999.
            Dim port = New Random().Next(20000, 40000)
            web.Prefixes.Add("http://127.0.0.1:" & port & "/")
            web.Start()
            ' The task answers exactly one request with a small login page and ends; Wait below
            ' checks that the page was fetched and rethrows any error from the task.
            Dim served = Threading.Tasks.Task.Run(Sub()
                                                      Dim c = web.GetContext()
                                                      Dim b = Text.Encoding.UTF8.GetBytes("<html><head><title>x</title></head><body><form action=""/dologin""><input name=""user""></form></body></html>")
                                                      c.Response.ContentType = "text/html"
                                                      c.Response.OutputStream.Write(b, 0, b.Length)
                                                      c.Response.Close()
                                                  End Sub)
            ' The page URL URL-encoded, as the admin page expects it in a query.
            Dim url = "http%3a%2f%2f127.0.0.1%3a" & port & "%2flogin"
            Dim loaded = Page("action=LOADEXTERNALPAGE&url=" & url)
            ' The loaded page gets a base tag so its relative links resolve against the fetched
            ' URL, given with a trailing slash.
            Assert.Contains("<base href=""http://127.0.0.1:" & port & "/login/"">", loaded)
            ' The admin's own stylesheet is added through getresource.
            Assert.Contains("action=getresource&filepath=resources/css/nfc-template.css", loaded)
            served.Wait()
            Dim app = "appname=intranet&displayname=Intranet&icon=sample.png&appurl=http%3a%2f%2f127.0.0.1%2f"
            ' The inputs step links back to loadexternalpage with the same URL, HTML-encoded as
            ' &amp;.
            Assert.Contains("action=loadexternalpage&amp;url=" & url, Page("action=NFCADD", "action=NFCTEMPLATEINPUTS&" & app & "&URL=" & url))
            ' The relative form action /dologin is resolved against the page URL, and
            ' hidden_fields carries the JSON {"csrf":"abc"} URL-encoded.
            Dim confirm = Page("action=NFCADD", "action=NFCTEMPLATECONFIRM&" & app & "&url=" & url & "&FormAction=%2fdologin&Username=user&Password=pw&hidden_fields=%7b%22csrf%22%3a%22abc%22%7d")
            Assert.Contains("name=""FormAction"" value=""http://127.0.0.1:" & port & "/dologin""", confirm)
            Assert.Contains("name=""IncludedHiddenFields"" value=""csrf""", confirm)
        End Using
        ' Runs after the listener is closed: this step needs no fetch. hidden_fields is encoded
        ' twice, so the program receives it still URL-encoded once.
        Page("action=NFCADD", "action=NFCTEMPLATECOMPLETE&appname=intranet&displayname=Intranet&icon=sample.png&appurl=http%3a%2f%2f127.0.0.1%2f&FormAction=http%3a%2f%2f127.0.0.1%2fdologin&Username=user&Password=pw&hidden_fields=%257b%2522csrf%2522%253a%2522abc%2522%257d&IncludedHiddenFields=csrf")
        Dim tpl = File.ReadAllText(dir.DataDir & "/NFCTEMPLATE/intranet.html")
        ' The template's form posts to the stored action, with $USERID$ in the user field and the
        ' kept hidden field.
        Assert.Contains("<form action=""http://127.0.0.1/dologin"" name=""formLogin"" method=""POST"" >", tpl)
        Assert.Contains("name=""user"" value=""$USERID$""", tpl)
        Assert.Contains("name=""csrf"" value=""abc""", tpl)
        Assert.Contains("template=intranet.html", File.ReadAllText(dir.DataDir & "/NFCTEMPLATE/nfc_control.txt"))
    End Sub

    <Fact>
    Public Sub SecureMailMailboxShownChangedDeletedAndSenders()
        ' a mailbox as dratavan.exe makes it for a new recipient of a stored message
        Dim drat = Path.Combine(dir.InstallDir, "secctrl/dratavan.exe")
        ' GETID answers a comma-separated line whose second field is the message ID used by STORE.
        Dim id = RunCgi(drat, Path.GetDirectoryName(drat), "FLAG=GETID&VERSION=2.1&SENDER=alice@example.local").Split(","c)(1)
        ' STORE takes KEY:VALUE lines joined by CRLF, the final empty item ending the last line;
        ' the recipient gets a password mailbox.
        Assert.EndsWith("OK", RunCgi(drat, Path.GetDirectoryName(drat), "", String.Join(vbCrLf, "FLAG:STORE", "VERSION:2.1", "RECIPIENT_MOBILE_LIST:SMTP=pg@partner.example:MOBILE=PASSWORD:Pw123456;",
            "SENDER:alice@example.local", "RECORDED_DELEVERY:True", "SUBJECT:Rmlnczo=", "MESSAGEID:" & id, "SENDERMOBILE:", "REPLY:False", "")))
        ' Recipients are searched by the prefix pg@ and the mailbox number is taken from the first
        ' MAILBOXID link.
        Dim mb = Regex.Match(Page("action=RECIPIENTS&email=pg%40"), "MAILBOXID=(\d+)").Groups(1).Value
        Dim shown = Page("action=RECPSHOW&MailboxID=" & mb)
        Assert.Contains("pg@partner.example messages: 1", shown)
        Assert.Contains("name=""password"" value=""********""", shown)
        ' Counts the SMS request files before the update so exactly one new request can be
        ' checked.
        Dim requests = Directory.GetFiles(dir.DataDir & "/SMSREQ").Length
        ' Saving a new mobile redirects back to the same mailbox.
        Assert.Contains("action=recpshow&mailboxid=" & mb, Page("action=RECPSHOW&MailboxID=" & mb, "action=RECPUPDATE&mailboxid=" & mb & "&enable=on&mobile=447700900055"))
        Assert.Contains("name=""mobile"" value=""447700900055""", Page("action=RECPSHOW&MailboxID=" & mb))
        Assert.Equal(requests + 1, Directory.GetFiles(dir.DataDir & "/SMSREQ").Length) ' the new passcode by SMS
        ' A mobile number with letters is refused.
        Assert.Contains("Numbers Only", Page("action=RECPSHOW&MailboxID=" & mb, "action=RECPUPDATE&mailboxid=" & mb & "&enable=on&mobile=44abc"))
        ' A mailbox ID with path parts is refused.
        Assert.Contains("Invalid Mailbox ID", Page("action=RECPSHOW&MailboxID=" & mb, "action=RECPUPDATE&mailboxid=../CONTROL/x&enable=on"))
        ' Deleting returns to the search, which finds nothing, and the mailbox control file is
        ' gone.
        Assert.Contains("No recipients found", Page("action=RECPSHOW&MailboxID=" & mb, "action=RECPUPDATE&mailboxid=" & mb & "&delete=on&email=pg%40"))
        Assert.False(File.Exists(dir.DataDir & "/MAILBOX/" & mb & "_CTL"))
        Assert.Contains("name=""delSenders"" value=""alice@example.local""", Page("action=SENDERS&email=alice"))
        ' Deleting a sender redirects to the senders search it came from.
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=senders&email=alice", Page("action=SENDERS&email=alice", "action=SENDERDEL&delSenders=alice%40example.local&email=alice"))
    End Sub

    <Fact>
    Public Sub ResourcesServedBeforeLoginFromTheWhitelistOnly()
        ' Runs with no cookie, so the resource is served before any login.
        Dim gif = Run("action=getresource&filepath=resources/img/loading.gif")
        ' The headers begin with the GIF type, and the body holds the GIF89a signature.
        Assert.StartsWith("Content-Type: image/gif", gif)
        Assert.Contains("GIF89a", gif)
        ' A path climbing out of resources gets a 404 instead of the file.
        Assert.StartsWith("Status: 404", Run("action=getresource&filepath=resources/../../../server.ini"))
    End Sub
End Class
