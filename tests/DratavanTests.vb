Imports System.IO
Imports Xunit
Imports lorvilin

''' <summary>The SMTP stand-in (stubs/smtp) on 127.0.0.1:2526, for the pickup mails dratavan.exe sends.</summary>
Public Class DratavanMailSink
    Implements IDisposable
    ''' <summary>
    ''' One folder per test process, with the process id in its name. The sink writes each mail it
    ''' receives here, the store test reads the pickup mail from here, and Dispose removes it.
    ''' </summary>
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "dratavan-mail-" & Process.GetCurrentProcess().Id)
    Private ReadOnly sink As Process

    Public Sub New()
        Dim root = RepoRoot()
        ' Port 2526 has to match the MailHost line that the test constructor appends to
        ' server.ini. The script is found under the repository root and started directly rather
        ' than through a shell.
        sink = Process.Start(New ProcessStartInfo("/usr/bin/python3", $"""{root}/stubs/smtp/smtpsink.py"" --port 2526 --dir ""{Dir}""") With {.UseShellExecute = False})
        ' Nothing reports when the sink is listening. This fixed half-second pause is all that
        ' gives it time to bind before the first test that sends mail.
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The sink is stopped before its folder goes, so it can write no new mail file while the
        ' recursive delete runs.
        sink.Kill()
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
    End Sub
End Class

''' <summary>dratavan.exe's FLAG jobs, each as a CGI run on a copy of the sample install (LorviLinDirectory), on users the admin API manages.</summary>
Public Class DratavanTests
    Implements IClassFixture(Of LorviLinDirectory), IClassFixture(Of DratavanMailSink)

    ''' <summary>
    ''' Each test gets a new instance of this class but the same install copy. Users, messages and
    ''' server.ini lines left by one test are still there for the next.
    ''' </summary>
    Private ReadOnly dir As LorviLinDirectory
    Private ReadOnly mail As DratavanMailSink
    Private ReadOnly exe As String
    Private ReadOnly work As String

    Public Sub New(fixture As LorviLinDirectory, sink As DratavanMailSink)
        dir = fixture : mail = sink
        Dim root = RepoRoot()
        exe = Path.Combine(root, "install/secctrl/dratavan.exe")
        work = Path.Combine(dir.InstallDir, "secctrl")
        Directory.CreateDirectory(work)
        ' These settings are appended again for every test, so the file collects duplicate lines
        ' and the later line wins, which the secret-question test relies on. MailHost points at
        ' the sink fixture, sn is the attribute the reset test answers as Surname, and the reset
        ' also asks for the passcode.
        File.AppendAllText(dir.InstallDir & "/server.ini", String.Join(vbCrLf, "MailHost=127.0.0.1:2526", "MailTimeout=10000", "Password_Use_Secret_Questions=False",
            "Password_Require_Passcode=True", "Password_Attribute=sn", "Password_Attribute_Prompt=Surname", "Microsoft_Password_Updated=True", ""))
        ' LastSms, the CONTROL reads and the MOVE hash all use AppSettings.sKey after this call.
        dir.Admin().Init() ' the master key, for reading what dratavan wrote
    End Sub

    Private Function Run(body As String, Optional query As String = "") As String
        ' Run sends body as the request body and query as the query string; the desktop tests put
        ' their key=value pairs in the body.
        Dim page = RunCgi(exe, work, query, body)
        Assert.StartsWith("Content-type: text/plain" & vbCrLf & vbCrLf, page)
        ' The value 28 is the length of the asserted header: 24 characters of Content-type:
        ' text/plain plus two CRLF pairs, so only the reply text is returned.
        Return page.Substring(28)
    End Function

    Private Shared Function Lines(ParamArray l As String()) As String
        ' Every line ends in CRLF, the last one included. Lines("A", "B") gives A CRLF B CRLF, and
        ' the AUTH test relies on that trailing CRLF to put its encrypted block on a line of its
        ' own.
        Return String.Join(vbCrLf, l) & vbCrLf
    End Function

    ''' <summary>
    ''' Shared across test instances, so each user is made once; the key starts with InstallDir, so
    ''' a different install copy makes its own. Only the first call for an id applies its mode and
    ''' change, and later calls get the same dn back whatever they pass.
    ''' </summary>
    Private Shared ReadOnly made As New Dictionary(Of String, String)

    ''' <summary>A managed user (adduser, PIN 1234) in the given mode, made once per directory.</summary>
    Private Function User(id As String, mode As admin.eMode, Optional change As Action(Of admin) = Nothing) As String
        If Not made.ContainsKey(dir.InstallDir & id) Then
            Dim dn = dir.NewUser(id)
            ' Every user gets the static password Static123, sent after the PIN as 1234Static123.
            ' The caller's change runs last, so it can override these values.
            Assert.StartsWith("OK", dir.Edit(dn, Sub(a)
                                                     a.Mode = mode : a.sPassword = "Static123" : a.iNumDays = 5
                                                     If change IsNot Nothing Then change(a)
                                                 End Sub))
            made(dir.InstallDir & id) = dn
        End If
        Return made(dir.InstallDir & id)
    End Function

    ''' <summary>The newest SMS request dratavan queued, decrypted.</summary>
    Private Function LastSms() As String
        ' Queued requests are named by number, and sorting with CInt keeps numeric order: 10 comes
        ' after 9, where a string sort would put it first. A name that is not a number would make
        ' CInt throw.
        Dim f = Directory.GetFiles(dir.DataDir & "/SMSREQ").OrderBy(Function(x) CInt(Path.GetFileName(x))).Last()
        Return New AesCrypto().DecryptStrStr(File.ReadAllText(f), AppSettings.sKey, True)
    End Function

    Private Function NewId() As String
        ' GETID reads its fields from the query with an empty body and answers OK,id,ENABLED; for
        ' example OK,17,ENABLED gives 17.
        Dim r = Run("", "FLAG=GETID&VERSION=2.1&SENDER=alice@example.local")
        Assert.Matches("^OK,\d+,ENABLED$", r)
        Return r.Split(","c)(1)
    End Function

    <Fact>
    Public Sub GetIdGivesANewMessageFolder()
        Dim id = NewId()
        Assert.True(Directory.Exists(dir.DataDir & "/MESSAGES/" & id))
        ' Ids are consecutive: the next GETID answers one more.
        Assert.Equal(CInt(id) + 1, CInt(NewId()))
    End Sub

    <Fact>
    Public Sub StoreMakesMailboxesMailsThePickupAndQueuesTheSmsPasscode()
        Dim id = NewId()
        ' Counted before the store so the check below proves exactly one SMS request was queued
        ' for the two recipients.
        Dim sms = Directory.GetFiles(dir.DataDir & "/SMSREQ").Length
        ' Recipients are separated by ';', each written as SMTP=address:MOBILE=value. The second
        ' recipient has a PASSWORD: value instead of a number, and it is the one the pickup mail
        ' goes to. SUBJECT is Base64 of UTF-8 text.
        Dim r = Run(Lines("FLAG:STORE", "VERSION:2.1", "RECIPIENT_MOBILE_LIST:SMTP=bob@example.local:MOBILE=+447700900002;SMTP=carol@example.local:MOBILE=PASSWORD:Pw123456;",
                          "SENDER:alice@example.local", "RECORDED_DELEVERY:False", "SUBJECT:" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Figures")), "MESSAGEID:" & id, "SENDERMOBILE:", "REPLY:False"))
        Assert.Equal("OK", r)
        Assert.Contains("Secure mail " & id & " from alice@example.local", LastSms())
        Assert.Equal(sms + 1, Directory.GetFiles(dir.DataDir & "/SMSREQ").Length)
        Assert.Contains(Directory.GetFiles(mail.Dir).Select(AddressOf File.ReadAllText), Function(m) m.Contains("<carol@example.local>") AndAlso m.Contains("Secure message " & id))
        ' CONTROL is stored encrypted with scrypt under the master key, and its RECIPIENT_LIST
        ' joins the mailboxes with spaces.
        Assert.Contains("RECIPIENT_LIST:bob@example.local carol@example.local", New scrypt().Decrypt(File.ReadAllText(dir.DataDir & "/MESSAGES/" & id & "/CONTROL").Trim(), AppSettings.sKey))
        ' GETINFO now knows both mailboxes
        r = Run("", "FLAG=GETINFO&VERSION=2.1&SENDER=alice@example.local&RECIPIENT_LIST=bob@example.local;zed@partner.example")
        ' GETINFO takes the addresses ';'-separated in the query and marks each =KNOWN or
        ' =UNKNOWN; a mailbox made by the store counts as known.
        Assert.Matches("^OK,bob@example.local=KNOWN;zed@partner.example=UNKNOWN;,\d+,ENABLED$", r)
    End Sub

    <Fact>
    Public Sub OneTimeKeepsItsMailboxesInTheMessage()
        Dim id = NewId()
        Dim r = Run(Lines("FLAG:ONETIME", "VERSION:2.1", "RECIPIENT_MOBILE_LIST:SMTP=dave@partner.example:MOBILE=+447700900009;", "SENDER:alice@example.local",
                          "RECORDED_DELEVERY:False", "SUBJECT:" & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Contract")), "MESSAGEID:" & id, "SENDERMOBILE:", "REPLY:False"))
        Assert.Equal("OK", r)
        Dim code = LastSms()
        Assert.Contains("MOBILE_NUMBER +447700900009", code)
        ' RECIPIENT_LIST = name:mailboxid:passcode:failed:method
        Assert.Matches("RECIPIENT_LIST:dave@partner.example:\d{8}:\w{6}:0:\+447700900009 ", New scrypt().Decrypt(File.ReadAllText(dir.DataDir & "/MESSAGES/" & id & "/CONTROL").Trim(), AppSettings.sKey))
        ' A MESSAGEID with a ../ part is refused with ERR,Invalid MessageID.
        Assert.Equal("ERR,Invalid MessageID", Run(Lines("FLAG:ONETIME", "VERSION:2.1", "RECIPIENT_MOBILE_LIST:", "SENDER:a@b", "RECORDED_DELEVERY:False", "SUBJECT:", "MESSAGEID:../x", "SENDERMOBILE:", "REPLY:False")))
    End Sub

    <Fact>
    Public Sub AuthChecksTheEncryptedUserAndPasscode()
        User("dvstatic", admin.eMode.STATICPW)
        ' ask posts the two header lines, then the user id and passcode encrypted under the master
        ' key.
        Dim ask = Function(passcode As String, version As String)
                      Dim r = Run(Lines("FLAG:AUTH", "VERSION:" & version) & New AesCrypto().EncryptStrStr("USERID:dvstatic" & vbCrLf & "PASSCODE:" & passcode, AppSettings.sKey, True))
                      If Not r.StartsWith("VERSION=1,") Then Return r
                      ' A VERSION=1, reply is read with 256-bit crypto switched off. The setting
                      ' is global, so Finally switches it back even when decryption throws.
                      ' Substring(10) drops the 10 characters of VERSION=1,.
                      AppSettings.bUse256BitCrypto = False
                      Try
                          Return New AesCrypto().DecryptStrStr(r.Substring(10), AppSettings.sKey, True)
                      Finally
                          AppSettings.bUse256BitCrypto = True
                      End Try
                  End Function
        ' The AUTH passcode is the PIN followed by the static password. A wrong password is
        ' OK,DENIED rather than an error, and version 2.0 is refused whatever the passcode.
        Assert.StartsWith("OK,AUTHOK", ask("1234Static123", "2.1"))
        Assert.Equal("OK,DENIED", ask("1234Wrong", "2.1"))
        Assert.Equal("ERROR FLAG DESKTOP Version 2.0 is no longer supported, use version 2.1", ask("1234Static123", "2.0"))
    End Sub

    <Fact>
    Public Sub DesktopInitThenPasscodeLogin()
        User("dvstatic", admin.eMode.STATICPW)
        ' For a static-password user, INIT asks for a passcode, and desktop AUTH accepts the
        ' static password alone, without the PIN that the AUTH flag needs.
        Assert.Equal(Lines("VERSION:1", "RETURN:OK", "GETPASSCODE:True", "USEOFFLINE:False"), Run("FLAG=DESKTOP&VERSION=7.0&STATUS=INIT&USERID=dvstatic"))
        Assert.Equal(Lines("VERSION:1", "RETURN:OK", "AUTH:OK", "USEOFFLINE:False"), Run("FLAG=DESKTOP&VERSION=7.0&STATUS=AUTH&USERID=dvstatic&PASSCODE=Static123"))
        Assert.Contains("AUTH:DENIED", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=AUTH&USERID=dvstatic&PASSCODE=Static999"))
    End Sub

    <Fact>
    Public Sub DesktopRealTimeChallengeThenTheTextedPasscode()
        User("dvreal", admin.eMode.REALTIME)
        Dim r = Run("FLAG=DESKTOP&VERSION=7.0&STATUS=INIT&USERID=dvreal")
        Assert.Contains("AUTH:CHALLENGE", r)
        ' The SESSIONKEY: label is 11 characters long, so Substring(11) leaves the key itself,
        ' which here begins with SE.
        Dim session = r.Split({vbCrLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("SESSIONKEY:SE")).Substring(11)
        ' The code is the six digits after is+ in the queued SMS.
        Dim code = Text.RegularExpressions.Regex.Match(LastSms(), "is\+(\d{6})").Groups(1).Value
        Assert.Contains("AUTH:OK", Run($"FLAG=DESKTOP&VERSION=7.0&STATUS=AUTH&USERID=dvreal&SESSIONKEY={session}&PASSCODE={code}"))
    End Sub

    <Fact>
    Public Sub DesktopLoginSendsTheOfflineSeed()
        Dim dn = User("dvsoft", admin.eMode.SOFTTOKEN, Sub(u)
                                                          u.bOffline = True : u.bCreateSeed = True : u.sEmail = "dvsoft@example.local"
                                                          u.sSoftTokenEnrolURL = "otpauth://totp/dvsoft?secret=JBRHI0BCWULT3DMSVBNY"
                                                      End Sub)
        ' the phone's enrolment (enrol.exe) clears the "enrol first" mark of the record
        Dim a = dir.Admin() : a.listuser(dn)
        Dim ldap As seldap = Field(a, "seldap")
        Dim rec = dir.Record(dn)
        ldap.sDN = dn
        ' Characters 13 to 17 (1-based) of the record become #####, the rest is kept, and the
        ' result is written back encrypted through seldap.
        ldap.setldap(Left(New AesCrypto().EncryptASCII7(Left(rec, 12) & "#####" & Mid(rec, 18), AppSettings.sKey), 64))
        ' The token data is the record from character 18 on. GetInfo loads it so that ComputeOtp
        ' gives the code the server accepts now.
        Dim token As New softtoken(New EnvironmentConfig) With {.sPasscodes = Mid(dir.Record(dn), 18)}
        token.GetInfo()
        ' OFFLINESTEP0 asks for the offline setup; the reply must carry USEOFFLINE:True and the
        ' enrolment URL's secret.
        Dim r = Run($"FLAG=DESKTOP&VERSION=7.0&STATUS=AUTH&USERID=dvsoft&PASSCODE={token.ComputeOtp()}&OFFLINESTEP0=000000")
        Assert.Contains("AUTH:OK" & vbCrLf & "USEOFFLINE:True" & vbCrLf & "OFFLINEURLENROL:secret=", r)
    End Sub

    <Fact>
    Public Sub DesktopPasswordResetByDirectoryAttributeAndPasscode()
        Dim dn = User("dvstatic", admin.eMode.STATICPW)
        Assert.Contains("PROMPT1:Surname", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=RESETPASSWORD&USERID=dvstatic"))
        Assert.Contains("AUTH:DENIED", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=RESETPASSWORD2&USERID=dvstatic&PROMPT1REPLY=Someone&PASSCODE=1234Static123"))
        ' User is accepted as the surname. Together with the PIN-and-password passcode, it moves
        ' on to REQUESTPASSWORD and issues a session key.
        Dim r = Run("FLAG=DESKTOP&VERSION=7.0&STATUS=RESETPASSWORD2&USERID=dvstatic&PROMPT1REPLY=User&PASSCODE=1234Static123")
        Assert.Contains("AUTH:REQUESTPASSWORD", r)
        Dim session = r.Split({vbCrLf}, StringSplitOptions.None).First(Function(l) l.StartsWith("SESSIONKEY:")).Substring(11)
        ' A key altered by one leading character is refused; only the key just issued sets the new
        ' password.
        Assert.Contains("RETURN:Error, sessionkey is not valid", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=REQUESTPASSWORD&USERID=dvstatic&SESSIONKEY=x" & session & "&PASSWORD=NewPass123"))
        Assert.Equal(Lines("VERSION:1", "RETURN:OK"), Run("FLAG=DESKTOP&VERSION=7.0&STATUS=REQUESTPASSWORD&USERID=dvstatic&SESSIONKEY=" & session & "&PASSWORD=NewPass123"))
        ' ldapwhoami exits 0 only when the simple bind succeeds, so this proves the directory now
        ' takes the new password for this dn.
        Dim bind = Process.Start(New ProcessStartInfo("ldapwhoami", $"-x -H ldap://127.0.0.1:3899 -D ""{dn}"" -w NewPass123") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        bind.WaitForExit()
        Assert.Equal(0, bind.ExitCode)
    End Sub

    <Fact>
    Public Sub DesktopPasswordResetBySecretQuestionAndPasscode()
        Dim dn = User("dvquest", admin.eMode.STATICPW)
        ' the answers as enrolment stores them: slot 3 date and current slot, slot 4 question number and answer
        Dim a = dir.Admin() : a.listuser(dn)
        Dim ldap As seldap = Field(a, "seldap")
        ldap.setonepropertymulti(dn, ldap.sLdapAttribute2, 3, Date.Now.ToString("ddMMyy") & "4", True)
        ldap.setonepropertymulti(dn, ldap.sLdapAttribute2, 4, "1Paris", True)
        ' Appended after the constructor's False line so that it takes effect; Finally appends
        ' False again, so the file ends switched off.
        File.AppendAllText(dir.InstallDir & "/server.ini", "Password_Use_Secret_Questions=True" & vbCrLf)
        Try
            Assert.Contains("PROMPT1:What is the name of your first school?", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=RESETPASSWORD&USERID=dvquest"))
            ' The answer is accepted in another case (paris against Paris), and the passcode is
            ' still required.
            Assert.Contains("AUTH:REQUESTPASSWORD", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=RESETPASSWORD2&USERID=dvquest&PROMPT1REPLY=paris&PASSCODE=1234Static123"))
            ' the next reset asks the next question, which has no answer here
            Assert.Contains("AUTH:DENIED", Run("FLAG=DESKTOP&VERSION=7.0&STATUS=RESETPASSWORD2&USERID=dvquest&PROMPT1REPLY=paris&PASSCODE=1234Static123"))
        Finally
            File.AppendAllText(dir.InstallDir & "/server.ini", "Password_Use_Secret_Questions=False" & vbCrLf)
        End Try
    End Sub

    <Fact>
    Public Sub MoveTakesTheDraftFilesWhenTheHashFits()
        Dim from = NewId(), [to] = NewId()
        File.WriteAllText(dir.DataDir & "/MESSAGES/" & from & "/BODY", "x")
        ' The hash covers exactly these header lines, trailing CRLF included, followed by the
        ' master key. Changing any header field changes the hash, and the wrong value 0 is
        ' refused.
        Dim head = Lines("FLAG:MOVE", "VERSION:2.1", "FROMMESSAGEID:" & from, "TOMESSAGEID:" & [to])
        Assert.Equal("ERR,Hash check failed", Run(head & "HASH:0" & vbCrLf))
        Assert.Equal("OK", Run(head & "HASH:" & New scrypt().HashSha1(head & AppSettings.sKey) & vbCrLf))
        Assert.True(File.Exists(dir.DataDir & "/MESSAGES/" & [to] & "/BODY"))
    End Sub

    <Fact>
    Public Sub OfflineStampsTheOfflineDate()
        Dim dn = User("dvstatic", admin.eMode.STATICPW)
        ' OFFLINE takes the user's dn and writes slot 0 of the second attribute, which must then
        ' begin with today's UTC date as ddMMyy.
        Assert.Equal("OK", Run(Lines("FLAG:OFFLINE", "VERSION:2.1", "DN:" & dn)))
        Dim a = dir.Admin() : a.listuser(dn)
        Dim ldap As seldap = Field(a, "seldap")
        ldap.getonepropertymulti(dn, ldap.sLdapAttribute2, 0, False)
        Assert.StartsWith(Date.UtcNow.ToString("ddMMyy"), CStr(ldap.LDAPValue))
    End Sub

    <Fact>
    Public Sub IntegratedTellsTheDayCodeUserNoAction()
        Dim dn = User("dvday", admin.eMode.DAYCODE)
        ' The day code sits at characters 25 to 30 (0-based) of the record, and the password is
        ' the PIN followed by it.
        Dim rec = dir.Record(dn)
        ' A correct day-code login gives OK,NOACTION, while a static-password user gets
        ' OK,ACCESSDENIED even with the right passcode.
        Assert.Equal(Lines("VERSION:1", "RETURN:OK,NOACTION"), Run(Lines("FLAG:INTEGRATED", "VERSION:2.1", "USERID:dvday", "PASSWORD:1234" & rec.Substring(25, 6))))
        User("dvstatic", admin.eMode.STATICPW)
        Assert.Equal(Lines("VERSION:1", "RETURN:OK,ACCESSDENIED"), Run(Lines("FLAG:INTEGRATED", "VERSION:2.1", "USERID:dvstatic", "PASSWORD:1234Static123")))
    End Sub

    <Fact>
    Public Sub ResendQueuesTheCurrentPasscode()
        Dim rec = dir.Record(User("dvday", admin.eMode.DAYCODE))
        ' The resend body names the user as USERID=, unlike the KEY:value lines elsewhere. The
        ' queued SMS carries the same six characters the day-code login uses.
        Assert.Equal("OK", Run(Lines("FLAG:resend", "USERID=dvday")))
        Assert.Contains("is+" & rec.Substring(25, 6), LastSms())
        User("dvstatic", admin.eMode.STATICPW)
        Assert.Equal("ERR,User set to Static Code, can't resend a passcode", Run(Lines("FLAG:resend", "USERID=dvstatic")))
        Assert.Equal("ERR,Unknown UserID", Run(Lines("FLAG:resend", "USERID=nobody")))
    End Sub

    <Fact>
    Public Sub UnknownFlagAndUndecryptableLicenceControl()
        Assert.Equal("ERR,Unknown Flag", Run("", "FLAG=NOPE"))
        ' A STATUS file that cannot be decrypted does not stop GETID: it still answers OK with a
        ' new id but reports DISABLED. Finally deletes the file so later tests see ENABLED.
        File.WriteAllText(dir.DataDir & "/CONTROL/STATUS", "garbage")
        Try
            Assert.Matches("^OK,\d+,DISABLED$", Run("", "FLAG=GETID&VERSION=2.1&SENDER=alice@example.local"))
        Finally
            File.Delete(dir.DataDir & "/CONTROL/STATUS")
        End Try
    End Sub

End Class
