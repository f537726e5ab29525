Imports System.IO
''' <summary>
''' Holds one stored message and removes it from its encrypted control files. Set the public fields
''' before calling Delete or Cleanup.
''' </summary>
Friend Class Message

    Public sMessageID As String
    Public sRecipient As String
    Public sMailBoxID As String
    Public sMailBoxDir As String
    Public sMessageDir As String
    Public sFlag As String
    Dim oCrypt As New scrypt
    Dim mydebug As New mydebug
  
    Dim secommon As secommon
    Private envm As EnvironmentConfig
    Public Sub New(ByRef envm As EnvironmentConfig)
        Me.envm = envm
        secommon = New secommon(envm)
    End Sub

    '=====================================================================
    '=====================================================================
    Public Sub [Delete]()
        ' Any error is logged, and the remaining steps are skipped.
        On Error GoTo ErrorHandler
        Dim sFile As String
        Dim sMailBoxFile As String
        Dim sContent As String
        Dim aFile() As String
        Dim sMessageQueue As String, sRecipientList As String
        Dim sItemToRemove As String
        Dim iFileNo As Integer

        mydebug.message("a", "message.delete. Deleting Message " & sMessageID, "")

        'Get contents of user control file
        sFile = sMessageDir & "\" & sMessageID & "\" & "CONTROL"

        ' Without the message CONTROL file nothing is changed, not even the mailbox control file.
        If Not File.Exists(sFile) Then
            mydebug.message("a", "message.delete.no control file found ignoring this request", "")
            Exit Sub
        End If
        If sFlag = "STORE" Then
            'Remove the message from the mailbox control file. 
            sMailBoxFile = sMailBoxDir & "\" & sMailBoxID & "_CTL"

            mydebug.message("a", "message.delete.Removing " & sMessageID & " From MESSAGE_LIST in file " & sMailBoxFile, "")

            sContent = getfile(sMailBoxFile)
            sContent = oCrypt.Decrypt(sContent, AppEnvironment.sKey)
            mydebug.message("a", "message.delete.Decrypted file=" & sContent, "")

            'Split the control file into its lines
            aFile = Split(sContent, vbCrLf)
            'Get the list of messages waiting, located at  array aFile[5]
            sMessageQueue = aFile(5)
            'Remove the single message from the list, with a space + message ID sMessageID 
            sMessageQueue = Replace(sMessageQueue, " " & sMessageID, "")
            ' Replace removes every occurrence of space plus ID, so an ID that is the start of a
            ' longer ID is cut from that one too.
            mydebug.message("a", "message.delete.Updated MESSAGE_LIST=" & sMessageQueue, "")
            'Update the mailbox control file data
            aFile(5) = sMessageQueue

            sContent = Join(aFile, vbCrLf)
            sContent = oCrypt.Encrypt(sContent, AppEnvironment.sKey)
            iFileNo = FreeFile()
            ' Output mode truncates the file. PrintLine adds a line break after the encrypted
            ' text.
            FileOpen(iFileNo, sMailBoxFile, OpenMode.Output)
            PrintLine(iFileNo, sContent)
            FileClose(iFileNo)
        End If
        'Remove from recipient list
        mydebug.message("a", "message.delete.Removing " & sRecipient & " From RECIPIENT_LIST in file " & sFile, "")
        sContent = getfile(sFile)
        sContent = oCrypt.Decrypt(sContent, AppEnvironment.sKey)
        aFile = Split(sContent, vbCrLf)
        'Get the list of recipients waiting, array location 1
        ' The line is "RECIPIENT_LIST:" followed by the entries, each ending in one space.
        Dim sLabel As String = Left(aFile(1), InStr(aFile(1), ":"))
        sRecipientList = Mid(aFile(1), Len(sLabel) + 1)
        If sFlag = "STORE" Then
            ' In STORE mode the entries are the recipient followed by one space.
            sRecipientList = Mid(Replace(" " & sRecipientList, " " & sRecipient & " ", " "), 2)
        Else
            ' This takes the first entry "recipient:..." up to and including the next space. For
            ' example, "a:1 bob:2 c:3 " with recipient "bob" gives "bob:2 ", which leaves "a:1 c:3 ".
            Dim iStart As Integer = InStr(" " & sRecipientList, " " & sRecipient & ":")
            If iStart > 0 Then sItemToRemove = Mid(sRecipientList, iStart)
            sItemToRemove = Left(sItemToRemove, InStr(sItemToRemove, " "))
            ' If no space follows the match, Left returns an empty string and the list stays
            ' unchanged.
            If Len(sItemToRemove) > 0 Then
                sRecipientList = Mid(Replace(" " & sRecipientList, " " & sItemToRemove, " "), 2)
            End If
        End If

        mydebug.message("a", "message.delete.Updated RECIPIENT_LIST=" & sRecipientList, "")

        aFile(1) = sLabel & sRecipientList
        sContent = Join(aFile, vbCrLf)
        sContent = oCrypt.Encrypt(sContent, AppEnvironment.sKey)
        iFileNo = FreeFile()
        FileOpen(iFileNo, sMessageDir & "\" & sMessageID & "\CONTROL", OpenMode.Output)
        PrintLine(iFileNo, sContent)
        FileClose(iFileNo)

        Exit Sub
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "message.delete.---------- WARNING ERROR " & Err.Description, "")
            Exit Sub
        End If
    End Sub ' /message.Delete

    '=====================================================================
    '=====================================================================
    Public Sub Cleanup()
        On Error GoTo ErrorHandler
        Dim sMessageControlFile As Object
        Dim sFile As String
        Dim sContent As String
        Dim aFile() As String
        Dim sRecipientList As Object

        'Get contents of user control file
        sMessageControlFile = sMessageDir & "\" & sMessageID & "\" & "CONTROL"
        If Not File.Exists(sMessageControlFile) Then
            mydebug.message("a", "message.cleanup.no control file found ignoring this request", "")
            Exit Sub
        End If

        sFile = getfile(sMessageControlFile)
        sContent = sFile
        sContent = oCrypt.Decrypt(sContent, AppEnvironment.sKey)

        'Split the control file into its lines
        aFile = Split(sContent, vbCrLf)
        'Get the list of recipients waiting, array location 1
        sRecipientList = aFile(1)
        ' A recipient list shorter than 16 characters counts as empty, and the whole message
        ' folder is wiped.
        If Len(sRecipientList) < 16 Then
            'Delete folder
            Dim sDir As String
            sDir = sMessageDir & "\" & sMessageID & "\"

            mydebug.message("a", "message.cleanup.No recipients left, deleting message " & sDir, "")

            secommon.WipeDir(sDir)
        End If

        Exit Sub
ErrorHandler:
        If Err.Number <> 0 Then
            mydebug.message("a", "message.cleanup.---------- WARNING ERROR " & Err.Description, "")
            Exit Sub
        End If
    End Sub   ' /message.Cleanup
    '=====================================================================
    '=====================================================================
    Private Function getfile(ByRef sFile As String) As String

        Dim sFileContent As String
        Dim oFileReader As StreamReader
        oFileReader = New StreamReader(sFile)

        mydebug.message("a", "getfile.opening file " & sFile, "")
        sFileContent = oFileReader.ReadToEnd
        oFileReader.Close()

        Return sFileContent
    End Function
    '=====================================================================

End Class
