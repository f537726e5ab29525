' Runs reports in a separate worker process and passes their progress and results back through one
' text file per session. parse_options validates the query and stores its values in fields. start
' makes a random session id, launches admin.exe with "reportworker", the query and that id, and
' writes the first progress line. workerthread runs the report, fills in the charts and writes the
' result to the session file, and admin_report_interface writes progress bars while the report
' runs. Reads and writes of the session file are serialized by an exclusive lock file.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading

Partial Module Main

    Partial Private Class RadiusSettings
        Private _bGroupToAuthenticateNested As Boolean
        Private _bTrustGroupNest As Boolean
        Private _sNASName As String
        Private _sPassbackPrefix As String
        Private _sPassbackSep As String
        Private _sPassbackFilter As String
        Private _bAlreadyLoaded As Boolean

        ''' <summary>
        ''' These are plain pass-through properties with no validation, so strings start as Nothing
        ''' and booleans as False.
        ''' </summary>
        Public Property bGroupToAuthenticateNested As Boolean
            Get
                Return _bGroupToAuthenticateNested
            End Get
            Set(value As Boolean)
                _bGroupToAuthenticateNested = value
            End Set
        End Property
        Public Property bTrustGroupNest As Boolean
            Get
                Return _bTrustGroupNest
            End Get
            Set(value As Boolean)
                _bTrustGroupNest = value
            End Set
        End Property
        Public Property sNASName As String
            Get
                Return _sNASName
            End Get
            Set(value As String)
                _sNASName = value
            End Set
        End Property
        Public Property sPassbackPrefix As String
            Get
                Return _sPassbackPrefix
            End Get
            Set(value As String)
                _sPassbackPrefix = value
            End Set
        End Property
        Public Property sPassbackSep As String
            Get
                Return _sPassbackSep
            End Get
            Set(value As String)
                _sPassbackSep = value
            End Set
        End Property
        Public Property sPassbackFilter As String
            Get
                Return _sPassbackFilter
            End Get
            Set(value As String)
                _sPassbackFilter = value
            End Set
        End Property
        Public Property bAlreadyLoaded As Boolean
            Get
                Return _bAlreadyLoaded
            End Get
            Set(value As Boolean)
                _bAlreadyLoaded = value
            End Set
        End Property
    End Class

    <Serializable()> _
    Private Class LoginStats
        Property TotalSuccessful As Integer = 0
        Property TotalFailed As Integer = 0
        Property ByDay As New List(Of DayWithStats)
        ''' <summary>
        ''' Builds an array literal of quoted "day/month" labels in ByDay order, with the month
        ''' padded to two digits and the day unpadded: 5 March gives "5/03". An empty ByDay gives
        ''' "[]", and a comma goes before every item after the first.
        ''' </summary>
        ReadOnly Property DayString As String
            Get
                Dim s As String = "["
                For Each bd As DayWithStats In ByDay
                    If s <> "[" Then s &= ","
                    s &= """" & bd.Date.Day & "/" & bd.Date.Month.ToString("D2") & """"
                Next

                s &= "]"

                Return s
            End Get
        End Property
        ''' <summary>
        ''' Uses the same order as DayString, so position i in both arrays refers to the same day;
        ''' the numbers are unquoted, as in [3,0,7].
        ''' </summary>
        ReadOnly Property SuccessfulByDay As String
            Get
                Dim s As String = "["
                For Each bd As DayWithStats In ByDay
                    If s <> "[" Then s &= ","
                    s &= bd.Successful
                Next

                s &= "]"

                Return s
            End Get
        End Property
        ReadOnly Property FailedByDay As String
            Get
                Dim s As String = "["
                For Each bd As DayWithStats In ByDay
                    If s <> "[" Then s &= ","
                    s &= bd.Failed
                Next

                s &= "]"

                Return s
            End Get
        End Property

        'Login method stats
        Property OneTimeLogins As Integer = 0
        Property StaticLogins As Integer = 0
        Property DayLogins As Integer = 0
        Property TempLogins As Integer = 0
        Property SoftTokenLogins As Integer = 0
        Property VoiceLogins As Integer = 0
        Property YubikeyLogins As Integer = 0

    End Class

    <Serializable()> _
    Private Class DayWithStats
        ''' <summary>
        ''' A Nothing default on a DateTime gives DateTime.MinValue, not a null.
        ''' </summary>
        Property [Date] As DateTime = Nothing
        Property Successful As Integer = 0
        Property Failed As Integer = 0

    End Class
    Private Class GroupCount
        Property Count As Integer = 0
        Property UnmanagedCount As Integer = 0
    End Class

    Public Class TestPrioritiesReturn
        Property Status As String
        Property Message As String
        Property Tried As List(Of String)
        Property NotTried As List(Of String)
    End Class

    Public Class DomainOptions
        Public Property Disabled As Boolean
        Public ReadOnly Property DisabledString As String
            Get
                If Disabled Then Return "disabled"
                Return ""
            End Get
        End Property
        Public Property DisabledReplacement As String = ""
        Public Property Options As New List(Of String)

    End Class
