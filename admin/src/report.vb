Imports System.DirectoryServices
Imports System.Web
Imports System.Windows.Forms

''' <summary>
''' Builds user reports by searching one directory domain at a time, decrypting each user's stored
''' data string and keeping the users the chosen report selects. Rows go to a CSV string and an HTML
''' string, while progress, status and partial HTML are pushed to the report_interfacer passed in.
''' setdomain or RunReportAllDomains must point seldap at a domain before runreport reads its
''' connection settings.
''' </summary>
Public Class report

    Public sUserCount As String
    ''' <summary>
    ''' Chooses both the header built at the start of runreport and the Select Case branch that
    ''' decides, per user, whether a row is written.
    ''' </summary>
    Public ReportType As eReportType
    ''' <summary>
    ''' Member names are printed through ToString in several report headings, so renaming a member
    ''' changes the visible report title.
    ''' </summary>
    Enum eReportType
        Unknown
        All_Managed_Users
        Disabled_Users
        Enabled_Users
        ICE_Users
        RealTime_OTP_Users
        Preload_OTP_Users
        Soft_Token_Users
        Voice_Call_Users
        DayCode_Users
        Tmp_Users
        Static_Users
        Full_Admin
        HelpDesk_Admin
        Config_Admin
        Log_Admin
        UsersNotAuthInLastXXDays
        UsersAuthInLastXXDays
        UsersSendingViaEmail
        UsersSendingViaPublicMobile
        UsersSendingViaPrivateMobile
        UsersWaitingToEnrol
        UsersNotEnrolSecretQuestion
        Custom
        SecurAccessSecurPassword
        User_Status
        Authentication_Type
        Admin_Type
        Send_Method
        All_Managed_Users_CSP
    End Enum
    ''' <summary>
    ''' Derived in runreport from the characters at index 17 of the decrypted user data. ONETIME is
    ''' the fallback for any code that matches no other member.
    ''' </summary>
    Enum eMode

        ONETIME   'default mode
        DAYCODE
        TMPPW
        STATICPW
        REALTIME
        SOFTTOKEN

        VOICECALL
        YUBIKEY
    End Enum
    ''' <summary>
    ''' Derived from the second character of the decrypted user data. The code in this class never
    ''' produces UNCHANGED.
    ''' </summary>
    Enum eAdmin
        NONE
        HELPDESK
        CONFIG
        LOG
        FULL
        UNCHANGED
    End Enum

    ''' <summary>
    ''' Checked before each search result, and the DoEvents calls in runreport let the UI set it
    ''' mid-run. runreport clears it when it starts, so only a request made during a run stops that
    ''' run. Once it is True, RunReportAllDomains runs no further domains.
    ''' </summary>
    Friend bStop As Boolean
    ''' <summary>
    ''' Holds the current domain's connection settings and key. runreport reads the server, base,
    ''' attributes, type and domain number from it, so it must be switched before each run.
    ''' </summary>
    Friend seldap As New seldap

    ''' <summary>
    ''' CSV output. A run writes the header line fresh, except for later domains of an all-domains
    ''' run, which only append rows.
    ''' </summary>
    Friend sReportOutput As String
    ''' <summary>
    ''' Appended to by the email, mobile and send-method reports but not cleared anywhere in this
    ''' class, so it accumulates over every run on this instance.
    ''' </summary>
    Friend sReportOutputShort As String 'used by send method report to return login and mobile
    Friend HtmlOutput As String
    ''' <summary>
    ''' Length of the window in days for the last-XX-days reports. It also sets the threshold at
    ''' which a dated last-login label replaces the default label.
    ''' </summary>
    Friend iDays As Integer
    ''' <summary>
    ''' Includes its own double quotes because it is concatenated straight after color= in the font
    ''' tags.
    ''' </summary>
    Friend sTextColor As String = """#36659d"""
    ''' <summary>
    ''' Set to True by RunReportAllDomains and not reset in this class. While True, later domains
    ''' skip the header, lDisplayCount keeps counting across domains, and runreport does not close
    ''' the table.
    ''' </summary>
    Friend bAllDomains As Boolean
    ''' <summary>
    ''' Filled from seldap only while empty. Once it is set, by a caller or by an earlier run, later
    ''' runs on this instance search that base.
    ''' </summary>
    Friend sLdapBase As String

    ''' <summary>
    ''' Number of rows written. It is reset per run in single-domain mode and cumulative in
    ''' all-domains mode, so the final Found line shows the total.
    ''' </summary>
    Friend lDisplayCount As Long

    ''' <summary>
    ''' Holds one "domainNumber DN" line per user listed by UsersNotAuthInLastXXDays, and is cleared
    ''' at the start of every runreport call.
    ''' </summary>
    Friend sFoundUsers As String
    ''' <summary>
    ''' True for the desktop client. In that case user links carry a locally built cookie, several
    ''' reports use the older font/table markup, and env.sURLAdmin is left as configured.
    ''' </summary>
    Friend bCalledByThickClient As Boolean
    ''' <summary>
    ''' Used as the LDAP filter for the Custom report after being uppercased in full.
    ''' </summary>
    Friend sCustomFilter As String = "" 'used for custom filter user report
    Friend bDownloadReport As Boolean
    ''' <summary>
    ''' Appended as senonce to every user link so the page opened from the report receives it
    ''' together with the link.
    ''' </summary>
    Friend sCookieNonce As String = "" 'this is nonce used to validate cookie legitimacy
    ''' <summary>
    ''' One chart series. Labels and xValues are parallel lists, and the count for Labels(i) is
    ''' xValues(i).
    ''' </summary>
    Public Class ChartValues
        Public Property sName As String = ""
        Public Property sDisplayName As String = ""
        Public Property sType As String = ""
        Public Property Labels As New List(Of String)
        Public Property xValues As New List(Of Decimal)
        Public Property yValues As New List(Of Decimal)
    End Class
    ''' <summary>
    ''' Filled when the Authentication_Type header is built and not cleared in this class. Per-user
    ''' counting takes the first series whose sName matches.
    ''' </summary>
    Friend Charts As New List(Of ChartValues)
    Dim mydebug As New mydebug
    Dim env As New AppEnvironment
    Dim aes As New AesCipher
    Dim log As New AuditLog
    Dim inifile As New inifile
    Dim oCrypt As New scrypt

    ''' <summary>
    ''' Maps a domain name to its number. The primary domain gives "1"; otherwise the result is the
    ''' text before "=" of the first LdapMultiDomain entry whose text after "=" matches, so "west"
    ''' in "2=east,3=west" gives "3". With no match the function never assigns its result and
    ''' returns Nothing.
    ''' </summary>
    Private Function domainnumber(ByVal sDomainName As String) As String
        On Error GoTo Error_Handler

        'returns just the number of a given domain name
        'used by setdomain and runreportalldomains
        Dim aMulti() As String

        'check primary domain first
        If sDomainName = env.sLdapPrimaryDomain Then
            ' The integer 1 becomes the string "1" through the function's String return variable.
            domainnumber = 1
            mydebug.message("a", "domainnumber.primary domain found returning 1", "")
            Exit Function
        End If

        'no match so check the multidomains
        aMulti = Split(env.sLdapMultiDomain, ",")
        For Each domains As String In aMulti
            'skip if empty field
            If domains = "" Then GoTo nomatch

            If sDomainName = Mid(domains.ToString, InStr(domains.ToString, "=") + 1) Then
                domainnumber = Left(domains.ToString, InStr(domains.ToString, "=") - 1)
                mydebug.message("a", "domainnumber.multiple domain found returning " & domainnumber, "")
                Exit Function
            End If
nomatch:
        Next
        Exit Function

