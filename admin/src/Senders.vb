' Keeps a list of mail senders with an ENABLED or DISABLED status, and a separate tally of domains
' with counts. Both are held in two files under the data directory's CONTROL folder: SENDERS is
' stored encrypted and UNUSED is plain text. Every public method first calls init, which finds the
' install directory in the registry, reads local.ini for the data directory, fetches the master
' key and loads both files into sSenders and sUnused. The method then edits the text line by line
' in memory, rebuilds it and writes the whole file back. Each method returns "OK" or an error
' message string.
Option Explicit On

Imports System.IO
Imports Microsoft.Win32

''' <summary>
''' Because every public method reloads all fields through init, the fields only carry data from the
''' most recent call and never hold edits across calls.
''' </summary>
Public Class Senders
    ''' <summary>
    ''' Copied into mydebug at the start of each init, so a change takes effect on the next public
    ''' call.
    ''' </summary>
    Public bDebug As Boolean
    ''' <summary>
    ''' Master key fetched by init; init accepts it only when it is at least 32 characters long, and
    ''' it is used both to decrypt and to encrypt SENDERS.
    ''' </summary>
    Private sKey As String
    Private mysecure As New secure
    Private oCrypt As New scrypt
    Private mydebug As New mydebug
    Private envm As EnvironmentConfig
    Private sSenders As String
    Private sUnused As String
    ''' <summary>
    ''' Value of DataDirectory from local.ini; file paths append \CONTROL\ to it directly, so it
    ''' should not end with a backslash.
    ''' </summary>
    Private sDataDir As String
    ''' <summary>
    ''' Stores the configuration reference passed in; none of the methods below reads it.
    ''' </summary>
    Public Sub New(ByRef envm As EnvironmentConfig)
        Me.envm = envm
    End Sub
    ' _______________________________________
    Public Function Delete(Sender As String) As String
        ' Any runtime error jumps to eh, which logs it, and Resume Next continues with the
        ' statement after the one that failed, so the function runs on to a later return value.
        ' All public methods share this pattern.
        On Error GoTo eh
        'Delete a line with ENABLED
        '@abc.com,ENABLED
        If InStr(Sender, "@") = 0 Then
            mydebug.message("a", "Delete.ERR, No @ in Sender, exitting")
            Delete = "ERR, No @ in Sender"
            Exit Function
        End If
        Sender = Sender.ToLower
        Dim bFound As Boolean = False
        ' Reloads the key, sSenders and sUnused from disk; any text other than OK is an error
        ' message that is passed straight back to the caller.
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "Delete.Init Error " & sResult)
            Delete = sResult
            Exit Function
        End If
        mydebug.message("a", "Delete.Called with Sender=" & Sender)
        ' Splitting gives the header line first and, because the text ends in CR LF, an empty last
        ' element.
        Dim aLines() As String = Split(sSenders, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            ' Lines without @ are skipped, so the SENDERS header and blank lines are never
            ' changed.
            If InStr(sLine, "@") <> 0 Then
                If sLine.StartsWith(Sender & ",") Then
                    aLines(i) = ""
                    mydebug.message("a", "Delete.deleting sender " & Sender)
                    bFound = True
                End If
            End If
        Next
        ' When nothing matched, the result is OK and the file is left unwritten.
        If bFound = False Then
            mydebug.message("a", "Delete.Sender not found")
            Delete = "OK"
            Exit Function
        End If
        'Blank out sSenders, rewrite it from aLines
        sSenders = ""
        For i = 0 To aLines.GetUpperBound(0)
            If aLines(i) <> "" Then
                sSenders = sSenders & aLines(i) & vbCrLf
            End If
        Next
        mydebug.message("a", "Delete.Encrypting SENDERS")
        ' Encrypts with the key init loaded; the next init decrypts with the same key and checks
        ' for the SENDERS header.
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "Delete.Updating SENDERS file")
        ' The writer replaces the whole existing file with the new encrypted text.
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            Delete = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        bFound = True
        Delete = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "Delete.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    ' _______________________________________
    Public Function Enable(Sender As String) As String
        ' Same error pattern as Delete: failures are logged and execution continues with the next
        ' statement.
        On Error GoTo eh
        'Enable a line that is present
        '@abc.com,ENABLED
        If InStr(Sender, "@") = 0 Then
            mydebug.message("a", "Enable.ERR, No @ in Sender, exitting")
            Enable = "ERR, No @ in Sender"
            Exit Function
        End If
        Sender = Sender.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "Enable.Init Error " & sResult)
            Enable = sResult
            Exit Function
        End If
        mydebug.message("a", "Enable.Called with Sender=" & Sender)
        Dim aLines() As String = Split(sSenders, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                If sLine.StartsWith(Sender & ",") Then
                    ' The whole line is replaced, so a DISABLED entry, or one with any other text
                    ' after the comma, becomes exactly sender,ENABLED.
                    aLines(i) = Sender & ",ENABLED"
                    mydebug.message("a", "Enable.Enabling sender " & Sender)
                    bFound = True
                End If
            End If
        Next
        If bFound = False Then
            mydebug.message("a", "Enable.Sender not found, adding")
            ' The new line lands on its own line only because the loaded text already ends in CR
            ' LF, which every rewrite in this class ensures.
            sSenders = sSenders & Sender & ",ENABLED" & vbCrLf
        Else
            'Blank out sSenders, rewrite it from aLines
            sSenders = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sSenders = sSenders & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "Enable.Encrypting SENDERS")
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "Enable.Updating SENDERS file")
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            Enable = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        Enable = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "Enable.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    ' _______________________________________
    Public Function Disable(Sender As String) As String
        ' Mirrors Enable with DISABLED; an unknown sender is added as disabled rather than
        ' refused.
        On Error GoTo eh
        'Disable a line that is present
        '@abc.com,DISABLED
        If InStr(Sender, "@") = 0 Then
            mydebug.message("a", "Disable.ERR, No @ in Sender, exitting")
            Disable = "ERR, No @ in Sender"
            Exit Function
        End If
        Sender = Sender.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "Disable.Init Error " & sResult)
            Disable = sResult
            Exit Function
        End If
        mydebug.message("a", "Disable.Called with Sender=" & Sender)
        Dim aLines() As String = Split(sSenders, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                If sLine.StartsWith(Sender & ",") Then
                    ' Any status after the comma is replaced with DISABLED.
                    aLines(i) = Sender & ",DISABLED"
                    mydebug.message("a", "Disable.Disabling sender " & Sender)
                    bFound = True
                End If
            End If
        Next
        If bFound = False Then
            mydebug.message("a", "Disable.Sender not found, adding")
            ' Relies on the loaded text ending with CR LF, as in Enable.
            sSenders = sSenders & Sender & ",DISABLED" & vbCrLf
        Else
            'Blank out sSenders, rewrite it from aLines
            sSenders = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sSenders = sSenders & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "Disable.Encrypting SENDERS")
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "Disable.Updating SENDERS file")
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            Disable = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        Disable = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "Disable.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    'Adds a sender enabled
    Public Function Add(Sender As String) As String
        ' For the same input this produces the same file as Enable; only the log messages differ.
        On Error GoTo eh
        'Either Enables an existing sender, or adds a new one
        '@abc.com,ENABLED
        If InStr(Sender, "@") = 0 Then
            mydebug.message("a", "Add.ERR, No @ in Sender, exitting")
            Add = "ERR, No @ in Sender"
            Exit Function
        End If
        Sender = Sender.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "Add.Init Error " & sResult)
            Add = sResult
            Exit Function
        End If
        mydebug.message("a", "Add.Called with Sender=" & Sender)
        Dim aLines() As String = Split(sSenders, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        ' These are the same steps as Enable: a matching line is switched to ENABLED, and otherwise
        ' a new line is appended.
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                If sLine.StartsWith(Sender & ",") Then
                    aLines(i) = Sender & ",ENABLED"
                    mydebug.message("a", "Add.Sender already exists, enabling " & Sender)
                    bFound = True
                End If
            End If
        Next
        If bFound = False Then
            mydebug.message("a", "Add.Sender not found, adding")
            sSenders = sSenders & Sender & ",ENABLED" & vbCrLf
        Else
            'Blank out sSenders, rewrite it from aLines
            sSenders = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sSenders = sSenders & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "Add.Encrypting SENDERS")
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "Add.Updating SENDERS file")
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            Add = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        Add = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "Add.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    'Adds a domain to available unconfigured list, adding or up the count
    Public Function AddDomain(Domain As String, Count As Integer) As String
        ' Adds Count to the tally for a domain in UNUSED, or creates the tally line. Domain is
        ' given without @ because the code adds @ in front; unlike the domain methods below, this
        ' method does not check for @.
        On Error GoTo eh
        '@abc.com,1
        If Domain.Length = 0 Then
            mydebug.message("a", "AddDomain.ERR, Domain must contain at least one character, exitting")
            AddDomain = "ERR, Domain must contain at least one character"
            Exit Function
        End If
        ' Zero and negative counts are refused, so an existing tally can only grow.
        If Count < 1 Then
            mydebug.message("a", "AddDomain.ERR, Count must be larger that zero, exitting")
            AddDomain = "ERR, Count must be larger that zero"
            Exit Function
        End If
        Domain = Domain.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "AddDomain.Init Error " & sResult)
            AddDomain = sResult
            Exit Function
        End If
        mydebug.message("a", "AddDomain Called with Domain=" & Domain & " and Count=" & Count)
        ' Works only on the plain UNUSED text; SENDERS is loaded by init but not changed here.
        Dim aLines() As String = Split(sUnused, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        Dim iCount As Integer
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                mydebug.message("a", "AddDomain.checking line " & sLine)
                If sLine.StartsWith("@" & Domain) Then
                    ' Reads the number after the first comma: for @abc.com,3 the comma is at
                    ' position 9, so Mid from position 10 gives 3.
                    iCount = CType(Mid(sLine, InStr(sLine, ",") + 1), Integer)
                    mydebug.message("a", "AddDomain.Existing Domain Count=" & iCount)
                    ' With an existing count of 3 and Count 2, the line becomes @abc.com,5.
                    aLines(i) = "@" & Domain & "," & (iCount + Count)
                    mydebug.message("a", "AddDomain.Updated to " & aLines(i))
                    bFound = True
                End If
            End If
        Next
        If bFound = False Then
            mydebug.message("a", "AddDomain.Domain name not found, adding @" & Domain & "," & Count)
            ' A new domain is appended as @domain,Count, for example @abc.com,1.
            sUnused = sUnused & "@" & Domain & "," & Count & vbCrLf
        Else
            sUnused = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sUnused = sUnused & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "AddDomain.Updating UNUSED file")
        ' UNUSED is written as plain text, with no encryption step, and overwrites the previous
        ' file.
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\UNUSED")
        oSWs.Write(sUnused)
        oSWs.Close()
        If oSWs Is Nothing Then
            AddDomain = "ERR, Could not write UNUSED file"
            Exit Function
        End If
        AddDomain = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "AddDomain.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    Public Function DeleteDomain(Domain As String) As String
        ' Removes a domain in two passes: first its tally lines in UNUSED, then every SENDERS line
        ' for that domain, both addresses and the domain entry. It writes both files in that
        ' order, even when nothing matched.
        On Error GoTo eh
        '@abc.com,1

        'first unused
        If Domain.Length = 0 Then
            mydebug.message("a", "DeleteDomain.ERR, Domain must contain at least one character, exitting")
            DeleteDomain = "ERR, Domain must contain at least one character"
            Exit Function
        End If
        ' Refused because the code adds @ itself; a@b would be searched as @a@b.
        If InStr(Domain, "@") > 0 Then
            mydebug.message("a", "DeleteDomain.ERR, Domain must NOT contain @")
            DeleteDomain = "ERR, Domain must NOT contain @"
            Exit Function
        End If
        Domain = Domain.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "DeleteDomain.Init Error " & sResult)
            DeleteDomain = sResult
            Exit Function
        End If
        mydebug.message("a", "DeleteDomain.Called with Domain=" & Domain)
        ' The first pass matches UNUSED lines starting with @ followed by the domain.
        Dim aLines() As String = Split(sUnused, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                mydebug.message("a", "DeleteDomain.checking line " & sLine)
                If sLine.StartsWith("@" & Domain) Then
                    aLines(i) = ""
                    mydebug.message("a", "DeleteDomain.Found line in UNUSED, deleting")
                    bFound = True
                End If
            End If
        Next
        ' When nothing matched, sUnused keeps its loaded text and is still written back below.
        If bFound = False Then
            mydebug.message("a", "DeleteDomain.Domain name not found in UNUSED")
        Else
            sUnused = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sUnused = sUnused & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "DeleteDomain.Updating UNUSED file")
        Dim oSWu As New StreamWriter(sDataDir & "\CONTROL\UNUSED")
        oSWu.Write(sUnused)
        oSWu.Close()
        If oSWu Is Nothing Then
            DeleteDomain = "ERR, Could not write UNUSED file"
            Exit Function
        End If

        'Now senders
        aLines = Split(sSenders, vbCrLf)
        bFirst = False
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                mydebug.message("a", "DeleteDomain.checking line " & sLine)
                If InStr(aLines(i), "@" & Domain & ",") <> 0 Then
                    aLines(i) = ""
                    mydebug.message("a", "DeleteDomain.Found line in SENDERS, deleting")
                    bFound = True
                End If
            End If
        Next
        If bFound = False Then
            mydebug.message("a", "DeleteDomain.Domain name not found in SENDERS")
        Else
            sSenders = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sSenders = sSenders & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "Add.Encrypting SENDERS")
        ' SENDERS is re-encrypted and written after UNUSED has already been written.
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "Add.Updating SENDERS file")
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            DeleteDomain = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        DeleteDomain = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "DeleteDomain.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    Public Function EnableDomain(Domain As String) As String
        ' Sets every SENDERS line for the domain to ENABLED. Unlike Enable, it never adds a line
        ' when the domain has none, and it still rewrites the file with the unchanged text.
        On Error GoTo eh
        If Domain.Length = 0 Then
            mydebug.message("a", "EnableDomain.ERR, Domain must contain at least one character, exitting")
            EnableDomain = "ERR, Domain must contain at least one character"
            Exit Function
        End If
        If InStr(Domain, "@") > 0 Then
            mydebug.message("a", "EnableDomain.ERR, Domain must NOT contain @")
            EnableDomain = "ERR, Domain must NOT contain @"
            Exit Function
        End If
        Domain = Domain.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "EnableDomain.Init Error " & sResult)
            EnableDomain = sResult
            Exit Function
        End If
        mydebug.message("a", "EnableDomain.Called with Domain=" & Domain)
        Dim aLines() As String = Split(sSenders, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        Dim sUser As String
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                ' The comma after the domain limits matches to that exact domain, whether the line
                ' is an address or the @domain entry itself.
                If InStr(sLine, "@" & Domain & ",") > 0 Then
                    sUser = Left(sLine, InStr(sLine, ",") - 1)
                    mydebug.message("a", "EnableDomain.Enabling sender " & sUser)
                    aLines(i) = sUser & ",ENABLED"
                    bFound = True
                End If
            End If
        Next
        ' When nothing matched, sSenders keeps its loaded text and is encrypted and written back
        ' unchanged.
        If bFound = False Then
            mydebug.message("a", "EnableDomain.Domain not found")
        Else
            'Blank out sSenders, rewrite it from aLines
            sSenders = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sSenders = sSenders & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "EnableDomain.Encrypting SENDERS")
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "EnableDomain.Updating SENDERS file")
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            EnableDomain = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        EnableDomain = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "EnableDomain.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    Public Function DisableDomain(Domain As String) As String
        ' Mirrors EnableDomain, setting every matching line to DISABLED and adding none.
        On Error GoTo eh
        If Domain.Length = 0 Then
            mydebug.message("a", "DisableDomain.ERR, Domain must contain at least one character, exitting")
            DisableDomain = "ERR, Domain must contain at least one character"
            Exit Function
        End If
        If InStr(Domain, "@") > 0 Then
            mydebug.message("a", "DisableDomain.ERR, Domain must NOT contain @")
            DisableDomain = "ERR, Domain must NOT contain @"
            Exit Function
        End If
        Domain = Domain.ToLower
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "DisableDomain.Init Error " & sResult)
            DisableDomain = sResult
            Exit Function
        End If
        mydebug.message("a", "DisableDomain.Called with Domain=" & Domain)
        Dim aLines() As String = Split(sSenders, vbCrLf)
        Dim bFirst As Boolean = False
        Dim sLine As String
        Dim i As Integer
        Dim sUser As String
        For i = 0 To aLines.GetUpperBound(0)
            sLine = aLines(i)
            If InStr(sLine, "@") <> 0 Then
                If InStr(sLine, "@" & Domain & ",") > 0 Then
                    ' Same address extraction as EnableDomain: the text before the first comma.
                    sUser = Left(sLine, InStr(sLine, ",") - 1)
                    mydebug.message("a", "DisableDomain.Enabling sender " & sUser)
                    aLines(i) = sUser & ",DISABLED"
                    bFound = True
                End If
            End If
        Next
        If bFound = False Then
            mydebug.message("a", "DisableDomain.Domain not found")
        Else
            'Blank out sSenders, rewrite it from aLines
            sSenders = ""
            For i = 0 To aLines.GetUpperBound(0)
                If aLines(i) <> "" Then
                    sSenders = sSenders & aLines(i) & vbCrLf
                End If
            Next
        End If
        mydebug.message("a", "DisableDomain.Encrypting SENDERS")
        Dim sEncrypt As String = oCrypt.Encrypt(sSenders, sKey)
        mydebug.message("a", "DisableDomain.Updating SENDERS file")
        Dim oSWs As New StreamWriter(sDataDir & "\CONTROL\SENDERS")
        oSWs.Write(sEncrypt)
        oSWs.Close()
        If oSWs Is Nothing Then
            DisableDomain = "ERR, Could not write SENDERS file"
            Exit Function
        End If
        DisableDomain = "OK"
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "DisableDomain.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Returns the decrypted SENDERS text, including its header line. An init failure returns the
    ''' error message in the same string. Successful results always start with SENDERS, since init
    ''' checks for it, so a result without that start is an error.
    ''' </summary>
    Public Function ListSenders() As String
        On Error GoTo eh
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "ListSenders.Init Error " & sResult)
            ListSenders = sResult
            Exit Function
        End If
        mydebug.message("a", "ListSenders.Called")
        mydebug.message("a", "ListSenders.Returning sSenders, Size=" & sSenders.Length)
        ListSenders = sSenders
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "ListSenders.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function
    ''' <summary>
    ''' Returns the plain UNUSED text, which is empty when init has just created the file; an init
    ''' failure returns the error message instead.
    ''' </summary>
    Public Function ListUnused() As String
        On Error GoTo eh
        Dim bFound As Boolean = False
        Dim sResult As String = init()
        If sResult <> "OK" Then
            mydebug.message("a", "ListUnused.Init Error " & sResult)
            ListUnused = sResult
            Exit Function
        End If
        mydebug.message("a", "ListUnused.Called")
        mydebug.message("a", "ListUnused.Returning sUnused, Size=" & sUnused.Length)
        ListUnused = sUnused
        Exit Function