End Module

Public Class reportajax
    Public sReportName As String = Nothing
    Public sDomainName As String = Nothing
    Public sSessionID As String = Nothing
    Public sLdapBase As String = ""
    Public sCustomFilter As String = ""
    ''' <summary>
    ''' Stays Unknown until parse_options parses a report name.
    ''' </summary>
    Dim reporttype As report.eReportType = report.eReportType.Unknown
    ''' <summary>
    ''' Holds the raw query joined with "&amp;", which start forwards unchanged to the worker
    ''' process.
    ''' </summary>
    Dim qs As String = ""
    Public iDays As Integer = 0
    Public bDownloadReport As Boolean
    Public charts As List(Of report.ChartValues)
    Private envm As EnvironmentConfig = New EnvironmentConfig
    Private secommon As secommon = New secommon(envm)
    Private sCookieNonce As String = ""
    ''' <summary>
    ''' Holds the open lock file between LockSessionFile and UnlockSessionFile; a value other than
    ''' Nothing means this instance holds the lock.
    ''' </summary>
    Private lockStream As FileStream = Nothing

    Public Function GetFilename() As String
        ' With session id 1234567 this gives ...\LOCALADMINTMP\session1234567.txt; a Nothing id
        ' gives "session.txt".
        Return AppEnvironment.sDirData & "\LOCALADMINTMP\session" & sSessionID & ".txt"
    End Function
    Public Function GetLockFilename() As String
        Return GetFilename() & ".lock"
    End Function
    ''' <summary>
    ''' CreateNew throws an IOException while another holder's lock file exists, so the loop sleeps
    ''' 50 ms and retries with no timeout. DirectoryNotFoundException is filtered out so a missing
    ''' folder throws instead of looping for ever. DeleteOnClose removes the lock file when the
    ''' stream is disposed.
    ''' </summary>
    Public Sub LockSessionFile()
        While True
            Try
                lockStream = New FileStream(GetLockFilename, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1, FileOptions.DeleteOnClose)
                Exit While
            Catch ex As IOException When Not TypeOf ex Is DirectoryNotFoundException
                Thread.Sleep(50)
            End Try
        End While
    End Sub
    ''' <summary>
    ''' Does nothing when no lock is held, and any error while releasing is swallowed.
    ''' </summary>
    Public Sub UnlockSessionFile()
        Try
            If lockStream IsNot Nothing Then lockStream.Dispose()
            lockStream = Nothing
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Every failure, including one while taking the lock, becomes text with the same "ERR " prefix
    ''' the worker uses, so callers parse one format.
    ''' </summary>
    Public Function ReadSessionFile() As String
        Dim sResult As String = ""
        Try
            LockSessionFile()
            sResult = File.ReadAllText(GetFilename)
        Catch ex As Exception
            sResult = "ERR Session read error: " & ex.Message
        End Try
        UnlockSessionFile()

        Return sResult
    End Function
    ''' <summary>
    ''' Replaces the whole file, so each progress write overwrites the previous one; returns False
    ''' on any failure.
    ''' </summary>
    Public Function WriteSessionFile(contents As String) As Boolean
        Dim bResult As Boolean = False
        Try
            LockSessionFile()
            File.WriteAllText(GetFilename, contents)
            bResult = True
        Catch ex As Exception

        End Try
        UnlockSessionFile()
        Return bResult
    End Function
    Public Sub CleanOldSessionFiles()
        Dim files() As String
        files = Directory.GetFiles(".", "^session*.txt")
    End Sub
    Public Sub DeleteSessionFile()
        Try
            File.Delete(GetFilename)
        Catch ex As Exception

        End Try
    End Sub

    Public Function parse_options(ByRef query() As String) As String
        qs = Join(query, "&")
        Dim bDefiniteProgressReportRequest As Boolean = False

        Dim sDays As String = ""
        Dim sDays2 As String = ""
        For Each q In query
            ' Only a(1) is used, so text after a second "=" is dropped: "customfilter=a=b" keeps
            ' "a".
            Dim a() As String = q.Split("="c)
            ' A key without "=" gets an empty value instead of causing an index error.
            If a.Length < 2 Then a = {a(0), ""}
            ' Keys are matched case-insensitively and values are kept as given; for a repeated key
            ' the last one wins.
            Select Case a(0).ToLower
                Case "action"
                    If a(1).ToLower = "reportprogress" Then bDefiniteProgressReportRequest = True
                Case "domain"
                    sDomainName = a(1)
                Case "senonce"
                    sCookieNonce = a(1)
                Case "sessionid"
                    sSessionID = a(1)
                    ' A session id may contain only digits and spaces because it becomes part of a
                    ' file path. On a mismatch the function returns at once, so the parameters
                    ' after it are never read.
                    If Not Text.RegularExpressions.Regex.IsMatch(sSessionID, "^[0-9 ]+$") Then
                        sSessionID = ""
                        Return "ERR Invalid session id"
                    End If

                Case "report"
                    sReportName = a(1)
                Case "ldapbase"
                    sLdapBase = secommon.seURLDecode(a(1))
                Case "notauthdays"
                    sDays2 = a(1)
                Case "authdays"
                    sDays = a(1)
                Case "customfilter"
                    sCustomFilter = secommon.seURLDecode(a(1))
                Case "download.x"
                    bDownloadReport = True
            End Select
        Next

        ' A progress request needs only the session id, so the domain and report checks are
        ' skipped.
        If Not bDefiniteProgressReportRequest Then
            If sDomainName Is Nothing Then Return "ERR No domain"
            If sReportName Is Nothing Then Return "ERR No report name"
            ' Enum.TryParse also accepts numeric text, and its name matching is case-sensitive.
            If Not [Enum].TryParse(sReportName, reporttype) Then Return "ERR Invalid report name"
            ' Both day parameters write into iDays, but each is required only for its own report
            ' type.
            If reporttype = report.eReportType.UsersNotAuthInLastXXDays Then
                If sDays2.Length = 0 OrElse Not Integer.TryParse(sDays2, iDays) Then
                    Return "ERR invalid days: " & sDays2
                End If

            End If
            If reporttype = report.eReportType.UsersAuthInLastXXDays Then
                If sDays.Length = 0 OrElse Not Integer.TryParse(sDays, iDays) Then
                    Return "ERR invalid days: " & sDays
                End If

            End If

        End If


        Return "OK"
    End Function

    Public Function start() As Boolean
        Dim bytes(3) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(bytes)
        End Using
        ' Four random bytes taken as a UInt32 modulo 8999999 give 0 to 8999998, so the id is
        ' 1000000 to 9999998. That is always seven digits and passes parse_options' check; for
        ' example 9000000 gives 1000001.
        sSessionID = (1000000 + CInt(BitConverter.ToUInt32(bytes, 0) Mod 8999999UI)).ToString

        Using p As New Process
        p.StartInfo.FileName = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "admin.exe")
        ' If the query already held a sessionid, both values reach the worker, and parse_options
        ' keeps the last one, which is the generated id.
        p.StartInfo.Arguments = "reportworker " & QuoteArgument(qs & "&sessionid=" & sSessionID)
        p.StartInfo.UseShellExecute = False
        ' The first progress line is written only after the process starts; if starting fails, the
        ' session file gets the error and start returns False.
        Try
            p.Start()
            WriteSessionFile("PROGRESS " & GenerateProgessBar(0, 0))
        Catch ex As Exception
            WriteSessionFile("ERR " & ex.Message)
            Return False
        End Try
        End Using

        Return True
    End Function
    ''' <summary>
    ''' Quotes one argument by the usual Windows command-line rules. Backslashes before a quote are
    ''' doubled plus one, backslashes before the closing quote are doubled, and all others stay
    ''' literal. For example, a\"b becomes "a\\\"b" and c:\dir\ becomes "c:\dir\\".
    ''' </summary>
    Private Shared Function QuoteArgument(arg As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        Dim backslashes As Integer = 0
        For Each c As Char In arg
            If c = "\"c Then
                backslashes += 1
            ElseIf c = """"c Then
                sb.Append("\"c, backslashes * 2 + 1)
                sb.Append(c)
                backslashes = 0
            Else
                sb.Append("\"c, backslashes)
                sb.Append(c)
                backslashes = 0
            End If
        Next
        sb.Append("\"c, backslashes * 2)
        sb.Append(""""c)
        Return sb.ToString()
    End Function
    Public Function GenerateProgessBar(current As Integer, total As Integer) As String
        Dim dCurrent As Double = current
        Dim dTotal As Double = total
        Dim dWidth As Double = 25
        ' A total of 0 is treated as 25, which avoids dividing by zero, so 0/0 draws an empty bar;
        ' current is also capped at total.
        If dTotal = 0 Then dTotal = dWidth

        If dCurrent > dTotal Then dCurrent = dTotal
        ' Convert.ToInt32 rounds this position to the nearest even number on ties, and cells below
        ' it are filled; 10 of 40 gives 6.25, so 6 of 25 cells.
        Dim dCurrentBarPos As Double = (dCurrent / dTotal) * dWidth
        Dim s As String = ""

        ' The text shows the raw, uncapped current and total values, for example "10/40".
        s = "<img src=""/secadmin?action=getresource&filepath=resources/img/loading.gif"" height=""30"" style=""margin-right: 20px;""/>Running report. Users completed - " & current.ToString & "/" & total.ToString & ": "

        s &= "<table style=""border:1px solid #3471AD; border-collapse:collapse;margin:10px 0;"" ><tr>"
        For x As Integer = 0 To dWidth - 1
            s &= "<td width=""10"" bgcolor="""
            If x > Convert.ToInt32(dCurrentBarPos) - 1 Then
                s &= "transparent"
            Else
                s &= "#3471AD"
            End If
            s &= """ >&nbsp;</td>"
        Next
        s &= "</tr></table><br>"
        Return s
    End Function

    Public Function workerthread() As String
        Dim r As New report
        Dim ainterface As New admin_report_interface
        r.sCookieNonce = sCookieNonce
        r.ReportType = reporttype
        r.sLdapBase = sLdapBase
        r.sCustomFilter = sCustomFilter

        r.iDays = iDays
        r.bDownloadReport = bDownloadReport

        ' The path is relative, so the text colour depends on the process's current directory.
        If IO.File.Exists("images\white") Then
            r.sTextColor = "#333333"
        Else
            r.sTextColor = "#cccccc"
        End If
        ' The back-reference lets progress callbacks write to this session's file.
        ainterface.ra = Me
        ' admin_report_interface inherits report_interfacer, so this cast never yields Nothing.
        Dim interfacer As report_interfacer = TryCast(ainterface, report_interfacer)

        ' Three spellings are checked because parse_options does not URL-decode the domain value.
        If sDomainName = "All Domains" Or sDomainName = "All+Domains" Or sDomainName = "All%20Domains" Then
            r.RunReportAllDomains(interfacer)
        Else
            r.setdomain(sDomainName)
            r.runreport(interfacer)
        End If
        ' IIf evaluates both arguments, so both output properties are read whichever is chosen.
        Dim sContent As String = IIf(bDownloadReport, r.sReportOutput, r.HtmlOutput)

        'replace the charts tag with the charts html
        charts = r.Charts
        If charts IsNot Nothing AndAlso Not bDownloadReport Then
            ' The placeholder is added only when there are charts and the report is shown; a
            ' download holds the report alone. Otherwise the Replace below finds nothing to change.
            sContent &= "<div id=""chartsContainer"" class=""row"">$CHARTS$</div>"

        End If

        ' Each chart fills a copy of the template, and its lists become single-quoted comma lists:
        ' labels Mon and Tue give 'Mon','Tue', and an empty list gives ''.
        Dim sTemplate As String = secommon.GetMultiDomainTemplate(AppEnvironment.sDirData & "\ADMINTEMPLATE\", "report_chart.html", Nothing)
        Dim s As String
        Dim str As String = ""
        If charts IsNot Nothing Then
            For Each chart In charts
                s = sTemplate
                s = s.Replace("$NAME$", chart.sName)
                s = s.Replace("$CHARTTITLE$", chart.sDisplayName)
                s = s.Replace("$CHARTTYPE$", chart.sType)
                s = s.Replace("$CHARTLABELS$", "'" & String.Join("','", chart.Labels) & "'")
                s = s.Replace("$CHARTX$", "'" & String.Join("','", chart.xValues) & "'")
                s = s.Replace("$CHARTY$", "'" & String.Join("','", chart.yValues) & "'")
                str &= s
            Next


        End If
        sContent = sContent.Replace("$CHARTS$", str)

        ' The prefix tells the reader of the session file whether the result is a download or
        ' HTML.
        Dim sKeyWord As String = IIf(bDownloadReport, "OKDATA ", "OK ")
        ' When the id is Nothing or "0", the content is returned directly; otherwise the caller
        ' gets Nothing and the result exists only in the file.
        If sSessionID IsNot Nothing AndAlso sSessionID <> "0" Then
            WriteSessionFile(sKeyWord & sContent)

        Else
            Return sContent
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Only progress is passed on; HTML and status callbacks are ignored.
    ''' </summary>
    Private Class admin_report_interface
        Inherits report_interfacer
        Public ra As reportajax = Nothing
        Dim progressmax As Integer = 0
        Public Overrides Sub setHTML(html As String)

        End Sub

        Public Overrides Sub setProgress(value As Integer)
            ' Uses the most recent maximum; before setProgressMax runs it is 0, so the bar is
            ' drawn empty.
            If ra.sSessionID IsNot Nothing AndAlso ra.sSessionID <> "0" Then ra.WriteSessionFile("PROGRESS " & ra.GenerateProgessBar(value, progressmax))


        End Sub

        Public Overrides Sub setProgressMax(value As Integer)
            ' In VB string comparison Nothing equals "", so a Nothing id still stores the maximum.
            If ra.sSessionID <> "0" Then
                progressmax = value
            End If
        End Sub

        Public Overrides Sub setStatus(status As String)

        End Sub
    End Class


End Class