Error_Handler:
        ' Any error is logged and execution resumes at the statement after the failing one, so a
        ' malformed entry does not end the search.
        If Err.Number Then
            mydebug.message("a", "domainnumber.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")

            Resume Next
        End If
    End Function
    ''' <summary>
    ''' Accepts either a domain number or a domain name. Anything Int32.TryParse accepts is passed
    ''' through as a number, and anything else is resolved by domainnumber.
    ''' </summary>
    Sub setdomain(ByVal domain As String)
        mydebug.message("a", "report.setdomain.begin:" & domain, "")
        Dim domain_number As Integer = 0

        If Not Int32.TryParse(domain, domain_number) Then
            mydebug.message("a", "report.setdomain.could not parse as number, calling domainnumber()...", "")
            domain = domainnumber(domain)
            mydebug.message("a", "report.setdomain.got domainnumber: " & domain, "")
        Else
            mydebug.message("a", "report.setdomain.this is numerical", "")
        End If
        ' Points seldap at the chosen domain. runreport takes every connection setting from
        ' seldap, so this must run before it.
        seldap.remoteldap(domain)
        mydebug.message("a", "report.setdomain.end", "")
        Exit Sub
    End Sub

    ''' <summary>
    ''' Runs one report against the domain currently loaded in seldap. It builds the header, binds
    ''' with failover between the two configured servers, searches for users, decrypts each user's
    ''' data, and lets the ReportType branch decide whether to write a row. Any unexpected error on
    ''' a line is logged and the next line runs, so a bad user record usually yields partial values
    ''' rather than an aborted report.
    ''' </summary>
    Sub runreport(ByRef ri As report_interfacer)
        On Error GoTo Error_Handler

        ' Counts server switches. When it reaches 2, both servers have failed and the run ends.
        Dim iFailCount As Integer = 0
        sFoundUsers = ""
        ' Per-domain user counts for All_Managed_Users_CSP. It is local, so each run holds only
        ' its own domain.
        Dim dAllDomains As New Dictionary(Of String, Integer)
        Dim auth As AuthenticationTypes
        Dim sLdapBase2 As String
        Dim entryCollection As DirectoryEntry
        Dim mySearcher As DirectorySearcher
        Dim sObjectClass As String
        Dim sFilter As String
        Dim SearchResultCollection As SearchResultCollection
        Dim Search As SearchResult
        Dim sErr As String
        Dim iError As Integer
        Dim sPassword As String
        Dim sLastEventType As String
        Dim lLastEventInt As Long
        Dim sline As String
        Dim bMail As Boolean
        Dim bMobile As Boolean
        Dim bPrivate As Boolean
        Dim bUp As Boolean
        Dim bNeverAuthenticated As Boolean

        mydebug.message("a", "report.runreport.domain number=" & seldap.sDomainNumber, "")

        Dim sProtocol As String = "http"
        If env.bAllowhttp = False Then sProtocol = "https"

        ' Desktop-client links carry a freshly built admin cookie for the fixed id localadmin,
        ' appended as a name=value pair to each user URL.
        Dim sToCookie As String = ""
        If bCalledByThickClient = True Then
            sToCookie = create_cookie("localadmin")
        End If

        ' Web callers always link to admin.exe, whatever admin URL is configured.
        If bCalledByThickClient = False Then
            env.sURLAdmin = "admin.exe" 'make sure called from web
        End If

        'build start of html output
        If bAllDomains = True And seldap.sDomainNumber <> 1 Then
            mydebug.message("a", "report.runreport.skipping header=", "")
        Else
            ' Default CSV and HTML headers, which the blocks below replace for report types that
            ' need other columns. In rows, the Description column holds the last-event label.
            sReportOutput = "Report: " & ReportType.ToString + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf

            If bCalledByThickClient = True Then
                HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: " & ReportType.ToString & "</STRONG><TABLE id=""table1"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain &nbsp;&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First Name&nbsp;&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last Name&nbsp;&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG> Description</STRONG></FONT></TD></TR>"
            Else
                HtmlOutput = "<h2>Report: " & ReportType.ToString & "</h2><table class=""table table-striped""><thead><tr>"
                HtmlOutput += "<th>Domain</th>"
                HtmlOutput += "<th>First</th>"
                HtmlOutput += "<th>Last</th>"
                HtmlOutput += "<th>Login</th>"
                HtmlOutput += "<th>Description</th></tr></thead><tbody>"
            End If

            ' This report type and the next few always use the newer table markup, even for the
            ' desktop client.
            If ReportType = eReportType.User_Status Then
                sReportOutput = "Report: " & ReportType.ToString + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,Status" & vbCrLf
                HtmlOutput = "<h2>Report: User Status</h2><table class=""table table-striped""><thead><tr>"
                HtmlOutput += "<th>Domain</th>"
                HtmlOutput += "<th>First Name</th>"
                HtmlOutput += "<th>Last Name</th>"
                HtmlOutput += "<th>Login ID</th>"
                HtmlOutput += "<th>Status</th>"
                HtmlOutput += "<th>Description</th></tr></thead><tbody>"
            End If

            If ReportType = eReportType.Admin_Type Then
                sReportOutput = "Report: " & ReportType.ToString + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,Admin Type" & vbCrLf
                HtmlOutput = "<h2>Report: Administrator Users</h2><table class=""table table-striped""><thead><tr>"
                HtmlOutput += "<th>Domain</th>"
                HtmlOutput += "<th>First Name</th>"
                HtmlOutput += "<th>Last Name</th>"
                HtmlOutput += "<th>Login ID</th>"
                HtmlOutput += "<th>Admin Type</th>"
                HtmlOutput += "<th>Description</th></tr></thead><tbody>"
            End If

            ' Also creates two pie-chart series with zero counts. The label strings must equal the
            ' sAuthType and sStatus texts set per user, because counting finds the slot with
            ' Labels.IndexOf.
            If ReportType = eReportType.Authentication_Type Then
                sReportOutput = "Report: " & ReportType.ToString + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,AuthenticationType,SendMethod" & vbCrLf
                HtmlOutput = "<h2>Report: All Managed Users</h2><table class=""table table-striped"" id=""auth_type_table""><thead><tr>"
                HtmlOutput += "<th>Domain</th>"
                HtmlOutput += "<th>First Name</th>"
                HtmlOutput += "<th>Last Name</th>"
                HtmlOutput += "<th>Login ID</th>"
                HtmlOutput += "<th>Status</th>"
                HtmlOutput += "<th>Authentication Type</th>"
                HtmlOutput += "<th>Passcode Send Method</th>"
                HtmlOutput += "<th>Description</th></tr></thead><tbody>"

                ' Eight labels, one per eMode value, in the order the counts are kept.
                Dim ChartObj As ChartValues = New ChartValues
                ChartObj.sName = "AuthType"
                ChartObj.sDisplayName = "Authentication Type"
                ChartObj.sType = "pie"
                ChartObj.Labels.Add("Realtime") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Preload") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Soft Token") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Voice Call") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Day Code") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Temp Code") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Static Code") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Yubikey Only") : ChartObj.xValues.Add(0)
                Charts.Add(ChartObj)

                ' These status labels match the three status texts derived from the first
                ' character of the user data.
                ChartObj = New ChartValues
                ChartObj.sName = "Status"
                ChartObj.sDisplayName = "User Status"
                ChartObj.sType = "pie"
                ChartObj.Labels.Add("Enabled") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("Disabled") : ChartObj.xValues.Add(0)
                ChartObj.Labels.Add("ICE") : ChartObj.xValues.Add(0)
                Charts.Add(ChartObj)
            End If


            If ReportType = eReportType.Send_Method Then
                sReportOutput = "Report: " & ReportType.ToString + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,SendMethod" & vbCrLf
                HtmlOutput = "<h2>Report: Passcode Send Method</h2><table class=""table table-striped""><thead><tr>"
                HtmlOutput += "<th>Domain</th>"
                HtmlOutput += "<th>First Name</th>"
                HtmlOutput += "<th>Last Name</th>"
                HtmlOutput += "<th>Login ID</th>"
                HtmlOutput += "<th>Send Method</th>"
                HtmlOutput += "<th>Description</th></tr></thead><tbody>"
            End If

            ' Rows for this report exist only in the CSV, as one count per domain added after the
            ' search. The HTML table gets only this header and the Found line.
            If ReportType = eReportType.All_Managed_Users_CSP Then
                sReportOutput = "Report: " & ReportType.ToString + vbCrLf & "Domain,TotalUsers" & vbCrLf
                HtmlOutput = "<h2>Report: All Managed Users CSP</h2><table class=""table table-striped""><thead><tr>"
                HtmlOutput += "<th>Domain</th>"
                HtmlOutput += "<th>Total Managed Users</th></tr></thead><tbody>"
            End If

            ' iDays is written into the title, so it must be set before runreport is called.
            If ReportType = eReportType.UsersNotAuthInLastXXDays Then
                sReportOutput = "Report: Users that have not authenticated in " & iDays & " days" + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users that have not authenticated in " & iDays & " days</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    HtmlOutput = "<h2>Report: Users that have not authenticated in " & iDays & " days</h2><table class=""table table-striped""><thead><tr>"
                    HtmlOutput += "<th>Domain</th>"
                    HtmlOutput += "<th>First</th>"
                    HtmlOutput += "<th>Last</th>"
                    HtmlOutput += "<th>Login ID</th>"
                    HtmlOutput += "<th>Description</th></tr></thead><tbody>"
                End If
            End If

            If ReportType = eReportType.UsersAuthInLastXXDays Then
                sReportOutput = "Report: Users that have authenticated in the last " & iDays & " days" + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users that have authenticated in the last " & iDays & " days</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    HtmlOutput = "<h2>Report: Users that have authenticated in the last " & iDays & " days</h2><table class=""table table-striped""><thead><tr>"
                    HtmlOutput += "<th>Domain</th>"
                    HtmlOutput += "<th>First</th>"
                    HtmlOutput += "<th>Last</th>"
                    HtmlOutput += "<th>Login ID</th>"
                    HtmlOutput += "<th>Description</th></tr></thead><tbody>"
                End If
            End If

            ' This report and the two mobile reports always use the older font/table markup. The
            ' CSV header here has no Description column, which matches the rows written for it.
            If ReportType = eReportType.UsersSendingViaEmail Then
                sReportOutput = "Report: Users Sending Via eMail " + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Department,Location" & vbCrLf
                HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users Sending Via eMail</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>eMail</STRONG></FONT></TD></TR>"
            End If

            ' Mobile comes right after LoginID, the same order as the rows written for this
            ' report.
            If ReportType = eReportType.UsersSendingViaPublicMobile Then
                sReportOutput = "Report: Users Sending Via Public Mobile Number " + vbCrLf & "Domain,FirstName,LastName,LoginID,Mobile,eMail,DN,Department,Location" & vbCrLf
                HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users Sending Via Public Mobile Number</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Mobile</STRONG></FONT></TD></TR>"
            End If

            If ReportType = eReportType.UsersSendingViaPrivateMobile Then
                sReportOutput = "Report: Users Sending Via Private Mobile Number " + vbCrLf & "Domain,FirstName,LastName,LoginID,Mobile,eMail,DN,Department,Location" & vbCrLf
                HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users Sending Via Private Mobile Number</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Mobile</STRONG></FONT></TD></TR>"
            End If

            If ReportType = eReportType.UsersWaitingToEnrol Then
                sReportOutput = "Report: Users That Are Waiting To Enrol" + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users That Are Waiting To Enrol</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    HtmlOutput = "<h2>Report: Users That Are Waiting To Enrol</h2><table class=""table table-striped""><thead><tr>"
                    HtmlOutput += "<th>Domain</th>"
                    HtmlOutput += "<th>First</th>"
                    HtmlOutput += "<th>Last</th>"
                    HtmlOutput += "<th>Login ID</th>"
                    HtmlOutput += "<th>Description</th></tr></thead><tbody>"
                End If
            End If

            If ReportType = eReportType.UsersNotEnrolSecretQuestion Then
                sReportOutput = "Report: Users That Have Not Enrolled For Secret Questions" + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: Users That Have Not Enrolled For Secret Questions</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    HtmlOutput = "<h2>Report: Users That Have Not Enrolled For Secret Questions</h2><table class=""table table-striped""><thead><tr>"
                    HtmlOutput += "<th>Domain</th>"
                    HtmlOutput += "<th>First</th>"
                    HtmlOutput += "<th>Last</th>"
                    HtmlOutput += "<th>Login ID</th>"
                    HtmlOutput += "<th>Description</th></tr></thead><tbody>"
                End If
            End If

            If ReportType = eReportType.SecurAccessSecurPassword Then
                sReportOutput = "Report: SecurAccess Used Count" + vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    HtmlOutput = "<FONT face=""Tahoma"" size=""3"" color=" & sTextColor & "><STRONG>Report: SecurAccess Used Count</STRONG><TABLE id=""table1"" style=""width: 700px"" cellSpacing=""1"" cellPadding=""1"" align=""left"" border=""0""><BR><TR>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""3""><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    HtmlOutput = "<h2>Report: SecurAccess Used Count</h2><table class=""table table-striped""><thead><tr>"
                    HtmlOutput += "<th>Domain</th>"
                    HtmlOutput += "<th>First</th>"
                    HtmlOutput += "<th>Last</th>"
                    HtmlOutput += "<th>Login ID</th>"
                    HtmlOutput += "<th>Description</th></tr></thead><tbody>"
                End If
            End If
            ' Pushes the header to the interfacer at once and lets the UI repaint before the
            ' search starts.
            ri.setHTML(HtmlOutput)
            Application.DoEvents()

        End If
        ' Clears any earlier stop request so that the new run starts normally.
        bStop = False

        ri.setProgress(0)

        ' Without a recorded active server, the first configured server is tried. A server
        ' switched to by failover stays active for later runs.
        If seldap.sLdapActiveServer = "" Then
            seldap.sLdapActiveServer = seldap.sLdapServer1
        End If

        mydebug.message("a", "report.runreport.Active Ldap Server=" & seldap.sLdapActiveServer, "")

' Failover jumps back here after changing the active server, and the bind, the searcher and the
' filter are all rebuilt.
retry_runreport:
        auth = seldap.getauthenticationtype()


        mydebug.message("a", "report.runreport.Auth Type=" & auth.ToString, "")

        If sLdapBase = "" Then
            sLdapBase = seldap.sLdapBase
        End If

        sLdapBase2 = seldap.GetSafeLdapBase(sLdapBase)

        mydebug.message("a", "report.runreport.Setting Search Base To " & sLdapBase2, "")

        If sLdapBase2.Length > 0 Then
            sLdapBase2 = "/" & sLdapBase2
        End If

        ri.setStatus("Connecting To Domain " & seldap.getdomainname(seldap.sDomainNumber))
        Application.DoEvents()

        ' The password is logged only as asterisks.
        mydebug.message("a", "report.runreport..Binding to LDAP with LDAP://" & seldap.sLdapActiveServer & sLdapBase2 & " with Admin User " & seldap.sLdapAdminUser & " and password ", "********")

        ' Creating the entry does not contact the server, so a bind or connection failure shows up
        ' when the search runs below.
        entryCollection = New DirectoryEntry("LDAP://" & seldap.sLdapActiveServer & sLdapBase2, seldap.sLdapAdminUser, seldap.sLdapAdminPassword, auth)

        mySearcher = New DirectorySearcher(entryCollection)
        ' "base" and "sub" map to Base and Subtree. Any other value, including empty, searches one
        ' level below the base.
        If seldap.sLdapSearchScope = "base" Then
            mydebug.message("a", "report.runreport..LDAP Setting Scope to base", "")
            mySearcher.SearchScope = SearchScope.Base
        ElseIf seldap.sLdapSearchScope = "sub" Then
            mydebug.message("a", "report.runreport..LDAP Setting Scope to sub", "")
            mySearcher.SearchScope = SearchScope.Subtree
        Else
            mydebug.message("a", "report.runreport..LDAP Setting Scope to one", "")
            mySearcher.SearchScope = SearchScope.OneLevel
        End If
        ' Cached results let the collection be counted and enumerated more than once, as the
        ' progress and status code below does.
        mySearcher.CacheResults = True
        ' Only these attributes come back with each result. Department and location are
        ' nonetheless read per user through seldap.getoneproperty further down.
        mySearcher.PropertiesToLoad.Add("objectClass")
        mySearcher.PropertiesToLoad.Add("distinguishedname")
        mySearcher.PropertiesToLoad.Add("givenname")
        mySearcher.PropertiesToLoad.Add("sn")
        mySearcher.PropertiesToLoad.Add(seldap.sLdapUserIDAttribute)
        mySearcher.PropertiesToLoad.Add(seldap.sLdapAttribute)
        mySearcher.PropertiesToLoad.Add(seldap.sLdapAttribute2)
        mySearcher.PropertiesToLoad.Add(seldap.sLdapMailAttribute)
        mySearcher.PropertiesToLoad.Add(seldap.sLdapMobileAttribute)
        mySearcher.PropertiesToLoad.Add("department")
        mySearcher.PropertiesToLoad.Add("location")

        ' These settings apply to any type beginning with AD, so to both AD and ADAM: an optional
        ' sort by the login attribute, a per-page time limit, and paging when lLdapPageSize is
        ' above zero. Without a page size, the server's size limit caps the number of results
        ' returned.
        If Left(seldap.sLdapType, 2) = "AD" Then
            If env.bEnableLdapSort = True Then
                Dim mysortoption As New DirectoryServices.SortOption
                mysortoption.Direction = DirectoryServices.SortDirection.Ascending
                mysortoption.PropertyName = seldap.sLdapUserIDAttribute
                mySearcher.Sort = mysortoption
            End If
            mySearcher.ServerPageTimeLimit = TimeSpan.FromSeconds(seldap.dLdaptimeout)
            If env.lLdapPageSize > 0 Then
                mySearcher.PageSize = env.lLdapPageSize
            End If
        End If
        ' AD-family directories are searched for objectClass user, and all others for
        ' inetorgperson.
        If Left(seldap.sLdapType, 2) = "AD" Then
            sObjectClass = "user"
        Else
            sObjectClass = "inetorgperson"
        End If

        sFilter = "(&(objectClass=" & sObjectClass & ")"

        ' Only the exact type AD excludes computer objects, and every type requires the data
        ' attribute to be present. For example, AD with attribute x gives
        ' (&(objectClass=user)(&(x=*)(!(objectClass=computer)))).
        If seldap.sLdapType = "AD" Then
            sFilter = sFilter & "(&(" & seldap.sLdapAttribute & "=*)(!(objectClass=computer))))"
        Else
            sFilter = sFilter & "(&(" & seldap.sLdapAttribute & "=*)))"
        End If

        ' The overall search time limit uses the domain's timeout for every directory type.
        mySearcher.ServerTimeLimit = TimeSpan.FromSeconds(seldap.dLdaptimeout)
        ' The custom filter is uppercased in full, attribute values included, before it is used,
        ' and the filter built above is ignored.
        If ReportType = eReportType.Custom Then 'use the filter that came in from the web request
            mySearcher.Filter = sCustomFilter.ToUpper

        Else
            mySearcher.Filter = sFilter
        End If

        mydebug.message("a", "report.runreport.filter=" & sCustomFilter, "")

        ' Referral chasing follows the global setting. None keeps the search on the bound server.
        If env.bLdapReferralChasing = True Then
            mySearcher.ReferralChasing = ReferralChasingOption.All
        Else
            mySearcher.ReferralChasing = ReferralChasingOption.None
        End If

        ' Errors from FindAll are caught inline here so that the error number can choose failover
        ' instead of going to Error_Handler.
        On Error Resume Next
        SearchResultCollection = mySearcher.FindAll
        sErr = Err.Description
        iError = Err.Number
        If Err.Number Then
            ' Only these two error numbers trigger failover. Any other error ends the run with its
            ' message in the status.
            If iError = -2147016646 Or iError = -2147016689 Then
                mydebug.message("a", "report.runreport.LDAP Server failed to respond", "")
                ' Starting on server 1, a first failure switches to server 2 (count 1) and a
                ' second switches back to server 1 (count 2). A third failure lands here and ends
                ' the run, so each domain gets at most three attempts.
                If iFailCount = 2 Then
                    mydebug.message("a", "report.runreport.Tried both servers, none responding", "")
                    log.Add(AuditLog.MessageType.Warning, "", "No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber), AuditLog.AlertType.None)
                    ri.setStatus("ERR,No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber))
                    Exit Sub

                ElseIf seldap.sLdapActiveServer = seldap.sLdapServer1 Then
                    ' With no second server configured, the run ends after the first failure.
                    If seldap.sLdapServer2 = "none" Or seldap.sLdapServer2 = "" Then
                        mydebug.message("a", "report.runreport.2nd Server is not set", "")
                        log.Add(AuditLog.MessageType.Warning, "", "No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber), AuditLog.AlertType.None)
                        ri.setStatus("ERR,No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber))
                        Exit Sub
                    End If
                    mydebug.message("a", "report.runreport.Trying server " & seldap.sLdapServer2, "")
                    seldap.sLdapActiveServer = seldap.sLdapServer2
                    ' The new active server is saved to server.ini: domain 1 under
                    ' LdapActiveServer, and other domains under the number-prefixed key, such as
                    ' 2LdapActiveServer.
                    If seldap.sDomainNumber <> "1" Then
                        inifile.update(seldap.sDomainNumber & "LdapActiveServer", seldap.sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", seldap.sLdapActiveServer, "")
                    End If
                    iFailCount = iFailCount + 1
                Else
                    mydebug.message("a", "report.runreport.Trying server " & seldap.sLdapServer1, "")
                    seldap.sLdapActiveServer = seldap.sLdapServer1
                    If seldap.sDomainNumber <> "1" Then
                        inifile.update(seldap.sDomainNumber & "LdapActiveServer", seldap.sLdapActiveServer, "")
                    Else
                        inifile.update("LdapActiveServer", seldap.sLdapActiveServer, "")
                    End If


                    iFailCount = iFailCount + 1
                End If


                GoTo retry_runreport
            End If
            ' Errors other than the two no-response numbers are not retried.
            mydebug.message("a", "report.runreport.LDAP Error " & sErr & " " & iError, "")
            ri.setStatus("ERR, LDAP Connect Returned " & sErr)
            Exit Sub
        End If

        ' Restores the general handler for row processing.
        On Error GoTo Error_Handler
        mydebug.message("a", "report.runreport.Found " & SearchResultCollection.Count & " Users", "")
        mydebug.message("a", "report.runreport.sDomainNumber=" & seldap.sDomainNumber, "")
        Dim sDN As String = ""
        Dim iCount As Integer = 0
        ' Progress runs from 0 to Count-1.
        ri.setProgressMax(SearchResultCollection.Count - 1)
        Dim sFirstName As String = ""
        Dim sSurname As String = ""
        Dim sLogin As String = ""
        Dim sUserEMail As String = ""
        Dim iPriority As Short = 0
        Dim sDecrypt As String = ""
        Dim iMode As eMode = eMode.ONETIME
        Dim iAdmin As eAdmin = eAdmin.NONE
        Dim sAdminLevel As String = ""
        ' The domain name shown in every row and in the completion status.
        Dim sDomainName2 As String = seldap.getdomainname(seldap.sDomainNumber)
        ' Counts results since the last UI refresh, which the block after skip: uses.
        Dim iUp As Integer = 0
        Dim iRecord2 As Long = 1
        Dim sMobileNumber As String = ""
        Dim sDepartment2 As String = ""
        Dim sLocation2 As String = ""

        ' In all-domains mode the count continues from earlier domains.
        If bAllDomains = False Then
            lDisplayCount = 0
        End If
        For Each Search In SearchResultCollection
            ' On stop, the results are disposed and the run ends at once. The table is not closed
            ' and no Found line is written.
            If bStop = True Then
                mydebug.message("a", "report.runreport.bStop=True, stopping", "")
                ri.setStatus("Report Stopped")
                Application.DoEvents()
                ri.setProgress(0)
                SearchResultCollection.Dispose()
                Exit Sub
            End If
            If Left(seldap.sLdapType, 2) = "AD" Then
                sDN = Search.Properties("distinguishedname").Item(0)
                sDN = Replace(sDN, "/", "\/")
            Else
                mydebug.message("a", "report.runreport..User Path=" & Search.Path, "")
                sDN = Mid$(Search.Path, Search.Path.LastIndexOf("/") + 2)

            End If

            mydebug.message("a", "report.runreport.Found object " & Search.GetDirectoryEntry.Name, "")
            mydebug.message("a", "report.runreport.--------------------- DN=" & sDN & " ------------------------------", "")

            ' see if the user is the ldapAdminUser and if so, skip the rest of processing
            If sDN.ToLower = seldap.sLdapAdminUser.ToLower Then
                iCount = iCount - 1
                mydebug.message("a", "report.runreport.Skipping Ldap Admin User", "")
                GoTo skip
            End If

            ' Commas in the DN become spaces so that the DN fits in one CSV field; for example,
            ' cn=a,o=b becomes cn=a o=b. Names and the other fields are written without such
            ' quoting.
            sline = Replace(sDN, ",", " ")

            sLogin = Search.Properties(seldap.sLdapUserIDAttribute).Item(0)
            mydebug.message("a", "report.runreport.Login=" & sLogin, "")
            ' Cleared first because, when the mail attribute is missing, Item(0) fails and the
            ' handler resumes past the assignment. The address then stays empty instead of keeping
            ' the previous user's.
            sUserEMail = ""
            sUserEMail = Search.Properties(seldap.sLdapMailAttribute).Item(0)
            mydebug.message("a", "report.runreport.eMail=" & sUserEMail, "")

            ' First and last name are optional. A missing attribute is trapped here and blanked
            ' rather than reaching Error_Handler.
            On Error Resume Next
            sFirstName = Search.Properties("givenname").Item(0)
            If Err.Number Then
                sFirstName = ""
            End If
            On Error GoTo Error_Handler
            On Error Resume Next
            sSurname = Search.Properties("sn").Item(0)
            If Err.Number Then
                sSurname = ""
            End If
            On Error GoTo Error_Handler
            mydebug.message("a", "report.runreport.First Name=" & sFirstName, "")
            mydebug.message("a", "report.runreport.Surname=" & sSurname, "")

            Dim sAccessPassword As String = ""
            ' Only this report reads the value. The character at index 10 (the 11th) is kept when
            ' the value is long enough, and the report later lists users whose character is A or
            ' B.
            If ReportType = eReportType.SecurAccessSecurPassword Then
                seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 10, True)
                Dim luser As String = seldap.LDAPValue
                If luser.Length > 10 Then
                    sAccessPassword = luser.Substring(10, 1)
                    mydebug.message("a", "report.runreport.sAccessPassword=", sAccessPassword)
                End If
            End If
            sPassword = ""


            On Error Resume Next
            ' When both attribute settings name the same attribute, the value is fetched through
            ' getonepropertymulti. Otherwise it comes straight from the search result.
            If seldap.sLdapAttribute2 = seldap.sLdapAttribute Then
                seldap.getonepropertymulti(sDN, seldap.sLdapAttribute, 7, False)
                sPassword = seldap.LDAPValue

            Else
                sPassword = Search.Properties(seldap.sLdapAttribute).Item(0)

            End If
            On Error GoTo Error_Handler
            ' Users without stored data are skipped. A lookup error above leaves sPassword empty,
            ' so it also ends up here.
            If sPassword = "" Then
                mydebug.message("a", "report.runreport.no ldap user data found, skipping this user", "")
                GoTo skip
            End If

            mydebug.message("a", "report.runreport.encrypted user data=" & sPassword, "")

            ' With SaaS enabled, each domain's data is decrypted with that domain's key from
            ' seldap, and otherwise with the global key.
            If env.bSAASEnabled = True Then
                sDecrypt = aes.DecryptASCII7(sPassword, seldap.sKey)
            Else
                sDecrypt = aes.DecryptASCII7(sPassword, env.sKey)
            End If

            mydebug.message("a", "report.runreport.LDAP User Data decrypted, length=" & Len(sDecrypt), "")

            '0NTPW2011490123456 6789012345678901234567890123456789

            If Left(sDecrypt, 1) <> "0" And Left(sDecrypt, 1) <> "1" And Left(sDecrypt, 1) <> "2" And Left(sDecrypt, 1) <> "3" And Left(sDecrypt, 1) <> "4" And Left(sDecrypt, 1) <> "5" Then
                mydebug.message("a", "report.runreport.Decrypted data failed to start with 0,1,2,3,4 or 5 skipping this user", "")

                GoTo skip
            End If
            ' The second character is the admin code: 1 or 3 means FULL, 4 or 5 HELPDESK, 6 or 7
            ' CONFIG, 8 or 9 LOG, and anything else, 2 included, means NONE.
            Dim admstring As String = Mid(sDecrypt, 2)

            Dim bMaster As Boolean
            If Left(admstring, 1) = "1" Then
                iAdmin = eAdmin.FULL
                bMaster = False
            ElseIf Left(admstring, 1) = "2" Then
                iAdmin = eAdmin.NONE
                bMaster = True
            ElseIf Left(admstring, 1) = "3" Then
                iAdmin = eAdmin.FULL
                bMaster = True
            ElseIf Left(admstring, 1) = "4" Then
                iAdmin = eAdmin.HELPDESK
                bMaster = False
            ElseIf Left(admstring, 1) = "5" Then
                iAdmin = eAdmin.HELPDESK
                bMaster = True
            ElseIf Left(admstring, 1) = "6" Then
                iAdmin = eAdmin.CONFIG
                bMaster = False
            ElseIf Left(admstring, 1) = "7" Then
                iAdmin = eAdmin.CONFIG
                bMaster = True
            ElseIf Left(admstring, 1) = "8" Then
                iAdmin = eAdmin.LOG
                bMaster = False
            ElseIf Left(admstring, 1) = "9" Then
                iAdmin = eAdmin.LOG
                bMaster = True
            Else
                iAdmin = eAdmin.NONE
                bMaster = False

            End If

            ' The mode code at index 17 is either two characters, PW or NA, or one of T, D, R, S
            ' or V. Anything else counts as ONETIME, so the Preload report also lists users with
            ' unrecognised codes.
            If sDecrypt.Substring(17, 2) = "PW" Then
                iMode = eMode.STATICPW

            ElseIf sDecrypt.Substring(17, 1) = "T" Then
                iMode = eMode.TMPPW

            ElseIf sDecrypt.Substring(17, 1) = "D" Then
                iMode = eMode.DAYCODE

            ElseIf sDecrypt.Substring(17, 1) = "R" Then
                iMode = eMode.REALTIME

            ElseIf sDecrypt.Substring(17, 1) = "S" Then
                iMode = eMode.SOFTTOKEN

            ElseIf sDecrypt.Substring(17, 1) = "V" Then
                iMode = eMode.VOICECALL

            ElseIf sDecrypt.Substring(17, 2) = "NA" Then
                iMode = eMode.YUBIKEY

            Else
                iMode = eMode.ONETIME

            End If

            ' The character at index 11 sets the send channel: E or Z means email, M or N public
            ' mobile, S or T private mobile. Any other character sets none of the three flags.
            If sDecrypt.Substring(11, 1) = "E" Or sDecrypt.Substring(11, 1) = "Z" Then
                bMail = True
            Else
                bMail = False
            End If
            If sDecrypt.Substring(11, 1) = "M" Or sDecrypt.Substring(11, 1) = "N" Then
                bMobile = True
            Else
                bMobile = False
            End If
            If sDecrypt.Substring(11, 1) = "S" Or sDecrypt.Substring(11, 1) = "T" Then
                bPrivate = True
            Else
                bPrivate = False
            End If

            ' The mobile number is looked up only for the two mobile reports. For every other
            ' report, sMobileNumber keeps its initial empty value.
            If ReportType = eReportType.UsersSendingViaPrivateMobile Or ReportType = eReportType.UsersSendingViaPublicMobile Then  'find the users mobile number
                sMobileNumber = ""
                If bPrivate = True Then
                    ' A private number is read from the second attribute and decrypted with the
                    ' global key into bytes, whose first eight form an Int64. A zero value is
                    ' shown as empty, and being numeric the number carries no leading zeros.
                    seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 2, False)
                    Dim privatestring As String = seldap.LDAPValue
                    Dim privatebyte() As Byte = aes.DecryptASCII7BinOut(privatestring, env.sKey)
                    Dim longmobile As Long = BitConverter.ToInt64(privatebyte, 0)
                    sMobileNumber = longmobile
                    If sMobileNumber = "0" Then sMobileNumber = ""
                End If
                If bMobile = True Then
                    ' bPrivate and bMobile come from the same character, so only one of the two
                    ' lookups runs. A public number is read from the mobile attribute of the
                    ' search result.
                    sMobileNumber = Search.Properties(seldap.sLdapMobileAttribute).Item(0)
                End If
                mydebug.message("a", "report.runreport.Mobile Number=" & sMobileNumber, "")

            End If

            ' Department and location are read per user through seldap.
            sDepartment2 = seldap.getoneproperty(sDN, "department")
            sLocation2 = seldap.getoneproperty(sDN, "location")
            ' An empty value from this lookup sets bUp to False, and those users are the ones the
            ' UsersNotEnrolSecretQuestion report lists.
            Dim ftestenable As String = seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 3, True)
            mydebug.message("a", "report.secret question control=" & seldap.LDAPValue, "")
            If seldap.LDAPValue = "" Then
                bUp = False
            Else
                bUp = True
            End If
            ' Default label for when the user data holds no usable last-event value.
            sLastEventType = "User has never authenticated"
            bNeverAuthenticated = False
            Dim mydate_now As DateTime = DateTime.Now
            Dim mydate_epoch As New DateTime(2000, 1, 1, 0, 0, 0)
            ' Today expressed as a day count from the epoch in mydate_epoch: a day 30 days after
            ' the epoch gives 30.
            Dim iDaysFromEpoch As Long = DateDiff(DateInterval.Day, mydate_epoch, mydate_now)
            mydebug.message("a", "runreport.Number Of Days sense 1/1/2000=" & iDaysFromEpoch, "")
            ' Characters 12 to 16 hold the last event. ##### means no authentication since the
            ' user was enabled, 0 to 3 mean the user is still waiting to enrol in a particular
            ' way, and larger values are the day count of the last login.
            If sDecrypt.Substring(12, 5) <> "#####" Then
                lLastEventInt = CLng(sDecrypt.Substring(12, 5))
                mydebug.message("a", "runreport.Last login from user data=" & lLastEventInt, "")

                If lLastEventInt = 0 Then sLastEventType = "Waiting for user to enrol"
                If lLastEventInt = 1 Then sLastEventType = "Waiting for user to enrol their mobile number"
                If lLastEventInt = 2 Then sLastEventType = "Waiting for user to enrol for a soft token"
                If lLastEventInt = 3 Then sLastEventType = "Waiting for user to enrol for a voice call phone number"
                If lLastEventInt > 3 Then
                    ' A dated label is set only when the last login is at least iDays days old.
                    ' With today at day 9000 and iDays 30 the limit is 8971, so day 8970 gets a
                    ' date and day 8971 keeps the default label; with iDays 0, every past login is
                    ' dated.
                    If lLastEventInt < iDaysFromEpoch - iDays + 1 Then
                        mydebug.message("a", "runreport.listing this user", "")
                        sLastEventType = "User last logged in " & mydate_epoch.AddDays(lLastEventInt).ToString("dd MMM yyyy")
                    End If
                End If
            Else
                sLastEventType = "No authentication since last enabled"
            End If

            Select Case ReportType
                Case eReportType.All_Managed_Users
                    ' Fields follow the CSV header, with the last-event label filling the
                    ' Description column.
                    sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                    HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                    ' The login link opens the user page with the URL-encoded DN, the domain
                    ' number, the nonce and, for the desktop client, the cookie pair. The name
                    ' itself is HTML-encoded for display.
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                    HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                    lDisplayCount += 1

                ' Counts users per domain name and writes no row of its own. The counts are
                ' written to the CSV after the loop.
                Case eReportType.All_Managed_Users_CSP 'print out each domain count at end of report below


                    If dAllDomains.ContainsKey(sDomainName2) Then
                        dAllDomains.Item(sDomainName2) += 1
                    Else
                        dAllDomains.Add(sDomainName2, 1)
                    End If

                    lDisplayCount += 1

                Case eReportType.Disabled_Users
                    ' Status codes 0, 3 and 5 are the disabled states.
                    If Left(sDecrypt, 1) = "0" Or Left(sDecrypt, 1) = "3" Or Left(sDecrypt, 1) = "5" Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.Enabled_Users
                    ' Status codes 1 and 4 are the enabled states.
                    If Left(sDecrypt, 1) = "1" Or Left(sDecrypt, 1) = "4" Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.ICE_Users
                    ' Status code 2 is ICE.
                    If Left(sDecrypt, 1) = "2" Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.User_Status

                    Dim sStatus As String = ""
                    ' Uses the same status mapping as the Disabled, Enabled and ICE reports.
                    ' Because only 0 to 5 pass the earlier check, the Else branch means code 2.
                    If Left(sDecrypt, 1) = "0" Or Left(sDecrypt, 1) = "3" Or Left(sDecrypt, 1) = "5" Then
                        sStatus = "Disabled"
                    ElseIf Left(sDecrypt, 1) = "1" Or Left(sDecrypt, 1) = "4" Then
                        sStatus = "Enabled"
                    Else
                        sStatus = "ICE"
                    End If
                    ' The CSV adds the status as a final column after Location.
                    sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & "," & sStatus & vbCrLf
                    HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                    HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                    ' sStatus is one of three fixed strings, so it is inserted without encoding.
                    HtmlOutput += "<td>" & sStatus & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                    lDisplayCount += 1

                Case eReportType.Full_Admin
                    ' Uses the admin level decoded from the second character. The Full, HelpDesk,
                    ' Config and Log reports each select one level.
                    If iAdmin = eAdmin.FULL Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.HelpDesk_Admin
                    If iAdmin = eAdmin.HELPDESK Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.Config_Admin
                    If iAdmin = eAdmin.CONFIG Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.Log_Admin
                    If iAdmin = eAdmin.LOG Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.Admin_Type
                    If iAdmin <> eAdmin.NONE Then
                        ' ProperCase turns the enum name into a display word; for example,
                        ' HELPDESK becomes Helpdesk.
                        Dim sAdminType As String = StrConv(iAdmin.ToString, VbStrConv.ProperCase)
                        ' The admin type becomes the last CSV column.
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & "," & sAdminType & vbCrLf
                        HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                        HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                        HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                        HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                        HtmlOutput += "<td>" & sAdminType & "</td>"
                        HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                        lDisplayCount += 1

                    End If

                Case eReportType.RealTime_OTP_Users
                    If iMode = eMode.REALTIME Then

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.Preload_OTP_Users
                    ' ONETIME is the fallback mode, so this report also lists users whose mode
                    ' code matched nothing.
                    If iMode = eMode.ONETIME Then

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.Soft_Token_Users
                    If iMode = eMode.SOFTTOKEN Then

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.Voice_Call_Users
                    If iMode = eMode.VOICECALL Then

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.DayCode_Users
                    If iMode = eMode.DAYCODE Then

                        ' Characters 31 and 32 give the code interval and prefix the label. For
                        ' example, 07 yields "Code Every 07 Days " followed by the last-event
                        ' text.
                        sLastEventType = "Code Every " & sDecrypt.Substring(31, 2) & " Days " & sLastEventType

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.Tmp_Users
                    If iMode = eMode.TMPPW Then

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.Static_Users
                    If iMode = eMode.STATICPW Then

                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.Authentication_Type
                    Dim sAuthType As String = ""
                    ' A send method applies only to realtime and preload users. All other modes
                    ' report N/A.
                    Dim bsend As Boolean = False
                    Dim sSendMethod As String = "N/A"
                    Select Case iMode
                        Case eMode.REALTIME : sAuthType = "Realtime" : bsend = True
                        Case eMode.ONETIME : sAuthType = "Preload" : bsend = True
                        Case eMode.SOFTTOKEN : sAuthType = "Soft Token"
                        Case eMode.VOICECALL : sAuthType = "Voice Call"
                        Case eMode.DAYCODE : sAuthType = "Day Code"
                        Case eMode.TMPPW : sAuthType = "Temp Code"
                        Case eMode.STATICPW : sAuthType = "Static Code"
                        Case eMode.YUBIKEY : sAuthType = "Yubikey Only"
                    End Select
                    If bsend = True Then
                        ' The first set flag wins, in the order email, public mobile, private
                        ' mobile. With no flag set, the method stays N/A.
                        If bMail = True Then sSendMethod = "Email" : GoTo transfer1
                        If bMobile = True Then sSendMethod = "Public Mobile" : GoTo transfer1
                        If bPrivate = True Then sSendMethod = "Private Mobile" : GoTo transfer1
                    End If

transfer1:
                    Dim sStatus As String = ""
                    If Left(sDecrypt, 1) = "0" Or Left(sDecrypt, 1) = "3" Or Left(sDecrypt, 1) = "5" Then
                        sStatus = "Disabled"
                    ElseIf Left(sDecrypt, 1) = "1" Or Left(sDecrypt, 1) = "4" Then
                        sStatus = "Enabled"
                    Else
                        sStatus = "ICE"
                    End If
                    ' Two extra CSV columns, authentication type and send method, follow Location.
                    sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & "," & sAuthType & "," & sSendMethod & vbCrLf
                    HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                    ' This report links with href and target _blank instead of the window.open
                    ' handler used elsewhere.
                    HtmlOutput += "<td><a href=""" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & """ target=""_blank"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                    HtmlOutput += "<td>" & sStatus & "</td>"
                    HtmlOutput += "<td>" & sAuthType & "</td>"
                    HtmlOutput += "<td>" & sSendMethod & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                    lDisplayCount += 1

                    Dim iIndex As Integer = 0

                    'charts
                    Dim ChartObj As ChartValues = New ChartValues
                    ' The series is found by name and exists because the Authentication_Type
                    ' header created it. In an all-domains run, the series from domain 1 keeps
                    ' counting for later domains.
                    For Each co As ChartValues In Charts
                        If co.sName = "AuthType" Then
                            ChartObj = co
                            Exit For
                        End If
                    Next
                    ' Every eMode value maps to one of the eight labels, so IndexOf finds a slot
                    ' and that count goes up by one.
                    iIndex = ChartObj.Labels.IndexOf(sAuthType)
                    ChartObj.xValues(iIndex) += 1

                    Dim ChartObj2 As ChartValues = New ChartValues
                    For Each co As ChartValues In Charts
                        If co.sName = "Status" Then
                            ChartObj2 = co
                            Exit For
                        End If
                    Next
                    ' sStatus is always Enabled, Disabled or ICE, which matches the three status
                    ' labels.
                    iIndex = ChartObj2.Labels.IndexOf(sStatus)
                    ChartObj2.xValues(iIndex) += 1

                Case eReportType.UsersNotAuthInLastXXDays
                    ' Applies the same last-event test as above: a login day below the limit lists
                    ' the user, this time with the full month name in the date. Waiting codes 0 to
                    ' 3 are never listed here.
                    If sDecrypt.Substring(12, 5) <> "#####" Then
                        lLastEventInt = CLng(sDecrypt.Substring(12, 5))
                        mydebug.message("a", "runreport.Last login from user data=" & lLastEventInt, "")

                        If lLastEventInt > 3 Then
                            If lLastEventInt < iDaysFromEpoch - iDays + 1 Then
                                mydebug.message("a", "runreport.listing this user", "")
                                sLastEventType = "User last logged in " & mydate_epoch.AddDays(lLastEventInt).ToString("dd MMMM yyyy")
                                bNeverAuthenticated = True
                            End If
                        End If
                    Else
                        'look for old style never logged in
                        seldap.getonepropertymulti(sDN, seldap.sLdapAttribute2, 10, True)
                        ' For ##### users, characters 6 to 10 of the value fetched above from the
                        ' second attribute give the enable date as a day count from the epoch.
                        Dim ldsAttr2 As String = seldap.LDAPValue
                        Dim sAccessUserData As String = Mid(seldap.LDAPValue, 6)

                        ' Left returns text, which the assignment converts to a Long.
                        Dim dDaysSenseExpire As Long = Left(sAccessUserData, 5)
                        mydebug.message("a", "runreport.Existing enable date (SE format)=" & dDaysSenseExpire, "")
                        Dim startDate As New DateTime(2000, 1, 1, 0, 0, 0)
                        ' The user is listed when more than iDays days have passed since enabling:
                        ' enabled on day 8000 with iDays 30, the user appears once the current
                        ' time is past day 8031.
                        If startDate.AddDays(dDaysSenseExpire + iDays + 1) < Now Then
                            mydebug.message("a", "runreport.listing this user", "")
                            sLastEventType = "Never logged in Enabled " & startDate.AddDays(dDaysSenseExpire).ToString("dd MMMM yyyy")
                            bNeverAuthenticated = True
                        End If

                    End If
                    ' bNeverAuthenticated serves as the list-this-user flag in this report and the
                    ' next two.
                    If bNeverAuthenticated = True Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        If bCalledByThickClient = True Then
                            HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        Else
                            HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                            HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                        End If
                        lDisplayCount += 1

                        'collect domain and users for later delete if that was set
                        sFoundUsers += seldap.sDomainNumber & " " & sDN & vbCrLf

                    End If

                Case eReportType.UsersAuthInLastXXDays
                    If sDecrypt.Substring(12, 5) <> "#####" Then
                        lLastEventInt = CLng(sDecrypt.Substring(12, 5))
                        mydebug.message("a", "runreport.Last login from user data=" & lLastEventInt, "")

                        ' The user is listed when the last login falls inside the window: with
                        ' today at 9000 and iDays 30, days 8971 and later qualify. ##### users are
                        ' never listed.
                        If lLastEventInt > iDaysFromEpoch - iDays Then
                            mydebug.message("a", "runreport.listing this user", "")
                            sLastEventType = "User last logged in " & mydate_epoch.AddDays(lLastEventInt).ToString("dd MMMM yyyy")
                            bNeverAuthenticated = True
                        End If
                    Else
                        bNeverAuthenticated = False
                    End If
                    If bNeverAuthenticated = True Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        If bCalledByThickClient = True Then
                            HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        Else
                            HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                            HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                        End If
                        lDisplayCount += 1

                    End If
                Case eReportType.UsersSendingViaEmail
                    If bMail = True Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        ' The short output keeps only the login and the email for this report.
                        sReportOutputShort += sLogin & "," & sUserEMail & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sUserEMail) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.UsersSendingViaPublicMobile
                    If bMobile = True Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sMobileNumber & "," & sUserEMail & "," & sline & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        ' The short output pairs the login with the mobile number found above.
                        sReportOutputShort += sLogin & "," & sMobileNumber & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sMobileNumber) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If

                Case eReportType.UsersSendingViaPrivateMobile
                    If bPrivate = True Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sMobileNumber & "," & sUserEMail & "," & sline & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        sReportOutputShort += sLogin & "," & sMobileNumber & vbCrLf
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sMobileNumber) & "</FONT></TD></TR>"
                        lDisplayCount += 1

                    End If
                Case eReportType.Send_Method
                    Dim sSendMethod As String = ""
                    ' Every user gets a row. The first set flag gives the method, and with no flag
                    ' set the column is empty.
                    If bMail = True Then sSendMethod = "Email" : GoTo transfer
                    If bMobile = True Then sSendMethod = "Public Mobile" : GoTo transfer
                    If bPrivate = True Then sSendMethod = "Private Mobile" : GoTo transfer
transfer:
                    sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & "," & sSendMethod & vbCrLf
                    ' sMobileNumber is filled only by the mobile reports, so the short output and
                    ' the last HTML column here carry an empty number.
                    sReportOutputShort += sLogin & "," & sMobileNumber & vbCrLf
                    HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                    HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                    HtmlOutput += "<td>" & sSendMethod & "</td>"
                    HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sMobileNumber) & "</td></tr>"
                    lDisplayCount += 1


                Case eReportType.UsersWaitingToEnrol

                    ' Cleared so that users who are not waiting carry no label. Only codes 0 to 3
                    ' list a user.
                    sLastEventType = ""
                    If sDecrypt.Substring(12, 5) <> "#####" Then
                        lLastEventInt = CLng(sDecrypt.Substring(12, 5))
                        mydebug.message("a", "runreport.Last login from user data=" & lLastEventInt, "")


                        If lLastEventInt = 0 Then sLastEventType = "Waiting for user to enrol" : bNeverAuthenticated = True
                        If lLastEventInt = 1 Then sLastEventType = "Waiting for user to enrol their mobile number" : bNeverAuthenticated = True
                        If lLastEventInt = 2 Then sLastEventType = "Waiting for user to enrol for a soft token" : bNeverAuthenticated = True
                        If lLastEventInt = 3 Then sLastEventType = "Waiting for user to enrol for a voice call phone number" : bNeverAuthenticated = True

                    End If
                    If bNeverAuthenticated = True Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        If bCalledByThickClient = True Then
                            HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        Else
                            HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                            HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                        End If
                        lDisplayCount += 1

                    End If
                Case eReportType.UsersNotEnrolSecretQuestion

                    ' Lists users whose secret-question lookup came back empty.
                    If bUp = False Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        If bCalledByThickClient = True Then
                            HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        Else
                            HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                            HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                        End If
                        lDisplayCount += 1

                    End If

                Case eReportType.Custom
                    ' Every user that passed the data checks is listed, so the filter alone
                    ' decides who appears.
                    sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                    If bCalledByThickClient = True Then
                        HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                        HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                    Else
                        HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                        HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                        HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                        HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                        HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                    End If
                    lDisplayCount += 1


                Case eReportType.SecurAccessSecurPassword
                    ' Lists users whose character read for this report is A or B.
                    If sAccessPassword = "A" Or sAccessPassword = "B" Then
                        sReportOutput += sDomainName2 & "," & sFirstName & "," & sSurname & "," & sLogin & "," & sUserEMail & "," & sline & "," & sLastEventType & "," & sDepartment2 & "," & sLocation2 & vbCrLf
                        If bCalledByThickClient = True Then
                            HtmlOutput += "<TR><TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sDomainName2) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sFirstName) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sSurname) & "</FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"" style=""text-decoration: underline;color: blue;cursor: hand;"" onClick=""this.style.color='#800000';""><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')"" width=""135"">" & HttpUtility.HtmlEncode(sLogin) & "</a></FONT></TD>"
                            HtmlOutput += "<TD><FONT face=""Tahoma"" size=""2"">" & HttpUtility.HtmlEncode(sLastEventType) & "</FONT></TD></TR>"
                        Else
                            HtmlOutput += "<tr><td>" & HttpUtility.HtmlEncode(sDomainName2) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sFirstName) & "</td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sSurname) & "</td>"
                            HtmlOutput += "<td><a onClick=""window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(sDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sToCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');"">" & HttpUtility.HtmlEncode(sLogin) & "</a></td>"
                            HtmlOutput += "<td>" & HttpUtility.HtmlEncode(sLastEventType) & "</td></tr>"
                        End If
                        lDisplayCount += 1

                    End If

            End Select
skip:
            iCount = iCount + 1
            ' Every 100 results the progress bar and the status are updated. HTML is re-sent only
            ' while fewer than 102 rows exist, so large reports do not keep re-sending a growing
            ' page. Starting from 0, the first update comes on the 101st result and then on every
            ' 100th after it.
            If iUp = 100 Then
                ri.setProgress(iCount)
                If lDisplayCount < 102 Then ri.setHTML(HtmlOutput)
                Application.DoEvents()
                ri.setStatus("Processing " & iRecord2 & " of " & SearchResultCollection.Count)
                iUp = 0
            End If
            iUp = iUp + 1
            Application.DoEvents()
            iRecord2 += 1
        Next
        ' Releases the search handles. The stop path above does the same before leaving.
        SearchResultCollection.Dispose()

        ' Writes one CSV line per domain name counted in this run. RunReportAllDomains adds the
        ' Total line.
        If ReportType = eReportType.All_Managed_Users_CSP Then
            For Each pair As KeyValuePair(Of String, Integer) In dAllDomains
                sReportOutput += pair.Key & "," & pair.Value & vbCrLf
            Next
        End If

        ' Single-domain runs close the table and show the count. All-domains runs leave that to
        ' RunReportAllDomains.
        If bAllDomains = False Then
            HtmlOutput += "</tbody></table><h3>Found " & lDisplayCount & "</h3>"
        End If

        ri.setProgress(0)
        mydebug.message("a", "report.runreport.bDownload=" & bDownloadReport, "")

        ' Final full HTML push, needed because the periodic pushes stop at 102 rows.
        ri.setHTML(HtmlOutput)
        ' The completion status names the domain just run, which in an all-domains run is the last
        ' one.
        ri.setStatus("Report Complete for Domain " & sDomainName2)

        Exit Sub

Error_Handler:
        ' Logs the error and resumes at the next statement, so one failing line is skipped and the
        ' run carries on.
        If Err.Number Then
            mydebug.message("a", "report.runreport.---------- WARNING ERROR " & Err.Description & " " & Err.Number, "")

            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Runs domain 1 and then each LdapMultiDomain entry once, in list order, into the shared
    ''' outputs. It then closes the table and writes the grand total.
    ''' </summary>
    Sub RunReportAllDomains(ByRef ri As report_interfacer)
        Dim firstname As String
        Dim processed_list As String
        On Error GoTo Error_Handler
        mydebug.message("a", "report.RunReportAllDomains begin", "")
        ' Makes each runreport call append to the outputs instead of starting a new header and
        ' count.
        bAllDomains = True

        ' Domain 1 runs first so that its header opens the shared output.
        seldap.remoteldap(1)
        runreport(ri)


        processed_list = ""
        If Not String.IsNullOrWhiteSpace(env.sLdapMultiDomain) Then
            Dim aMulti() As String = Split(env.sLdapMultiDomain, ",")
            For Each domains As String In aMulti
                ' After a stop no further domain is run, though the loop still walks the remaining
                ' entries.
                If bStop = False Then
                    If Not domains = "" Then
                        ' The domain number is the text before the first "=" of the entry.
                        firstname = Left(domains.ToString, InStr(domains.ToString, "=") - 1)

                        'check dups and skip a domain already processed
                        Dim adone() As String
                        Dim done As String
                        Dim bdone As Boolean = False
                        ' processed_list holds the numbers already run, comma-separated, so
                        ' "2=a,2=b" runs domain 2 only once.
                        adone = Split(processed_list, ",")
                        For Each done In adone
                            If done = firstname Then
                                bdone = True
                                Exit For
                            End If
                        Next
                        If bdone = False Then
                            ' Each new domain number switches seldap before its run.
                            seldap.remoteldap(firstname)
                            runreport(ri)
                            processed_list = processed_list & firstname & ","
                        End If
                    End If
                End If
                ' Waits one second after every entry, including empty and skipped ones and entries
                ' reached after a stop.
                Threading.Thread.Sleep(1000)
            Next
        End If
        ' Grand total across domains, taken from the cumulative lDisplayCount.
        If ReportType = eReportType.All_Managed_Users_CSP Then
            sReportOutput += "Total," & lDisplayCount & vbCrLf
        End If
        ' The same closing markup is used for both header styles.
        HtmlOutput += "</TABLE>"
        HtmlOutput += "<FONT face=""Tahoma"" size=""3""><STRONG>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Found " &
        lDisplayCount & "</STRONG>"
        mydebug.message("a", "report.RunReportAllDomains end", "")
        Exit Sub

Error_Handler:
        If Err.Number Then
            mydebug.message("a", "report.RunReportAllDomains.---------- WARNING ERROR " & Err.Description & " " & Err.Number, "")
            Resume Next
        End If
    End Sub
    ''' <summary>
    ''' Builds the desktop client's admin cookie as name=value. The value is the id, a time of the
    ''' form HHMM00, a date of the form DDMMYYYY and ADMIN, joined by colons, followed by a hash of
    ''' that text with the global key appended.
    ''' </summary>
    Private Function create_cookie(ByVal sMailBoxID As String) As String
        On Error GoTo Error_Handler
        Dim sCookieValue As String = ""
        Dim sCookie As String
        Dim sPswd As String
        Dim myTime As DateTime
        Dim sHour As String
        Dim sMin As String
        Dim sTime As String
        Dim sDate As String

        myTime = DateTime.Now
        sHour = myTime.Hour
        ' Pads to two digits, so 9 o'clock with minute 5 gives 090500. The seconds are always 00.
        If CDbl(sHour) < 10 Then sHour = "0" & sHour
        sMin = myTime.Minute
        If CDbl(sMin) < 10 Then sMin = "0" & sMin
        sTime = sHour & sMin & "00"

        mydebug.message("a", "create_cookie2.Time=" & sTime, "")

        Dim sMonth As String
        Dim sDay As String

        sMonth = myTime.Month
        ' Day and month are padded the same way, so day 3 of month 7 gives 0307, followed by the
        ' four-digit year.
        If CDbl(sMonth) < 10 Then sMonth = "0" & sMonth
        sDay = myTime.Day
        If CDbl(sDay) < 10 Then sDay = "0" & sDay
        sDate = sDay & sMonth & myTime.Year
        mydebug.message("a", "create_cookie2.Date=" & sDate, "")

        sCookie = sMailBoxID & ":" & sTime & ":" & sDate & ":" & "ADMIN"

        mydebug.message("a", "create_cookie2.Cookie Data =" & sCookie, "")

        'now build the cookie
        sPswd = oCrypt.HashSha1(sCookie & env.sKey)

        ' The hash covers the cookie text followed by env.sKey, so checking it needs the same key
        ' and exactly the same text.
        sCookieValue = "LorviLinAdmin=" & sCookie & ":" & sPswd
        mydebug.message("a", "create_cookie2.SCookie created", "")

        create_cookie = sCookieValue

        Exit Function

Error_Handler:
        If Err.Number Then
            mydebug.message("a", "create_cookie2.---------- WARNING ERROR " & Err.Description, "")

            Resume Next
        End If
    End Function
    ''' <summary>
    ''' URL-encodes with the encoding named in env.sStringEncoding rather than the UTF-8 default.
    ''' </summary>
    Function seURLEncode(ByRef StringToEncode As String) As String
        On Error GoTo Error_Handler

        Dim enc As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
        seURLEncode = HttpUtility.UrlEncode(StringToEncode, enc)
        Exit Function

Error_Handler:
        ' Errors, such as an unknown encoding name, are logged and execution resumes at the next
        ' statement.
        If Err.Number Then
            mydebug.message("a", "seURLEncode.---------- WARNING ERROR " & Err.Description, "")

            Resume Next
        End If
    End Function
End Class
