Imports System.IO
Imports System.Security

''' <summary>
''' Provides miscellaneous helper methods
''' </summary>
Public NotInheritable Class Misc
    ''' <summary>
    ''' The private constructor stops instances being created, because every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Converts the stream to an array of Bytes, the perfered method is to keep the stream open and use Read
    ''' </summary>
    Public Shared Function ToByteArray(stream As Stream) As Byte()
        ' The stream is copied in 32 KB chunks.
        Const kBufferSize As Integer = 32768
        Dim buffer As Byte() = New Byte(kBufferSize - 1) {}
        Using ms = New MemoryStream()
            Do
                Dim read As Int32 = stream.Read(buffer, 0, buffer.Length)
                ' Reading starts at the stream's current position. The stream is neither rewound
                ' nor closed, and only a zero read ends the loop.
                If read <= 0 Then
                    ' End of stream - we are done
                    Return ms.ToArray()
                End If
                ms.Write(buffer, 0, read)
            Loop
        End Using
    End Function
    ''' <summary>
    ''' Performs a multi-byte search
    ''' </summary>
    ''' <param name="searchWithin">Bytes to search within</param>
    ''' <param name="searchFor">Bytes to look for within searchWithin</param>
    ''' <returns>The index of searchWithin that searchFor was found, or -1 if not found</returns>
    Public Shared Function IndexOf(searchWithin As Byte(), searchFor As Byte(), startIndex As Int32) As Int32
        Dim index As Int32 = 0
        ' searchFor must hold at least one byte, because searchFor(0) is read.
        Dim startPos As Int32 = Array.IndexOf(searchWithin, searchFor(0), startIndex)

        If startPos <> -1 Then
            While (startPos + index) < searchWithin.Length
                If searchWithin(startPos + index) = searchFor(index) Then
                    index += 1
                    If index = searchFor.Length Then
                        Return startPos
                    End If
                Else
                    ' On a mismatch, the search restarts at the next occurrence of the first byte.
                    ' For example, {1,2} in {1,1,2} fails at index 0 and then matches at 1.
                    startPos = Array.IndexOf(searchWithin, searchFor(0), startPos + 1)
                    If startPos = -1 Then
                        Return -1
                    End If
                    index = 0
                End If
            End While
        End If

        ' Also reached when searchWithin ends part way through a match.
        Return -1
    End Function
End Class
''' <summary>
''' Interface for reporting errors and statuses back to host application
''' </summary>
Public MustInherit Class report_interfacer
    ''' <summary>
    ''' The host application implements these members to receive HTML, status text and progress
    ''' values.
    ''' </summary>
    Public MustOverride Sub setHTML(ByVal html As String)
    Public MustOverride Sub setStatus(ByVal status As String)
    Public MustOverride Sub setProgress(ByVal value As Integer)
    Public MustOverride Sub setProgressMax(ByVal value As Integer)
End Class
