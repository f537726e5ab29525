Imports System.IO

Class billing

    Dim mydebug As New mydebug
    Public bDebug As Boolean
    Public sDataDir As String

    ''' <summary>
    ''' Appends one comma-separated record to a monthly file under sDataDir\Billing, with one folder
    ''' per mail domain.
    ''' </summary>
    Sub Add(ByRef sSender As String, ByRef sMessageID As String, ByRef sRecipient As String, ByRef sMobile As String, ByRef bReply As Boolean)

        On Error GoTo ErrorHandler
        Dim sTag = "[" & Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        ' The debug flag is copied on every call, so changes to bDebug apply to the next message.
        mydebug.bDebug = bDebug
        Dim domain As String
        If bReply = True Then
            domain = Mid(sRecipient, InStr(sRecipient, "@") + 1)
        Else
            domain = Mid(sSender, InStr(sSender, "@") + +1)
        End If
        mydebug.message("a", sTag & "billing.domain name=" & domain, "")
        If Directory.Exists(sDataDir & "\Billing\" & domain) = False Then
            Directory.CreateDirectory(sDataDir & "\Billing\" & domain)
        End If

        ' The month is not zero-padded, so month 3 gives "-3.txt".
        Dim sFileName = sDataDir & "\Billing\" & domain & "\" & Today.Year & "-" & Today.Month & ".txt"
        mydebug.message("a", sTag & "billing.log file=" & sFileName, "")

        Dim sType = ""
        If bReply Then
            sType = "REPLY"
        End If
        ' sType follows sMobile with no separator, so reply records end with the method followed
        ' by "REPLY".
        Dim sLine = sSender & "," & Today & "-" & TimeOfDay & ",MessageID=" & sMessageID & ",Recipient=" & sRecipient & _
                                                                 ",Authentication Method=" & sMobile & sType
        mydebug.message("a", sTag & "billing.Add Logging " & sLine, "")
        Dim nFileNumber = FreeFile()
        ' Append mode creates the file if it does not exist.
        FileOpen(nFileNumber, sFileName, OpenMode.Append, OpenAccess.Default)
        PrintLine(nFileNumber, sLine)
        FileClose(nFileNumber)
        Exit Sub

ErrorHandler:
        If Err.Number Then
            mydebug.message("a", sTag & "billing.add.---------- WARNING ERROR " & Err.Description, "")
            ' After logging the error, execution resumes at the statement after the one that
            ' failed.
            Resume Next
        End If

    End Sub

End Class
