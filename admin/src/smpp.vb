' Sends text messages over SMPP through one SmppClient that lives as long as the object. Callers
' set the Friend fields, then call bind, send and disconnect in that order. Each of the three
' returns "OK" or a string starting with "ERROR" instead of throwing. send reads the fields each
' time it runs, so addresses and text can change between sends on one bound client.
Imports FENDANIX.SMS.FENDANIX.SMS

Public Class smpp
    ''' <summary>
    ''' Each instance owns its own logger and client, so separate instances hold separate
    ''' connections.
    ''' </summary>
    Dim mydebug As New mydebug

    Dim client As New SmppClient
    Friend sHost As String
    Friend iPort As Integer
    Friend sSystemID As String
    Friend sPassword As String

    ''' <summary>
    ''' The TON and NPI fields are kept as strings and converted with Byte.Parse in send. A
    ''' non-numeric value or one above 255 raises an error there, and send returns "ERROR ...".
    ''' </summary>
    Friend sSrcAdrTON As String

    Friend sSrcAdrNPI As String

    Friend sSrcAdr As String

    Friend sDestAdrTON As String
    Friend sDestAdrNPI As String
    ''' <summary>
    ''' Given in seconds; bind multiplies it by 1000.
    ''' </summary>
    Friend iTimeout As Integer
    Friend sDestAdr As String
    Friend sMessage As String
    ''' <summary>
    ''' Consulted only when sDataEncoding is empty.
    ''' </summary>
    Friend bRealTimeCodes As Boolean
    Friend bMessageOverwrite As Boolean
    ''' <summary>
    ''' Either a DataCodings member name or a number, parsed by GetDataCoding. A value that does not
    ''' parse falls back to DataCodings.Default.
    ''' </summary>
    Friend sDataEncoding As String

    ''' <summary>
    ''' The result is set by assigning to the function name. The client's own address TON and NPI
    ''' are fixed to 1 here, independent of the source and destination fields.
    ''' </summary>
    Friend Function bind() As String
        On Error GoTo err_
        mydebug.message("a", "smpp: bind called", "")

        client.AddrNpi = Convert.ToByte("1")
        client.AddrTon = Convert.ToByte("1")
        client.SystemType = ""

        ' For example, an iTimeout of 30 gives 30000.
        client.Timeout = iTimeout * 1000

        mydebug.message("a", "smpp: Connecting to server " & sHost & " on port " & iPort, "")
        Dim bConnect As Boolean = client.Connect(sHost, iPort)
        mydebug.message("a", "smpp: Connect() returned " & bConnect.ToString, "")
        mydebug.message("a", "smpp: Status: " & client.Status.ToString, "")


        ' Success is judged by the client Status, not by the Boolean that Connect returned.
        If client.Status = ConnectionStatus.Connected Then
            mydebug.message("a", "smpp: Binding SmppClient for SystemId: " & sSystemID, "")

            Dim lBindStatus As pduBindResp
            lBindStatus = client.Bind(sSystemID, sPassword)
            Select Case lBindStatus.Status
                Case CommandStatus.ESME_ROK
                    mydebug.message("a", "smpp: SmppClient bound OK", "")
                    mydebug.message("a", "smpp: Bind result : system is " & lBindStatus.SystemId & " with status " & lBindStatus.Status.ToString, "")
                    bind = "OK"
                ' On a rejected system ID or password, the client is unbound if bound and
                ' disconnected if still connected. Each case returns its own message, so callers
                ' can tell them apart.
                Case CommandStatus.ESME_RINVSYSID
                    mydebug.message("a", "smpp: Error, Incorrect Gateway UserID (SystemID)", "")
                    If client.Status = ConnectionStatus.Bound Then
                        Dim lUnBindStatus3 As pduUnBindResp = client.UnBind
                    End If
                    If client.Status = ConnectionStatus.Connected Then
                        client.Disconnect()
                    End If
                    bind = "ERROR, Incorrect Gateway UserID (SystemID)"
                    Exit Function

                Case CommandStatus.ESME_RINVPASWD
                    mydebug.message("a", "smpp: Error, Incorrect Gateway Password", "")
                    If client.Status = ConnectionStatus.Bound Then
                        Dim lUnBindStatus3 As pduUnBindResp = client.UnBind
                    End If
                    If client.Status = ConnectionStatus.Connected Then
                        client.Disconnect()
                    End If
                    bind = "ERROR, Incorrect Gateway Password"
                    Exit Function

                ' Any other bind status is reported with its command and status names in the
                ' returned text.
                Case Else
                    mydebug.message("a", "smpp: Error, Bad status returned during Bind : " & lBindStatus.Command.ToString & " with status " & lBindStatus.Status.ToString, "")
                    If client.Status = ConnectionStatus.Bound Then
                        Dim lUnBindStatus2 As pduUnBindResp = client.UnBind
                    End If
                    If client.Status = ConnectionStatus.Connected Then
                        client.Disconnect()
                    End If
                    bind = "ERROR, bad status returned during Bind : " & lBindStatus.Command.ToString & " with status " & lBindStatus.Status.ToString
                    Exit Function
            End Select
        Else
            mydebug.message("a", "smpp: Error, failed to connect to server", "")
            bind = "ERROR, failed to connect to server"
        End If
