' Three SecurMail admin page handlers: a sender search, a recipient search, and a detail page for
' one recipient mailbox. Each one lets only full or help-desk admins through, then reads an
' encrypted control file under the data directory and decrypts it with the application key. It
' turns the result into HTML rows or fields and fills a page template, running it through the
' license check and the menu bar. The page is then wrapped in the outer securmail template and
' sent. They share module-level state such as PageHtml, bActionOnly and sCookieNonce. Any runtime
' error is logged and execution resumes at the following statement, so a page can still be sent
' with partial data.
Option Strict Off
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports System.Web
Imports System.IO
Imports System.globalization
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection
Imports HtmlAgilityPack
Imports adminAPI.adminAPI
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports System.ServiceProcess
Imports System.Net.Sockets
Imports FENDANIX
Imports FENDANIX.SMS
Imports FENDANIX.SMPP
Imports FENDANIX.SMPP.SMPP_DO
Imports System.Web.Script.Serialization
Imports System.Management
Imports System.Windows

Partial Module Main

    Private Sub goSENDERS()
        ' Because the handler ends in Resume Next, a failing statement is logged and skipped
        ' rather than stopping the subroutine.
        On Error GoTo vbErrorHandler
        '*
        '* PURPOSE:goSENDERS() is Subroutine for Displaying SecurMail Senders.
        '* INPUT:
        '*       	none
        '* OUTPUT:	Displays results page
        '*
        mydebug.message("a", "goSENDERS.Called")
        ' Only the full-admin and help-desk flags open this page; anyone else gets an error page
        ' and nothing else runs.
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goSENDERS.SecurMail menu is allowed")
        Else
            mydebug.message("a", "goSENDERS.SecurMail menu is blocked sending error")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        Dim account As String
        Dim Senders As String
        Dim Users As String = ""
        Dim Line As String
        Dim sFound As String
        Dim iIndex As Integer
        Dim bMax As Boolean
        Dim sTemp As String

        ' The query value is used as a prefix, so an empty value matches every sender line,
        ' because Left(sFound, 0) is an empty string.
        account = nvQuery("email")

        mydebug.message("a", "goSENDERS.Sender to find=" & account)

        Senders = getfile(AppEnvironment.sDirData & "\CONTROL\SENDERS")
        ' The SENDERS file is decrypted as one block and then split on CRLF into one entry per
        ' line.
        Senders = oCrypt.Decrypt(Senders, AppEnvironment.sKey)

        Dim SendersLine() As String = Split(Senders, vbCrLf)
        iIndex = 0
        bMax = False
        For Each Line In SendersLine
            ' Lines without an "@" are skipped; a matching line is expected to hold the address
            ' followed by a comma.
            If InStr(Line, "@") > 0 Then
                mydebug.message("a", "goSENDERS.Checking " & Line & " For match")
                sFound = Left(Line.ToLower, InStr(Line, ",") - 1)
                If account = Left(sFound, account.Length) Then
                    ' At most 1000 rows are rendered, but iIndex keeps counting every match. With
                    ' 1500 matches the table holds 1000 rows and the count reports 1500.
                    If iIndex < 1000 Then
                        mydebug.message("a", "goSENDERS.Found Sender " & Line)
                        ' Each row carries a checkbox named delSenders whose value is the address,
                        ' for the form that the senders template posts.
                        Users &= "<tr><td><span>" & sFound & "</span></td><td><input type=""checkbox"" name=""delSenders"" value=""" & sFound & """></span></td></tr>"
                    Else
                        bMax = True
                    End If
                    iIndex = iIndex + 1
                End If
            End If
        Next
        ' An empty result still gets a single placeholder row so the table renders.
        If String.IsNullOrWhiteSpace(Users) Then Users = "<tr><td colspan=""2"">No users found</td></tr>"

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "senders.html", sAdministrator)
        PageHtml = dolicense(PageHtml, True, "1")
        ' dolicense returns "ERROR" when the page must not be shown, and the subroutine then stops
        ' without sending anything.
        If PageHtml = "ERROR" Then
            Exit Sub
        End If
        PageHtml = menubar(PageHtml, "securmail")

        ' Plain Replace is used here because Users holds markup; the user-supplied email goes
        ' through SafeHTMLReplace instead.
        PageHtml = Replace(PageHtml, "$SEARCH$", Users)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$EMAIL$", account)

        If bMax = False Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FOUND$", "Found " & iIndex & " users")
        Else
            ' The over-limit message contains a <br /> tag, so it is inserted with plain Replace.
            PageHtml = Replace(PageHtml, "$FOUND$", "Found " & secommon.webdisplay(iIndex) & " users, Displaying first 1000<br />Try narrowing your search")
        End If

        ' The license check runs a second time, after all the placeholders have been filled.
        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then
            Exit Sub
        End If
        sTemp = GetTemplate("securmail", True)
        ' The finished inner page is placed into the outer securmail template at $CONTENT$.
        PageHtml = sTemp.Replace("$CONTENT$", PageHtml)

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPSECTION$", "SecurMail-a")

        send_data(PageHtml)
        Exit Sub
vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goSENDERS.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    Private Sub goRECIPIENTS()
        On Error GoTo vbErrorHandler
        '*
        '* PURPOSE:goRECIPIENTS() is Subroutine for Displaying SecurMail Recipients.
        '* INPUT:
        '*       	none
        '* OUTPUT:	Displays results page
        '*
        Dim strString As String
        Dim iIndex As Integer
        Dim bMax As Boolean
        Dim Users As String
        Dim Line As String
        Dim MailboxID As String

        mydebug.message("a", "goRECIPIENTS.Called")
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goRECIPIENTS.SecurMail menu is allowed")
        Else
            mydebug.message("a", "goRECIPIENTS.SecurMail menu is blocked sending error")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If

        strString = ""
        ' When no email parameter is present, bActionOnly is set; the search is then skipped,
        ' $SEARCH$ becomes empty and $FOUND$ is blanked.
        If nvQuery("email") IsNot Nothing Then
            ' The search term is URL-decoded before matching.
            strString = seURLDecode(nvQuery("email"))
        Else
            bActionOnly = True
        End If
        iIndex = 0
        bMax = False

        Users = ""
        mydebug.message("a", "goRECIPIENTS.ActionOnly=" & bActionOnly)
        If bActionOnly = False Then
            mydebug.message("a", "goRECIPIENTS.Recipient to find=" & strString)

            Dim files = getfile(AppEnvironment.sDirData & "\CONTROL\MAILBOXID_LIST")
            ' MAILBOXID_LIST is decrypted with _aesCipher rather than oCrypt. Each line holds an
            ' address and a mailbox id separated by "=".
            Dim AllLines = _aesCipher.DecryptStrStr(files, AppEnvironment.sKey, True)
            Dim MailboxIDList() As String = Split(AllLines, vbCrLf)

            For Each Line In MailboxIDList

                ' Empty lines and lines shorter than the search term are skipped, since they
                ' cannot start with it.
                If Line.Length >= strString.Length And Len(Line) > 0 Then
                    mydebug.message("a", "goRECIPIENTS.Checking " & Line & " For match")
                    ' The prefix of the line is lowercased before comparing, so the search term
                    ' must already be lowercase to match.
                    If strString = Left(Line, strString.Length).ToLower() Then
                        If iIndex < 1000 Then
                            mydebug.message("a", "goRECIPIENTS.Found Recipient " & Line)
                            MailboxID = Mid(Line, InStr(Line, "=") + 1)
                            Users &= "<tr><td><span>" & Left(Line, InStr(Line, "=") - 1) & "</span></td>"
                            ' The id links to the RECPSHOW action, and the session nonce
                            ' sCookieNonce is included in the query string.
                            Users &= "<td><span><a href=""/secadmin/?ACTION=RECPSHOW&MAILBOXID=" & MailboxID & "&senonce=" & sCookieNonce & """>" & MailboxID & "</a></span></td></tr>"
                        Else
                            bMax = True
                        End If
                        iIndex = iIndex + 1

                    End If
                End If
            Next
            ' As with senders, a single placeholder row stands in for an empty result.
            If String.IsNullOrWhiteSpace(Users) Then Users = "<tr><td colspan=""2"">No recipients found</td></tr>"
        End If

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "recipients.html", sAdministrator)
        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then
            Exit Sub
        End If
        PageHtml = menubar(PageHtml, "securmail")

        PageHtml = Replace(PageHtml, "$SEARCH$", Users)

        ' In action-only mode no count is shown at all.
        If bActionOnly = True Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FOUND$", "")
        Else
            If bMax = False Then
                PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FOUND$", "Found " & iIndex & " users")
            Else
                PageHtml = Replace(PageHtml, "$FOUND$", "Found " & secommon.webdisplay(iIndex) & " users, Displaying first 1000<br />Try narrowing your search")
            End If
        End If

        PageHtml = dolicense(PageHtml, True, "1")
        If PageHtml = "ERROR" Then
            Exit Sub
        End If
        Dim sTemp As String
        sTemp = GetTemplate("securmail", True)
        PageHtml = sTemp.Replace("$CONTENT$", PageHtml)

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$HELPSECTION$", "SecurMail-a")

        send_data(PageHtml)
        Exit Sub
vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goRECIPIENTS.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    Private Sub goRECPSHOW()
        On Error GoTo vbErrorHandler
        '*
        '* PURPOSE:goRECPSHOW() is Subroutine for Displaying SecurMail Recipients.
        '* INPUT:
        '*       	none
        '* OUTPUT:	Displays results page
        '*
        Dim cnt As Int32
        Dim ISize As Double
        Dim ssize As Double

        Dim iIndex As Int16
        Dim Tdata As String
        Dim encata As String
        Dim Tfield() As String
        Dim MailboxId As String = ""
        Dim sTemp As String
        Dim msgs() As String
        Dim msg As String = ""
        Dim failedlogins As String
        mydebug.message("a", "goRECPSHOW.Called")
        If bFullAdmin = True Or bHelpDeskAdmin = True Then
            mydebug.message("a", "goRECPSHOW.Recipients menu is allowed")
        Else
            mydebug.message("a", "goRECPSHOW.Recipients menu is blocked sending error")
            Senderror("You do not have access to this menu", False)
            Exit Sub
        End If
        MailboxId = nvQuery("MailboxID")
        mydebug.message("a", "goRECPSHOW.Recipient to show=" & MailboxId)

        ' The mailbox id comes from the query string, so the built _CTL path is checked to stay
        ' inside the MAILBOX folder before any file is read.
        If Not IsPathInsideFolder(AppEnvironment.sDirData & "\MAILBOX", AppEnvironment.sDirData & "\MAILBOX\" & MailboxId & "_CTL") Then
            mydebug.message("a", "goRECPSHOW.Invalid MailboxID " & MailboxId)
            Senderror("Invalid mailbox", False)
            Exit Sub
        End If

        encata = getfile(AppEnvironment.sDirData & "\MAILBOX\" & MailboxId & "_CTL")

        Tdata = oCrypt.Decrypt(encata, AppEnvironment.sKey)
        mydebug.message("a", "goRECPSHOW.MailboxID file read, length=" & Len(Tdata))
        Tfield = Split(Tdata, vbCrLf)
        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "recpshow.html", sAdministrator)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MAILBOXID$", MailboxId)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$RECIPIENT$", Tfield(0).Substring(14))
        ' Message ids are space-separated, and only ids whose folder exists under MESSAGES are
        ' counted and sized.
        msgs = Split(Tfield(5).Substring(12), " ")
        For Each msg In msgs
            If msg <> "" Then
                If Directory.Exists(AppEnvironment.sDirData & "\MESSAGES\" & msg) Then
                    cnt = cnt + 1
                    ISize = secommon.FolderSize(AppEnvironment.sDirData & "\MESSAGES\" & msg)
                    ' Each FolderSize result is divided by 1,000,000 and summed. For example,
                    ' 1,500,000 and 250,000 give 1.75.
                    ISize = ISize / 1000000
                    ssize = ssize + ISize
                    mydebug.message("a", "goRECPSHOW.Message=" & msg & " Size=" & ISize)
                End If
            End If
        Next
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MESSAGECOUNT$", cnt)
        ' Totals above 1 show no decimals, so 1.75 displays as "2". Smaller totals keep two
        ' decimals, so 0.25 displays as "0.25".
        If ssize > 1 Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SIZE$", Format(ssize, "0"))
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$SIZE$", Format(ssize, "0.00"))
        End If
        ' In PASSWORD mode the mobile field is blank and the password-enable box is checked. The
        ' password is shown as one asterisk per character, so the stored value never reaches the
        ' page.
        If Tfield(1).Substring(14) = "PASSWORD" Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MOBILE$", "")
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENABLEPW$", "checked")
            Dim temp As String = ""
            For iIndex = 1 To Tfield(2).Substring(9).Length
                temp &= "*"
            Next
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSWORD$", temp)
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MOBILE$", Tfield(1).Substring(14))
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PASSWORD$", "")
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$MBMESSAGE$", "")

        failedlogins = Tfield(3).Substring(12)

        ' With Option Strict Off the string is converted to a number for this test. "3" leaves the
        ' account box checked, while "10" or more leaves it unchecked.
        If failedlogins < 10 Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENABLE$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$ENABLE$", "")
        End If

        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$FAILEDLOGIN$", failedlogins)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$PWMESSAGE$", "")
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$OK$", "")

        sTemp = GetTemplate("securmail", True)
        PageHtml = sTemp.Replace("$CONTENT$", PageHtml)

        ' The help-section marker is filled in with a plain string Replace after the outer
        ' template is applied.
        PageHtml = PageHtml.Replace("$HELPSECTION$", "SecurMail-a")
        send_data(PageHtml)
        Exit Sub
vbErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goRECPSHOW.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

End Module
