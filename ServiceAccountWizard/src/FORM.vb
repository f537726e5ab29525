' Implements a Windows Forms tool that delegates Active Directory rights to a user account by
' running dsacls.exe once per selected permission. On load it reads the domain's default naming
' context into root, or locks the form if that fails. Looking up a user fills DN, and Apply turns
' that DN into a DOMAIN\samAccountName principal, then grants read/write or extended rights on the
' chosen OU. Helper functions report failure by returning a string that starts with "ERROR", which
' callers test with StartsWith. dsacls records any failure in applyFailed so Apply can decide
' whether to show the completion label.
Imports System.DirectoryServices
Public Class FORM
    ''' <summary>
    ''' Default naming context of the domain, such as "DC=corp,DC=local", or an "ERROR: ..."
    ''' message. It is the base for the Partitions search and the OU used when none is entered.
    ''' </summary>
    Dim root As String = ""
    ''' <summary>
    ''' Turned on by the /debug argument; makes dsacls log every command's output, not just the
    ''' output of failed commands.
    ''' </summary>
    Dim verbose As Boolean = False
    ''' <summary>
    ''' Set when a dsacls call fails or exits with a non-zero code during the current apply.
    ''' </summary>
    Dim applyFailed As Boolean = False

'Get DN
    Private Function GetDN(ByRef user As String) As String
        Try
            ' Escapes the LDAP filter metacharacters so a typed name cannot change the filter's
            ' structure. The backslash is replaced first so the backslashes added by later
            ' replacements are not escaped again.
            Dim safeUser As String = user.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ControlChars.NullChar, "\00")
            Dim searchAd As DirectorySearcher = New DirectorySearcher(New DirectoryEntry(), "[ADSI]")
            searchAd.Filter = "(&(objectClass=User)(samAccountName=" + safeUser + "))"
            Dim resultAd As SearchResult = searchAd.FindOne()
            If Not resultAd Is Nothing Then
                Dim path As DirectoryEntry = resultAd.GetDirectoryEntry()
                If Not path Is Nothing Then
                    Return path.Properties("distinguishedName").Value
                End If
            End If
        Catch ex As System.Exception
            Return "ERROR: " & ex.Message
        End Try
        Return "ERROR: Not found"
    End Function

    ''' <summary>
    ''' Builds "NETBIOS\sam" from the domain's NetBIOS name and the user's samAccountName; for
    ''' example CORP and svc1 give "CORP\svc1". If no NetBIOS name is found the result starts with
    ''' "\", which APPLY_Click rejects.
    ''' </summary>
    Private Function GetNetbiosName(ByRef userDn As String) As String
        Try
            Dim netbiosName = ""
            ' Partition objects under the Configuration container carry the domain's nETBIOSName;
            ' the first match is taken.
            Dim search As DirectorySearcher = New DirectorySearcher(New DirectoryEntry("LDAP://localhost/CN=Partitions,CN=Configuration," + root))
            search.Filter = "(netbiosname=*)"
            search.PropertiesToLoad.Add("cn")
            Dim result As SearchResult = search.FindOne()
            If Not result Is Nothing Then
                Dim path As DirectoryEntry = result.GetDirectoryEntry()
                If Not path Is Nothing Then
                    netbiosName = path.Properties("nETBIOSName").Value
                End If
            End If

            ' Binds the user by DN again to read samAccountName, so the principal comes from the
            ' directory rather than the text box.
            Dim user As DirectoryEntry = New DirectoryEntry("LDAP://localhost/" & userDn)
            Return netbiosName + "\" + user.Properties("samAccountName").Value
        Catch ex As System.Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    Private Function GetRootDN() As String
        Try
            Dim dseEntry As DirectoryEntry = New DirectoryEntry("LDAP://RootDSE")
            Return dseEntry.Properties("defaultNamingContext").Value
        Catch ex As System.Exception
            Return "ERROR: " & ex.Message
        End Try
    End Function

    Private Sub GETDNBUTTON_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GETDNBUTTON.Click
        GETDNBUTTON.Enabled = False
        DN.Text = ""
        DN.Text = GetDN(USERNAME.Text)
        GETDNBUTTON.Enabled = True
    End Sub

    Private Sub USERNAME_KeyPress(ByVal sender As Object, ByVal e As EventArgs) Handles USERNAME.KeyPress
        ' Enter in the user name box runs the same lookup as the button.
        If CType(e, KeyPressEventArgs).KeyChar = ControlChars.Cr Then
            GETDNBUTTON_Click(sender, e)
        End If
    End Sub

    Private Sub FORM_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        Dim args() As String = Environment.GetCommandLineArgs()
        If args.Length > 1 Then
            log("Command line argument: " & args(1))
            If args(1) = "/debug" Then
                verbose = True
                log("  debug mode on")

                'Resize Window + output box
                Me.Height += 200
                Me.Width += 300
                OUTPUT.Height += 200
                OUTPUT.Width += 300
            End If
        End If

        ' Must run before any lookup, because GetNetbiosName and APPLY_Click both depend on root.
        root = GetRootDN()

        OUTPUT.ReadOnly = True
        OUTPUT.BackColor = Color.White
        OUTPUT.ScrollBars = ScrollBars.Vertical

        If root.StartsWith("ERROR") Then
            log("Error: Failed to get Domain information:")
            log(root)
            log("Can not proceed")
            APPLY.Enabled = False
            ' Disables every control so nothing can run without a domain. OUTPUT is then
            ' re-enabled so the error text can still be read and scrolled.
            For Each ctrl As Control In Me.Controls
                Try
                    ctrl.Enabled = False
                Catch ex As System.Exception
                    'Continue
                End Try
            Next
            OUTPUT.Enabled = True
            OUTPUT.Select(0, 0) 'Deselect all Text
        Else
            Me.Text = Me.Text & " (" & root & ")"
        End If
    End Sub

    ''' <summary>
    ''' Appends a line to OUTPUT; this is the only log, and APPLY_Click clears it at the start of
    ''' each run.
    ''' </summary>
    Private Sub log(ByRef s As String)
        OUTPUT.Text = OUTPUT.Text & s & vbNewLine
    End Sub

    Private Function dsacls(ByRef targetOu As String, ByRef user As String, ByRef permission As String, ByRef attribute As String) As String
        Try
            Dim command As String = "dsacls.exe"
            ' Produces, for example, "OU=Staff,DC=corp,DC=local" /G "CORP\svc1:RP;mail;user" /I:S.
            ' Double quotes are removed from the OU and the principal so they cannot end the
            ' quoted arguments early. RP and WP mean read and write property, and CA is a
            ' control-access (extended) right.
            Dim arguments As String = """" & targetOu.Replace("""", "") & """ /G """ & user.Replace("""", "") & ":" & permission & ";" & attribute & ";user"" /I:S"
            log("Command:")
            log("  " & command & " " & arguments)

            Using proc As New Process
                proc.StartInfo.UseShellExecute = False
                proc.StartInfo.CreateNoWindow = True
                proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                proc.StartInfo.RedirectStandardOutput = True
                proc.StartInfo.FileName = command
                proc.StartInfo.Arguments = arguments
                proc.Start()
                ' Reads all output before WaitForExit, so the child cannot block on a full output
                ' pipe while this side waits for it to exit.
                Dim commandOutput As String = proc.StandardOutput.ReadToEnd
                proc.WaitForExit()
                If verbose Then
                    log("Output:")
                    log(commandOutput)
                    log("")
                    log("------------------------------------------------------------------------------------------------")
                    log("")
                    log("")
                End If
                If proc.ExitCode <> 0 Then
                    If Not verbose Then
                        log("Output:")
                        log(commandOutput)
                    End If
                    log("  error: dsacls exit code " & proc.ExitCode)
                    applyFailed = True
                    Return "ERROR: dsacls exit code " & proc.ExitCode
                End If
            End Using
        Catch ex As System.Exception
            log("  error:" & ex.Message)
            applyFailed = True
            Return "ERROR: " & ex.Message
        End Try

        ' Nothing means success. APPLY_Click ignores these return values and relies on
        ' applyFailed.
        Return Nothing
    End Function

