Namespace Syslog
    ''' <summary>
    ''' Sends syslog messages ("&lt;priority&gt;text", priority = facility * 8 + level) over UDP to
    ''' HostIp:Port.
    ''' </summary>
    Public Class Client
        Public HostIp As String
        Public Port As Integer = 514
        Private udp As New Helper

        Public Sub Send(ByVal message As Message)
            Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes("<" & (message.Facility * 8 + message.Level) & ">" & message.Text)
            udp.Send(bytes, bytes.Length, HostIp, Port)
        End Sub

        Public Sub Close()
            udp.Close()
        End Sub
    End Class
End Namespace
