''' <summary>
''' Supplies the plain-text soft-token replies. getfile maps a requested page name to a template of
''' CRLF-terminated KEY:VALUE lines, and the $NAME$ markers in each template are placeholders to
''' fill in. The error constants are complete RESULT:ERR replies. The shared iProtocolVersion must
''' be set before getfile is called: questions.htm gives the three-question template only when the
''' version is 7200 or more, and gives the two-list template otherwise, including at the default of
''' 0. An unknown name returns an empty string, but questions.txt returns Nothing.
''' </summary>
Module SoftTokenMode
    ' SoftTokenMode is passed via a query string

    Public Const QueryStringPrefix = "SoftTokenMode="

    Public iProtocolVersion As Integer = 0
    Public Function getfile(ByVal sFile As String) As String
        Select Case sFile
            Case "auth.htm"
                Return Auth
            Case "realtime.htm"
                Return Realtime
            Case "accessdenied.htm"
                Return AccessDenied
            Case "getinfo.htm"
                Return GetInfo
            Case "enterpin.htm"
                Return GetInfoPIN
            Case "questions.htm"
                If iProtocolVersion < 7200 Then
                    Return GetInfoQuestions
                Else
                    Return GetInfoQuestions7200
                End If
            Case "complete.htm"
                Return Complete
            Case "error.htm"
                Return ErrorHtm
            Case "redirecthttps.htm"
                Return RedirectHttps
            Case "questions.txt"
                Return Nothing

        End Select
        Return ""
    End Function

    Public Const Auth As String = _
        "RESULT:OK" & vbCrLf & "VERSION:$PROTOCOLVERSION$" & vbCrLf & "$PASSWORDENTRY$" & vbCrLf

    Public Const AuthPasswordEntry As String = "PASSWORD:True" & vbCrLf

    Public Const Realtime As String = _
        "RESULT:OK,CHALLENGE" & vbCrLf & "INPUT:SESSION=$SESSION$" & vbCrLf & "INPUT:userid=$USERID$" & vbCrLf & "PASSCODE:$PASSCODE_INPUT$" & vbCrLf & "PROMPT:$PROMPT$" & vbCrLf

    Public Const AccessDenied As String = "RESULT:OK,DENIED" & vbCrLf & "MESSAGE:$MESSAGE$" & vbCrLf

    Public Const GetInfo As String = _
    "RESULT:OK,GETINFO" & vbCrLf & "INPUT:ACTION=SETINFO" & vbCrLf & "INPUT:DN=$DN$" & vbCrLf & _
    "INPUT:DOMAIN=$DOMAIN$" & vbCrLf & "INPUT:USERCREATEPIN=$USERCREATEPIN$" & vbCrLf & "INPUT:ENROL=$ENROL$" & vbCrLf & "INPUT:GETMBNUMBER=$GETMBNUMBER$" & vbCrLf & _
    "INPUT:SOFTTOKENURL=$SOFTTOKENURL$" & vbCrLf & "INPUT:tokentype=softtoken" & vbCrLf & "$PINHTML$" & vbCrLf & "$QUESTIONS$" & vbCrLf & "MESSAGE:$MESSAGE$" & vbCrLf

    Public Const GetInfoPIN As String = "PINLENGTH:$PINLENGTH$" & vbCrLf & "UPPERCASE:$UPPERCASE$" & vbCrLf & "LOWERCASE:$LOWERCASE$" & vbCrLf

    Public Const GetInfoQuestions As String = "QUESTIONS1:$QUESTIONS1$" & vbCrLf & "QUESTIONS2:$QUESTIONS2$" & vbCrLf

    Public Const GetInfoQuestions7200 As String = "QUESTIONS1:$QUESTIONS1$" & vbCrLf & "QUESTIONS2:$QUESTIONS2$" & vbCrLf & "QUESTIONS3:$QUESTIONS3$" & vbCrLf & "QUESTION1:$QUESTION1$" & vbCrLf & "QUESTION2:$QUESTION2$" & vbCrLf & "QUESTION3:$QUESTION3$" & vbCrLf & "ANSWER1:$ANSWER1$" & vbCrLf & "ANSWER2:$ANSWER2$" & vbCrLf & "ANSWER3:$ANSWER3$" & vbCrLf

    Public Const Complete As String = "RESULT:OK,COMPLETE" & vbCrLf

    Public Const ErrorHtm As String = "RESULT:ERR $MESSAGE$" & vbCrLf

    Public Const RedirectHttps As String = "RESULT:REDIRECTHTTPS" & vbCrLf

    Public Const ErrSoftTokenNotEnabled As String = "RESULT:ERR Soft tokens have not be permitted for use with this server" & vbCrLf
    Public Const ErrSoftTokenLaptopNotEnabled As String = "RESULT:ERR Soft tokens for laptops have not be permitted for use with this server" & vbCrLf
    Public Const ErrSoftTokenProtocolVersion As String = "RESULT:ERR Invalid soft token protocol version" & vbCrLf

End Module
