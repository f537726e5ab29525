''' <summary>
''' Builds user reports from an LDAP directory. It searches one domain's users, decrypts each user's
''' stored data string, and reads status, admin level, authentication mode, send method and login
''' day from fixed character positions. Matching users are appended as CSV rows to sReportOutput and
''' as HTML rows to sHTML. A caller sets ReportType, iDays, sLdapBase, sCustomFilter and
''' bCalledByThickClient, then calls either setdomain followed by runreport, or RunReportAllDomains,
''' which calls runreport for domain 1 and then for each listed domain number so that rows from
''' every domain collect in the same strings. seldap carries the current domain's servers,
''' credentials and the value of its latest property read, while lDisplayCount, Charts and the
''' output strings stay on the instance across calls; progress, status and HTML go out through the
''' report_interfacer passed in, and most runtime errors are logged and skipped rather than raised.
''' </summary>
Public Class report

    ''' <summary>
    ''' A user's authentication mode, chosen in runreport from the characters at offset 17 of the
    ''' decrypted user data. ONETIME is also the fallback for any code that is not recognised, so
    ''' Preload_OTP_Users lists those users as well.
    ''' </summary>
    Public Enum eMode
        ONETIME = 0
        DAYCODE = 1
        TMPPW = 2
        STATICPW = 3
        REALTIME = 4
        SOFTTOKEN = 5
        VOICECALL = 6
        YUBIKEY = 7
    End Enum
    ''' <summary>
    ''' A user's administrator level, chosen in runreport from the second character of the decrypted
    ''' user data. The Admin_Type report prints the member name in proper case, so renaming a member
    ''' changes the report text.
    ''' </summary>
    Public Enum eAdmin
        NONE = 0
        HELPDESK = 1
        CONFIG = 2
        LOG = 3
        FULL = 4
        UNCHANGED = 5
    End Enum

    ''' <summary>
    ''' Form1 sets ReportType to the number that follows "RadioButton" in the checked button's name,
    ''' so each member's position is its radio button number. Unknown is 0, All_Managed_Users 1,
    ''' UsersNotAuthInLastXXDays 16, Custom 23 and All_Managed_Users_CSP 29. Inserting or reordering
    ''' members moves reports to other buttons without any error. Member names also appear in report
    ''' headings and in the mail subject through ToString.
    ''' </summary>
    Public Enum eReportType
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

        ''' <summary>
        ''' These two reports use iDays. Form1 reads it from TextBox3 for UsersAuthInLastXXDays and
        ''' from TextBox1 for every other type.
        ''' </summary>
        UsersNotAuthInLastXXDays
        UsersAuthInLastXXDays
        UsersSendingViaEmail
        UsersSendingViaPublicMobile
        UsersSendingViaPrivateMobile
        UsersWaitingToEnrol
        UsersNotEnrolSecretQuestion
        ''' <summary>
        ''' Custom replaces the built filter with sCustomFilter, upper-cased, and lists every result
        ''' whose stored data decrypts and passes the status check.
        ''' </summary>
        Custom
        SecurAccessSecurPassword

        'new reports for dashboard
        User_Status
        Authentication_Type
        Admin_Type
        Send_Method

        'new report for CSP
        All_Managed_Users_CSP
    End Enum
    Dim mydebug As New lorvilin.mydebug
    Dim env As New env
    Dim aes As New aes
    Dim log As New log
    Dim inifile As New inifile
    Dim oCrypt As New scrypt
    ''' <summary>
    ''' Selects both the header written at the start of runreport and the Select Case branch that
    ''' decides, for each user, whether a row is written.
    ''' </summary>
    Public ReportType As eReportType
    ''' <summary>
    ''' Checked before each search result, and between domains in RunReportAllDomains. runreport
    ''' clears it just before its loop, so a stop request made before that point is dropped.
    ''' </summary>
    Friend bStop As Boolean
    Friend seldap As New seldap
    ''' <summary>
    ''' CSV text. runreport replaces it with a fresh header only on a single-domain run or for
    ''' domain 1, so in all-domain mode the rows of every later domain are appended under the first
    ''' header.
    ''' </summary>
    Friend sReportOutput As String
    ''' <summary>
    ''' Two-column text holding the login plus the address or mobile, filled by the send-method
    ''' reports. This class only ever appends to it, so it carries over between runs on the same
    ''' instance.
    ''' </summary>
    Friend sReportOutputShort As String
    ''' <summary>
    ''' HTML for the interfacer. The header starts it and each listed user adds one table row. The
    ''' closing tags come from runreport on a single-domain run or from RunReportAllDomains.
    ''' </summary>
    Friend sHTML As String
    ''' <summary>
    ''' Day window for the two "last XX days" reports. It is compared with day numbers counted from
    ''' 1 Jan 2000 and printed in their headings.
    ''' </summary>
    Friend iDays As Integer
    ''' <summary>
    ''' Includes its own double quotes so it can go straight into a color= attribute.
    ''' </summary>
    Friend sTextColor As String = Chr(34) & "#36659d" & Chr(34)
    ''' <summary>
    ''' Only RunReportAllDomains sets this. While it is true, later domains skip the header,
    ''' lDisplayCount keeps counting across domains, and runreport leaves the table open.
    ''' </summary>
    Friend bAllDomains As Boolean
    ''' <summary>
    ''' LDAP search base. When empty, runreport fills it from seldap.sLdapBase of the first domain
    ''' searched. That value then stays for every later domain on the same instance.
    ''' </summary>
    Friend sLdapBase As String
    ''' <summary>
    ''' Number of listed rows. It is reset at the start of each single-domain run and feeds the
    ''' "Found" text, the live-HTML cutoff and the CSP total.
    ''' </summary>
    Friend lDisplayCount As Long
    ''' <summary>
    ''' Filled only by UsersNotAuthInLastXXDays, with one line per listed user: the domain number, a
    ''' space and the DN.
    ''' </summary>
    Friend sFoundUsers As String
    ''' <summary>
    ''' When true, runreport builds a local admin cookie for the user links and uses the
    ''' FONT-and-TABLE markup. When false, links point at admin.exe and most report types use h2 and
    ''' striped-table markup.
    ''' </summary>
    Friend bCalledByThickClient As Boolean
    Friend sCustomFilter As String = ""
    Friend bDownloadReport As Boolean
    ''' <summary>
    ''' Added to each user link as the senonce query value.
    ''' </summary>
    Friend sCookieNonce As String = "" 'passed in by web page
    Public sUserCount As String
    ''' <summary>
    ''' Chart data for Authentication_Type. The header pass adds two charts, and each row then
    ''' increments them after looking them up by sName.
    ''' </summary>
    Friend Charts As New List(Of ChartValues)

    ''' <summary>
    ''' One chart. Labels and xValues are parallel lists, so xValues(n) is the count for Labels(n).
    ''' Rows find n with Labels.IndexOf on the exact label text.
    ''' </summary>
    Class ChartValues
        Public Property sName() As String = ""
        Public Property sDisplayName() As String = ""
        Public Property sType() As String = ""
        Public Property Labels() As New List(Of String)
        Public Property xValues() As New List(Of Decimal)
        Public Property yValues() As New List(Of Decimal)
    End Class


    ''' <summary>
    ''' Turns a domain name into its number as text. The primary domain gives "1". Otherwise
    ''' env.sLdapMultiDomain is read as comma-separated "number=name" entries, and the text before
    ''' '=' of the first entry whose name matches is returned. For example,
    ''' "2=sales.local,3=hr.local" with "hr.local" gives "3". With no match the function ends on its
    ''' default String value, Nothing.
    ''' </summary>
    Private Function domainnumber(ByVal sDomainName As String) As String
        On Error GoTo Err_
        Dim sList() As String
        Dim s1, s2, s3 As String
        ' An exact, case-sensitive comparison, so "Corp.local" does not match "corp.local".
        If sDomainName = env.sLdapPrimaryDomain Then
            domainnumber = 1
            mydebug.message("a", "domainnumber.primary domain found returning 1")
            Exit Function
        End If
        sList = Split(env.sLdapMultiDomain, ",")
        For Each s1 In sList
            ' Empty entries, such as the one after a trailing comma, are passed over.
            If s1 <> "" Then
                ' The name part is everything after the first '='.
                If sDomainName = Mid(s1, InStr(s1, "=") + 1) Then
                    domainnumber = Left(s1, InStr(s1, "=") - 1)
                    mydebug.message("a", "domainnumber.multiple domain found returning " & domainnumber)
                    Exit Function
                End If
            End If
        Next
        Exit Function
' Any error is logged, and execution resumes at the statement after the one that failed.
Err_:
        If Err.Number <> 0 Then
            mydebug.message("a", "domainnumber.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number)
            Resume Next
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Accepts either a domain number or a domain name. Text that does not parse as an integer is
    ''' looked up with domainnumber. The resulting number goes to seldap.remoteldap, and runreport
    ''' then reads its domain number, servers and credentials from seldap. Call this before
    ''' runreport when reporting on a single domain.
    ''' </summary>
    Public Sub setdomain(ByVal domain As String)
        mydebug.message("a", "report.setdomain.begin:" & domain)
        Dim DomNum As Integer = 0
        If Integer.TryParse(domain, DomNum) = False Then
            mydebug.message("a", "report.setdomain.could not parse as number, calling domainnumber()...")
            domain = domainnumber(domain)
            mydebug.message("a", "report.setdomain.got domainnumber: " & domain)
        Else
            mydebug.message("a", "report.setdomain.this is numerical")
        End If
        seldap.remoteldap(domain)
        mydebug.message("a", "report.setdomain.end")
    End Sub

    ''' <summary>
    ''' Reports on the domain currently loaded in seldap. It writes the header unless this is a
    ''' later domain of an all-domain run, binds to the active LDAP server with failover to the
    ''' second server, and runs one search. Each result is then decoded and the Select Case decides
    ''' whether it becomes a row. Results are written to the instance fields rather than returned,
    ''' and a status starting with "ERR" marks a failed run.
    ''' </summary>
    Sub runreport(ByRef ri As report_interfacer)
        On Error GoTo Err_
        Dim j As Integer
        Dim FoundUsers As Integer = 0
        sFoundUsers = ""
        ' Per-domain counts for All_Managed_Users_CSP. Domain does not change within one call, so
        ' the dictionary ends with a single key whose value is the number of users that reached
        ' the Select Case.
        Dim OutputDict As New Dictionary(Of String, Integer)

        mydebug.message("a", "report.runreport.domain number=" & seldap.sDomainNumber)
        If env.bAllowhttp = False Then

        End If
        Dim sCookie As String = ""
        ' Only the desktop window gets a cookie, for the local admin account. On the web path
        ' sCookie stays empty and each link ends with a bare "&".
        If bCalledByThickClient = True Then
            sCookie = create_cookie("localadmin")
        End If
        ' Web callers get a relative link target. The desktop path keeps whatever env.sURLAdmin
        ' already holds.
        If bCalledByThickClient = False Then
            env.sURLAdmin = "admin.exe"
        End If
        ' In an all-domain run only domain number 1 writes the header, so the CSV and HTML hold
        ' one header followed by the rows of every domain.
        If bAllDomains And seldap.sDomainNumber <> 1 Then
            mydebug.message("a", "report.runreport.skipping header=")
        Else
            ' Default nine-column header for most types. Their rows put the days text in the
            ' seventh column, the one labelled Description.
            sReportOutput = "Report: " & ReportType.ToString() & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
            ' The desktop markup uses FONT and a left-aligned TABLE. The web markup uses an h2 and
            ' a striped table with thead and tbody.
            If bCalledByThickClient = True Then
                sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: " & ReportType.ToString() & "</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain &nbsp;&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First Name&nbsp;&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last Name&nbsp;&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG> Description</STRONG></FONT></TD></TR>"
            Else
                sHTML = "<h2>Report: " & ReportType.ToString() & "</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                sHTML += "<th>Domain</th>"
                sHTML += "<th>First</th>"
                sHTML += "<th>Last</th>"
                sHTML += "<th>Login</th>"
                sHTML += "<th>Description</th></tr></thead><tbody>"
            End If
            ' The report-specific blocks below run after the default header and overwrite both
            ' sHTML and sReportOutput. Each type matches at most one block, so the default header
            ' survives only for types with no block.
            If ReportType = eReportType.User_Status Then
                sReportOutput = "Report: " & ReportType.ToString() & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,Status" & vbCrLf
                sHTML = "<h2>Report: User Status</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                sHTML += "<th>Domain</th>"
                sHTML += "<th>First Name</th>"
                sHTML += "<th>Last Name</th>"
                sHTML += "<th>Login ID</th>"
                sHTML += "<th>Status</th>"
                sHTML += "<th>Description</th></tr></thead><tbody>"
            End If
            ' Admin_Type adds an Admin Type column. Its rows list only users whose admin level is
            ' not NONE.
            If ReportType = eReportType.Admin_Type Then
                sReportOutput = "Report: " & ReportType.ToString() & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,Admin Type" & vbCrLf
                sHTML = "<h2>Report: Administrator Users</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                sHTML += "<th>Domain</th>"
                sHTML += "<th>First Name</th>"
                sHTML += "<th>Last Name</th>"
                sHTML += "<th>Login ID</th>"
                sHTML += "<th>Admin Type</th>"
                sHTML += "<th>Description</th></tr></thead><tbody>"
            End If
            If ReportType = eReportType.Authentication_Type Then
                sReportOutput = "Report: " & ReportType.ToString() & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,AuthenticationType,SendMethod" & vbCrLf
                ' Authentication_Type adds AuthenticationType and SendMethod columns, gives the
                ' table an id, and registers two charts below.
                sHTML = "<h2>Report: All Managed Users</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & " id=" & Chr(34) & "auth_type_table" & Chr(34) & "><thead><tr>"
                sHTML += "<th>Domain</th>"
                sHTML += "<th>First Name</th>"
                sHTML += "<th>Last Name</th>"
                sHTML += "<th>Login ID</th>"
                sHTML += "<th>Status</th>"
                sHTML += "<th>Authentication Type</th>"
                sHTML += "<th>Passcode Send Method</th>"
                sHTML += "<th>Description</th></tr></thead><tbody>"


                ' Every label here must match, letter for letter, a value that the
                ' Authentication_Type row assigns to sat, because the row finds its counter with
                ' Labels.IndexOf(sat). For example, a YUBIKEY user gives "Yubikey Only", index 7,
                ' and increments xValues(7).
                Dim AuthChart As New ChartValues

                AuthChart.sName = "AuthType"
                AuthChart.sDisplayName = "Authentication Type"
                AuthChart.sType = "pie"
                AuthChart.Labels.Add("Realtime")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Preload")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Soft Token")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Voice Call")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Day Code")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Temp Code")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Static Code")
                AuthChart.xValues.Add(0)
                AuthChart.Labels.Add("Yubikey Only")
                AuthChart.xValues.Add(0)
                ' Charts are added only on the header pass. In an all-domain run, the charts made
                ' for domain 1 keep counting the users of the later domains.
                Charts.Add(AuthChart)

                Dim StatusChart As New ChartValues

                ' These labels match the sui values, Enabled, Disabled and ICE, that the row
                ' computes from the status character.
                StatusChart.sName = "Status"
                StatusChart.sDisplayName = "User Status"
                StatusChart.sType = "pie"
                StatusChart.Labels.Add("Enabled")
                StatusChart.xValues.Add(0)
                StatusChart.Labels.Add("Disabled")
                StatusChart.xValues.Add(0)
                StatusChart.Labels.Add("ICE")
                StatusChart.xValues.Add(0)
                Charts.Add(StatusChart)

            End If
            ' Send_Method adds a SendMethod column and lists every decoded user.
            If ReportType = eReportType.Send_Method Then
                sReportOutput = "Report: " & ReportType.ToString() & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location,SendMethod" & vbCrLf
                sHTML = "<h2>Report: Passcode Send Method</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                sHTML += "<th>Domain</th>"
                sHTML += "<th>First Name</th>"
                sHTML += "<th>Last Name</th>"
                sHTML += "<th>Login ID</th>"
                sHTML += "<th>Send Method</th>"
                sHTML += "<th>Description</th></tr></thead><tbody>"
            End If
            ' The CSP output has one row per domain with its user count. Those rows are written
            ' after the loop from OutputDict, and the HTML gets no rows at all.
            If ReportType = eReportType.All_Managed_Users_CSP Then
                sReportOutput = "Report: " & ReportType.ToString() & vbCrLf & "Domain,TotalUsers" & vbCrLf
                sHTML = "<h2>Report: All Managed Users CSP</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                sHTML += "<th>Domain</th>"
                sHTML += "<th>Total Managed Users</th></tr></thead><tbody>"
            End If
            ' The day count appears in both titles, so the heading shows iDays as it stands when
            ' runreport starts.
            If ReportType = eReportType.UsersNotAuthInLastXXDays Then
                sReportOutput = "Report: Users that have not authenticated in " & iDays & " days" & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users that have not authenticated in " & iDays & " days</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    sHTML = "<h2>Report: Users that have not authenticated in " & iDays & " days</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                    sHTML += "<th>Domain</th>"
                    sHTML += "<th>First</th>"
                    sHTML += "<th>Last</th>"
                    sHTML += "<th>Login ID</th>"
                    sHTML += "<th>Description</th></tr></thead><tbody>"
                End If
            End If
            If ReportType = eReportType.UsersAuthInLastXXDays Then
                sReportOutput = "Report: Users that have authenticated in the last " & iDays & " days" & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users that have authenticated in the last " & iDays & " days</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    sHTML = "<h2>Report: Users that have authenticated in the last " & iDays & " days</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                    sHTML += "<th>Domain</th>"
                    sHTML += "<th>First</th>"
                    sHTML += "<th>Last</th>"
                    sHTML += "<th>Login ID</th>"
                    sHTML += "<th>Description</th></tr></thead><tbody>"
                End If
            End If
            ' The email and mobile reports always build the desktop markup, and their CSV leaves
            ' out Description.
            If ReportType = eReportType.UsersSendingViaEmail Then
                sReportOutput = "Report: Users Sending Via eMail " & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Department,Location" & vbCrLf
                sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users Sending Via eMail</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>eMail</STRONG></FONT></TD></TR>"
            End If
            If ReportType = eReportType.UsersSendingViaPublicMobile Then
                ' Mobile comes before eMail here, matching the order in which the two mobile
                ' reports write their rows.
                sReportOutput = "Report: Users Sending Via Public Mobile Number " & vbCrLf & "Domain,FirstName,LastName,LoginID,Mobile,eMail,DN,Department,Location" & vbCrLf
                sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users Sending Via Public Mobile Number</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Mobile</STRONG></FONT></TD></TR>"
            End If
            If ReportType = eReportType.UsersSendingViaPrivateMobile Then
                sReportOutput = "Report: Users Sending Via Private Mobile Number " & vbCrLf & "Domain,FirstName,LastName,LoginID,Mobile,eMail,DN,Department,Location" & vbCrLf
                sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users Sending Via Private Mobile Number</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Mobile</STRONG></FONT></TD></TR>"
            End If
            ' Like the default header, the waiting-to-enrol, secret-question and SecurAccess
            ' headers switch between desktop and web markup.
            If ReportType = eReportType.UsersWaitingToEnrol Then
                sReportOutput = "Report: Users That Are Waiting To Enrol" & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users That Are Waiting To Enrol</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    sHTML = "<h2>Report: Users That Are Waiting To Enrol</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                    sHTML += "<th>Domain</th>"
                    sHTML += "<th>First</th>"
                    sHTML += "<th>Last</th>"
                    sHTML += "<th>Login ID</th>"
                    sHTML += "<th>Description</th></tr></thead><tbody>"
                End If
            End If
            If ReportType = eReportType.UsersNotEnrolSecretQuestion Then
                sReportOutput = "Report: Users That Have Not Enrolled For Secret Questions" & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: Users That Have Not Enrolled For Secret Questions</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    sHTML = "<h2>Report: Users That Have Not Enrolled For Secret Questions</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                    sHTML += "<th>Domain</th>"
                    sHTML += "<th>First</th>"
                    sHTML += "<th>Last</th>"
                    sHTML += "<th>Login ID</th>"
                    sHTML += "<th>Description</th></tr></thead><tbody>"
                End If
            End If
            ' The heading text differs from the enum name, so it is written out in full here.
            If ReportType = eReportType.SecurAccessSecurPassword Then
                sReportOutput = "Report: SecurAccess Used Count" & vbCrLf & "Domain,FirstName,LastName,LoginID,eMail,DN,Description,Department,Location" & vbCrLf
                If bCalledByThickClient = True Then
                    sHTML = "<FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & " color=" & sTextColor & "><STRONG>Report: SecurAccess Used Count</STRONG><TABLE id=" & Chr(34) & "table1" & Chr(34) & " style=" & Chr(34) & "width: 700px" & Chr(34) & " cellSpacing=" & Chr(34) & "1" & Chr(34) & " cellPadding=" & Chr(34) & "1" & Chr(34) & " align=" & Chr(34) & "left" & Chr(34) & " border=" & Chr(34) & "0" & Chr(34) & "><BR><TR>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Domain&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>First&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Last&nbsp;&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>Login ID&nbsp;&nbsp;</STRONG></FONT></TD>"
                    sHTML += "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG> Description</STRONG></FONT></TD></TR>"
                Else
                    sHTML = "<h2>Report: SecurAccess Used Count</h2><table class=" & Chr(34) & "table table-striped" & Chr(34) & "><thead><tr>"
                    sHTML += "<th>Domain</th>"
                    sHTML += "<th>First</th>"
                    sHTML += "<th>Last</th>"
                    sHTML += "<th>Login ID</th>"
                    sHTML += "<th>Description</th></tr></thead><tbody>"
                End If
            End If
            ' Hands the header to the interfacer before the search starts, then lets pending
            ' window messages run.
            ri.setHTML(sHTML)
            Application.DoEvents()
        End If
        ' Clearing the flag here drops any earlier stop request, so stopping works only while the
        ' loop below runs.
        bStop = False
        ri.setProgress(0)

        ' When no server is remembered for this domain, the first configured server is tried
        ' first.
        If seldap.sLdapActiveServer = "" Then
            seldap.sLdapActiveServer = seldap.sLdapServer1
        End If
        mydebug.message("a", "report.runreport.Active Ldap Server=" & seldap.sLdapActiveServer)
