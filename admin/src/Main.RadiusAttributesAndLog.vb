' Serves the admin pages that edit RADIUS attributes for one NAS and that show, download and
' summarise the activity log. The add and delete routines first pass the address through
' IsPathInNASFolder. They then decrypt the NAS file under the data folder's RADIUS\NAS directory,
' change its lines, encrypt and rewrite the whole file, and redirect to the radiusget page. goLOG
' reads its settings from nvQuery, builds table rows with GetLogHTML from the active LOG file and
' fills the log template, or hands off to goLOGDOWNLOAD when the download button was pressed.
' getLoginStats reads the LOG folder newest file first and counts logins per day and per auth
' method. The routines share module state such as nvQuery, PageHtml, sMessage, sCookieNonce and
' the admin role flags.
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.DirectoryServices
Imports System.Web
Imports System.Data.OleDb
Imports System.Net
Imports System.Management
Imports HtmlAgilityPack
Imports System.Reflection
Imports System.Net.Mail


Partial Module Main

    ''' <summary>
    ''' Perform actual delete of RADIUS attributes for clicked NAS
    ''' Called from TC []
    ''' </summary>
    ''' <param name="sIPAddress"> String representing the NAS being edited</param>
    Sub goRADIUSDELATTRIBUTES(ByVal sIPAddress As String)
        On Error GoTo Err_Handler

        Dim sConfFile As String
        Dim sNASFile As String

        Dim sTemp As String
        Dim sDelAtts As String
        Dim lLineCount As Integer

        Dim lOutfile As Integer


        Dim ListOfAttributesToDelete As List(Of String)
        Dim ListOfAttributesInRadiusFile As List(Of String)

        ' The address becomes part of a file path, so any value that would resolve outside
        ' RADIUS\NAS is refused before a file is read or written.
        If Not IsPathInNASFolder(sIPAddress) Then
            mydebug.message("a", "goRADIUSDELATTRIBUTES.invalid NAS address: " & sIPAddress)
            Senderror("Invalid NAS address", False)
            Exit Sub
        End If

        'get config-----------------------------------------

        sConfFile = AppEnvironment.sDirData & "\RADIUS\NAS\" & sIPAddress
        sNASFile = getfile(sConfFile)

        sTemp = ""
        ' The decrypted text is CRLF-separated lines, and goRADIUSADDATTRIBUTE reads its first
        ' line as the NAS secret.
        sTemp = oCrypt.Decrypt(sNASFile, AppEnvironment.sKey)

        sDelAtts = ""
        ListOfAttributesToDelete = New List(Of String)
        ' selected-nas holds a comma-separated list of attribute keys, with "/" standing in each
        ' key for the comma that separates fields in the NAS file.
        If Not IsNullOrBlank(nvQuery, "selected-nas") Then
            sDelAtts = nvQuery("selected-nas")
        End If
        mydebug.message("a", "goRADIUSDELATTRIBUTES.sDelAtts = " & sDelAtts)

        ' If selected-nas is absent, the list holds one empty string, and it matches nothing
        ' because every key built below contains a comma.
        ListOfAttributesToDelete = sDelAtts.Split(","c).ToList()
        For lLineCount = 0 To ListOfAttributesToDelete.Count - 1
            ' Example: "26/3076" becomes "26,3076", which is the form of key cut from a stored
            ' line below.
            ListOfAttributesToDelete(lLineCount) = ListOfAttributesToDelete(lLineCount).Replace("/", ",")
        Next
        mydebug.message("a", "goRADIUSDELATTRIBUTES.attributes to delete: " & String.Join(vbCrLf, ListOfAttributesToDelete.ToArray()))

        'split out config to lines
        ListOfAttributesInRadiusFile = Split(sTemp, vbCrLf).ToList()

        'get rid of "ATTRIBUTE="
        For lLineCount = ListOfAttributesInRadiusFile.Count - 1 To 2 Step -1
            Dim sAttributeNumber As String


            mydebug.message("a", "goRADIUSDELATTRIBUTES.Line(" & lLineCount & ")" & "=" & ListOfAttributesInRadiusFile(lLineCount))
            'rids file of blank lines
            If String.IsNullOrWhiteSpace(ListOfAttributesInRadiusFile(lLineCount)) Then
                Continue For
            End If
            sAttributeNumber = ""
            ' A line with no "=" is treated whole as an attribute entry, and an "ATTRIBUTE=" line
            ' has that prefix stripped. Any other key=value line leaves sAttributeNumber empty and
            ' is kept.
            If InStr(ListOfAttributesInRadiusFile(lLineCount), "=") = 0 Then
                sAttributeNumber = ListOfAttributesInRadiusFile(lLineCount)
            ElseIf Left(ListOfAttributesInRadiusFile(lLineCount), InStr(ListOfAttributesInRadiusFile(lLineCount), "=") - 1) = "ATTRIBUTE" Then
                sAttributeNumber = ListOfAttributesInRadiusFile(lLineCount).Replace("ATTRIBUTE=", "")
            End If
            If sAttributeNumber <> "" Then
                'only keep substring for items in selected-nas because the first part is the attribute number, second part is value. We only need the attribute number to determine if we want to keep the attribute.
                sAttributeNumber = sAttributeNumber.Substring(0, sAttributeNumber.IndexOf(",", sAttributeNumber.IndexOf(",") + 1))
                'if the item isn't in our selected-nas then we want to keep that attribute so we add it to our list
                mydebug.message("a", "goRADIUSDELATTRIBUTES.checking for following in attributes to delete: " & sAttributeNumber)
                If ListOfAttributesToDelete.Contains(sAttributeNumber) Then
                    mydebug.message("a", "goRADIUSDELATTRIBUTES.removing attribute: " & sAttributeNumber)
                    ' Every line with a matching key is removed, so duplicate attributes with the
                    ' same number and vendor all go together.
                    ListOfAttributesInRadiusFile.RemoveAt(lLineCount)
                End If
            End If
        Next

        'construct file---------------------------
        sTemp = ""
        ' The file is rebuilt without blank lines, and each kept line ends in CRLF.
        For Each sLine In ListOfAttributesInRadiusFile
            'rids file of blank lines
            If String.IsNullOrWhiteSpace(sLine) Then
                Continue For
            End If
            sTemp = sTemp & sLine & vbCrLf
        Next

        sNASFile = oCrypt.Encrypt(sTemp, AppEnvironment.sKey)

        ' OpenMode.Output truncates the NAS file, and PrintLine writes the encrypted text followed
        ' by a newline.
        lOutfile = FreeFile()
        FileOpen(lOutfile, AppEnvironment.sDirData & "\RADIUS\NAS\" & sIPAddress, OpenMode.Output, , , )
        PrintLine(lOutfile, sNASFile)
        FileClose(lOutfile)

        ' The redirect carries the cookie nonce and showadvanced so the edit page reloads with the
        ' attribute list visible.
        sTemp = sAdminURL & "?action=radiusget&ipaddress=" & sIPAddress & "&showadvanced=true" & "&senonce=" & sCookieNonce

        mydebug.message("a", "goRADIUSADDATTRIBUTE.sending " & sTemp & " as redirect location")
        'were going to assume here is that we only deleted something so we redirect back to attribute root page so we have refreshed page.
        send_data("", sTemp)

        Exit Sub
Err_Handler:

        ' The error is logged and the sub stops, so a failed step does not go on to rewrite the
        ' NAS file.
        If Err.Number <> 0 Then
            mydebug.message("a", "goRADIUSADDATTRIBUTE.---------- WARNING ERROR " & Err.Description)
            Senderror("Unable to delete RADIUS attributes", False)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns HTML rows for the newest log entries that pass the filters, up to iLines rows, using
    ''' only the requested columns.
    ''' </summary>
    Private Function GetLogHTML(ByVal iLines As Integer, ByVal sLogFilter As String, Optional ByVal sColumnsToInclude() As String = Nothing) As String
        On Error GoTo Err_Handler
        Dim sHTMLPadding As String
        Dim objEncoding As System.Text.Encoding
        Dim srReader As StreamReader
        Dim sTemp As String
        Dim bEven_or_Odd As Boolean
        Dim sBGColor1 As String
        Dim sBGcolor2 As String
        Dim sTranslationEntry As String
        Dim sCols(), sTranslated() As String
        Dim iCurrentLine As Integer, iLoops As Integer
        Dim sDomainName As String
        '---------------------------------------------
        mydebug.message("a", "goLOG.iLines =" & iLines)
        mydebug.message("a", "goLOG.sLogfilter=" & sLogFilter)
        ' Without a column list, all five columns are shown.
        If sColumnsToInclude Is Nothing Then sColumnsToInclude = {"Date", "Process", "UserID", "Type", "Message"}

        'read every line and spit in to table.
        objEncoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        srReader = New System.IO.StreamReader(AppEnvironment.sDirData & "\LOG\LOG", objEncoding)
        sTemp = srReader.ReadToEnd()
        srReader.Close()

        sHTMLPadding = ""
        sDomainName = getdomainname(sHelpdeskAdmin_DomainNumber)

        ' An empty log file yields an empty string.
        If sTemp <> "" Then

            sBGColor1 = "log-bgeven"
            sBGcolor2 = "log-bgodd"

            'column translations
            Dim sTranslationsToPreserve As String = ""
            ' The row template is built once, and its placeholders are filled per entry.
            ' Placeholders for excluded columns are absent, so their replacements change nothing.
            If sColumnsToInclude.Contains("Date") Then sTranslationsToPreserve = "<tr><td class=""$BGCOLOR$"">$DATE$</td>"
            If sColumnsToInclude.Contains("Process") Then sTranslationsToPreserve &= "<td class=""$BGCOLOR$"">$PROCESS$</font></td>"
            If sColumnsToInclude.Contains("UserID") Then sTranslationsToPreserve &= "<td class=""$BGCOLOR$"">$USERID$</td>"
            If sColumnsToInclude.Contains("Type") Then sTranslationsToPreserve &= "<td class=""$BGCOLOR$"">$TYPE$</td>"
            If sColumnsToInclude.Contains("Message") Then sTranslationsToPreserve &= "<td class=""word-wrap $BGCOLOR$"">$MESSAGE$</td></tr>"

            'split up all the lines into each log entry
            sCols = Split(sTemp, vbCrLf)
            iCurrentLine = 0
            mydebug.message("a", "goLOG.Domain Name=" & sDomainName.ToLower)

            ' Going from the end of the file to the start lists the newest entries first.
            For iLoops = UBound(sCols) - 1 To 0 Step -1

                ' And binds tighter than Or, so the domain filter applies to a helpdesk admin when
                ' domain filtering is on, and always to a log admin. The match is a
                ' case-insensitive substring anywhere in the line.
                If bHelpDeskAdmin And AppEnvironment.bFilterHelpdeskAdminByDomain Or bLogAdmin Then
                    If InStr(sCols(iLoops).ToLower, sDomainName.ToLower) = 0 Then
                        Continue For
                    End If
                End If
                ' The free-text filter is also a case-insensitive substring test on the whole
                ' line.
                If sLogFilter <> "" Then
                    If InStr(sCols(iLoops).ToLower, sLogFilter.ToLower) = 0 Then
                        Continue For
                    End If
                End If


                ' Fields are taken by position: 0 is the date, 1 the process, 2 the type, 3 the
                ' user and 4 the message, so only the message text before its first comma is
                ' shown.
                sTranslated = Split(sCols(iLoops), ",")

                sTranslationEntry = sTranslationsToPreserve

                sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$DATE$", sTranslated(0))
                sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$PROCESS$", sTranslated(1))
                sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$TYPE$", sTranslated(2))
                Dim sTranslatedUserid As String
                ' Keeps the text after the first "=", so "user=DOMAIN\bob" gives "DOMAIN\bob".
                ' With no "=", InStr returns 0 and Mid from 1 keeps the whole field.
                sTranslatedUserid = Mid(sTranslated(3), InStr(sTranslated(3), "=") + 1)
                sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$USERID$", sTranslatedUserid)
                sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$MESSAGE$", sTranslated(4))
                ' bEven_or_Odd starts False, so the first row shown gets log-bgeven.
                If bEven_or_Odd Then
                    bEven_or_Odd = False
                    sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$BGCOLOR$", sBGcolor2)
                Else
                    bEven_or_Odd = True
                    sTranslationEntry = secommon.SafeHTMLReplace(sTranslationEntry, "$BGCOLOR$", sBGColor1)
                End If

                sHTMLPadding &= sTranslationEntry
                iCurrentLine += 1

                ' Only rows actually added are counted, so filtered-out lines do not use up
                ' iLines. With iLines at 0 or below, the count never matches and every matching
                ' line is returned.
                If iCurrentLine = iLines Then
                    Exit For
                End If

            Next

        End If
        ' The return sits above the label, so the handler runs only when an error occurs.
        Return sHTMLPadding

Err_Handler:

        If Err.Number <> 0 Then
            mydebug.message("a", "getLogHTML.---------- WARNING ERROR " & Err.Description)
            ' Resume Next carries on at the statement after the failing one, so a short or bad
            ' line still lets the rest of the rows be built.
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Counts successful and failed logins for the last iDays days, today included, in totals, per
    ''' auth method and per day.
    ''' </summary>
    Private Function getLoginStats(Optional ByVal iDays As Integer = 7) As LoginStats
        Try
            mydebug.message("a", "getLoginStats.begin iDays = " & iDays)
            Dim objEncoding As System.Text.Encoding
            objEncoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
            Dim LoginStats As New LoginStats
            ' The window is today plus iDays - 1 earlier days, so the default 7 gives day offsets
            ' 6 down to 0.
            iDays -= 1
            ' Add a record for each day of the report so there aren't any with missing date
            For columnLoopCount As Integer = iDays To 0 Step -1
                Dim NewDay As New DayWithStats
                NewDay.Date = Now.AddDays(-1 * columnLoopCount)
                LoginStats.ByDay.Add(NewDay)
            Next

            Dim sDomainName As String = getdomainname(sHelpdeskAdmin_DomainNumber)
            mydebug.message("a", "getLoginStats.Domain Name=" & sDomainName.ToLower)

            'make sure we're grabbing names of log files in LOG folder newest first
            Dim LogFileNames = From LogFileName In Directory.GetFiles(AppEnvironment.sDirData & "\LOG") Order By New FileInfo(LogFileName).LastWriteTime Descending
            ' And binds tighter than Or: filter when a helpdesk admin has domain filtering on,
            ' when the user is a log admin, or when CSP is enabled and the user is not a full
            ' admin.
            Dim bDoFilter As Boolean = bHelpDeskAdmin And AppEnvironment.bFilterHelpdeskAdminByDomain Or bLogAdmin Or (AppEnvironment.bCSPEnabled And Not bFullAdmin)

            For Each sFileName As String In LogFileNames

                mydebug.message("a", "getLoginStats.loop: file: " & sFileName)
                Dim sLogFileContents As String = Nothing
                Dim sOldestDate As String = Nothing
                Dim sCacheFileName As String = sFileName & ".statscache"
                mydebug.message("a", "getLoginStats.loop: stats file: " & sCacheFileName)

                Dim PastLastKnownLoginTime As Boolean = False

                mydebug.message("a", "getLoginStats.opening file " & sFileName & " ...")

                ' Each file is split on CR only, and its first line is kept to find the file's
                ' oldest date after the loop.
                Dim aLogFileContents As String() = log.ReadAllLog(sFileName).Split(ControlChars.Cr)
                If aLogFileContents.Length > 0 Then
                    sLogFileContents = aLogFileContents(0)

                    For Each sLine As String In aLogFileContents
                        Dim dLogDate As DateTime
                        If bDoFilter Then
                            If Not sLine.ToLower.Contains(sDomainName.ToLower) Then
                                Continue For
                            End If
                        End If
                        Dim aLogEntries() As String = Split(sLine, ",")
                        ' Lines whose first field is not a date, such as blank lines, are skipped.
                        If Not DateTime.TryParse(aLogEntries(0), dLogDate) Then
                            Continue For
                        End If

                        ' Entries dated before the first day of the window are skipped.
                        If dLogDate = Nothing OrElse dLogDate.Date < Now.AddDays(-1 * iDays).Date Then
                            Continue For
                        End If

                        'SMS token (OneSwipe SDK ActivateToken, ActivateToken SMS, AuthenticateSMS), AuthMethod, Domain\user, Passcode"
                        'PC OK, Import Yubikey, DOMAIN\user, <serial>
                        'Passcode OK, Import Yubikey, DOMAIN\user, Importing OTP
                        'Passcode Failed, Import Yubikey, Domain\user, <serial>
                        'passcode ok,radius,user@domain,STATIC CODE;STATIC CODE;access accepted; 
                        'passcode ok, radius, DOMAIN\user, Day Code;ACCESS-REQUEST; 'accepted"]

                        Dim DailyStats = LoginStats.ByDay.Where(Function(dayEntry) dayEntry.Date.Date = dLogDate.Date).FirstOrDefault

                        'process status (PC = PC OK, PF = Passcode Failed (bad PIN), PP = Passcode OK)
                        'account type (Import Yubikey - Everything after Import Yubikey = user@domain)

                        Dim sProcessStatus As String = aLogEntries(2).ToLower
                        Dim sAuthMethod As String = aLogEntries(4).ToLower

                        If sProcessStatus = "access denied" Then

                            LoginStats.TotalFailed += 1
                            If DailyStats IsNot Nothing Then
                                DailyStats.Failed += 1
                            End If
                        ElseIf sProcessStatus = "passcode ok" AndAlso sAuthMethod.Contains("access accepted") Then
                            ' Password-reset replies contain "access accepted" but are not counted
                            ' as logins.
                            If sAuthMethod.Contains("resetpassword,information") Then
                                Continue For
                            End If
                            LoginStats.TotalSuccessful += 1

                            ' Types for SDK: Day Code, Static Code, Soft Token, OneSwipe, SMS Token, Voice Call, information

                            'Resetpassword replies: access accepted;resetpassword,information
                            'Passcode OK,radius,user,tempstatic;tempstatic; 'access accepted;resetpassword,information

                            'radius_clientserver_soft_token,1,SMS Token Login OK,user@domain,1.54321.[SMS Token];access-request; 'access accepted with SMS Token']
                            'radius clientserver soft_token,1,SMS Token Login OK,user@domain,1.54321.[tempstatic];access-request; 'access accepted with tmp static code']


                            'PC OK, radius, user@domain, 30e369;OTP;access accepted with yubikey serial; 'access accepted']
                            'PC OK, radius, user@domain, 30e369;static password;access accepted with yubikey serial static password; 'access accepted']

                            'PC OK, radius, user@domain, 198908106;OTP;access accepted with modhex mapped yubikey; 'access accepted']

                            'Passcode OK,radiusupdate,user,tempstatic;tempstatic; 'access accepted;resetpassword,information']

                            'PC OK, radius, user, image;image;access accepted with image password; 'access accepted']
                            If sAuthMethod.Contains("access accepted with one time passcode") Then
                                LoginStats.OneTimeLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted with static code") Then
                                LoginStats.StaticLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted with day code") Then
                                LoginStats.DayLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted with tmp static code") Then
                                LoginStats.TempLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted with soft token") Then
                                LoginStats.SoftTokenLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted from oneswipe online push") Then
                                'If not mapping by token type, count OneSwipe as a soft token.
                                LoginStats.SoftTokenLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted with voice call one time code") Then
                                LoginStats.VoiceLogins += 1
                            ElseIf sAuthMethod.Contains("access accepted with yubikey serial") Then
                                LoginStats.YubikeyLogins += 1
                            Else
                                mydebug.message("a", "getLoginStats.Unknown auth method found: " & sAuthMethod)
                            End If
                            If DailyStats IsNot Nothing Then
                                DailyStats.Successful += 1
                            End If

                        End If

                    Next
                End If
                Dim dOldestLogDate As DateTime
                ' The file's oldest date is the text before the first comma of its first line. If
                ' that cannot be parsed, dOldestLogDate stays at DateTime.MinValue.
                Dim iFirstComma As Integer = sLogFileContents.IndexOf(",")
                If iFirstComma >= 0 Then
                    DateTime.TryParse(sLogFileContents.Substring(0, iFirstComma), dOldestLogDate)
                End If
                mydebug.message("a", "getLoginStats.Oldest date in active log file = " & dOldestLogDate.ToString)

                Dim lStartNumbering As Integer = 1
                Dim lHighestNumber As Integer = Directory.GetFiles((AppEnvironment.sDirData & "\LOG")).Count
                'Get the next oldest log file if needed
                If Not (dOldestLogDate.Date < Now.AddDays(-1 * iDays).Date) Then
                    mydebug.message("a", "getLoginStats.Not enough data in active log, getting next newest log")
                Else
                    Exit For
                End If
            Next
            Return LoginStats

        Catch ex As Exception
            ' After the Catch the function ends without a Return, so callers get Nothing.
            mydebug.message("a", "getLoginStats.---------- WARNING ERROR " & ex.Message)
        End Try
        mydebug.message("a", "getLoginStats.end")
    End Function


    ''' <summary>
    ''' Renders the log page from query values, or sends the raw log file when the download button
    ''' was pressed.
    ''' </summary>
    Private Sub goLOG()

        On Error GoTo Err_Handler

        Dim lLines As Integer
        Dim sLogFilter As String
        Dim sContent As String

        Dim iAutoRefreshCount As Integer

        Dim sDownloadContent As String


        mydebug.message("a", "goLOG.Called")

        sDownloadContent = "<button id=""Download"" type=""submit"" name=""btnSource"" value=""DownloadLog"" class=""btn btn-primary move-down"">Download Log</button>"

        sLogFilter = ""
        'if user clicked download.
        If bHelpDeskAdmin = False Then
            If IsNullOrBlank(nvQuery, "btnSource") = False Then
                If nvQuery("btnSource") = "DownloadLog" Then
                    goLOGDOWNLOAD()
                    Exit Sub
                End If
            End If
        End If
        lLines = 0
        If IsNullOrBlank(nvQuery, "Lines") = False Then
            ' A non-numeric Lines value throws, and Resume Next skips the assignment. lLines then
            ' stays 0 and becomes 100 below.
            lLines = CInt(nvQuery("Lines"))
        End If
        If IsNullOrBlank(nvQuery, "Logfilter") = False Then
            sLogFilter = seURLDecode(nvQuery("Logfilter"))
        End If

        If lLines = 0 Then
            lLines = 100
        End If

        sContent = ""

        sContent = GetLogHTML(lLines, sLogFilter)

        PageHtml = secommon.GetMultiDomainTemplate(sTemplate, "log.html", sAdministrator)
        ' $COLUMNS$ receives the already-built rows through plain Replace. The other values go
        ' through SafeHTMLReplace, as each field did in GetLogHTML.
        PageHtml = Replace(PageHtml, "$COLUMNS$", sContent)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LOGLINES$", lLines)
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$LOGFILTERVALUE$", sLogFilter)

        If IsNullOrBlank(nvQuery, "autorefresh") = False Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTOREFRESH$", "checked")
        Else
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTOREFRESH$", "")
        End If
        iAutoRefreshCount = 20
        If IsNullOrBlank(nvQuery, "autorefreshtime") = False Then
            ' The refresh interval defaults to 20 with a floor of 5: "3" gives 5, "30" gives 30,
            ' and "7.6" gives 8 because CInt rounds.
            If CDbl(nvQuery("autorefreshtime")) >= 5 Then
                iAutoRefreshCount = CInt(nvQuery("autorefreshtime"))
            Else
                iAutoRefreshCount = 5
            End If
        End If
        PageHtml = secommon.SafeHTMLReplace(PageHtml, "$AUTOREFRESHTIME$", iAutoRefreshCount)

        ' The download button is removed for helpdesk and log admins.
        If bHelpDeskAdmin Or bLogAdmin Then
            PageHtml = secommon.SafeHTMLReplace(PageHtml, "$DOWNLOADLOG$", "")
        Else
            PageHtml = Replace(PageHtml, "$DOWNLOADLOG$", sDownloadContent)
        End If

        PageHtml = dolicense(PageHtml, True, "1")
        ' When dolicense returns "ERROR", nothing more is sent from here.
        If PageHtml = "ERROR" Then
            Exit Sub
        End If
        Dim sPrintableHTML As String
        ' The finished page is placed into the "log" template at $CONTENT$.
        sPrintableHTML = GetTemplate("log", True)
        PageHtml = sPrintableHTML.Replace("$CONTENT$", PageHtml)
        send_data(PageHtml, "")
        Exit Sub

Err_Handler:

        If Err.Number <> 0 Then
            mydebug.message("a", "goLOG.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Sends the active LOG file as a LOG.csv attachment, writing the headers and then the body to
    ''' standard output.
    ''' </summary>
    Private Sub goLOGDOWNLOAD()
        On Error GoTo Err_Handler

        Dim sLogFile As String
        Dim objEncoding As System.Text.Encoding
        Dim textWriter As StreamWriter

        mydebug.message("a", "goLOGDOWNLOAD.Called")
        ' And binds tighter than Or, so log admins, and helpdesk admins with domain filtering on,
        ' are refused.
        If (bHelpDeskAdmin And AppEnvironment.bFilterHelpdeskAdminByDomain Or bLogAdmin) Then
            Senderror("Helpdesk and Log Admins are not allowed to download log files", False)
            Exit Sub
        End If

        'read log into file
        sLogFile = AppEnvironment.sDirData & "\LOG\LOG"
        PageHtml = getfile(sLogFile)

        'write headers
        Console.Write("Content-Type: octet-stream" & vbCrLf)
        Console.Write("Content-Disposition: attachment; filename=""" & "LOG.csv" & """" & vbCrLf)
        objEncoding = System.Text.Encoding.GetEncoding(AppEnvironment.sStringEncoding)
        ' Content-Length counts the encoded bytes plus the preamble that StreamWriter writes first
        ' for encodings that have one. If(PageHtml, "") treats a Nothing result as empty.
        Console.Write("Content-Length: " & (objEncoding.GetByteCount(If(PageHtml, "")) + objEncoding.GetPreamble().Length) & vbCrLf & vbCrLf)

        textWriter = New System.IO.StreamWriter(Console.OpenStandardOutput(), objEncoding)
        textWriter.Write(PageHtml)
        ' Closing the writer flushes the body to standard output.
        textWriter.Close()
        Exit Sub

Err_Handler:

        If Err.Number <> 0 Then
            mydebug.message("a", "goLOGDOWNLOAD.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Add a new RADIUS attribute to specified NAS
    ''' Called from TC [RADIUS Edit page update]
    ''' </summary>
    ''' <param name="sIPAddress"> String representing the NAS being edited</param>
    Sub goRADIUSADDATTRIBUTE(ByVal sIPAddress As String, Optional ByVal bCalledFromRadiusUpdate As Boolean = False)
        ' Appends one ATTRIBUTE line to the NAS file, built from the attnumber, vendorID, Type and
        ' value query fields.
        On Error GoTo Err_Handler
        Dim iAttnumber As Integer = 0
        Dim sVendorID As String = ""

        Dim iType As Integer = 0
        Dim sValue As String = "" 'minimum length of 1 due to RFC
        Dim sSecret As String = ""

        Dim sConfFile As String
        Dim sNASFile As String
        Dim sTemp As String
        Dim lOutfile As Integer

        If Not IsPathInNASFolder(sIPAddress) Then
            mydebug.message("a", "goRADIUSADDATTRIBUTE.invalid NAS address: " & sIPAddress)
            Senderror("Invalid NAS address", False)
            Exit Sub
        End If

        sConfFile = AppEnvironment.sDirData & "\RADIUS\NAS\" & sIPAddress
        sNASFile = getfile(sConfFile)

        sTemp = ""
        sSecret = ""
        sValue = ""

        'we only want an attribute number so even on stuff that has a attribute type of string such as login we want the number not string.
        'hopefully we will ever only pass the number.
        If IsNullOrBlank(nvQuery, "attnumber") = False Then
            ' A non-numeric attnumber throws, and Resume Next leaves iAttnumber at 0 and goes on.
            ' A missing attnumber sets sMessage and jumps to the redirect without writing.
            iAttnumber = CInt(nvQuery("attnumber"))
        Else
            sMessage = "ATTERRORError: Please enter an attribute number to add an attribute."
            GoTo err
        End If
        If IsNullOrBlank(nvQuery, "vendorID") = False Then
            sVendorID = nvQuery("vendorID")
        End If
        If IsNullOrBlank(nvQuery, "Type") = False Then
            iType = CInt(nvQuery("Type"))
        End If
        If IsNullOrBlank(nvQuery, "value") = False Then
            sValue = seURLDecode(nvQuery("value"))
        End If

        mydebug.message("a", "goRADIUSADDATTRIBUTE.Attribute Number=" & iAttnumber)
        mydebug.message("a", "goRADIUSADDATTRIBUTE.vendorID=" & sVendorID)
        mydebug.message("a", "goRADIUSADDATTRIBUTE.Type=" & iType)
        mydebug.message("a", "goRADIUSADDATTRIBUTE.Value=" & sValue)

        ' When a vendor ID is given it must contain "-", as in "3076-26". Otherwise sMessage is
        ' set and the code falls through to the redirect without changing the file.
        If sVendorID <> "" And (InStr(sVendorID, "-") = 0) Then
            sMessage = "ATTERRORError: VendorID incorrect should be formatted number-attribute; example 3076-26"
        Else
            mydebug.message("a", "goRADIUSADDATTRIBUTE.Getting existing NAS file Attributes")
            sTemp = oCrypt.Decrypt(sNASFile, AppEnvironment.sKey)
            Dim sConfFileSplit() As String
            sConfFileSplit = Split(sTemp, vbCrLf)

            If sSecret = "" Then
                sSecret = sConfFileSplit(0)
            End If
            mydebug.message("a", "goRADIUSADDATTRIBUTE.Secret read from NAS file")

            'write secret & consts. for attributes
            sTemp = sTemp & "ATTRIBUTE=" & iAttnumber & "," & sVendorID & "," & iType & "," & sValue & vbCrLf

            sNASFile = oCrypt.Encrypt(sTemp, AppEnvironment.sKey)

            lOutfile = FreeFile()
            FileOpen(lOutfile, AppEnvironment.sDirData & "\RADIUS\NAS\" & sIPAddress, OpenMode.Output, , , )
            PrintLine(lOutfile, sNASFile)
            FileClose(lOutfile)

            'If we are called from a RADIUS update then exit sub. Otherwise we fall through to send a redirect back to RADIUSEDIT.
            If bCalledFromRadiusUpdate Then
                Exit Sub
            End If
        End If
err:
        ' Reached after a write or after a validation message in sMessage, this redirect returns
        ' to the edit page at the #update anchor.
        Dim newLocation As String = sAdminURL & "?action=radiusget&ipaddress=" & sIPAddress & "&showadvanced=true" & "&senonce=" & sCookieNonce & "#update"
        mydebug.message("a", "goRADIUSADDATTRIBUTE.sending " & newLocation & " as redirect location")
        send_data("", newLocation)
        Exit Sub

Err_Handler:
        If Err.Number <> 0 Then
            mydebug.message("a", "goRADIUSADDATTRIBUTE.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Both paths are resolved with GetFullPath, so segments such as ".." collapse before the
    ''' comparison. The result must start with the NAS folder, ignoring case, and be strictly
    ''' longer, so "..\x" and an empty address fail. Any exception, such as invalid path characters,
    ''' also returns False.
    ''' </summary>
    Private Function IsPathInNASFolder(ByVal sIPAddress As String) As Boolean
        Try
            If String.IsNullOrEmpty(sIPAddress) Then Return False
            Dim sBase As String = Path.GetFullPath(AppEnvironment.sDirData & "\RADIUS\NAS\")
            Dim sFull As String = Path.GetFullPath(AppEnvironment.sDirData & "\RADIUS\NAS\" & sIPAddress)
            Return sFull.Length > sBase.Length AndAlso sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