'APPLY
    Private Sub APPLY_Click(ByVal sender As Object, ByVal e As EventArgs) Handles APPLY.Click
        LabelComplete.Visible = False
        applyFailed = False
        OUTPUT.Text = ""
        ' Lets the cleared output and hidden label repaint before the blocking dsacls runs start.
        System.Windows.Forms.Application.DoEvents()

        Dim targetOu As String = OU.Text
        If targetOu.Length = 0 Then
            targetOu = root
        End If

        Dim user As String = USERNAME.Text
        ' Apply works from the DN box, not the user name, so a successful lookup must come first.
        If (DN.Text.Length = 0 Or DN.Text.StartsWith("ERROR")) Then
            log("Error: Invalid DN")
            Return
        End If

        Dim netbios As String = GetNetbiosName(DN.Text)
        If netbios.StartsWith("\") Or netbios.StartsWith("ERROR") Then
            log("Error: Failed to get Netbios name for user:" & USERNAME.Text)
            Return
        End If

        ' Each selected attribute gets a separate read and write grant. A failed grant is logged
        ' but does not stop the grants that follow.
        If (CheckBox_PrimaryTelexNumber.Checked) Then
            log("PrimaryTelexNumber:")
            dsacls(targetOu, netbios, "RP", "primaryTelexNumber")
            dsacls(targetOu, netbios, "WP", "primaryTelexNumber")
        End If

        If (CheckBox_TelexNumber.Checked) Then
            log("TelexNumber:")
            dsacls(targetOu, netbios, "RP", "telexNumber")
            dsacls(targetOu, netbios, "WP", "telexNumber")
        End If

        If (CheckBox_mobile.Checked) Then
            log("Mobile:")
            dsacls(targetOu, netbios, "RP", "mobile")
            dsacls(targetOu, netbios, "WP", "mobile")
        End If

        If (CheckBox_mail.Checked) Then
            log("Mail:")
            dsacls(targetOu, netbios, "RP", "mail")
            dsacls(targetOu, netbios, "WP", "mail")
        End If

        ' Password reset and change are extended rights, so they use CA with the right's display
        ' name instead of an attribute.
        If (CheckBox_ResetPassword.Checked) Then
            log("ResetPassword:")
            dsacls(targetOu, netbios, "CA", "Reset Password")
        End If

        If (CheckBox_ChangePassword.Checked) Then
            log("ChangePassword:")
            dsacls(targetOu, netbios, "CA", "Change Password")
        End If

        If (CheckBox_pwdLastSet.Checked) Then
            log("pwdLastSet:")
            dsacls(targetOu, netbios, "RP", "pwdLastSet")
            dsacls(targetOu, netbios, "WP", "pwdLastSet")
        End If

        If (CheckBox_userAccountControl.Checked) Then
            log("userAccountControl:")
            dsacls(targetOu, netbios, "RP", "userAccountControl")
            dsacls(targetOu, netbios, "WP", "userAccountControl")
        End If
        ' The label appears only when every dsacls call in this run succeeded.
        LabelComplete.Visible = Not applyFailed
    End Sub
End Class