' Failover jumps back here. j counts switches and starts at 0 on every call. If server1 fails, the
' code switches to server2 and j becomes 1. If server2 fails, it switches back to server1 and j
' becomes 2. If server1 fails again, j=2 ends the run, so at most three searches are attempted.
NextServer:
        Dim eAuthType As System.DirectoryServices.AuthenticationTypes

        eAuthType = seldap.getauthenticationtype
        mydebug.message("a", "report.runreport.Auth Type=" & eAuthType.ToString())
        ' Filled once and then kept in the field, so later domains of an all-domain run reuse this
        ' base.
        If sLdapBase = "" Then
            sLdapBase = seldap.sLdapBase
        End If
        Dim sBase As String = seldap.GetSafeLdapBase(sLdapBase)
        mydebug.message("a", "report.runreport.Setting Search Base To " & sBase)
        If sBase.Length > 0 Then
            sBase = "/" & sBase
        End If
        ' getdomainname turns the domain number into the name used in status text and in every
        ' row.
        ri.setStatus("Connecting To Domain " & seldap.getdomainname(seldap.sDomainNumber))
        Application.DoEvents()
        mydebug.message("a", "report.runreport..Binding to LDAP with LDAP://" & seldap.sLdapActiveServer & sBase & " with Admin User " & seldap.sLdapAdminUser & " and password ", "")
        ' A DirectoryEntry binds with the admin account only when first used, so a connection or
        ' credential problem surfaces at FindAll rather than here.
        Dim oADSI As New System.DirectoryServices.DirectoryEntry("LDAP://" & seldap.sLdapActiveServer & sBase, seldap.sLdapAdminUser, seldap.sLdapAdminPassword, eAuthType)
        Dim oSearcher As New System.DirectoryServices.DirectorySearcher(oADSI)

        ' The scope text must be exactly "base" or "sub". Anything else, including an empty value,
        ' searches one level.
        If seldap.sLdapSearchScope = "base" Then
            mydebug.message("a", "report.runreport..LDAP Setting Scope to base")
            oSearcher.SearchScope = DirectoryServices.SearchScope.Base
        ElseIf seldap.sLdapSearchScope = "sub" Then
            mydebug.message("a", "report.runreport..LDAP Setting Scope to sub")
            oSearcher.SearchScope = DirectoryServices.SearchScope.Subtree
        Else
            mydebug.message("a", "report.runreport..LDAP Setting Scope to one")
            oSearcher.SearchScope = DirectoryServices.SearchScope.OneLevel
        End If
        oSearcher.CacheResults = True
        ' Only these attributes come back in each result's Properties. The row values for
        ' department and location are read again per user through seldap.getoneproperty.
        oSearcher.PropertiesToLoad.Add("objectClass")
        oSearcher.PropertiesToLoad.Add("distinguishedname")
        oSearcher.PropertiesToLoad.Add("givenname")
        oSearcher.PropertiesToLoad.Add("sn")
        oSearcher.PropertiesToLoad.Add(seldap.sLdapUserIDAttribute)
        oSearcher.PropertiesToLoad.Add(seldap.sLdapAttribute)
        oSearcher.PropertiesToLoad.Add(seldap.sLdapAttribute2)
        oSearcher.PropertiesToLoad.Add(seldap.sLdapMailAttribute)
        oSearcher.PropertiesToLoad.Add(seldap.sLdapMobileAttribute)
        oSearcher.PropertiesToLoad.Add("department")
        oSearcher.PropertiesToLoad.Add("location")

        ' Sorting, the page time limit and paging apply only to types starting with "AD". A
        ' PageSize of 0 leaves paging off, so the server's own size limit caps how many results
        ' FindAll returns.
        If Left(seldap.sLdapType, 2) = "AD" Then
            If env.bEnableLdapSort = True Then
                Dim elementToSort As New DirectoryServices.SortOption
                elementToSort.Direction = DirectoryServices.SortDirection.Ascending
                elementToSort.PropertyName = seldap.sLdapUserIDAttribute
                oSearcher.Sort = elementToSort
            End If
            ' The page time limit and ServerTimeLimit below both take seldap.dLdaptimeout as
            ' seconds.
            oSearcher.ServerPageTimeLimit = TimeSpan.FromSeconds(seldap.dLdaptimeout)
            If env.lLdapPageSize > 0 Then
                oSearcher.PageSize = env.lLdapPageSize
            End If

        End If
        Dim sLdapType As String
        If Left(seldap.sLdapType, 2) = "AD" Then
            sLdapType = "user"
        Else
            sLdapType = "inetorgperson"
        End If

        ' With an AD type and sLdapAttribute "attr", the finished filter is
        ' "(&(objectClass=user)(&(attr=*)(!(objectClass=computer))))". Other types use
        ' inetorgperson and have no computer exclusion. Only objects with some value in the data
        ' attribute are returned.
        Dim sLDAPFilter As String = "(&(objectClass=" & sLdapType & ")"

        ' This is an exact match, while the class choice above checks only the first two letters.
        ' A longer type name starting with AD therefore gets class user but not the computer
        ' exclusion.
        If seldap.sLdapType = "AD" Then
            sLDAPFilter = sLDAPFilter & "(&(" & seldap.sLdapAttribute & "=*)(!(objectClass=computer))))"
        Else
            sLDAPFilter = sLDAPFilter & "(&(" & seldap.sLdapAttribute & "=*)))"
        End If
        oSearcher.ServerTimeLimit = TimeSpan.FromSeconds(seldap.dLdaptimeout)
        ' The whole custom filter is upper-cased, attribute values included.
        If ReportType = eReportType.Custom Then
            oSearcher.Filter = sCustomFilter.ToUpper
        Else
            oSearcher.Filter = sLDAPFilter
        End If

        mydebug.message("a", "report.runreport.filter=" & sCustomFilter)
        ' With All the search follows referrals to other servers. With None only this server's
        ' entries are returned.
        If env.bLdapReferralChasing = True Then
            oSearcher.ReferralChasing = DirectoryServices.ReferralChasingOption.All
        Else
            oSearcher.ReferralChasing = DirectoryServices.ReferralChasingOption.None
        End If
        ' Errors from FindAll must land in Err rather than jump to Err_, so that the code below
        ' can choose between failover and giving up.
        On Error Resume Next

        Dim oResults As System.DirectoryServices.SearchResultCollection

        oResults = oSearcher.FindAll()

        ' Copied at once because the On Error statements that follow clear Err.
        Dim sLdapError As String = Err.Description
        Dim iLdapErrNumber As Integer = Err.Number

        If Err.Number <> 0 Then
            ' These two numbers are the only ones treated as no response and sent to failover. Any
            ' other search error ends the run with "ERR, LDAP Connect Returned" followed by the
            ' message.
            If iLdapErrNumber = -2147016646 Or iLdapErrNumber = -2147016689 Then
                'server failed to respond
                mydebug.message("a", "report.runreport.LDAP Server failed to respond")
                If j = 2 Then
                    mydebug.message("a", "report.runreport.Tried both servers, none responding")
                    log.Add(lorvilin.log.MessageType.Warning, "", "No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber), lorvilin.log.AlertType.None)

                    ' main looks for the "ERR" prefix in Label2 to return exit code 1. A later
                    ' status, such as the next domain's "Connecting To Domain" in an all-domain
                    ' run, replaces it.
                    ri.setStatus("ERR,No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber))
                    DisposeSearch(oResults, oSearcher, oADSI)
                    Exit Sub
                Else
                    'away around to servers
                    If seldap.sLdapActiveServer = seldap.sLdapServer1 Then
                        ' With no second server configured there is nothing to fail over to, so
                        ' the run ends here.
                        If seldap.sLdapServer2 = "none" Or seldap.sLdapServer2 = "" Then
                            mydebug.message("a", "report.runreport.2nd Server is not set")
                            log.Add(lorvilin.log.MessageType.Warning, "", "No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber), lorvilin.log.AlertType.None)

                            ri.setStatus("ERR,No LDAP servers responded for domain " & seldap.getdomainname(seldap.sDomainNumber))
                            DisposeSearch(oResults, oSearcher, oADSI)
                            Exit Sub
                        Else
                            mydebug.message("a", "report.runreport.Trying server " & seldap.sLdapServer2)
                            seldap.sLdapActiveServer = seldap.sLdapServer2
                            ' The server about to be tried is written to the ini file under a key
                            ' prefixed with the domain number, except for domain 1. Domain 3 uses
                            ' "3LdapActiveServer" and domain 1 uses "LdapActiveServer". The write
                            ' happens before the retry, so it records the attempt rather than a
                            ' success.
                            If seldap.sDomainNumber <> "1" Then
                                inifile.update(seldap.sDomainNumber & "LdapActiveServer", seldap.sLdapActiveServer)
                            Else
                                inifile.update("LdapActiveServer", seldap.sLdapActiveServer)
                            End If

                            j = j + 1
                            ' The failed search objects are disposed before the jump, because the
                            ' retry creates new ones.
                            DisposeSearch(oResults, oSearcher, oADSI)
                            GoTo NextServer
                        End If
                    Else
                        ' Any active server other than server1 falls back to server1, so the two
                        ' servers alternate.
                        mydebug.message("a", "report.runreport.Trying server " & seldap.sLdapServer1)
                        seldap.sLdapActiveServer = seldap.sLdapServer1
                        If seldap.sDomainNumber <> "1" Then
                            inifile.update(seldap.sDomainNumber & "LdapActiveServer", seldap.sLdapActiveServer)
                        Else
                            inifile.update("LdapActiveServer", seldap.sLdapActiveServer)
                        End If

                        j = j + 1
                        DisposeSearch(oResults, oSearcher, oADSI)
                        GoTo NextServer

                    End If

                End If
            Else
                ' Other errors do not fail over. The message is logged and shown with the ERR
                ' prefix.
                mydebug.message("a", "report.runreport.LDAP Error " & sLdapError & " " & iLdapErrNumber)
                ri.setStatus("ERR, LDAP Connect Returned " & sLdapError)
                DisposeSearch(oResults, oSearcher, oADSI)
                Exit Sub
            End If
        End If
        ' Returns to the shared handler for the rest of the method.
        On Error GoTo Err_

        mydebug.message("a", "report.runreport.Found " & oResults.Count & " Users")
        mydebug.message("a", "report.runreport.sDomainNumber=" & seldap.sDomainNumber)
        Dim i As Integer = 0
        ' With zero results the maximum is -1, which the window's setProgressMax raises to 0.
        ri.setProgressMax(oResults.Count - 1)
        Dim first As String = ""
        Dim sLastName As String = ""
        Dim mailbox As String = ""
        Dim sEmail As String = ""
        Dim UserDN As String
        Dim UserData As String = "" 'decrypted user data
        Dim mode As eMode = eMode.ONETIME
        Dim admin As eAdmin = eAdmin.NONE
        ' Computed once, so every row and the OutputDict key of this call carry the same domain
        ' name.
        Dim Domain As String = seldap.getdomainname(seldap.sDomainNumber)
        ' InnerCount drives a progress update every 100 results, and OuterCount is the 1-based
        ' number of the result being processed.
        Dim InnerCount As Integer = 0
        Dim OuterCount As Long = 1
        Dim MobileNumber As String = ""
        Dim eMailPresent As Boolean
        Dim PubMobileNumberPresent As Boolean
        Dim PrivMobileNumberPresent As Boolean

        Dim department As String = ""
        Dim location As String = ""
        Dim secquestionset As Boolean
        ' In an all-domain run the count is not reset, so "Found" and the CSP total cover every
        ' domain.
        If bAllDomains = False Then
            lDisplayCount = 0
        End If
        For Each oResult As System.DirectoryServices.SearchResult In oResults
            ' The rows already built stay in sReportOutput and sHTML when the loop stops here.
            If bStop = True Then
                mydebug.message("a", "report.runreport.bStop=True, stopping")
                ri.setStatus("Report Stopped")
                Application.DoEvents()
                ri.setProgress(0)
                DisposeSearch(oResults, oSearcher, oADSI)
                Exit Sub
            End If
            If Left(seldap.sLdapType, 2) = "AD" Then
                ' Each '/' in the DN is escaped as '\/', the form an LDAP path needs for a slash
                ' inside a DN. UserDN goes to seldap's per-user lookups and into every link.
                UserDN = oResult.Properties("distinguishedname").Item(0)
                UserDN = Replace(UserDN, "/", "\/")
            Else
                mydebug.message("a", "report.runreport..User Path=" & oResult.Path)
                UserDN = Mid(oResult.Path, oResult.Path.LastIndexOf("/") + 2)
            End If

            mydebug.message("a", "report.runreport.Found object " & oResult.GetDirectoryEntry().Name)
            mydebug.message("a", "report.runreport.--------------------- DN=" & UserDN & " ------------------------------")
            ' The bind account itself is never listed. i is lowered here and raised again at
            ' Next_, so i counts every result except this one.
            If UserDN.ToLower = seldap.sLdapAdminUser.ToLower Then
                i = i - 1
                mydebug.message("a", "report.runreport.Skipping Ldap Admin User")
                GoTo Next_

            End If

            ' Commas become spaces so the DN fits in one CSV column: "CN=Ann,OU=Staff" becomes
            ' "CN=Ann OU=Staff".
            Dim UserDisplayName As String = Replace(UserDN, ",", " ")
            ' The login ID comes from the configured user-ID attribute and is the text shown as
            ' the link in every HTML row.
            mailbox = oResult.Properties(seldap.sLdapUserIDAttribute).Item(0)
            mydebug.message("a", "report.runreport.Login=" & mailbox)

            ' Cleared first so that, when a user has no mail value and the read raises, the
            ' handler resumes past it and the field stays empty rather than holding the previous
            ' user's address.
            sEmail = ""
            sEmail = oResult.Properties(seldap.sLdapMailAttribute).Item(0)
            mydebug.message("a", "report.runreport.eMail=" & sEmail)

            On Error Resume Next
            ' A missing given name or surname makes Item(0) raise. The local Resume Next plus the
            ' Err check turn that into an empty string.
            first = oResult.Properties.Item("givenname").Item(0)
            If Err.Number <> 0 Then
                first = ""
            End If
            On Error GoTo Err_

            On Error Resume Next
            sLastName = oResult.Properties.Item("sn").Item(0)
            If Err.Number <> 0 Then
                sLastName = ""
            End If
            On Error GoTo Err_

            mydebug.message("a", "report.runreport.First Name=" & first)
            mydebug.message("a", "report.runreport.Surname=" & sLastName)

            Dim SecurPassword As String = ""
            ' Only this report reads the extra attribute here. The value is taken from
            ' seldap.LDAPValue right after the call, and its 11th character (index 10) is kept
            ' when the value is longer than 10 characters. Rows are listed when that character is
            ' "A" or "B".
            If ReportType = eReportType.SecurAccessSecurPassword Then
                seldap.getonepropertymulti(UserDN, seldap.sLdapAttribute2, 10, True)
                Dim value As String = seldap.LDAPValue
                If value.Length > 10 Then
                    SecurPassword = value.Substring(10, 1) 'position 11
                    mydebug.message("a", "report.runreport.sAccessPassword=", SecurPassword)
                End If

            End If
            Dim EncryptedUserData As String = ""
            On Error Resume Next
            ' When both attribute settings name the same attribute, the data is read through
            ' getonepropertymulti with the arguments shown. Otherwise the first value from the
            ' search result is used. An error here leaves EncryptedUserData empty.
            If seldap.sLdapAttribute2 = seldap.sLdapAttribute Then
                seldap.getonepropertymulti(UserDN, seldap.sLdapAttribute, 7, False)
                EncryptedUserData = seldap.LDAPValue
            Else
                EncryptedUserData = oResult.Properties.Item(seldap.sLdapAttribute).Item(0)
            End If
            On Error GoTo Err_
            ' Users without stored data are skipped and never counted.
            If EncryptedUserData = "" Then
                mydebug.message("a", "report.runreport.no ldap user data found, skipping this user")
                GoTo Next_
            End If
            mydebug.message("a", "report.runreport.encrypted user data=" & EncryptedUserData)

            ' With SAAS enabled, each domain's own key from seldap decrypts the data. Otherwise
            ' the single key from env does.
            If env.bSAASEnabled = True Then
                UserData = aes.DecryptASCII7(EncryptedUserData, seldap.sKey)
            Else
                UserData = aes.DecryptASCII7(EncryptedUserData, env.sKey)
            End If

            mydebug.message("a", "report.runreport.LDAP User Data=" & UserData)

            ' The first character is the user's status code, and only 0 to 5 are accepted. The
            ' report cases treat 0, 3 and 5 as disabled, 1 and 4 as enabled, and 2 as ICE. Data
            ' that did not decrypt into this layout is skipped here.
            If Left(UserData, 1) <> "0" And Left(UserData, 1) <> "1" And Left(UserData, 1) <> "2" And Left(UserData, 1) <> "3" And Left(UserData, 1) <> "4" And Left(UserData, 1) <> "5" Then
                mydebug.message("a", "report.runreport.Decrypted data failed to start with 0,1,2,3,4 or 5 skipping this user")
                GoTo Next_
            End If
            'get admin type
            Dim sTmp As String = Mid(UserData, 2)
            ' The second character gives the admin level: 1 and 3 mean FULL, 4 and 5 HELPDESK, 6
            ' and 7 CONFIG, 8 and 9 LOG, and 2 or anything else NONE. For data starting "16", the
            ' user is enabled with admin level CONFIG.
            If Left(sTmp, 1) = "1" Then
                admin = admin.FULL
            ElseIf Left(sTmp, 1) = "2" Then
                admin = admin.NONE
            ElseIf Left(sTmp, 1) = "3" Then
                admin = admin.FULL
            ElseIf Left(sTmp, 1) = "4" Then
                admin = admin.HELPDESK
            ElseIf Left(sTmp, 1) = "5" Then
                admin = admin.HELPDESK
            ElseIf Left(sTmp, 1) = "6" Then
                admin = admin.CONFIG
            ElseIf Left(sTmp, 1) = "7" Then
                admin = admin.CONFIG
            ElseIf Left(sTmp, 1) = "8" Then
                admin = admin.LOG
            ElseIf Left(sTmp, 1) = "9" Then
                admin = admin.LOG
            Else
                admin = admin.NONE
            End If
            'get authentication type
            If UserData.Substring(17, 2) = "PW" Then
                ' The mode comes from the 18th character, offset 17. "PW" is tested before the
                ' single letters and "NA" last, so those two need two characters while T, D, R, S
                ' and V need one. Any other value, say "X", falls to ONETIME.
                mode = eMode.STATICPW
            ElseIf UserData.Substring(17, 1) = "T" Then
                mode = eMode.TMPPW
            ElseIf UserData.Substring(17, 1) = "D" Then
                mode = eMode.DAYCODE
            ElseIf UserData.Substring(17, 1) = "R" Then
                mode = eMode.REALTIME
            ElseIf UserData.Substring(17, 1) = "S" Then
                mode = eMode.SOFTTOKEN
            ElseIf UserData.Substring(17, 1) = "V" Then
                mode = eMode.VOICECALL
            ElseIf UserData.Substring(17, 2) = "NA" Then
                mode = eMode.YUBIKEY
            Else
                mode = eMode.ONETIME
            End If

            'get send method
            If (UserData.Substring(11, 1) = "E" Or UserData.Substring(11, 1) = "Z") Then
                ' The send method is the single character at offset 11: E or Z means email, M or N
                ' public mobile, and S or T private mobile. Because one character is tested, at
                ' most one of the three flags is true, and any other character leaves all three
                ' false.
                eMailPresent = True
            Else
                eMailPresent = False
            End If

            If (UserData.Substring(11, 1) = "M" Or UserData.Substring(11, 1) = "N") Then
                PubMobileNumberPresent = True
            Else
                PubMobileNumberPresent = False
            End If

            If (UserData.Substring(11, 1) = "S" Or UserData.Substring(11, 1) = "T") Then
                PrivMobileNumberPresent = True
            Else
                PrivMobileNumberPresent = False
            End If

            ' Mobile numbers are fetched only for the two mobile reports, so for every other type
            ' MobileNumber and csvMobile stay empty.
            If ReportType = eReportType.UsersSendingViaPrivateMobile Or ReportType = eReportType.UsersSendingViaPublicMobile Then

                If PrivMobileNumberPresent = True Then
                    seldap.getonepropertymulti(UserDN, seldap.sLdapAttribute2, 2)

                    Dim sMobile64Encrypted As String = seldap.LDAPValue

                    ' The private number is stored encrypted. Decryption gives bytes whose first
                    ' eight form a 64-bit integer, lowest byte first, so the bytes 39 30 00 00 00
                    ' 00 00 00 (hex) give 12345.
                    Dim bMobileEncrypted() As Byte = aes.DecryptASCII7BinOut(sMobile64Encrypted, env.sKey)
                    Dim sngMobileNumber As Int64
                    'convert the byte array into a single number after decryption. bytes come botton byte first
                    sngMobileNumber = BitConverter.ToInt64(bMobileEncrypted, 0)
                    ' The Int64 becomes its decimal text by implicit conversion, and a value of 0
                    ' is then shown as empty.
                    MobileNumber = sngMobileNumber
                    If MobileNumber = "0" Then
                        MobileNumber = ""
                    End If

                End If
                If PubMobileNumberPresent = True Then
                    ' Public numbers are read directly from the mobile attribute of the search
                    ' result.
                    MobileNumber = oResult.Properties.Item(seldap.sLdapMobileAttribute).Item(0)
                End If
                mydebug.message("a", "report.runreport.Mobile Number=" & MobileNumber)
            End If

            ' Department and location cost two extra directory reads per user, on top of the
            ' search.
            department = seldap.getoneproperty(UserDN, "department")
            location = seldap.getoneproperty(UserDN, "location")
            ' The value is read from seldap.LDAPValue right after the call, as with every
            ' getonepropertymulti use in this method. An empty value means no secret questions are
            ' set.
            seldap.getonepropertymulti(UserDN, seldap.sLdapAttribute2, 3, True)

            mydebug.message("a", "report.secret question control=" & seldap.LDAPValue)
            If seldap.LDAPValue = "" Then
                secquestionset = False
            Else
                secquestionset = True
            End If

            ' Default text for the seventh column. The login field below replaces it in most
            ' cases.
            Dim days As String = "User has never authenticated"
            Dim DataCollected As Boolean = False
            Dim dToday As DateTime = DateTime.Now
            Dim dSeBase As New DateTime(2000, 1, 1)
            ' Today's day number counted from 1 Jan 2000, on the same scale as the stored login
            ' day. On 1 Mar 2000 it is 60: 31 days of January plus 29 of February.
            Dim lNumberOfDaysSinceSE As Long = DateDiff(DateInterval.Day, dSeBase, dToday)
            mydebug.message("a", "runreport.Number Of Days sense 1/1/2000=" & lNumberOfDaysSinceSE)

            ' Offset 12 holds five characters. "#####" means no authentication since the user was
            ' last enabled, 0 to 3 mean the user is waiting for one of four enrolments, and larger
            ' values are the day of the last login, so "00010" reads as 11 Jan 2000.
            If UserData.Substring(12, 5) <> "#####" Then

                'SE format is days sense 1/1/2000'
                Dim LastUserLogin As Long
                LastUserLogin = UserData.Substring(12, 5)
                mydebug.message("a", "runreport.Last login from user data=" & LastUserLogin)

                ' These four checks only set text. UsersWaitingToEnrol reads the same codes again
                ' to decide which users to list.
                If LastUserLogin = 0 Then
                    days = "Waiting for user to enrol"
                End If
                If LastUserLogin = 1 Then
                    days = "Waiting for user to enrol their mobile number"
                End If
                If LastUserLogin = 2 Then
                    days = "Waiting for user to enrol for a soft token"
                End If
                If LastUserLogin = 3 Then
                    days = "Waiting for user to enrol for a voice call phone number"
                End If
                If LastUserLogin > 3 Then
                    ' The date is written only when the last login is at least iDays days back.
                    ' With today at 9000 and iDays 30 the limit is 8971, so day 8970 shows "User
                    ' last logged in" and day 8971 keeps the default text.
                    If LastUserLogin < lNumberOfDaysSinceSE - iDays + 1 Then
                        mydebug.message("a", "runreport.listing this user")
                        days = "User last logged in " & dSeBase.AddDays(LastUserLogin).ToString("dd MMM yyyy")
                    End If
                End If
            Else
                days = "No authentication since last enabled"
            End If
            'directory values are written as plain text to the CSV output and HTML encoded for the HTML output
            Dim csvFirst As String = first
            Dim csvLastName As String = sLastName
            Dim csvMailbox As String = mailbox
            Dim csvEmail As String = sEmail
            Dim csvMobile As String = MobileNumber
            ' Names, login, address and mobile are HTML-encoded for sHTML, while the csv copies
            ' keep the raw text for sReportOutput. A surname containing "<b>" therefore appears as
            ' text in the table instead of becoming markup.
            first = System.Web.HttpUtility.HtmlEncode(first)
            sLastName = System.Web.HttpUtility.HtmlEncode(sLastName)
            mailbox = System.Web.HttpUtility.HtmlEncode(mailbox)
            sEmail = System.Web.HttpUtility.HtmlEncode(sEmail)
            MobileNumber = System.Web.HttpUtility.HtmlEncode(MobileNumber)
            ' Each case either appends one CSV line and one HTML row and raises lDisplayCount, or
            ' jumps to Next_ with no output. A type with no case writes nothing for its users.
            Select Case ReportType
                ' Lists every user whose data decoded, whatever the status.
                Case eReportType.All_Managed_Users
                    sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                         days & "," & department & "," & location & vbCrLf
                    sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                    sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                    sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                    ' The login cell opens the admin page for the user, passing the DN URL-encoded
                    ' by seURLEncode, the domain number, senonce and, on the desktop, the cookie.
                    sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                    sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                    lDisplayCount = lDisplayCount + 1
                ' No row is written here. Each user adds 1 to the domain's entry, and the rows are
                ' written after the loop.
                Case eReportType.All_Managed_Users_CSP
                    If OutputDict.ContainsKey(Domain) Then
                        OutputDict(Domain) = OutputDict(Domain) + 1
                    Else
                        OutputDict.Add(Domain, 1)
                    End If
                    lDisplayCount = lDisplayCount + 1
                Case eReportType.Disabled_Users
                    ' Status codes 0, 3 and 5 count as disabled, the same set that User_Status and
                    ' Authentication_Type label "Disabled".
                    If Left(UserData, 1) = "0" OrElse Left(UserData, 1) = "3" OrElse Left(UserData, 1) = "5" Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Enabled_Users
                    ' Enabled means status 1 or 4.
                    If Left(UserData, 1) = "1" OrElse Left(UserData, 1) = "4" Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.ICE_Users
                    ' ICE means status 2 only.
                    If Left(UserData, 1) = "2" Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                ' Lists every user with a status word. The Else covers status 2, since only codes
                ' 0 to 5 reach this point.
                Case eReportType.User_Status
                    Dim sui As String = ""
                    If Left(UserData, 1) = "0" OrElse Left(UserData, 1) = "3" OrElse Left(UserData, 1) = "5" Then
                        sui = "Disabled"
                    ElseIf Left(UserData, 1) = "1" OrElse Left(UserData, 1) = "4" Then
                        sui = "Enabled"
                    Else
                        sui = "ICE"
                    End If

                    sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & "," & sui & vbCrLf
                    sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                    sHTML = sHTML & "<td>" & first & "</td>"
                    sHTML = sHTML & "<td>" & sLastName & "</td>"
                    sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></td>"
                    sHTML = sHTML & "<td>" & sui & "</td>"
                    sHTML = sHTML & "<td>" & days & "</td></tr>"
                    lDisplayCount = lDisplayCount + 1

                Case eReportType.Full_Admin
                    ' FULL covers admin codes 1 and 3 from the second character.
                    If admin = eAdmin.FULL Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.HelpDesk_Admin
                    ' HELPDESK covers admin codes 4 and 5.
                    If admin = eAdmin.HELPDESK Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Config_Admin
                    ' CONFIG covers admin codes 6 and 7.
                    If admin = eAdmin.CONFIG Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Log_Admin
                    ' LOG covers admin codes 8 and 9.
                    If admin = eAdmin.LOG Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Admin_Type
                    If admin <> eAdmin.NONE Then
                        ' Proper case turns the enum name into display text, so HELPDESK becomes
                        ' "Helpdesk" and FULL becomes "Full".
                        Dim sat As String = StrConv(admin.ToString(), VbStrConv.ProperCase)
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                                        days & "," & department & "," & location & "," & sat & vbCrLf
                        sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                        sHTML = sHTML & "<td>" & first & "</td>"
                        sHTML = sHTML & "<td>" & sLastName & "</td>"
                        sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></td>"
                        sHTML = sHTML & "<td>" & sat & "</td>"
                        sHTML = sHTML & "<td>" & days & "</td></tr>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If

                Case eReportType.RealTime_OTP_Users
                    ' REALTIME comes from the mode letter "R".
                    If mode = eMode.REALTIME Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                              days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Preload_OTP_Users
                    ' ONETIME is also the fallback for mode codes that are not recognised, so
                    ' those users land in this report.
                    If mode = eMode.ONETIME Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Soft_Token_Users
                    ' SOFTTOKEN comes from the mode letter "S".
                    If mode = eMode.SOFTTOKEN Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Voice_Call_Users
                    ' VOICECALL comes from the mode letter "V".
                    If mode = eMode.VOICECALL Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.DayCode_Users
                    If mode = eMode.DAYCODE Then
                        ' The two characters at offset 31 go in front of the day text. For
                        ' example, "07" gives "Code Every 07 Days User last logged in ...".
                        days = "Code Every " & UserData.Substring(31, 2) & " Days " & days
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Tmp_Users
                    ' TMPPW comes from the mode letter "T".
                    If mode = eMode.TMPPW Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Static_Users
                    ' STATICPW comes from the two characters "PW".
                    If mode = eMode.STATICPW Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Authentication_Type
                    Dim sat As String = ""
                    Dim bSendMethod As Boolean = False
                    Dim sSendMethod As String = "N/A"
                    ' Only realtime and preload users get a send method. All others show "N/A".
                    Select Case mode
                        Case eMode.REALTIME
                            sat = "Realtime"
                            bSendMethod = True
                        Case eMode.ONETIME
                            sat = "Preload"
                            bSendMethod = True
                        Case eMode.SOFTTOKEN
                            sat = "Soft Token"
                        Case eMode.VOICECALL
                            sat = "Voice Call"
                        Case eMode.DAYCODE
                            sat = "Day Code"
                        Case eMode.TMPPW
                            sat = "Temp Code"
                        Case eMode.STATICPW
                            sat = "Static Code"
                        Case eMode.YUBIKEY
                            sat = "Yubikey Only"
                    End Select
                    If bSendMethod = True Then
                        ' At most one of the three flags is true, so the order of these tests does
                        ' not change the result. If none is set, the method stays "N/A".
                        If eMailPresent = True Then
                            sSendMethod = "Email"
                        ElseIf PubMobileNumberPresent = True Then
                            sSendMethod = "Public Mobile"
                        ElseIf PrivMobileNumberPresent = True Then
                            sSendMethod = "Private Mobile"
                        End If
                    End If

                    Dim sui As String = ""
                    ' Uses the same status mapping as User_Status, so the text matches the Status
                    ' chart labels.
                    If Left(UserData, 1) = "0" OrElse Left(UserData, 1) = "3" OrElse Left(UserData, 1) = "5" Then
                        sui = "Disabled"
                    ElseIf Left(UserData, 1) = "1" OrElse Left(UserData, 1) = "4" Then
                        sui = "Enabled"
                    Else
                        sui = "ICE"
                    End If

                    sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                         days & "," & department & "," & location & "," & sat & "," & sSendMethod & vbCrLf
                    sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                    sHTML = sHTML & "<td>" & first & "</td>"
                    sHTML = sHTML & "<td>" & sLastName & "</td>"
                    ' This report links with a plain href and target _blank rather than a
                    ' window.open handler.
                    sHTML = sHTML & "<td><a href=" & Chr(34) & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">" & mailbox & "</a></td>"
                    sHTML = sHTML & "<td>" & sui & "</td>"
                    sHTML = sHTML & "<td>" & sat & "</td>"
                    sHTML = sHTML & "<td>" & sSendMethod & "</td>"
                    sHTML = sHTML & "<td>" & days & "</td></tr>"
                    lDisplayCount = lDisplayCount + 1


                    Dim ChartValuesIndex As Integer = 0
                    Dim AuthChart As New ChartValues
                    ' Finds the chart registered by the header pass through its sName. Exit For
                    ' stops at the first match.
                    For Each mychart As ChartValues In Charts
                        Select Case mychart.sName
                            Case "AuthType"
                                AuthChart = mychart
                                Exit For
                        End Select
                    Next

                    ' IndexOf gives the label's position, so a DAYCODE user adds 1 to xValues(4),
                    ' "Day Code".
                    ChartValuesIndex = AuthChart.Labels.IndexOf(sat)
                    AuthChart.xValues(ChartValuesIndex) += 1

                    Dim StatusChart As New ChartValues
                    For Each mychart As ChartValues In Charts
                        Select Case mychart.sName
                            Case "Status"
                                StatusChart = mychart
                                Exit For
                        End Select
                    Next

                    ' Status chart positions are Enabled 0, Disabled 1 and ICE 2.
                    ChartValuesIndex = StatusChart.Labels.IndexOf(sui)
                    StatusChart.xValues(ChartValuesIndex) += 1
                Case eReportType.UsersNotAuthInLastXXDays
                    'SE format is days sense 1/1/2000'
                    If UserData.Substring(12, 5) <> "#####" Then
                        ' Users with a recorded login are listed on the same threshold as the days
                        ' text above. Enrolment codes 0 to 3 are below 4 and are never listed
                        ' here.
                        Dim LastUserLogin As Long
                        LastUserLogin = UserData.Substring(12, 5)
                        mydebug.message("a", "runreport.Last login from user data=" & LastUserLogin)
                        If LastUserLogin > 3 Then
                            'show users before a certain day that have either just logged in or never logged in
                            If LastUserLogin < lNumberOfDaysSinceSE - iDays + 1 Then
                                mydebug.message("a", "runreport.listing this user")
                                days = "User last logged in " & dSeBase.AddDays(LastUserLogin).ToString("dd MMMM yyyy")
                                DataCollected = True
                            End If
                        End If
                    Else
                        'user has not authenticated get last date record was enabled
                        seldap.getonepropertymulti(UserDN, seldap.sLdapAttribute2, 10, True)
                        ' Users who never logged in are judged by their enable day instead: the
                        ' five characters starting at the 6th position of the extra attribute
                        ' value.
                        Dim temp As String = seldap.LDAPValue

                        temp = Mid(seldap.LDAPValue, 6)
                        Dim sEnableDate As String = Left(temp, 5)
                        Dim lEnabledDate As Long = sEnableDate
                        mydebug.message("a", "runreport.Existing enable date (SE format)=" & lEnabledDate)
                        Dim dlog As New DateTime(2000, 1, 1)
                        ' The user is listed once the enable day plus iDays plus one has passed.
                        ' Enabled on day 9000 with iDays 30, the user appears once the current
                        ' time passes the start of day 9031.
                        If (dlog.AddDays(lEnabledDate + iDays + 1) < Now) Then
                            'show users before a certain day that have either just logged in or never logged in
                            mydebug.message("a", "runreport.listing this user")
                            days = "Never logged in Enabled " & dlog.AddDays(lEnabledDate).ToString("dd MMMM yyyy")
                            DataCollected = True
                        End If
                    End If
                    ' Only the two branches above set DataCollected. When it is false, the user is
                    ' skipped.
                    If DataCollected = True Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & days & "," & department & "," & location & vbCrLf
                        ' Desktop and web rows carry the same cells and differ only in markup.
                        If bCalledByThickClient = True Then
                            sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        Else
                            sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                            sHTML = sHTML & "<td>" & first & "</td>"
                            sHTML = sHTML & "<td>" & sLastName & "</td>"
                            sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & ">" & mailbox & "</a></td>"
                            sHTML = sHTML & "<td>" & days & "</td></tr>"

                        End If
                        lDisplayCount = lDisplayCount + 1
                        ' Only this report fills sFoundUsers, with one line per listed user giving
                        ' the domain number and DN.
                        sFoundUsers = sFoundUsers & seldap.sDomainNumber & " " & UserDN & vbCrLf
                    Else
                        GoTo Next_
                    End If

                Case eReportType.UsersAuthInLastXXDays
                    If UserData.Substring(12, 5) <> "#####" Then
                        Dim LastUserLogin As Long
                        LastUserLogin = UserData.Substring(12, 5)
                        mydebug.message("a", "runreport.Last login from user data=" & LastUserLogin)
                        ' The user is listed when the last login falls within the last iDays days.
                        ' With today at 9000 and iDays 30, days 8971 to 9000 qualify and 8970 does
                        ' not. Enrolment codes 0 to 3 pass only when today's day number minus
                        ' iDays is below 3.
                        If LastUserLogin > lNumberOfDaysSinceSE - iDays Then
                            mydebug.message("a", "runreport.listing this user")
                            days = "User last logged in " & dSeBase.AddDays(LastUserLogin).ToString("dd MMMM yyyy")
                            DataCollected = True
                        End If
                    Else
                        DataCollected = False
                    End If

                    If DataCollected = True Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & days & "," & department & "," & location & vbCrLf
                        If bCalledByThickClient = True Then
                            sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        Else
                            sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                            sHTML = sHTML & "<td>" & first & "</td>"
                            sHTML = sHTML & "<td>" & sLastName & "</td>"
                            sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & ">" & mailbox & "</a></td>"
                            sHTML = sHTML & "<td>" & days & "</td></tr>"
                        End If
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If

                Case eReportType.UsersSendingViaEmail
                    ' CSV rows for the send-method reports have no days column.
                    If eMailPresent = True Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                              department & "," & location & vbCrLf
                        ' The short output gets one "login,address" line per listed user.
                        sReportOutputShort = sReportOutputShort & csvMailbox & "," & csvEmail & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sEmail & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.UsersSendingViaPublicMobile
                    If PubMobileNumberPresent = True Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvMobile & "," & csvEmail & "," & UserDisplayName & "," & _
                              department & "," & location & vbCrLf
                        ' The short output gets one "login,mobile" line per listed user.
                        sReportOutputShort = sReportOutputShort & csvMailbox & "," & csvMobile & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & MobileNumber & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.UsersSendingViaPrivateMobile
                    If PrivMobileNumberPresent = True Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvMobile & "," & csvEmail & "," & UserDisplayName & "," & _
                              department & "," & location & vbCrLf
                        sReportOutputShort = sReportOutputShort & csvMailbox & "," & csvMobile & vbCrLf
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & MobileNumber & "</FONT></TD></TR>"
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Send_Method
                    ' Lists every user. sms stays empty when the send-method character matched
                    ' none of the codes.
                    Dim sms As String = ""

                    If eMailPresent = True Then
                        sms = "Email"
                    ElseIf PubMobileNumberPresent = True Then
                        sms = "Public Mobile"
                    ElseIf PrivMobileNumberPresent = True Then
                        sms = "Private Mobile"
                    End If
                    sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                          days & "," & department & "," & location & "," & sms & vbCrLf
                    ' csvMobile is always empty here, since mobile numbers are fetched only for
                    ' the two mobile reports.
                    sReportOutputShort = sReportOutputShort & csvMailbox & "," & csvMobile & vbCrLf
                    sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                    sHTML = sHTML & "<td>" & first & "</td>"
                    sHTML = sHTML & "<td>" & sLastName & "</td>"
                    sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></td>"
                    sHTML = sHTML & "<td>" & sms & "</td>"
                    sHTML = sHTML & "<td>" & days & "</td></tr>"
                    lDisplayCount = lDisplayCount + 1


                Case eReportType.UsersWaitingToEnrol
                    ' Cleared so that only the four enrolment codes fill the text. A user with a
                    ' login day or "#####" is not listed.
                    days = ""
                    If UserData.Substring(12, 5) <> "#####" Then
                        Dim LastUserLogin As Long
                        LastUserLogin = UserData.Substring(12, 5)
                        mydebug.message("a", "runreport.Last login from user data=" & LastUserLogin)
                        ' Codes 0 to 3 name which enrolment is missing, and that text goes in the
                        ' seventh column.
                        If LastUserLogin = 0 Then
                            days = "Waiting for user to enrol"
                            DataCollected = True
                        End If
                        If LastUserLogin = 1 Then
                            days = "Waiting for user to enrol their mobile number"
                            DataCollected = True
                        End If
                        If LastUserLogin = 2 Then
                            days = "Waiting for user to enrol for a soft token"
                            DataCollected = True
                        End If
                        If LastUserLogin = 3 Then
                            days = "Waiting for user to enrol for a voice call phone number"
                            DataCollected = True
                        End If
                    End If
                    If DataCollected = True Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & days & "," & department & "," & _
                                                                                                location & vbCrLf
                        If bCalledByThickClient = True Then
                            sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        Else
                            sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                            sHTML = sHTML & "<td>" & first & "</td>"
                            sHTML = sHTML & "<td>" & sLastName & "</td>"
                            sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & ">" & mailbox & "</a></td>"
                            sHTML = sHTML & "<td>" & days & "</td></tr>"
                        End If
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.UsersNotEnrolSecretQuestion
                    ' Listed when the extra attribute value read earlier in the loop was empty.
                    If secquestionset = False Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & days & "," & department & "," & location & vbCrLf
                        If bCalledByThickClient = True Then
                            sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        Else
                            sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                            sHTML = sHTML & "<td>" & first & "</td>"
                            sHTML = sHTML & "<td>" & sLastName & "</td>"
                            sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & ">" & mailbox & "</a></td>"
                            sHTML = sHTML & "<td>" & days & "</td></tr>"
                        End If
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
                Case eReportType.Custom
                    ' Every result of the custom filter that decodes is listed, with the days text
                    ' in the seventh column.
                    sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & days & "," & department & "," & location & vbCrLf
                    If bCalledByThickClient = True Then
                        sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                        sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                    Else
                        sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                        sHTML = sHTML & "<td>" & first & "</td>"
                        sHTML = sHTML & "<td>" & sLastName & "</td>"
                        sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & ">" & mailbox & "</a></td>"
                        sHTML = sHTML & "<td>" & days & "</td></tr>"
                    End If
                    lDisplayCount = lDisplayCount + 1
                Case eReportType.SecurAccessSecurPassword
                    ' SecurPassword stays empty unless this report read a long enough value, so
                    ' other users never match.
                    If SecurPassword = "A" Or SecurPassword = "B" Then
                        sReportOutput = sReportOutput & Domain & "," & csvFirst & "," & csvLastName & "," & csvMailbox & "," & csvEmail & "," & UserDisplayName & "," & _
                             days & "," & department & "," & location & vbCrLf
                        If bCalledByThickClient = True Then
                            sHTML = sHTML & "<TR><TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & Domain & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & first & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & sLastName & "</FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & " style=" & Chr(34) & "text-decoration: underline;color: blue;cursor: hand;" & Chr(34) & " onClick=" & Chr(34) & "this.style.color='#800000';" & Chr(34) & ">" & "<a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes')" & Chr(34) & " width=" & Chr(34) & "135" & Chr(34) & ">" & mailbox & "</a></FONT></TD>"
                            sHTML = sHTML & "<TD><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "2" & Chr(34) & ">" & days & "</FONT></TD></TR>"
                        Else
                            sHTML = sHTML & "<tr><td>" & Domain & "</td>"
                            sHTML = sHTML & "<td>" & first & "</td>"
                            sHTML = sHTML & "<td>" & sLastName & "</td>"
                            sHTML = sHTML & "<td><a onClick=" & Chr(34) & "window.open('" & env.sURLAdmin & "?ACTION=USER&DN=" & seURLEncode(UserDN) & "&DOMAIN=" & seldap.sDomainNumber & "&senonce=" & sCookieNonce & "&" & sCookie & "','help','width=1000,height=680,resizable=yes,menubar=yes,toolbar=yes,scrollbars=1,status=yes,location=yes');" & Chr(34) & ">" & mailbox & "</a></td>"
                            sHTML = sHTML & "<td>" & days & "</td></tr>"
                        End If
                        lDisplayCount = lDisplayCount + 1
                    Else
                        GoTo Next_
                    End If
            End Select
' Every path through the loop body ends here, whether the user was listed or skipped.
Next_:
            i = i + 1
            ' InnerCount is checked before it is raised, so the first update comes on result 101
            ' and then every 100 results (201, 301, ...). OuterCount then equals the result
            ' number, as in "Processing 101 of N".
            If InnerCount = 100 Then
                ri.setProgress(i)
                ' The HTML goes to the interfacer only while fewer than 102 rows exist. After that
                ' the interfacer keeps the earlier snapshot until the final setHTML. In an
                ' all-domain run the count spans domains, so later domains reach the cutoff
                ' sooner.
                If lDisplayCount < 102 Then
                    ri.setHTML(sHTML)
                End If
                Application.DoEvents()
                ' The status shows the result number against the total result count, and both
                ' include skipped results.
                ri.setStatus("Processing " & OuterCount & " of " & oResults.Count)
                InnerCount = 0
            End If
            InnerCount = InnerCount + 1
            ' Called for every result, so a stop request and window repaints are handled while the
            ' loop runs.
            Application.DoEvents()
            OuterCount = OuterCount + 1
        Next oResult
        Dim kvp As KeyValuePair(Of String, Integer)
        ' CSP rows are written here, one per key. Within one call that is the single domain with
        ' its count.
        If ReportType = eReportType.All_Managed_Users_CSP Then
            For Each kvp In OutputDict
                sReportOutput = sReportOutput + kvp.Key + "," + CStr(kvp.Value) + vbCrLf
            Next
        End If
        ' Single-domain runs close the table here. All-domain runs leave it open so
        ' RunReportAllDomains can close it once.
        If bAllDomains = False Then
            sHTML = sHTML & "</tbody></table><h3>Found " & lDisplayCount & "</h3>"
        End If

        ' Progress returns to 0 when the domain finishes.
        ri.setProgress(0)
        mydebug.message("a", "report.runreport.bDownload=" & bDownloadReport)
        ' The full HTML for this domain goes to the interfacer, including rows held back by the
        ' live cutoff.
        ri.setHTML(sHTML)
        ' Status at the end of a successful domain. It replaces any earlier status, including an
        ' ERR left by a previous domain.
        ri.setStatus("Report Complete for Domain " & Domain)
        ' The search objects are disposed on every exit path, including the earlier returns.
        DisposeSearch(oResults, oSearcher, oADSI)
        Exit Sub
' Any error in the method is logged and skipped with Resume Next, so a failing statement for one
' user does not end the report.
Err_:
        If Err.Number <> 0 Then
            mydebug.message("a", "report.runreport.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Reports on domain 1 and then on each domain number listed in env.sLdapMultiDomain, skipping
    ''' repeats, all into the same output. For example, "2=a.local,3=b.local,2=c.local" runs domains
    ''' 1, 2 and 3. bAllDomains is set first, so later domains append without headers and the count
    ''' accumulates. The table is closed once at the end.
    ''' </summary>
    Sub RunReportAllDomains(ByRef ri As report_interfacer)
        On Error GoTo Err_
        mydebug.message("a", "report.RunReportAllDomains begin")
        Dim sList() As String
        Dim s1, s2 As String
        ' Set before the first runreport, so domain 1 already leaves the table open and does not
        ' reset the count afterwards.
        bAllDomains = True
        ' Domain 1 is loaded and reported first, and its header serves the whole output.
        seldap.remoteldap(1)
        runreport(ri)
        Dim sDomList As String = ""

        ' Without other domains only domain 1 is reported, and the output is still closed below.
        If String.IsNullOrWhiteSpace(env.sLdapMultiDomain) = False Then
            sList = Split(env.sLdapMultiDomain, ",")
            For Each s1 In sList
                ' After a stop request the remaining entries are passed over, but the pause below
                ' still runs for each one.
                If bStop = False Then
                    If s1 <> "" Then
                        ' The domain number is the text before '=' in the entry.
                        Dim sDom As String = Left(s1, InStr(s1, "=") - 1)
                        Dim indoms() As String
                        Dim sReportedDom As String
                        Dim bAlreadyReported As Boolean = False
                        ' sDomList holds the numbers already reported in this call. It never holds
                        ' "1", so an entry numbered 1 reports domain 1 a second time.
                        indoms = Split(sDomList, ",")
                        For Each sReportedDom In indoms
                            ' This is an exact text comparison, so "02" and "2" count as different
                            ' domains.
                            If sReportedDom = sDom Then
                                bAlreadyReported = True
                                Exit For
                            End If
                        Next

                        If bAlreadyReported = False Then
                            seldap.remoteldap(sDom)
                            runreport(ri)
                            sDomList = sDomList & sDom & ","
                        End If
                    End If
                End If
                ' A one-second pause follows every entry, including empty entries, repeats and
                ' entries passed over after a stop.
                System.Threading.Thread.Sleep(1000)
            Next
        End If
        If ReportType = eReportType.All_Managed_Users_CSP Then
            ' The total is lDisplayCount across all domains. For example, 40 users in domain 1 and
            ' 25 in domain 2 give a row for each domain followed by "Total,65".
            sReportOutput = sReportOutput & "Total," & lDisplayCount & vbCrLf
        End If
        ' Closes the table opened by the header and adds a desktop-style Found line, for either
        ' kind of caller.
        sHTML = sHTML & "</TABLE><FONT face=" & Chr(34) & "Tahoma" & Chr(34) & " size=" & Chr(34) & "3" & Chr(34) & "><STRONG>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Found " & lDisplayCount & "</STRONG>"
        mydebug.message("a", "report.RunReportAllDomains end")
        Exit Sub
Err_:
        If Err.Number <> 0 Then
            mydebug.message("a", "report.RunReportAllDomains.---------- WARNING ERROR " & Err.Description & " " & Err.Number)
            Resume Next
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Each object is disposed only if it exists. oResults is Nothing when FindAll failed.
    ''' </summary>
    Private Sub DisposeSearch(ByVal oResults As System.DirectoryServices.SearchResultCollection, ByVal oSearcher As System.DirectoryServices.DirectorySearcher, ByVal oADSI As System.DirectoryServices.DirectoryEntry)
        If oResults IsNot Nothing Then oResults.Dispose()
        If oSearcher IsNot Nothing Then oSearcher.Dispose()
        If oADSI IsNot Nothing Then oADSI.Dispose()
    End Sub

    ''' <summary>
    ''' Builds a cookie whose value is "id:HHmm00:DDMMYYYY:ADMIN:hash", where the hash comes from
    ''' oCrypt.HashSha1 over the data followed by env.sKey. At 09:05 the time part is "090500", and
    ''' on 3 April the date part starts "0304" followed by the four-digit year. The seconds are
    ''' always "00".
    ''' </summary>
    Private Function create_cookie(ByVal sMailBoxID As String) As String
        On Error GoTo Err_
        Dim SCookie As String = ""
        Dim SData As String
        Dim sHash As String
        Dim sTime As String
        Dim sDate As String
        Dim dToday As DateTime = DateTime.Now
        sTime = dToday.Hour

        ' The string is compared numerically, and one-digit values get a leading zero so each part
        ' has a fixed width.
        If sTime < 10 Then sTime = "0" & sTime
        Dim sMinutes As String = dToday.Minute
        If sMinutes < 10 Then sMinutes = "0" & sMinutes

        sTime = sTime & sMinutes & "00"
        mydebug.message("a", "create_cookie2.Time=" & sTime)

        Dim sMonth As String = dToday.Month
        If sMonth < 10 Then sMonth = "0" & sMonth
        Dim sDay As String = dToday.Day
        If sDay < 10 Then sDay = "0" & sDay
        sDate = sDay & sMonth & dToday.Year
        mydebug.message("a", "create_cookie2.Date=" & sDate)

        SData = sMailBoxID & ":" & sTime & ":" & sDate & ":" & "ADMIN"
        mydebug.message("a", "create_cookie2.Cookie Data =" & SData)

        ' The key from env is appended before hashing, so the hash depends on that key as well as
        ' on the data.
        sHash = oCrypt.HashSha1(SData & env.sKey)

        ' The result is a name=value pair that runreport appends to each user link.
        SCookie = "LorviLinAdmin=" & SData & ":" & sHash
        mydebug.message("a", "create_cookie2.SCookie created")
        create_cookie = SCookie
        Exit Function
Err_:
        ' Errors are logged, and execution continues with the next statement.
        If Err.Number <> 0 Then
            mydebug.message("a", "create_cookie2.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' URL-encodes text with the encoding named by env.sStringEncoding. runreport uses it for the
    ''' DN in user links, so commas, spaces and '=' reach the query string intact.
    ''' </summary>
    Public Function seURLEncode(ByRef StringToEncode As String) As String
        On Error GoTo Err_
        Dim Encoding As System.Text.Encoding = System.Text.Encoding.GetEncoding(env.sStringEncoding)
        seURLEncode = System.Web.HttpUtility.UrlEncode(StringToEncode, Encoding)

' There is no Exit Function before this label, so the normal path runs into it as well. It leaves
' through the Err.Number check with the encoded value already set.
Err_:
        If Err.Number <> 0 Then
            mydebug.message("a", "seURLEncode.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function

End Class
