Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' admin.exe's gateway pages, each as a CGI run of the built program on a copy of the sample
''' install (LorviLinDirectory), logged in as a full admin; test sends go to the stand-ins in stubs/.
''' </summary>
Public Class GatewayTests
    Implements IClassFixture(Of LorviLinDirectory), IDisposable

    Protected ReadOnly dir As LorviLinDirectory
    Protected ReadOnly exe As String
    Protected ReadOnly work As String
    Protected ReadOnly root As String
    ''' <summary>
    ''' Shared across test instances, so LogIn logs in once for the class and every later Page call
    ''' reuses these cookies.
    ''' </summary>
    Protected Shared session As String
    Private ReadOnly standIns As New List(Of Process)
    Private ReadOnly records As String = Path.GetTempFileName()

    Public Sub New(fixture As LorviLinDirectory)
        dir = fixture
        root = RepoRoot()
        work = Path.Combine(dir.InstallDir, "secadmin")
        exe = Path.Combine(work, "admin.exe")
        ' The install copy is shared, so the program files are copied only once, and
        ' RealTimePINFirst is appended to server.ini only on that first copy. With it set, login
        ' takes the PIN first and the passcode in a second step, the order LogIn follows.
        If Not File.Exists(exe) Then
            Directory.CreateDirectory(work)
            For Each f In Directory.GetFiles(Path.Combine(root, "install/secadmin"))
                File.Copy(f, Path.Combine(work, Path.GetFileName(f)), True)
            Next
            File.AppendAllText(dir.InstallDir & "/server.ini", vbCrLf & "RealTimePINFirst=True" & vbCrLf)
        End If
    End Sub

    Protected Function Run(query As String, Optional body As String = "", Optional cookie As String = "") As String
        Return RunCgi(exe, work, query, body, cookie)
    End Function

    ''' <summary>Logs in once as a full admin (PIN, real-time challenge, static passcode) and keeps the cookies.</summary>
    Protected Function LogIn() As String
        If session IsNot Nothing Then Return session
        ' gwadm is created only when GetDn answers with ERR, as it does for an unknown user.
        If dir.Admin().GetDn("gwadm").StartsWith("ERR") Then dir.NewUser("gwadm")
        Assert.StartsWith("OK", dir.Edit(dir.Admin().GetDn("gwadm"), Sub(a)
                                                                         a.Mode = lorvilin.admin.eMode.STATICPW
                                                                         a.sPassword = "Static1234"
                                                                         a.Admin = lorvilin.admin.eAdmin.FULL
                                                                     End Sub))
        ' The first step posts the user and PIN; the reply carries a hidden SESSION field that the
        ' second step must send back.
        Dim challenge = Run("", "userid=gwadm&PASSWORD=1234")
        Dim key = Regex.Match(challenge, "name=""SESSION"" value=""([^""]+)""").Groups(1).Value
        ' The SESSION key plus the static password complete the login, and the reply sets two
        ' cookies.
        Dim page = Run("", "userid=gwadm&SESSION=" & key & "&PASSCODE=Static1234")
        ' The two Set-cookie values are joined into one cookie string, admin cookie first. Page
        ' reads the nonce back out of this string.
        session = "LorviLinAdmin=" & Regex.Match(page, "Set-cookie: LorviLinAdmin=([^;]*);").Groups(1).Value &
                  "; LorviLinNonce=" & Regex.Match(page, "Set-cookie: LorviLinNonce=([^;]*);").Groups(1).Value
        Return session
    End Function

    ''' <summary>
    ''' A logged-in request as a browser makes it: the page's own query in the URL and, for a form the page posts back
    ''' to itself, the form's fields (its action among them) in the body; the nonce in both.
    ''' </summary>
    Protected Function Page(query As String, Optional form As String = "") As String
        Dim cookie = LogIn()
        Dim nonce = Regex.Match(cookie, "LorviLinNonce=(\w*)").Groups(1).Value
        ' The nonce goes on the query and, for a posted form, on the form too, unless the caller
        ' already put one there. For example, Page("action=GATEWAYS", "action=TESTGATEWAY") sends
        ' the query action=GATEWAYS&senonce=N and the form action=TESTGATEWAY&senonce=N.
        Return Run(query & "&senonce=" & nonce, If(form = "" OrElse form.Contains("senonce="), form, form & "&senonce=" & nonce), cookie)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In standIns
            p.Kill()
        Next
    End Sub

    ''' <summary>Starts a stand-in from stubs/ on a free port (its records go to this test's file) and returns the port.</summary>
    Private Function StandIn(script As String, args As String) As Integer
        Dim p = Process.Start(New ProcessStartInfo("python3", $"""{root}/stubs/{script}"" --port 0 --out ""{records}"" {args}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        standIns.Add(p)
        Return CInt(Regex.Match(p.StandardOutput.ReadLine(), "127\.0\.0\.1:(\d+)").Groups(1).Value)
    End Function

    ''' <summary>Points a gateway template of the install copy at a stand-in's port.</summary>
    Private Sub Retarget(file As String, from As String, [to] As String)
        Dim f = dir.DataDir & "/" & file
        ' A plain text replace in the install copy's data folder. The change stays for later tests
        ' sharing the copy unless the test puts it back.
        IO.File.WriteAllText(f, IO.File.ReadAllText(f).Replace(from, [to]))
    End Sub

    Private Function GatewayIni() As String
        ' Read again on each call, so it shows what the last request wrote.
        Return File.ReadAllText(dir.InstallDir & "/gateway.ini")
    End Function

    ''' <summary>The guid gateway.ini gives the gateway of that name.</summary>
    Private Function GuidOf(name As String) As String
        ' Each gateway's keys share a number prefix, as in 3GatewayName=. This match gets that
        ' number, and the CR that must follow the name makes only a whole-name match count in the
        ' CRLF file.
        Dim n = Regex.Match(GatewayIni(), "(\d*)GatewayName=" & Regex.Escape(name) & "\r").Groups(1).Value
        Return Regex.Match(GatewayIni(), "\n" & n & "GatewayGUID=(\w+)").Groups(1).Value
    End Function

    ''' <summary>Starts from the gateway list of a new install (no gateway.ini: the trial gateways and the push services).</summary>
    Private Sub FreshGatewayIni()
        ' Without gateway.ini the GATEWAYS page lists the default gateways. The tests read
        ' gateway.ini right after, so this page call must also have written it again.
        File.Delete(dir.InstallDir & "/gateway.ini")
        Assert.Contains("gw-s", Page("action=GATEWAYS"))
    End Sub

    ''' <summary>TESTGATEWAY's JSON: the result and the log body, decoded.</summary>
    Private Function TestGateway(fields As String) As (Result As String, Body As String)
        Dim out = Page("action=GATEWAYS", "action=TESTGATEWAY&" & fields)
        ' The reply is a small JSON object whose result and body are form-encoded strings.
        Dim m = Regex.Match(out, "\{""result"":""([^""]*)"", ""body"":""([^""]*)""\}")
        Assert.True(m.Success, out)
        ' Plus signs turn into spaces before percent escapes are decoded, so an encoded %2B stays
        ' a plus. For example, Incorrect+Gateway%20Pa becomes Incorrect Gateway Pa.
        Dim dec = Function(x As String) Uri.UnescapeDataString(x.Replace("+", " "))
        Return (dec(m.Groups(1).Value), dec(m.Groups(2).Value))
    End Function

    <Fact>
    Public Sub GatewaysPageListsTheGatewaysAndFillsTheEditForm()
        FreshGatewayIni()
        Dim list = Page("action=GATEWAYS")
        ' Each SMS row has the gw-s class and its GUID, then name, type, allowed domain ([any]
        ' when unrestricted) and country codes.
        Assert.Matches("gw-s"" data-id=""\w+""><td>.*AQL_Trial</td><td>WEB</td><td>\[any\]</td><td>1,44,971</td>", list)
        Assert.Contains("<td>AQL_Voip_Trial</td><td>VOICE</td>", list)
        Assert.Contains("<td>GoogleCloudMessaging</td><td>PUSH</td>", list)
        For Each template In {"httpsms_control.txt", "smpp_control.txt", "httpvoice_control.txt"}
            Assert.Contains("<option value=""" & template & """", list)
        Next
        Dim guid = GuidOf("AQL_Trial")
        ' type=s together with a GUID opens the edit form for that SMS gateway, filled from
        ' gateway.ini.
        Dim form = Page("action=GATEWAYS&type=s&gateway=" & guid)
        Assert.Contains("name=""gateway"" value=""" & guid & """", form)
        Assert.Contains("<option value=""websms"" selected>", form)
        Assert.Contains("name=""restrict-country"" value=""1,44,971""", form)
        ' From the wizard the same lists go into the wizard's gateways section.
        Dim wizard = Page("action=GATEWAYS&fromwizard=true")
        Assert.Contains("gw-s", wizard)
        Assert.Contains("name=""fromwizard"" value=""true""", wizard)
    End Sub

    <Fact>
    Public Sub GatewayUpdateAddsEachSmsTypeAndAVoiceGatewayThenUpdatesOne()
        FreshGatewayIni()
        ' One form for each SMS kind: web, SMPP, serial modem, TCP modem and mail-to-SMS.
        ' addgateway=true makes each one new.
        For Each fields In {"smstype=websms&sms-template=httpsms_control.txt&userid=u1&password=p1&restrict-country=44,49&restrict-domain=example.local",
                            "smstype=smpp&smpp-template=smpp_control.txt&smppuserid=u2&smpppassword=p2",
                            "smstype=modem&connection-type=serialusb&serialport=3&baudrate=9600&flowcontrol=rts&sendsimple=true",
                            "smstype=modem&connection-type=tcpip&modem-hostname=127.0.0.1&modem-port=2323",
                            "smstype=mailsms&address-format=%23MOBILENUMBER%23%40sms.example.local"}
            ' A saved gateway redirects to its own edit view, with its new GUID and type=s in the
            ' Location.
            Assert.Matches("Location: .*action=gateways&gateway=\w+&type=s&", Page("action=GATEWAYS", "action=GATEWAYUPDATE&type=s&addgateway=true&" & fields))
        Next
        Assert.Contains("Location: ", Page("action=GATEWAYS", "action=GATEWAYUPDATE&type=v&addgateway=true&voice-template=httpvoice_control.txt&voiceuserid=u3&voicepassword=p3&restrict-country=33"))
        Dim ini = GatewayIni()
        ' Names come from the form: Modem_COM3 from serial port 3, the mail gateway's name from
        ' the decoded address format after @, and the others by type.
        For Each expected In {"GatewayName=HTTP_SMS", "GatewayType=WEB", "GatewayDomain=example.local", "GatewayCountryCode=44,49", "GatewayUserID=u1",
                              "GatewayName=SMPP_SMSC", "GatewayType=SMPP", "GatewayName=Modem_COM3", "CommPort=3", "FlowControl=rts",
                              "GatewayName=Modem_IP", "ModemHost=127.0.0.1", "ModemPort=2323", "GatewayName=MailSMS@sms.example.local",
                              "GatewayName=HTTP_Voice", "GatewayType=VOICE", "GatewayCountryCode=33"}
            Assert.Contains(expected, ini)
        Next
        ' An update replaces the gateway in its place; a form with a missing field saves nothing.
        Page("action=GATEWAYS", "action=GATEWAYUPDATE&type=s&gateway=" & GuidOf("SMPP_SMSC") & "&smstype=smpp&smpp-template=smpp_control.txt&smppuserid=u9&smpppassword=p9&restrict-country=1")
        Assert.Matches("GatewayName=SMPP_SMSC\r\n\d+GatewayType=SMPP\r\n\d+GatewayDomain=\r\n\d+GatewayCountryCode=1\r", GatewayIni())
        Assert.Contains("GatewayUserID=u9", GatewayIni())
        Dim before = GatewayIni()
        ' Without smpp-template nothing is saved and there is no redirect: the form comes back
        ' with SMPP still chosen.
        Dim refused = Page("action=GATEWAYS", "action=GATEWAYUPDATE&type=s&addgateway=true&smstype=smpp&smppuserid=u2&smpppassword=p2")
        Assert.DoesNotContain("Location: ", refused)
        Assert.Contains("<option value=""smpp"" selected>", refused)
        Assert.Equal(before, GatewayIni())
    End Sub

    <Fact>
    Public Sub ProxyUpdateNeedsAPortForEachAddress()
        FreshGatewayIni()
        ' Each address is stored with its port, as Proxy and Proxy2, followed by the proxy user.
        Page("action=GATEWAYS", "action=GATEWAYPROXYUPDATE&proxyaddress1=proxy.example.local&proxyport1=3128&proxyaddress2=10.0.0.9&proxyport2=8080&proxyuserid=pu&proxypassword=pp")
        Assert.Contains("Proxy=proxy.example.local:3128" & vbCrLf & "Proxy2=10.0.0.9:8080" & vbCrLf & "ProxyUserID=pu", GatewayIni())
        Assert.Contains("value=""proxy.example.local""", Page("action=GATEWAYS"))
        ' Neither of these two updates changes the saved proxy.
        Page("action=GATEWAYS", "action=GATEWAYPROXYUPDATE&proxyaddress1=other.example.local")
        Page("action=GATEWAYS", "action=GATEWAYPROXYUPDATE&proxyaddress1=other.example.local&proxyport1=1&proxyuserid=pu")
        Assert.Contains("Proxy=proxy.example.local:3128", GatewayIni())
        ' An update with no fields removes the Proxy line. The check looks for it only at a line
        ' start.
        Page("action=GATEWAYS", "action=GATEWAYPROXYUPDATE")
        Assert.DoesNotContain(vbLf & "Proxy=", GatewayIni())
    End Sub

    <Fact>
    Public Sub SelectedGatewaysAreReorderedDisabledEnabledAndDeleted()
        FreshGatewayIni()
        Dim aql = GuidOf("AQL_Trial"), cm = GuidOf("CM_Trial"), voice = GuidOf("AQL_Voip_Trial")
        ' sms-order lists GUIDs in their new order. After the reorder, CM_Trial carries prefix 2
        ' and AQL_Trial prefix 3, so the number prefix follows the order.
        Assert.Contains("Location: ", Page("action=GATEWAYS", "action=GATEWAYREORDER&sms-order=" & cm & "," & aql))
        Assert.Matches("2GatewayName=CM_Trial[\s\S]*3GatewayName=AQL_Trial", GatewayIni())
        ' Selections are comma-separated GUIDs with s- for SMS or v- for voice in front. The voice
        ' gateway is number 4 in the file.
        Page("action=GATEWAYS", "action=DISABLESELECTEDGATEWAYS&selectedgateways=s-" & cm & ",v-" & voice)
        Assert.Matches("2GatewayEnabled=False[\s\S]*3GatewayEnabled=True[\s\S]*4GatewayEnabled=False", GatewayIni())
        Page("action=GATEWAYS", "action=ENABLESELECTEDGATEWAYS&selectedgateways=s-" & GuidOf("CM_Trial"))
        Assert.Contains("2GatewayEnabled=True", GatewayIni())
        ' The wizard's forms come back to the wizard.
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=wizard&section=gateways&", Page("action=GATEWAYS", "action=DELETESELECTEDGATEWAYS&fromwizard=true&selectedgateways=s-" & GuidOf("AQL_Trial") & ",v-" & GuidOf("AQL_Voip_Trial")))
        ' Deleting both AQL gateways leaves two gateways, and GatewayList is rewritten to 1,2.
        Assert.DoesNotContain("AQL", GatewayIni())
        Assert.Contains("GatewayList=1,2" & vbCrLf, GatewayIni())
    End Sub

    <Fact>
    Public Sub GatewayStatusesComeAsJsonByGuid()
        FreshGatewayIni()
        ' The statuses come as a JSON object keyed by gateway GUID.
        Dim json = Page("action=GETGATEWAYSTATUSES")
        ' The sender service is a Windows service, which this machine does not have.
        For Each name In {"AQL_Trial", "CM_Trial", "AQL_Voip_Trial", "GoogleCloudMessaging"}
            Assert.Contains("""" & GuidOf(name) & """:""Service not installed""", json)
        Next
    End Sub

    <Fact>
    Public Sub UpdateCountryCodeSavesLocalIni()
        ' With fromwizard the redirect returns to the wizard. The code goes to local.ini, not
        ' gateway.ini.
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=wizard&section=gateways&", Page("action=GATEWAYS", "action=UPDATECOUNTRYCODE&countrycode=49&fromwizard=true"))
        Assert.Contains("CountryCode=49", File.ReadAllText(dir.InstallDir & "/local.ini"))
        Assert.Contains("name=""countrycode"" value=""49""", Page("action=GATEWAYS"))
        ' An empty code redirects to the gateways page and leaves 49 in local.ini.
        Assert.Contains("Location: http://127.0.0.1/secadmin/?action=gateways&", Page("action=GATEWAYS", "action=UPDATECOUNTRYCODE&countrycode="))
        Assert.Contains("CountryCode=49", File.ReadAllText(dir.InstallDir & "/local.ini"))
    End Sub

    <Fact>
    Public Sub TestGatewaySmsBindsAtTheSmscAndCallsTheWebGateway()
        Dim smsc = StandIn("smsc/smsc.py", "--system-id gw1 --password secret")
        Retarget("WEBSMSTEMPLATE/smpp_control.txt", "Port=2775", "Port=" & smsc)
        Assert.Equal("OK", TestGateway("type=s&smstype=smpp&smpp-template=smpp_control.txt&smppuserid=gw1&smpppassword=secret").Result)
        Dim refused = TestGateway("type=s&smstype=smpp&smpp-template=smpp_control.txt&smppuserid=gw1&smpppassword=wrong")
        ' A refused bind gives an empty result, with the reason in the log body.
        Assert.Equal("", refused.Result)
        Assert.Contains("Incorrect Gateway Pa", refused.Body)
        Dim web = StandIn("httpgw/httpgw.py", "--user gw1 --password secret")
        Retarget("WEBSMSTEMPLATE/httpsms_control.txt", "127.0.0.1:8025", "127.0.0.1:" & web)
        Dim ok = TestGateway("type=s&smstype=websms&sms-template=httpsms_control.txt&userid=gw1&password=secret")
        Assert.Equal("OK", ok.Result)
        Assert.Contains("HTTP Response data: OK 1", ok.Body)
        ' With a wrong password, the web gateway's authentication error becomes the result text.
        Assert.Equal("Authentication error - Invalid UserID or Password", TestGateway("type=s&smstype=websms&sms-template=httpsms_control.txt&userid=gw1&password=bad").Result)
        ' The records show the credentials sent as the credit request's query.
        Assert.Contains("""path"": ""/sms/credit"", ""query"": ""user=gw1&password=secret""", File.ReadAllText(records))
    End Sub

    <Fact>
    Public Sub TestGatewayModemTalksAtCommandsOverTcpAndTheSerialLine()
        ' This modem's SIM asks for a PIN, so the TCP test stops at that point.
        Dim modem = StandIn("modem/modem.py", "--pin 4321")
        Dim tcp = TestGateway("type=s&smstype=modem&connection-type=tcpip&modem-hostname=127.0.0.1&modem-port=" & modem)
        Assert.StartsWith("SMS Modem SIM is locked with a PIN", tcp.Result)
        ' The log separates its entries with space, slash, LF. Turning these into CRLF lets recv:
        ' and the modem's reply match on consecutive lines.
        Assert.Contains("recv:" & vbCrLf & "+CPIN: SIM PIN", tcp.Body.Replace(" / " & vbLf, vbCrLf))
        Environment.SetEnvironmentVariable("SERIALNET_DEVICE", "tcp:127.0.0.1:" & StandIn("modem/modem.py", ""))
        Try
            Dim serial = TestGateway("type=s&smstype=modem&connection-type=serialusb&serialport=1&baudrate=9600&flowcontrol=none&sendsimple=true")
            Assert.Equal("OK", serial.Result)
            Assert.Contains("+CSQ: 20,99", serial.Body)
        Finally
            Environment.SetEnvironmentVariable("SERIALNET_DEVICE", Nothing)
        End Try
        ' Both modems write to this test's records file, which must hold the text-mode command.
        Assert.Contains("{""command"": ""AT+CMGF=1""}", File.ReadAllText(records))
    End Sub

    <Fact>
    Public Sub TestGatewayVoiceAndPushPostToTheirServices()
        Dim web = StandIn("httpgw/httpgw.py", "--user gw1 --password secret --key LOCALPUSHKEY")
        Retarget("WEBSMSTEMPLATE/httpvoice_control.txt", "127.0.0.1:8025", "127.0.0.1:" & web)
        Retarget("PUSH/google_control.txt", "127.0.0.1:8025", "127.0.0.1:" & web)
        Assert.Equal("OK", TestGateway("type=v&voice-template=httpvoice_control.txt&voiceuserid=gw1&voicepassword=secret").Result)
        FreshGatewayIni()
        Dim push = TestGateway("type=p&gateway=" & GuidOf("GoogleCloudMessaging"))
        Assert.Equal("OK", push.Result)
        ' The push test counts as OK when the service answers MissingRegistration.
        Assert.Contains("Expected result:MissingRegistration", push.Body)
        ' The records file is new for this test, so the first record is the voice request and the
        ' second the push send.
        Dim got = File.ReadAllLines(records)
        Assert.Contains("""path"": ""/voice/credit"", ""query"": """", ""content_type"": ""application/x-www-form-urlencoded"", ""body"": ""user=gw1&password=secret""", got(0))
        Assert.Contains("""path"": ""/gcm/send""", got(1))
        ' A push test without a gateway GUID is refused as unexpected input.
        Assert.Equal("Error: unexpected input", TestGateway("type=p").Result)
        ' DocumentEncoding=URL sends the body URL-encoded.
        Retarget("WEBSMSTEMPLATE/httpvoice_control.txt", "TextEncoding=URL", "TextEncoding=URL" & vbCrLf & "DocumentEncoding=URL")
        ' The DocumentEncoding line is used for one test and removed again; the check then reads
        ' the newest record.
        TestGateway("type=v&voice-template=httpvoice_control.txt&voiceuserid=gw1&voicepassword=secret")
        Retarget("WEBSMSTEMPLATE/httpvoice_control.txt", vbCrLf & "DocumentEncoding=URL", "")
        ' With DocumentEncoding=URL the form body itself arrives percent-encoded, with = as %3d
        ' and & as %26.
        Assert.Contains("""body"": ""user%3dgw1%26password%3dsecret""", File.ReadAllLines(records).Last())
        ' A first proxy that refuses hands over to the second one, which reaches the server.
        Retarget("WEBSMSTEMPLATE/httpvoice_control.txt", "127.0.0.1:" & web, "gw.example.invalid:8025")
        Page("action=GATEWAYS", "action=GATEWAYPROXYUPDATE&proxyaddress1=127.0.0.1&proxyport1=1&proxyaddress2=127.0.0.1&proxyport2=" & web)
        Assert.Equal("OK", TestGateway("type=v&voice-template=httpvoice_control.txt&voiceuserid=gw1&voicepassword=secret&voiceuseproxy=true").Result)
        ' The template host and the proxies are put back, so later tests start without them.
        Retarget("WEBSMSTEMPLATE/httpvoice_control.txt", "gw.example.invalid:8025", "127.0.0.1:" & web)
        Page("action=GATEWAYS", "action=GATEWAYPROXYUPDATE")
    End Sub

    <Fact>
    Public Sub TestGatewayPrioritiesFollowCountryDomainAndOrder()
        FreshGatewayIni()
        ' The mail-to-SMS gateway is limited to users of the domain it names.
        Page("action=GATEWAYS", "action=GATEWAYUPDATE&type=s&addgateway=true&smstype=mailsms&address-format=%23MOBILENUMBER%23%40sms.example.local&restrict-domain=other.local")
        Page("action=GATEWAYS", "action=GATEWAYREORDER&sms-order=" & GuidOf("CM_Trial") & "," & GuidOf("AQL_Trial") & "," & GuidOf("MailSMS@sms.example.local"))
        ' AQL_Trial serves the country codes 1, 44 and 971 only; MailSMS only users of other.local.
        Assert.Contains("""Tried"":[""CM_Trial"",""AQL_Trial""],""NotTried"":[""MailSMS@sms.example.local""]", Page("action=GATEWAYS", "action=TESTGATEWAYPRIORITIES&requesttype=sms&domain=example.local&countrycode=447700900001"))
        ' A number starting with 33 is outside AQL_Trial's countries, while the restricted domain
        ' lets the mail gateway in. CM_Trial is tried in both cases.
        Assert.Contains("""Tried"":[""CM_Trial"",""MailSMS@sms.example.local""],""NotTried"":[""AQL_Trial""]", Page("action=GATEWAYS", "action=TESTGATEWAYPRIORITIES&requesttype=sms&domain=other.local&countrycode=3312345"))
        Page("action=GATEWAYS", "action=DISABLESELECTEDGATEWAYS&selectedgateways=v-" & GuidOf("AQL_Voip_Trial"))
        ' With the only voice gateway disabled, a voice request has none to try and lists it as
        ' not tried.
        Assert.Contains("""Tried"":[""No gateways for this request""],""NotTried"":[""AQL_Voip_Trial""]", Page("action=GATEWAYS", "action=TESTGATEWAYPRIORITIES&requesttype=voice&domain=example.local&countrycode=44"))
        ' Without countrycode the page answers with an error status instead of the lists.
        Assert.Contains("""Status"":""error"",""Message"":""Error: No Country Code specified""", Page("action=GATEWAYS", "action=TESTGATEWAYPRIORITIES&requesttype=sms&domain=example.local"))
    End Sub

End Class
