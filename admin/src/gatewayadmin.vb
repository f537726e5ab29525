' Manages the gateway handler configuration and writes it back out as gateway.ini. The constructor
' loads the gateway config and reads the License entry from server.ini to decide whether trial
' limits apply. ScanWebSmsTemplates fills the three template dictionaries, ReadGatewayIni sorts
' the configured handlers into SMS, voice and push lists, and ChooseHandlerName uses both to give
' a handler a unique description. WriteGatewayIni merges the lists through ConsolidateHandlerLists
' and serializes them, while GetStatuses reads each handler's status file. Templates must be
' scanned before naming web, voice or SMPP handlers, and ReadGatewayIni must run before writing or
' reading statuses, otherwise the lists are empty.
Imports System.IO
Imports FENDANIX.SMS.SmppClient

Public Class gatewayadmin

    Private mydebug As New mydebug
    Private inifile As New inifile
    Private aes As New AesCipher
    Friend envgw As New GatewayConfig

    ''' <summary>
    ''' Set from the license in the constructor; it is passed to createhandlerlist and used to add
    ''' the _Trial name suffix.
    ''' </summary>
    Private bTrial As Boolean
    ''' <summary>
    ''' Trial message ceiling parsed from the license, left at 0 when not in trial mode; being
    ''' Int16, a parsed value above 32767 makes CInt's result fail on assignment.
    ''' </summary>
    Friend iTrialSMSMax As Int16 = 0

    ''' <summary>
    ''' Keyed by full template file path, which is the same key a Handler_Web holds in sTemplateFile
    ''' when ChooseHandlerName looks it up.
    ''' </summary>
    Friend WebTemplates As New Dictionary(Of String, Handler_Web.GatewayClass)
    Friend VoiceTemplates As New Dictionary(Of String, Handler_Web.GatewayClass)
    Friend SmppTemplates As New Dictionary(Of String, Handler_Web.GatewayClass)

    ''' <summary>
    ''' Filled by ReadGatewayIni; the order SMS, voice, push is kept by every consolidation, which
    ''' WriteGatewayIni relies on.
    ''' </summary>
    Friend HandlerListSMS As New HandlerList
    Friend HandlerListVoice As New HandlerList
    Friend HandlerListPush As New HandlerList
    ''' <summary>
    ''' Rebuilt from the three lists on each consolidation or read, so it always points at the
    ''' current list objects.
    ''' </summary>
    Friend HandlerLists() As HandlerList

    ''' <summary>
    ''' The four proxy properties pass straight through to envgw.httpsettings; WriteGatewayIni
    ''' writes Proxy2, user and password only when Proxy1 is non-empty.
    ''' </summary>
    Public Property Proxy1() As String
        Get
            Return (envgw.httpsettings.sProxy)
        End Get
        Set(value As String)
            envgw.httpsettings.sProxy = value
        End Set
    End Property

    Public Property Proxy2() As String
        Get
            Return (envgw.httpsettings.sProxy2)
        End Get
        Set(value As String)
            envgw.httpsettings.sProxy2 = value
        End Set
    End Property

    Public Property proxyUserID() As String
        Get
            Return (envgw.httpsettings.sProxyUserID)
        End Get
        Set(value As String)
            envgw.httpsettings.sProxyUserID = value
        End Set
    End Property

    Public Property proxyPassword() As String
        Get
            Return (envgw.httpsettings.sProxyPassword)
        End Get
        Set(value As String)
            envgw.httpsettings.sProxyPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The shared GatewayConfig logger is pointed at this instance's logger before the config is
    ''' loaded, then the license decides the trial state.
    ''' </summary>
    Friend Sub New()

        GatewayConfig.mydebug = mydebug
        envgw.getconfig("", AppEnvironment.sInstallDirFromEnv)

        Dim ft As String
        ft = AppEnvironment.sInstallDirFromEnv + "server.ini"

        Dim ini As String

        ini = GatewayConfig.getfile(ft)

        Dim inilist() As String
        ' Scans server.ini line by line, skipping comments, section headers, blank lines and lines
        ' without '=', and keeps the value of the first License key; sKey stays empty if none is
        ' found.
        inilist = Split(ini, vbCrLf)
        Dim sKey As String
        sKey = ""
        For Each entry As String In inilist

            If Left(entry, 1) <> "#" And Left(entry, 1) <> "[" And entry <> "" And InStr(entry, "=") Then
                If Left(entry, InStr(entry, "=") - 1) = "License" Then
                    sKey = (Mid(entry, InStr(entry, "=") + 1))
                    Exit For
                End If
            End If

        Next


        mydebug.message("gatewayadmin.License=" + sKey)

        ' The decrypted text is checked only at fixed character positions below; its meaning is
        ' not parsed beyond them.
        Dim license As New license(CType(Nothing, EnvironmentConfig))
        Dim decr = license.getlicinfo(sKey, "")

        mydebug.message("gatewayadmin.Decrypted License=" + decr)

        ' A mismatch here is only logged; the trial parsing below still runs on the same text.
        If decr.Substring(0, 1) <> "D" Or decr.Substring(5, 1) <> "P" Or decr.Substring(8, 1) <> "T" Or decr.EndsWith("END") = False Then
            mydebug.message("gatewayadmin.Failed to decrypt correctly")
        End If


        ' The character at index 9 is compared as a number; a 1 selects trial mode.
        If decr.Substring(9, 1) = 1 Then
            bTrial = True
            Dim ltr As String = decr.Substring(11)
            ' Reads the digits from index 11 up to the first 'C', e.g. a tail "500C..." gives a
            ' ceiling of 500.
            iTrialSMSMax = CInt(Left(ltr, InStr(ltr, "C") - 1))

            mydebug.message("a", "gatewayadmin.Licensed Users=" & CStr(iTrialSMSMax))

        Else
            bTrial = False
        End If


        mydebug.message("a", "gatewayadmin.bTrial=" & CStr(bTrial))


    End Sub

    ''' <summary>
    ''' Do-nothing handler whose operations return fixed results; in this file it is only used as
    ''' the owner handed to GatewayClass while reading template files.
    ''' </summary>
    Friend Class Handler_config
        Inherits Handler
        Sub New()
            MyBase.New()
            bConfig = True
        End Sub

        Protected Overrides Function do_init() As String
            Return "OK"
        End Function

        Protected Overrides Function do_send(
            ByVal request As GatewayConfig.Request) As String
            Return "OK"
        End Function

        Protected Overrides Function do_test(
            ByVal request As GatewayConfig.Request) As Boolean

            Return False
        End Function


        Friend Overrides Sub writelog(
            ByVal mt As AuditLog.MessageType,
            ByVal userid As String,
            ByVal message As String,
            Optional ByVal bEventlog As Boolean = True)
        End Sub


        Protected Overrides Function do_readsetting(
            ByVal key As String, ByVal value As String) As Boolean
            Return False
        End Function
        Protected Overrides Function do_writeconfig(
            ByRef buffer As String,
            ByVal prefix As String) As Boolean
            Return False

        End Function

        Protected Overrides Sub do_cleanup()

        End Sub
        Protected Overrides Sub on_enabled()

        End Sub
        Protected Overrides Sub on_disabled()

        End Sub
    End Class

    ''' <summary>
    ''' Plain typed list so the three handler groups and their merge share one type.
    ''' </summary>
    Friend Class HandlerList
        Inherits List(Of Handler)

    End Class

    ''' <summary>
    ''' Rebuilds all three template dictionaries from the WEBSMSTEMPLATE data directory, so earlier
    ''' entries never linger.
    ''' </summary>
    Friend Function ScanWebSmsTemplates() As String
        WebTemplates.Clear()
        SmppTemplates.Clear()
        VoiceTemplates.Clear()

        Dim dd As datadir = datadir.GetDataDir("WEBSMSTEMPLATE")

        mydebug.message("gatewayadmin.scanning " & dd.path)

        For Each f As String In dd.getfiles

            ' Only files ending in _control.txt are treated as templates; other files in the
            ' directory are ignored.
            If f.EndsWith("_control.txt") Then

                Dim gate As New Handler_Web.GatewayClass(New Handler_config)

                mydebug.message("gatewayadmin.Found template file " & f)
                gate.sTemplateFile = f

                gate.readtemplate()

                mydebug.message("gatewayadmin. - Extracted name " & gate.sName)
                mydebug.message("gatewayadmin. - Extracted protocol " & gate.sProtocol)

                ' Voice support wins over protocol: a voice template goes to VoiceTemplates
                ' whatever its protocol.
                If gate.bSupportsVoiceCall Then
                    mydebug.message("gatewayadmin. - Voice")
                    VoiceTemplates.Add(f, gate)
                Else
                    mydebug.message("gatewayadmin. - SMS")

                    ' SMS templates with a protocol other than http, https or smpp match no case
                    ' and are not stored.
                    Select Case gate.sProtocol
                        Case "http", "https"
                            WebTemplates.Add(f, gate)
                        Case "smpp"
                            SmppTemplates.Add(f, gate)
                    End Select
                End If
            End If
        Next

        Return "OK"

    End Function


    ''' <summary>
    ''' Returns a new list holding the handlers in SMS, voice, push order; adding or removing items
    ''' on it leaves the three source lists unchanged.
    ''' </summary>
    Friend Function ConsolidateHandlerLists() As HandlerList
        HandlerLists = New HandlerList() {HandlerListSMS, HandlerListVoice, HandlerListPush}

        Dim hl As New HandlerList
        For Each hlist As HandlerList In HandlerLists
            For Each h As Handler In hlist
                hl.Add(h)
            Next
        Next

        Return hl

    End Function


    Friend Function ReadGatewayIni() As String

        ' Builds handler objects from envgw, then buckets them by type; EMAIL handlers land in no
        ' list.
        Dim hc As List(Of Handler) = envgw.createhandlerlist(bTrial, False, False)

        HandlerListSMS.Clear()
        HandlerListVoice.Clear()
        HandlerListPush.Clear()

        HandlerLists = New HandlerList() {HandlerListSMS, HandlerListVoice, HandlerListPush}

        Dim hl As HandlerList = Nothing

        For Each h As Handler In hc
            ' Reset on each pass so a handler of an unlisted type is not added to the previous
            ' handler's list.
            hl = Nothing
            Select Case h.type
                Case Handler.HandlerType.EMAIL
                Case Handler.HandlerType.WEB
                    hl = HandlerListSMS
                Case Handler.HandlerType.MODEM
                    hl = HandlerListSMS
                Case Handler.HandlerType.MODEMIP
                    hl = HandlerListSMS
                Case Handler.HandlerType.MAILSMS
                    hl = HandlerListSMS
                Case Handler.HandlerType.SMPP
                    hl = HandlerListSMS
                Case Handler.HandlerType.VOICE
                    hl = HandlerListVoice
                Case Handler.HandlerType.PUSH
                    hl = HandlerListPush
            End Select
            If hl IsNot Nothing Then hl.Add(h)
        Next


        Return "OK"
    End Function

    ''' <summary>
    ''' Serializes all handlers to gateway.ini, then resets every handler's status file to
    ''' PleaseWait so readers see the new configuration pending.
    ''' </summary>
    Private Sub WriteGatewayIni(ByVal bForceInit As Boolean)

        ' Any failing statement is logged and skipped, so a partial file can still be written.
        On Error GoTo ErrorHandler

        mydebug.message("gatewayadmin.WriteGatewayIni: begin")

        Dim s As String = ""

        Dim hl As HandlerList = ConsolidateHandlerLists()

        mydebug.message("gatewayadmin.WriteGatewayIni: constructing Handler list...")

        ' Counts entries up to the first push handler; push handlers come last, so with two SMS
        ' and one voice handler this gives "1,2,3,4". Entry 1 is the fixed Email section.
        Dim sItems As String = "1"
        Dim iIndex As Int32 = 1
        For Each h As Handler In hl
            If h.type = Handler.HandlerType.PUSH Then Exit For
            mydebug.message("gatewayadmin.WriteGatewayIni: - " + h.guid + " " + h.desc)
            sItems += "," + (iIndex + 1).ToString()
            iIndex = iIndex + 1
        Next

        mydebug.message("gatewayadmin.WriteGatewayIni: gatewaylist: " + sItems)
        s += "GatewayList=" + sItems + vbCrLf
        s += "GatewayReinit=" + bForceInit.ToString() + vbCrLf

        If envgw.httpsettings.sProxy.Length > 0 Then
            s += "Proxy=" + envgw.httpsettings.sProxy + vbCrLf
            If envgw.httpsettings.sProxy2.Length > 0 Then
                s += "Proxy2=" + envgw.httpsettings.sProxy2 + vbCrLf
            End If

            If envgw.httpsettings.sProxyUserID.Length > 0 Then
                s += "ProxyUserID=" + envgw.httpsettings.sProxyUserID + vbCrLf
            End If

            If envgw.httpsettings.sProxyPassword.Length > 0 Then
                s += "ProxyPassword=" + envgw.httpsettings.sProxyPassword + vbCrLf
            End If
        End If

        ' The Email section is always written with GUID 1, so other handlers are numbered from 2.
        s += vbCrLf
        s += "# 1. Email" & vbCrLf
        s += "GatewayName=Email" & vbCrLf
        s += "GatewayType=EMAIL" & vbCrLf
        s += "GatewayGUID=1" & vbCrLf
        s += vbCrLf

        ' Non-push handlers get sequential ids matching GatewayList; push handlers use 1000 plus
        ' phone_type, so a phone_type of 2 gives id 1002.
        iIndex = 2
        For Each h As Handler In hl
            mydebug.message(("gatewayadmin.WriteGatewayIni: handler " + iIndex.ToString() + "..."))

            Dim id As String
            If h.type = Handler.HandlerType.PUSH Then
                Dim p As Handler_Push = h
                id = (1000 + p.phone_type).ToString()
            Else
                id = iIndex.ToString()
            End If

            s += "# " & id & ". " & h.desc & vbCrLf

            mydebug.message("gatewayadmin.WriteGatewayIni: yielding to handler " + iIndex.ToString() + "...")
            ' Each handler appends its own settings to the shared buffer s, using id as the key
            ' prefix.
            h.writeconfig(s, id, bForceInit)
            s += vbCrLf

            iIndex = iIndex + 1

        Next


        mydebug.message("gatewayadmin.WriteGatewayIni: deleting status files...")
        Dim garbage As ArrayList = Nothing
        ' Old status files are cleared before fresh PleaseWait ones are written for the current
        ' handlers.
        GatewayConfig.DeleteHandlerStatusFiles(garbage)

        For Each h As Handler In hl
            h.write_status_file(Handler.WriteStatusFileParam.PleaseWait)
        Next

        mydebug.message("gatewayadmin.WriteGatewayIni: writing gateway.ini [ install dir: " + AppEnvironment.sInstallDirFromEnv + "] ... ")

        Dim objWriter As New StreamWriter(AppEnvironment.sInstallDirFromEnv + "\gateway.ini")

        objWriter.Write(s)
        objWriter.Flush()
        objWriter.Close()


        Exit Sub

        'local error handler
ErrorHandler:
        ' Logs the error and resumes at the statement after the one that failed.
        If Err.Number Then
            mydebug.message(("gatewayadmin.WriteGatewayIni---------- WARNING ERROR " & Err.Description))
            Resume Next
        End If

    End Sub

    ''' <summary>
    ''' Writes without asking the service to reinitialize; ForceReinit writes GatewayReinit=True
    ''' instead.
    ''' </summary>
    Friend Sub WriteGatewayIni()
        WriteGatewayIni(False)
    End Sub

    Friend Sub ForceReinit()
        WriteGatewayIni(True)
    End Sub

    ''' <summary>
    ''' Disabled handlers report "Disabled" without touching their status file.
    ''' </summary>
    Friend Function GetStatus(ByVal h As Handler) As String
        Dim s As String = ""
        If h.enabled Then
            s = h.read_status_file()
        Else
            s = "Disabled"
        End If
        Return s
    End Function

    ''' <summary>
    ''' Without a list, all handlers are used; handlers with no guid are skipped, and a guid
    ''' repeated in the list makes Add raise.
    ''' </summary>
    Friend Function GetStatuses(Optional ByVal hl As HandlerList = Nothing) As Dictionary(Of String, String)
        Dim sd As New Dictionary(Of String, String)

        If hl Is Nothing Then hl = ConsolidateHandlerLists()

        For Each h As Handler In hl
            If h.guid IsNot Nothing AndAlso h.guid.Length > 0 Then sd.Add(h.guid, GetStatus(h))
        Next

        Return sd

    End Function


    ''' <summary>
    ''' Returns False on the first other handler whose description equals name; the handler whose
    ''' guid equals skipguid is ignored so it does not clash with itself.
    ''' </summary>
    Private Function CheckHandlerName(ByVal name As String, ByVal skipguid As String) As Boolean
        On Error GoTo ErrorHandler

        Dim ok As Boolean = True
        Dim n As Int32 = 0

        mydebug.message("gatewayadmin.CheckHandlerName: begin: " & name)
        For Each h As Handler In ConsolidateHandlerLists()

            If (skipguid IsNot Nothing AndAlso skipguid.Length > 0) AndAlso (h.guid IsNot Nothing AndAlso skipguid = h.guid) Then
                mydebug.message("gatewayadmin.CheckHandlerName: - " & h.desc & " skipped")
            ElseIf h.desc = name Then
                mydebug.message("gatewayadmin.CheckHandlerName: - " & h.desc & " already exists!")
                ok = False
                Exit For
            End If
            n = n + 1
        Next

        mydebug.message("gatewayadmin.CheckHandlerName: returning " & ok.ToString)

        CheckHandlerName = ok
        Exit Function

        'local error handler
