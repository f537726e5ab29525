' Stand-in for the third-party SerialNET component (SerialNET.Port, SerialNET.License and its
' Parity/StopBits/Handshake enums) that admin Handler_Modem drives a GSM modem with. Only the members
' the handler calls, on the framework's System.IO.Ports.SerialPort: COM<n> is /dev/ttyS<n-1> here,
' or the device named by the SERIALNET_DEVICE environment variable; SERIALNET_DEVICE=tcp:<host>:<port>
' makes the line a TCP connection instead (to the modem stand-in stubs/modem/modem.py: Mono cannot
' open a pseudo-terminal as a serial port).
Public Enum Parity
    None
    Odd
    Even
End Enum
Public Enum StopBits
    One
    Two
End Enum
Public Enum Handshake
    None
    RequestToSend
    XOnXOff
End Enum

Public Class License
    Public LicenseKey As String
End Class

Public Class Port
    Implements IDisposable
    Public ComPort As Integer
    Public BaudRate As Integer = 9600
    Public Parity As Parity = Parity.None
    Public StopBits As StopBits = StopBits.One
    Public Handshake As Handshake = Handshake.None
    Public DTR As Boolean
    Public RTS As Boolean
    Private sp As IO.Ports.SerialPort
    Private tcp As Net.Sockets.TcpClient

    ''' <summary>Opens (True) or closes (False) the port.</summary>
    Public Property Enabled As Boolean
        Get
            Return (sp IsNot Nothing AndAlso sp.IsOpen) OrElse (tcp IsNot Nothing AndAlso tcp.Connected)
        End Get
        Set(value As Boolean)
            If value Then
                Dim sDevice As String = Environment.GetEnvironmentVariable("SERIALNET_DEVICE")
                If String.IsNullOrEmpty(sDevice) Then sDevice = "/dev/ttyS" & (ComPort - 1)
                If sDevice.StartsWith("tcp:") Then
                    tcp = New Net.Sockets.TcpClient(sDevice.Split(":"c)(1), CInt(sDevice.Split(":"c)(2)))
                    Return
                End If
                sp = New IO.Ports.SerialPort(sDevice, BaudRate, CType([Enum].Parse(GetType(IO.Ports.Parity), Parity.ToString), IO.Ports.Parity), 8,
                                             If(StopBits = StopBits.Two, IO.Ports.StopBits.Two, IO.Ports.StopBits.One))
                sp.Handshake = CType([Enum].Parse(GetType(IO.Ports.Handshake), Handshake.ToString), IO.Ports.Handshake)
                sp.DtrEnable = DTR
                sp.RtsEnable = RTS
                sp.Open()
            ElseIf sp IsNot Nothing Then
                sp.Close()
            ElseIf tcp IsNot Nothing Then
                tcp.Close()
            End If
        End Set
    End Property

    Public Sub Purge()
        If tcp IsNot Nothing Then
            Received()
            Return
        End If
        sp.DiscardInBuffer()
        sp.DiscardOutBuffer()
    End Sub

    Public Sub Write(ByVal s As String)
        If tcp IsNot Nothing Then
            Dim b = Text.Encoding.ASCII.GetBytes(s)
            tcp.GetStream().Write(b, 0, b.Length)
            Return
        End If
        sp.Write(s)
    End Sub

    ''' <summary>Reads what arrives within the timeout (ms); iCount 0 means whatever is there.</summary>
    Public Function Read(ByVal iCount As Integer, ByVal iTimeout As Integer) As String
        Dim sb As New Text.StringBuilder
        Dim tEnd As Date = Now.AddMilliseconds(iTimeout)
        Do While Now < tEnd AndAlso (iCount = 0 OrElse sb.Length < iCount)
            If Waiting() > 0 Then
                sb.Append(Received())
                If iCount = 0 Then Threading.Thread.Sleep(100) : If Waiting() = 0 Then Exit Do
            Else
                Threading.Thread.Sleep(20)
            End If
        Loop
        Return sb.ToString
    End Function

    Private Function Waiting() As Integer
        Return If(tcp IsNot Nothing, tcp.Available, sp.BytesToRead)
    End Function

    Private Function Received() As String
        If tcp Is Nothing Then Return sp.ReadExisting()
        If tcp.Available = 0 Then Return ""
        Dim b(tcp.Available - 1) As Byte
        Return Text.Encoding.ASCII.GetString(b, 0, tcp.GetStream().Read(b, 0, b.Length))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If tcp IsNot Nothing Then tcp.Close()
        If sp IsNot Nothing Then sp.Dispose()
    End Sub
End Class
