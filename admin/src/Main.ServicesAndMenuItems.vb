' Handles admin requests to stop, start or restart one of three background services named by the
' "service" query value (batch, radius, websms), and to save a country code to local.ini before
' redirecting. It also serves embedded resources as a CGI-style response on standard output,
' checks Windows credentials through LogonUser, and defines the menu and settings classes used by
' the admin pages. Every service handler sets Services.mydebug and calls Services.init() before it
' reads a service object. The handlers share module state: nvQuery, sMessage, bEnabled,
' sSelectedDomain and sCookieNonce.
#Region "Imports"

Imports System.IO
Imports System.Collections.Specialized
Imports System.DirectoryServices
Imports Microsoft.Win32
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Web
Imports System.Security.Cryptography
Imports HtmlAgilityPack
Imports System.Management

#End Region

Partial Module Main

#Region "Private Subs"

    Private Sub StopService()
        ' Any runtime error jumps to WarningMessage, which stores the description in sMessage,
        ' logs it and resumes at the statement after the failing one, so a reply can still be
        ' sent. With no error, execution falls into the label, Err.Number is 0 and the sub ends.
        On Error GoTo WarningMessage
        mydebug.message("a", "StopService Called", "")
        Dim sService As String = ""
        Dim sStopped As String = ""

        ' The name is read only when the query holds a non-blank "service" value. Otherwise it
        ' stays empty and the final Else replies with an error.
        If Not IsNullOrBlank(nvQuery, "service") Then
            sService = nvQuery.Item("service")
        End If

        If Not String.IsNullOrWhiteSpace(sService) Then
            ' Services receives a fresh logger and is initialised before batch, radius or websms
            ' is read.
            Services.mydebug = New mydebug
            Services.init()
            Dim objService As Services.LorviLinService
            Select Case sService
                Case "batch"
                    objService = Services.batch
                Case "radius"
                    objService = Services.radius
                Case "websms"
                    objService = Services.websms

            End Select
            objService.StopService()
            sStopped = objService.IsStopped
            If sStopped Then
                ' Stop replies with plain text, while Start prefixes its replies with an indicator
                ' span.
                send_ajax_data("service stopped")
            Else
                send_ajax_data("Error: Could not stop service")
            End If
        Else
            send_ajax_data("Error: no service specified")
        End If