ErrorHandler:
        If Err.Number Then
            mydebug.message(("gatewayadmin.CheckHandlerName ---------- WARNING ERROR " & Err.Description))
            Resume Next
        End If


    End Function

    ''' <summary>
    ''' Picks a description from the handler's type and template, appending _2, _3 and so on until
    ''' no other handler uses it.
    ''' </summary>
    Friend Sub ChooseHandlerName(ByVal target As Handler)
        mydebug.message("gatewayadmin.ChooseHandlerName: begin")

        On Error GoTo ErrorHandler

        If target Is Nothing Then
            mydebug.message("gatewayadmin.ChooseHandlerName: handler is null")
            Exit Sub
        End If

        ' Ensures desc is never Nothing, including for push handlers, whose name is left as is.
        If target.desc Is Nothing Then target.desc = ""

        Dim suffix As Int32 = 2

        Dim prefix As String = "Unknown"
        Select Case target.type
            Case Handler.HandlerType.WEB
                Dim hw As Handler_Web = target
                ' Lookup raises if the template was not scanned; the error handler then resumes
                ' after this line with prefix still "Unknown".
                prefix = WebTemplates.Item(hw.sTemplateFile).sName
                If bTrial And hw.IsTrial Then
                    prefix += "_Trial"
                End If

            Case Handler.HandlerType.VOICE
                Dim hw As Handler_Web = target
                prefix = VoiceTemplates.Item(hw.sTemplateFile).sName
                If bTrial And hw.IsTrial Then
                    prefix += "_Trial"
                End If

            Case Handler.HandlerType.SMPP
                Dim hw As Handler_Web = target
                prefix = SmppTemplates.Item(hw.sTemplateFile).sName

            Case Handler.HandlerType.MODEM
                Dim hm As Handler_Modem = target
                prefix = "Modem_COM" + hm.sCommport

            Case Handler.HandlerType.MODEMIP
                Dim hm As Handler_Modem = target
                prefix = "Modem_IP"

            Case Handler.HandlerType.MAILSMS
                Dim hm As Handler_Email = target
                prefix = "MailSMS"
                ' Appends the part from '@' on, e.g. a template "abc@host" gives "MailSMS@host".
                If ((hm.sAddressTemplate IsNot Nothing AndAlso hm.sAddressTemplate.Length > 0) AndAlso hm.sAddressTemplate.Contains("@")) Then
                    prefix += hm.sAddressTemplate.Substring(hm.sAddressTemplate.IndexOf("@"))
                End If

            Case Handler.HandlerType.PUSH
                prefix = Nothing

        End Select

        ' Push handlers set prefix to Nothing and keep their current description.
        If prefix IsNot Nothing Then
            Dim name As String = prefix
            ' If "Foo" is taken, tries "Foo_2", then "Foo_3", stopping at the first free name.
            While Not CheckHandlerName(name, target.guid)
                name = prefix & "_" & suffix.ToString()
                suffix = suffix + 1
            End While

            target.desc = name
        End If


        mydebug.message("gatewayadmin.ChooseHandlerName: end: name " & target.desc)

        Exit Sub

        'local error handler
ErrorHandler:
        If Err.Number Then
            mydebug.message(("gatewayadmin.ChooseHandlerName ---------- WARNING ERROR " & Err.Description))
            Resume Next
        End If


    End Sub


End Class
