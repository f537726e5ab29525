' Form buttons drive one shared lorvilin.admin instance to add, enable, disable and delete a user.
' Each handler turns on debug logging to test_admin.txt and sets domain "1" before calling it,
' then writes the returned string to its own result label. Enable and disable first resolve the
' typed user ID with getdn.
Imports dratavan
Namespace Global.admin
Public Class Form1
    ''' <summary>
    ''' Shared by all handlers, so properties set during one click remain set for the next.
    ''' </summary>
    Dim admin As New lorvilin.admin

    Private Sub adduser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles adduser.Click
        admin.bDebug = True
        admin.sDebugFile = "test_admin.txt"

        admin.sDomainNumber = "1"
        admin.sUserID = userid.Text
        admin.sFirstName = first.Text
        admin.sLastName = last.Text
        admin.sMobile = mobile.Text
        admin.sPin = pin.Text

        admin.Enabled = lorvilin.admin.eEnabled.Enabled

        adduserret.Text = admin.adduser()

    End Sub

    Private Sub enableuser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles enableuser.Click
        admin.bDebug = True
        admin.sDebugFile = "test_admin.txt"

        admin.sDomainNumber = "1"

        Dim sResult As String = admin.getdn(userid.Text)

        ' A result beginning with "ERR," is shown as-is and no further admin calls are made.
        If Strings.Left(sResult, 4) = "ERR," Then
            enableret.Text = sResult
            Exit Sub
        End If

        admin.listuser(sResult)
        admin.Enabled = lorvilin.admin.eEnabled.Enabled

        enableret.Text = admin.edituser()

    End Sub

    Private Sub disableuser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles disableuser.Click
        admin.bDebug = True
        admin.sDebugFile = "test_admin.txt"

        admin.sDomainNumber = "1"

        Dim sResult As String = admin.getdn(userid.Text)

        If Strings.Left(sResult, 4) = "ERR," Then
            disableret.Text = sResult
            Exit Sub
        End If

        admin.listuser(sResult)
        ' Same sequence as enableuser_Click, differing only in the Disabled flag.
        admin.Enabled = lorvilin.admin.eEnabled.Disabled

        disableret.Text = admin.edituser()

    End Sub

    Private Sub deleteuser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles deleteuser.Click
        admin.bDebug = True
        admin.sDebugFile = "test_admin.txt"

        admin.sDomainNumber = "1"
        ' Unlike enable and disable, delete uses the typed user ID directly, with no getdn lookup.
        admin.sUserID = userid.Text

        deleteret.Text = admin.deluser()

    End Sub

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace
