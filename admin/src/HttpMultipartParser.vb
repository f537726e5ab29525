Imports System.IO
Imports System.Text

''' <summary>
''' Reads a multipart/form-data POST body (the NFC icon and customer config uploads): the uploaded
''' files and the plain form fields beside them.
''' </summary>
Public Class HttpMultipartParser
    ''' <summary>
    ''' The constructor fills both collections in a single pass over the body, and when the content
    ''' type has no boundary they stay empty.
    ''' </summary>
    Public Files As New List(Of PostedFile)
    Public Parameters As New Specialized.NameValueCollection

    Public Class PostedFile
        Public Name As String
        Public Filename As String
        Public FileContents As Byte()
        Public ContentType As String
        Public Length As Integer
    End Class

    Public Sub New(ByVal body As Byte(), ByVal sContentType As String)
        Dim i As Integer = sContentType.IndexOf("boundary=", StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Exit Sub
        ' Everything after "boundary=" (9 characters), with quotes trimmed, becomes the delimiter,
        ' prefixed with "--" as it appears in the body.
        Dim boundary As Byte() = Encoding.ASCII.GetBytes("--" & sContentType.Substring(i + 9).Trim(""""c))
        Dim crlf2 As Byte() = {13, 10, 13, 10}
        Dim pos As Integer = Misc.IndexOf(body, boundary, 0)
        Do While pos >= 0
            ' Skips the delimiter and the CRLF that ends its line.
            Dim partStart As Integer = pos + boundary.Length + 2
            Dim nextPos As Integer = Misc.IndexOf(body, boundary, partStart)
            ' The closing delimiter has no delimiter after it, so the loop stops there.
            If nextPos < 0 Then Exit Do
            Dim headEnd As Integer = Misc.IndexOf(body, crlf2, partStart)
            ' A part whose blank line falls after the next delimiter is skipped, but scanning
            ' still moves on.
            If headEnd > 0 AndAlso headEnd < nextPos Then
                Dim head As String = Encoding.UTF8.GetString(body, partStart, headEnd - partStart)
                ' Content runs from after the blank line to before the CRLF preceding the next
                ' delimiter; e.g. headEnd=100, nextPos=120 gives 120-2-104=14 bytes.
                Dim data As Byte() = New Byte(Math.Max(nextPos - 2 - (headEnd + 4), 0) - 1) {}
                Array.Copy(body, headEnd + 4, data, 0, data.Length)
                Dim sName As String = HeaderValue(head, "name=""")
                Dim sFile As String = HeaderValue(head, "filename=""")
                ' A part without a filename is a plain form field.
                If sFile Is Nothing Then
                    Parameters.Add(sName, Encoding.UTF8.GetString(data))
                Else
                    Dim ct As String = ""
                    For Each line As String In head.Split(New String() {vbCrLf}, StringSplitOptions.None)
                        ' 13 is the length of "Content-Type:"; the last matching header line wins.
                        If line.StartsWith("Content-Type:", StringComparison.OrdinalIgnoreCase) Then ct = line.Substring(13).Trim()
                    Next
                    Files.Add(New PostedFile With {.Name = sName, .Filename = sFile, .FileContents = data, .ContentType = ct, .Length = data.Length})
                End If
            End If
            pos = nextPos
        Loop
    End Sub

    Private Shared Function HeaderValue(ByVal head As String, ByVal key As String) As String
        ' Adding 2 skips "; "; a miss yields -1+2=1, caught below, and the value runs to the next
        ' quote.
        Dim i As Integer = head.IndexOf("; " & key, StringComparison.OrdinalIgnoreCase) + 2
        If i < 2 Then Return Nothing
        Dim j As Integer = head.IndexOf(""""c, i + key.Length)
        Return head.Substring(i + key.Length, j - i - key.Length)
    End Function
End Class
