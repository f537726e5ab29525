' Appends timestamped lines to a file under c:\DEBUG\ named by the shared sDebugFile, only while
' the shared bDebug is true. message takes a mode string: "o" and "c" write start and finish
' banners, and "a" writes one message line, first creating the file with a start banner if missing
' and restarting it once it exceeds 5,000,000 bytes. Errors inside message are skipped by On Error
' Resume Next.
Imports System.IO

Public Class mydebug

    ''' <summary>
    ''' message compares the mode as a string ("o", "c", "a") and does not use this enum.
    ''' </summary>
    Public Enum sMode
        o 'open
        c 'close
        a 'append
    End Enum

    Public Shared sPassword_list As String = ""
    ''' <summary>
    ''' Shared, so setting it through any instance turns logging on or off for all of them.
    ''' </summary>
    Public Shared bDebug As Boolean
    Public Shared sDebugFile As String


    Sub message(ByRef sMode As String, ByRef sMessage As String)

        On Error Resume Next

        If bDebug = True Then
            Dim sDEBUG_path As String = "c:\DEBUG\"
            Dim sDEBUG_file As String = sDEBUG_path & sDebugFile
            If sMode = "o" Then
                ' File number 1 is opened and closed within each step, so it is free again before
                ' the next write.
                FileOpen(1, sDEBUG_file, OpenMode.Append)
                PrintLine(1, ControlChars.NewLine & " ################# Debug Started " & Today & " " & TimeOfDay & "###################")
                FileClose(1)
            End If
            If sMode = "c" Then
                FileOpen(1, sDEBUG_file, OpenMode.Append)
                PrintLine(1, " ############### Debug Finished " & Today & " " & TimeOfDay & "##################" & ControlChars.NewLine)
                FileClose(1)
            End If
            If (sMode = "a") Then
                Dim fi As FileInfo = Nothing
                If Not File.Exists(sDEBUG_file) Then FileOpen(1, sDEBUG_file, OpenMode.Output) : PrintLine(1, ControlChars.NewLine & " ################# Debug Started " & Today & " " & TimeOfDay & "###################") : FileClose(1)
                fi = New FileInfo(sDEBUG_file)
                'if filesize is > 5Mb then delete started over
                If fi.Length > 5000000 Then
                    fi.Delete()
                    FileOpen(1, sDEBUG_file, OpenMode.Output)
                    PrintLine(1, TimeOfDay & " File reached limit of 5Mb, deleted and started new one")
                    FileClose(1)
                End If


                Dim utf8 As System.Text.Encoding = System.Text.Encoding.GetEncoding("utf-8")
                ' The second argument appends rather than overwrites, and each line is written as
                ' UTF-8.
                Dim sr As New StreamWriter(sDEBUG_file, True, utf8)
                sr.Write(TimeOfDay() & ":" & Now.Millisecond & " " & sMessage & vbNewLine)
                sr.Close()

            End If
        End If

    End Sub
End Class