WarningMessage:
        If Err.Number <> 0 Then
            sMessage = Err.Description
            mydebug.message("a", "StopService.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub

    Private Sub StartService()
        On Error GoTo WarningMessage
        mydebug.message("a", "StartService Called", "")
        Dim sService As String = ""
        Dim bNotStarted As Boolean = False
        ' Markup put before each reply, a checkmark span on success and a cross span on failure,
        ' so the page can show the result as an icon.
        Dim upImagePath As String = "<span class=""se-indicator success icon-checkmark""></span>"
        Dim dnImagePath As String = "<span class=""se-indicator failed icon-cross""></span>"

        If Not IsNullOrBlank(nvQuery, "service") Then
            sService = nvQuery.Item("service")
        End If

        If Not String.IsNullOrWhiteSpace(sService) Then
            Services.mydebug = New mydebug
            Services.init()
            Dim objService As Services.LorviLinService
            Select Case sService
                Case "batch"
                    objService = Services.batch
                Case "radius"
                    objService = Services.radius
                    Dim regKey As RegistryKey
                    ' The radius service may only be started when the "enabled" value under this
                    ' HKLM key is non-zero, and a missing value reads as 0. If the key itself is
                    ' absent, bEnabled keeps whatever module-level value it already had.
                    regKey = Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Radius Server", True)
                    If (Not regKey Is Nothing) Then
                        bEnabled = CBool(regKey.GetValue("enabled", 0))
                        regKey.Close()
                    End If
                    ' A disabled radius service returns here, before any install or start attempt.
                    If bEnabled = False Then
                        send_ajax_data(dnImagePath & "Service not enabled")
                        Exit Sub
                    End If
                Case "websms"
                    objService = Services.websms
            End Select

            ' A service that is already running is left alone, and bNotStarted stays False, so the
            ' reply is "Service Started".
            If Not objService.IsStarted Then
                ' A service that is not installed is installed rather than started. The IsStarted
                ' check that follows decides the reply, so an install counts as success only if it
                ' leaves the service running.
                If Not objService.IsInstalled Then
                    objService.Install()
                Else
                    objService.StartService()
                End If
                ' bNotStarted holds failure, not success: True means the service is still not
                ' running after the attempt.
                bNotStarted = Not objService.IsStarted
            End If
            If Not bNotStarted Then
                send_ajax_data(upImagePath & "Service Started")
            Else
                send_ajax_data(dnImagePath & "Error: Could not start service")
            End If
        Else
            send_ajax_data(dnImagePath & "Error: no service specified")
            Exit Sub
        End If

WarningMessage:
        If Err.Number <> 0 Then
            sMessage = Err.Description
            mydebug.message("a", "StartService.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub

    Private Sub RestartService()
        On Error GoTo WarningMessage
        mydebug.message("a", "RestartService Called", "")
        Dim sService As String = ""
        Dim bNotStarted As Boolean = False
        Dim upImagePath As String = "<span class=""se-indicator success icon-checkmark""></span>"
        Dim dnImagePath As String = "<span class=""se-indicator failed icon-cross""></span>"

        If Not IsNullOrBlank(nvQuery, "service") Then
            sService = nvQuery.Item("service")
        End If

        If Not String.IsNullOrWhiteSpace(sService) Then
            Services.mydebug = New mydebug
            Services.init()
            Dim objService As Services.LorviLinService
            Select Case sService
                Case "batch"
                    objService = Services.batch
                Case "radius"
                    objService = Services.radius
                    Dim regKey As RegistryKey
                    regKey = Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Radius Server", True)
                    If (Not regKey Is Nothing) Then
                        bEnabled = CBool(regKey.GetValue("enabled", 0))
                        regKey.Close()
                    End If
                    If bEnabled = False Then
                        send_ajax_data(dnImagePath & "Service not enabled")
                        Exit Sub
                    End If
                Case "websms"
                    objService = Services.websms
            End Select

            ' A running service is stopped first, and one that is not installed is installed.
            ' Every path that reaches StartService then calls it, including the path just after a
            ' fresh install.
            If Not objService.IsStarted Then
                If Not objService.IsInstalled Then
                    objService.Install()
                    If Not objService.IsInstalled Then
                        ' Restart replies through getDashboardServicesHTML with a message, whereas
                        ' Start and Stop send short text through send_ajax_data.
                        getDashboardServicesHTML(True, "Error: Service not installed")
                        Exit Sub
                    End If
                End If

            Else
                objService.StopService()
            End If
            objService.StartService()
            bNotStarted = Not objService.IsStarted
            If Not bNotStarted Then
                ' ProperCase capitalises the name, so "radius" yields "Radius Service Restarted".
                getDashboardServicesHTML(True, StrConv(sService, VbStrConv.ProperCase) & " Service Restarted")
            Else
                getDashboardServicesHTML(True, "Error: Service could not be restarted")
            End If
        Else
            getDashboardServicesHTML(True, "Error: no service specified")
            Exit Sub
        End If

WarningMessage:
        If Err.Number <> 0 Then
            sMessage = Err.Description
            mydebug.message("a", "StartService.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub

    Private Sub UpdateCountryCode()
        On Error GoTo WarningMessage
        mydebug.message("a", "UpdateCountryCode Called", "")
        Dim sCountryCode As String = ""
        Dim bFromWizard As Boolean = False

        If Not IsNullOrBlank(nvQuery, "countrycode") Then
            sCountryCode = nvQuery.Item("countrycode")
            ' The code is kept in AppEnvironment for this request and written as CountryCode to
            ' local.ini in the install directory. sInifile must be set before update is called.
            AppEnvironment.sCountryCode = sCountryCode
            mydebug.message("a", "UpdateCountryCode.Updating Country Code to " & sCountryCode, "")
            inifile.sInifile = sInstallDir & "local.ini"
            inifile.update("CountryCode", AppEnvironment.sCountryCode, "")
        Else
            ' A blank code only sets sMessage. Nothing is written, and the redirect below still
            ' runs.
            sMessage = "Error: Country Code cannot be blank"
        End If
        If Not nvQuery.Item("fromwizard") Is Nothing Then
            ' CBool accepts "True" or "1" and similar text. Other text raises an error, the
            ' handler resumes after this assignment, and bFromWizard keeps its False default.
            bFromWizard = CBool(nvQuery.Item("fromwizard"))
        Else
            bFromWizard = False
        End If

        Dim newLocation As String = ""
        ' The redirect returns to the wizard's gateways section or to the standalone gateways
        ' page, and it carries the session nonce in both cases.
        If bFromWizard = True Then
            newLocation = sAdminURL & "?action=wizard&section=gateways&senonce=" & sCookieNonce
        Else
            newLocation = sAdminURL & "?action=gateways&senonce=" & sCookieNonce
        End If
        mydebug.message("a", "UpdateCountryCode.sending " & newLocation & " as redirect location", "")
        send_data("", newLocation)
        ' Exit Sub keeps the normal path out of the handler. The other subs rely on Err.Number
        ' being 0 when they fall through.
        Exit Sub

WarningMessage:
        If Err.Number <> 0 Then
            sMessage = Err.Description
            mydebug.message("a", "UpdateCountryCode.---------- WARNING ERROR " & Err.Description & "Error Number " & Err.Number, "")
            Resume Next
        End If
    End Sub

#End Region

#Region "Public Subs"
    Public Sub GetResource()
        Dim sFilePath As String = ""
        ' The query string is parsed here rather than taken from an earlier step, so this entry
        ' point relies only on sQueryString.
        nvQuery = System.Web.HttpUtility.ParseQueryString(sQueryString)
        sFilePath = nvQuery.Item("filepath")
        Dim res As secommon.Resource = dratavan.Main.secommon.GetResource(sFilePath)
        If res Is Nothing Then
            ' CGI-style output: headers go to stdout and are ended by a blank line. A resource
            ' that is not found gets only a 404 status.
            Console.Write("Status: 404 Not Found" & vbCrLf & vbCrLf)
        Else
            Console.Write("Content-Type: " & res.MimeType & vbCrLf)
            Console.Write("Cache-Control: public, max-age=3600000, post-check=3600000, pre-check=3600000" & vbCrLf)
            ' The length comes from the resource's byte array, and the body is then copied
            ' unchanged from a MemoryStream to the raw stdout stream.
            Console.Write("Content-Length: " & res.Data.Length & vbCrLf & vbCrLf)
            Dim inStream As MemoryStream = New MemoryStream(res.Data)

            Using outStream As Stream = Console.OpenStandardOutput()
                dratavan.Main.secommon.StreamCopy(outStream, inStream)
            End Using
        End If
    End Sub
    Public Function authLocalUser(ByVal user As String, ByVal password As String) As Boolean
        Try
            Dim tempUserName As String = user
            Dim tempPassword As String = password
            Dim sMicrosoftAdminUser2 As String
            Dim sMicrosoftAdminUserDomain As String
            mydebug.message("a", "authLocalUser.UserName = " & tempUserName, "")
            mydebug.message("a", "authLocalUser.Pwd = ", "********")

            ' Three name forms are handled. "user@domain" is passed whole with a Nothing domain.
            ' "CORP\admin" splits into user "admin" and domain "CORP". A bare name uses "." as the
            ' domain.
            If tempUserName.Contains("@") Then
                sMicrosoftAdminUser2 = tempUserName
                sMicrosoftAdminUserDomain = Nothing
            ElseIf tempUserName.Contains("\") Then
                ' Split cuts at every backslash, but only the first two pieces are used.
                Dim sSplitUserName() As String = tempUserName.Split("\"c)
                sMicrosoftAdminUser2 = sSplitUserName(1)
                sMicrosoftAdminUserDomain = sSplitUserName(0)
            Else
                sMicrosoftAdminUser2 = tempUserName
                sMicrosoftAdminUserDomain = "."
            End If

            Dim tokenHandle As New IntPtr(0)
            mydebug.message("a", "authLocalUser.sMicrosoftAdminUser2 = " & sMicrosoftAdminUser2, "")
            mydebug.message("a", "authLocalUser.sMicrosoftAdminUserDomain = " & sMicrosoftAdminUserDomain, "")
            Dim returnValue As Boolean = LogonUser(sMicrosoftAdminUser2, sMicrosoftAdminUserDomain, tempPassword, 2, 0, tokenHandle)
            ' Only the Boolean result is used, so the token is closed straight away when one was
            ' returned.
            If Not tokenHandle = IntPtr.Zero Then CloseHandle(tokenHandle)
            Return returnValue

        Catch ex As Exception
            ' Any exception, such as a name ending in a backslash leaving an empty user, is logged
            ' and treated as a failed login.
            mydebug.message("a", "authLocalUser.---------- WARNING ERROR " & ex.Message & "Error Number " & Err.Number, "")
            Return False
        End Try
    End Function

#End Region

#Region "Classes"
    ''' <summary>
    ''' A top-level admin menu entry. Link is rebuilt on each read from ActionName and the current
    ''' module-level domain and nonce, each passed through webdisplay.
    ''' </summary>
    Public Class SEMenuItem

        Public Property Text As String
        Public Property InternalName As String
        Public Property ActionName As String
        Public ReadOnly Property Link As String
            Get
                Return "/secadmin/?action=" & secommon.webdisplay(ActionName) & "&DomainName=" & secommon.webdisplay(sSelectedDomain) & "&senonce=" & secommon.webdisplay(sCookieNonce)
            End Get
        End Property
        Public Property Icon As String

        Public Property Selected As Boolean = False
        Public Property SubItems As List(Of SEMenuSubItem)

        ''' <summary>
        ''' The three parts are joined with spaces even when empty. Selected alone gives "active"
        ''' followed by two spaces, and all three flags give "active has-sub-menu disabled".
        ''' </summary>
        Public ReadOnly Property CssClass As String
            Get
                Dim selectedItem As String = ""
                Dim subMenuItem As String = ""
                Dim disabledItem As String = ""
                If Selected Then selectedItem = "active"
                ' SubItems can be Nothing, so it is checked before Count is read.
                If SubItems IsNot Nothing AndAlso SubItems.Count > 0 Then subMenuItem = "has-sub-menu"
                If Disabled Then disabledItem = "disabled"
                Return String.Join(" ", selectedItem, subMenuItem, disabledItem)
            End Get
        End Property

        Public Property HelpdeskWithConfig As Boolean = False
        Public Property Helpdesk As Boolean = False
        Public Property Log As Boolean = False
        Public Property Config As Boolean = False
        Public Property Disabled As Boolean = False
    End Class

    ''' <summary>
    ''' A second-level menu entry whose link targets its parent's action with a section parameter,
    ''' plus the current domain and nonce.
    ''' </summary>
    Public Class SEMenuSubItem
        Public Property Text As String
        Public Property SectionName As String
        Public Property ParentAction As String
        Public ReadOnly Property Link As String
            Get
                Return "/secadmin/?action=" & secommon.webdisplay(ParentAction) & "&section=" & secommon.webdisplay(SectionName) & "&DomainName=" & secommon.webdisplay(sSelectedDomain) & "&senonce=" & secommon.webdisplay(sCookieNonce)
            End Get
        End Property
        Public Property MultiDomain As Boolean = False
    End Class

    ''' <summary>
    ''' Holds one status line for display: the status text, a display name and an icon class.
    ''' </summary>
    Private Class StatusDetails
        Public Property sStatus As String
        Public Property sDisplayName As String
        Public Property sIconClass As String
    End Class

    Partial Private Class RadiusSettings
        ''' <summary>
        ''' Holds radius form values. Most strings start as empty text, but sNoPin and sAttLines
        ''' have no initialiser and start as Nothing.
        ''' </summary>
        Public Property sNoPin As String
        Public Property bNoPin As Boolean = False
        Public Property bUse2StepAuth As Boolean = False
        Public Property sSecret As String = ""
        Public Property sAttLines As String
        Public Property sDomain As String = ""
        Public Property bOnlyAllowThisDomain As Boolean = False
        Public Property sAllowedDomains As String = ""
        Public Property bGroupAsDN As Boolean
        Public Property sPassback As String = ""
        Public Property sCustommessage As String = ""
        Public Property sPassbackAttribute As String = ""
        Public Property sGroupToAuthenticate As String = ""
        Public Property sGroupToTrust As String = ""
        Public Property sTrustedNetwork As String = ""
        Public Property sBlockedNetwork As String = ""
    End Class

#End Region

End Module