Exit Function
err_:
    ' A runtime error anywhere in bind closes the client before the description is returned.
    If Err.Number Then
        mydebug.message("a", "smpp: bind.---------- WARNING ERROR " & Err.Description & Err.Number, "")
        closeClient()
        bind = "ERROR, " & Err.Description
    End If
    End Function

    ''' <summary>
    ''' Assumes bind already succeeded, since it does not check the client status itself.
    ''' </summary>
    Friend Function send() As String
        On Error GoTo err_
        mydebug.message("a", "smpp.send called", "")
        mydebug.message("a", "smpp.sSrcAdrTON=" & sSrcAdrTON & " sSrcAdrNPI=" & sSrcAdrNPI & " sDestAdrTON=" & sDestAdrTON & " sDestAdrNPI=" & sDestAdrNPI, "")
        mydebug.message("a", "smpp.sSrcAdr=" & sSrcAdr, "")
        mydebug.message("a", "smpp.sDestAdr=" & sDestAdr, "")
        mydebug.message("a", "smpp.sMessage=" & sMessage, "")
        mydebug.message("a", "smpp.bMessageOverwrite=" & bMessageOverwrite, "")

        Dim eDataCoding As DataCodings
        eDataCoding = GetDataCoding()
        mydebug.message("a", "smpp.coding:" & eDataCoding.ToString, "")

        Dim eSubmitMode As SubmitMode
        eSubmitMode = GetSubmitMode()
        mydebug.message("a", "smpp.mode:" & eSubmitMode.ToString, "")

        Dim SubmittedSms As List(Of SubmitSm)
        ' Every PDU in the returned list gets the same validity period and, when overwrite is set,
        ' the same ProtocolId.
        SubmittedSms = client.PrepareSubmit(eSubmitMode, Byte.Parse(sSrcAdrTON), Byte.Parse(sSrcAdrNPI), sSrcAdr, Byte.Parse(sDestAdrTON), Byte.Parse(sDestAdrNPI), sDestAdr, eDataCoding, sMessage)

        For Each Sms As SubmitSm In SubmittedSms
            ' Validity is two days after the UTC time now: twelve date and time digits, then
            ' "000+", making the 16-character absolute time form of SMPP.
            Sms.ValidityPeriod = DateTime.UtcNow.AddDays(2D).ToString("yyMMddHHmmss000+")
            If bMessageOverwrite Then
                Sms.ProtocolId = 67
            End If
        Next
        ' An empty list would make Item(0) raise an error, which ends in err_ with "ERROR " plus
        ' the description.
        mydebug.message("a", "smpp.ProtocolID set to " & SubmittedSms.Item(0).ProtocolId.ToString, "")

        Dim lSubmitSmResp As List(Of SubmitSmResp) = client.Submit(SubmittedSms)

        ' Only the first response decides the result; a later response is not inspected.
        If lSubmitSmResp.Count > 0 AndAlso lSubmitSmResp.Item(0).Status = CommandStatus.ESME_ROK Then
            mydebug.message("a", "smpp.Message sent OK", "")
            mydebug.message("a", "smpp.MessageID=" & lSubmitSmResp.Item(0).MessageId, "")
            send = "OK"
        ElseIf lSubmitSmResp.Count = 0 Then
            mydebug.message("a", "smpp.Error sending message, no response", "")
            send = "ERROR sending message, no response"
        Else
            mydebug.message("a", "smpp.Error sending message, Error=" & lSubmitSmResp(0).Status.ToString, "")
            send = "ERROR sending message Error=" & lSubmitSmResp(0).Status.ToString
        End If
Exit Function
err_:
    If Err.Number Then
        mydebug.message("a", "smpp.send.---------- WARNING ERROR " & Err.Description & Err.Number, "")
        send = "ERROR " & Err.Description
    End If
    End Function

    ''' <summary>
    ''' Returns "OK" only when the unbind succeeds. When the client is not bound, it returns an
    ''' error but still disconnects below if the connection is open.
    ''' </summary>
    Friend Function disconnect() As String
        On Error GoTo err_
        mydebug.message("a", "smpp.disconnect called", "")
        If client.Status = ConnectionStatus.Bound Then
            mydebug.message("a", "Unbinding SmppClient", "")
            Dim lUnBindStatus As pduUnBindResp = client.UnBind
            If lUnBindStatus.Status <> CommandStatus.ESME_ROK Then
                mydebug.message("a", "Bad status returned during UnBind : " & lUnBindStatus.Command.ToString & " with status " & lUnBindStatus.Status.ToString, "")
                disconnect = "ERROR, Bad status returned during UnBind : " & lUnBindStatus.Command.ToString & " with status " & lUnBindStatus.Status.ToString
                client.Disconnect()
            Else
                mydebug.message("a", "SmppClient unbound", "")
                mydebug.message("a", "UnBind result with status " & lUnBindStatus.Status.ToString, "")
                disconnect = "OK"
            End If
        Else
            disconnect = "ERROR, client isn't bound"
        End If
        If client.Status = ConnectionStatus.Connected Then
            client.Disconnect()
        End If
Exit Function
err_:
    If Err.Number Then
        mydebug.message("a", "smpp.disconnect.---------- WARNING ERROR " & Err.Description & Err.Number, "")
        disconnect = "ERROR, " & Err.Description
        ' Going on reaches the Disconnect calls, so the connection is still closed.
        Resume Next
    End If
    End Function

    ''' <summary>
    ''' Best effort: an error is only logged, so bind's error handler can call this without raising
    ''' again.
    ''' </summary>
    Private Sub closeClient()
        Try
            If client.Status = ConnectionStatus.Bound Then
                client.UnBind()
            End If
            If client.Status = ConnectionStatus.Connected Then
                client.Disconnect()
            End If
        Catch ex As Exception
            mydebug.message("a", "smpp.closeClient.error:" & ex.Message, "")
        End Try
    End Sub

    ''' <summary>
    ''' Always returns SubmitMode.Default.
    ''' </summary>
    Private Function GetSubmitMode() As SubmitMode
        GetSubmitMode = SubmitMode.Default
    End Function
    ''' <summary>
    ''' Empty sDataEncoding gives Default, or UnicodeFlashSMS when bRealTimeCodes is set. Otherwise
    ''' Enum.Parse accepts a case-sensitive member name such as "UnicodeFlashSMS", or a numeric
    ''' string such as "8". An unknown name throws, and GoTo err_ then returns Default.
    ''' </summary>
    Private Function GetDataCoding() As DataCodings
        Try
            If sDataEncoding = "" Then
                If Not bRealTimeCodes Then
                    mydebug.message("a", "GetDataCoding.using Default", "")
                    GetDataCoding = DataCodings.Default
                Else
                    mydebug.message("a", "GetDataCoding.using UnicodeFlashSMS", "")
                    GetDataCoding = DataCodings.UnicodeFlashSMS
                End If
            Else
                mydebug.message("a", "GetDataCoding.using sDataEncoding:" & sDataEncoding, "")
                GetDataCoding = [Enum].Parse(GetType(DataCodings), sDataEncoding)
            End If
        Catch ex As Exception
            mydebug.message("a", "GetDataCoding.error:" & ex.Message, "")
            GoTo err_
        End Try
        Exit Function
err_:
        Return DataCodings.Default
    End Function

    ''' <summary>
    ''' Empty or odd-length input returns Nothing, and Nothing input throws on Length. For example,
    ''' "0AFF" gives the two bytes 0x0A and 0xFF. The division is exact because the length is even,
    ''' and a non-hex pair makes Byte.Parse throw.
    ''' </summary>
    Public Shared Function HexStringToByteArray(ByVal str As String) As Byte()
        If str.Length = 0 OrElse str.Length Mod 2 <> 0 Then
            Return Nothing
        End If
        Dim bytesLength As Integer = str.Length / 2
        Dim bytes As Byte() = New Byte(bytesLength - 1) {}
        Dim i As Integer = 0
        Do While i < bytesLength
            bytes(i) = Byte.Parse(str.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
            i += 1
        Loop
        Return bytes
    End Function
End Class
