' Builds the HTML page that AD FS shows for an external authentication step, through the title and
' form methods of the presentation interfaces. The constructor stores every value once, and
' GetFormHtml picks one of three layouts from them. A non-empty message gives a plain notice with
' no form. Otherwise a non-empty session ID gives a form that submits itself, and anything else
' gives a passcode entry form. Both forms carry uid, state and the session ID back in hidden
' fields.
Imports System
Imports System.Net
Imports Microsoft.IdentityServer.Web.Authentication.External


Public Class LorviLinAdapterPresentation
    Implements IAdapterPresentationForm
    Implements IAdapterPresentation

    ''' <summary>
    ''' When this is non-empty it wins over every other field, and the page shows it with
    ''' sADFSString3 and no form.
    ''' </summary>
    Private message As String = Nothing
    Private userid As String = Nothing
    Private state As String = Nothing
    Private passcode_prompt As String = Nothing
    Private sADFSString3 As String = Nothing
    Private sADFSString4 As String = Nothing
    ''' <summary>
    ''' A non-empty value selects the auto-submitting form. The constructor always overwrites this
    ''' initial value.
    ''' </summary>
    Private sAuthSessionID As String = ""

    ''' <summary>
    ''' The lcid is ignored, so every locale gets the same title.
    ''' </summary>
    Public Function GetPageTitle(lcid As Integer) As String Implements IAdapterPresentation.GetPageTitle


        Return "LorviLin Two Factor Authentication"

    End Function

    Public Function GetFormHtml(lcid As Integer) As String Implements IAdapterPresentationForm.GetFormHtml



        ' This heading comes before whichever branch follows.
        Dim sHTML As String = "<div class='fieldMargin bigText'>LorviLin Tokenless Authentication</div><br>"

        If Not String.IsNullOrEmpty(message) Then
            sHTML = sHTML & "<p>" & message & "<br>" & sADFSString3 & "</p>"
        Else
            ' VB string comparison treats Nothing as "", so a session ID passed as Nothing also
            ' falls through to the passcode form.
            If sAuthSessionID <> "" Then


                sHTML = sHTML & "<form method=""post"" id=""loginForm"" name=""loginForm"" autocomplete=""off\"">"
                sHTML = sHTML & "<p>Passcode OK<br>"
                ' %Context% and %AuthMethod% are written as literal tokens and are not filled in
                ' here.
                sHTML = sHTML & "<input id=""context"" type=""hidden"" name=""Context"" value=""%Context%""/>"
                sHTML = sHTML & "<input id=""authMethod"" type=""hidden"" name=""AuthMethod"" value=""%AuthMethod%""/>"
                sHTML = sHTML & "<input id=""uid"" type=""hidden"" name=""uid"" value=""" & WebUtility.HtmlEncode(userid) & """/>"
                sHTML = sHTML & "<input id=""state"" type=""hidden"" name=""state"" value=""" & WebUtility.HtmlEncode(state) & """/>"
                sHTML = sHTML & "<input id=""authsessionid"" type=""hidden"" name=""authsessionid"" value=""" & WebUtility.HtmlEncode(sAuthSessionID) & """/>"
                sHTML = sHTML & "<br><input id=""continueButton"" type=""submit"" name=""Continue"" value=""" & sADFSString4 & """ />"

                ' The script posts the form as soon as it loads, so the user never has to press
                ' Continue.
                sHTML = sHTML & "</form><script type=""text/javascript"">document.loginForm.submit();</script>"

            Else


            sHTML = sHTML & "<form method=""post"" id=""loginForm"" autocomplete=""off\"">"
            sHTML = sHTML & passcode_prompt
            ' When hide_entry_box is True, only the prompt and the hidden fields are posted.
            If hide_entry_box = False Then sHTML = sHTML & "&nbsp; <input id=""passcode"" name=""passcode"" type=""password"" autocomplete=""off""/><br>"
            sHTML = sHTML & "<input id=""context"" type=""hidden"" name=""Context"" value=""%Context%""/>"
            sHTML = sHTML & "<input id=""authMethod"" type=""hidden"" name=""AuthMethod"" value=""%AuthMethod%""/>"
            ' HtmlEncode stops quotes in userid from ending the value attribute early.
            sHTML = sHTML & "<input id=""uid"" type=""hidden"" name=""uid"" value=""" & WebUtility.HtmlEncode(userid) & """/>"
            sHTML = sHTML & "<input id=""state"" type=""hidden"" name=""state"" value=""" & WebUtility.HtmlEncode(state) & """/>"
            sHTML = sHTML & "<input id=""authsessionid"" type=""hidden"" name=""authsessionid"" value=""" & WebUtility.HtmlEncode(sAuthSessionID) & """/>"
                sHTML = sHTML & "<br><input id=""continueButton"" type=""submit"" name=""Continue"" value=""" & sADFSString4 & """ />"
            ' When the entry box is shown, it is the first form element and gets focus.
            sHTML = sHTML & "<script type='text/javascript'> document.forms[0].elements[0].focus()</script>"


            sHTML = sHTML + "</form>"

            End If
        End If

        Return sHTML

    End Function

    ''' <summary>
    ''' No extra markup is added before the form.
    ''' </summary>
    Public Function GetFormPreRenderHtml(lcid As Integer) As String Implements IAdapterPresentationForm.GetFormPreRenderHtml


        Return String.Empty
    End Function

    ''' <summary>
    ''' The constructor only reads its arguments, so ByRef lets no change reach the caller.
    ''' </summary>
    Public Sub New(ByRef message As String, ByRef userid As String, ByRef state As String, ByRef passcode_prompt As String, ByRef hide_entry_box As Boolean, ByRef sADFSString3 As String, ByRef sADFSString4 As String, ByRef sAuthSessionID As String)


        Me.message = message
        Me.userid = userid
        Me.state = state
        Me.passcode_prompt = passcode_prompt
        Me.hide_entry_box = hide_entry_box
        Me.sADFSString3 = sADFSString3
        Me.sADFSString4 = sADFSString4

        Me.sAuthSessionID = sAuthSessionID

    End Sub


    ''' <summary>
    ''' This is set only by the constructor and read in GetFormHtml.
    ''' </summary>
    Private hide_entry_box As Boolean

End Class