eh:
        If Err.Number <> 0 Then
            mydebug.message("a", "ListUnused.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Loads state in a fixed order, and each step needs the one before: registry install
    ''' directory, then local.ini, then the DataDirectory setting, then the master key, then SENDERS
    ''' and UNUSED. On the first failure it returns a message, and it returns OK only when all steps
    ''' have run.
    ''' </summary>
    Private Function init() As String
        On Error GoTo eh
        'Read the registry and the local.ini file, then load the SENDERS and UNUSED files
        mydebug.bDebug = bDebug
        mydebug.sDebugFile = "admin.txt"
        mydebug.message("a", "init.opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server")
        Dim keybase As Object
        Dim sInstallDir As String
        ' Opens the key read-only; the False argument requests no write access.
        keybase = Registry.LocalMachine.OpenSubKey("Software\\LorviLin\\Security Server", False)
        If Not keybase Is Nothing Then
            ' The value is joined directly with file names, so it must end with a separator:
            ' C:\App\ gives C:\App\local.ini.
            sInstallDir = CType(keybase.GetValue("InstallDir", 0), String)
            keybase.Close()
        Else
            mydebug.message("a", "init.Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server")
            init = "Error opening Registry key HKEY_LOCAL\SOFTWARE\LorviLin\Security Server"
            Exit Function
        End If
        mydebug.message("a", "init.sInstallDir=" & sInstallDir)
        'Get CONFIG file
        Dim sData As String = getfile(sInstallDir & "local.ini")
        ' If getfile throws, eh logs the error and resumes after this statement, leaving sData as
        ' Nothing. In VB, Nothing compares equal to an empty string, so a missing file and an
        ' empty file both take this branch.
        If sData = "" Then
            mydebug.message("a", "init.Error opening " & sInstallDir & "local.ini")
            init = "Error opening " & sInstallDir & "local.ini"
            Exit Function
        End If
        'Get datadir from CONFIG
        Dim aIniLines() As String = Split(sData, vbCrLf)
        Dim sLine As String
        For Each sLine In aIniLines
            ' Skips comments, section headers and blank lines; InStr returns a nonzero position
            ' when the line has an equals sign, and that counts as true.
            If Left(sLine, 1) <> "#" And Left(sLine, 1) <> "[" And sLine <> "" And InStr(sLine, "=") Then
                ' The name must match DataDirectory exactly, including case, with no spaces before
                ' the equals sign. DataDirectory=D:\data gives D:\data, and a later matching line
                ' overrides an earlier one.
                If Left(sLine, InStr(sLine, "=") - 1) = "DataDirectory" Then
                    sDataDir = Mid(sLine, InStr(sLine, "=") + 1)
                End If
            End If
        Next
        mydebug.message("a", "init.sDataDir=" & sDataDir)
        'Get the master key
        mysecure.sconfig = sInstallDir & "config.db"
        sKey = mysecure.getkey("CONFIG_KEY_PLACEHOLDER")
        ' Len of Nothing is 0, so a missing key fails here as well as a short one.
        If Len(sKey) < 32 Then
            mydebug.message("a", "init.Failed to get Master Key")
            init = "Failed to get Master key"
            Exit Function
        End If
        'Get control file
        Dim sFileData As String = getfile(sDataDir & "\CONTROL\SENDERS")
        ' A missing or empty SENDERS file stops init, as with local.ini; this class only writes
        ' SENDERS after init has succeeded, so it cannot create the first one.
        If sFileData = "" Then
            mydebug.message("a", "init.Error opening " & sDataDir & "\CONTROL\SENDERS")
            init = "Error opening control file " & sDataDir & "\CONTROL\SENDERS"
            Exit Function
        End If
        mydebug.message("a", "init.decrypting senders")
        sSenders = oCrypt.Decrypt(sFileData, sKey)
        ' The header serves as the check that the key and the file belong together; text that does
        ' not decrypt to it is refused before any method edits it.
        If Not sSenders.StartsWith("SENDERS") Then
            mydebug.message("a", "init.ERROR Decrypting SENDERS, got:" & sSenders)
            init = "Error Decrypting Senders"
            Exit Function
        End If
        mydebug.message("a", "init.getting UNUSED")
        'Get UNUSED
        On Error Resume Next
        Dim oSr As New StreamReader(sDataDir & "\CONTROL\UNUSED")
        If Err.Number <> 0 Then
            mydebug.message("a", "init.error opening " & sDataDir & "\CONTROL\UNUSED, creating new UNUSED file")
            ' Create a file.
            Dim f As Integer = FreeFile()
            FileOpen(f, sDataDir & "\CONTROL\UNUSED", OpenMode.Output)
            FileClose(f)
            sUnused = ""
        Else
            sUnused = oSr.ReadToEnd
            oSr.Close()
        End If
        init = "OK"
        Exit Function
eh:
        ' Reached only by errors before the switch to Resume Next; execution continues after the
        ' failing statement, so the checks that follow report the failure.
        If Err.Number <> 0 Then
            mydebug.message("a", "init.---------- WARNING ERROR " & Err.Description)
            Resume Next
        End If
        Exit Function
    End Function

    'Reads a file and returns it in a string
    Private Function getfile(ByRef sFile As String) As String
        Dim oSR As New StreamReader(sFile)
        mydebug.message("a", "getfile.opening file " & sFile)
        getfile = oSR.ReadToEnd
        oSR.Close()
    End Function


End Class
