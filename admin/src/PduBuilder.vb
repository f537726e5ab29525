''' <summary>
''' Builds an SMS PDU as an uppercase hex string: fixed header, number length, nibble-swapped number
''' digits, a three-byte block chosen by bRealTimeCodes, text length, then the text packed at seven
''' bits per character.
''' </summary>
Public Class PduBuilder
    Friend bRealTimeCodes As Boolean
    Dim env As New AppEnvironment
    Public Function create(ByVal sPhone As String, ByVal sMessage As String) As String
        Dim i As Short
        Dim sPDUType As String = "001100"
        Dim sPDU As String
        Dim sSCA As String = "91"
        Dim sPID As String
        Dim sTmp As String = ""
        Dim bytDat As Char()
        Dim bytTemp As Byte
        Dim bytLeft As Byte
        Dim bytRight As Byte
        Dim iMove As Short
        '提供实时的信息，取消发送超时的
        If bRealTimeCodes Then sPID = "00F0AA" Else sPID = "4300AA"
        '前面我们已经把短信格式做好了:
        If sPhone.Length < 16 Then
            ' Length counts digits; 11 digits gives Hex(11) = "B", padded to "0B".
            sPDU = sPDUType + "0" + Hex(sPhone.Length) + sSCA
        Else
            sPDU = sPDUType + Hex(sPhone.Length) + sSCA
        End If

        ' Odd lengths are padded so digits pair up: "12345" gives pairs 12, 34, 5F, written
        ' "2143F5".
        If sPhone.Length Mod 2 <> 0 Then sPhone = sPhone + "F"
        For i = 0 To sPhone.Length / 2 - 1
            sTmp = sTmp + sPhone.Substring(2 * i + 1, 1) + sPhone.Substring(2 * i, 1)
        Next
        sPDU = sPDU + sTmp
        sPDU = sPDU + sPID
        If sMessage.Length < 16 Then
            sPDU = sPDU + "0" + Hex(sMessage.Length) '长度长度
        Else
            sPDU = sPDU + Hex(sMessage.Length) '长度长度
        End If
        '下面做短信内容的部分,首先将内容转化成UNICODE码，并形成字串:
        bytDat = sMessage.ToCharArray()
        ' The extra zero element lets the packing loop read sBytes(i + 1) at the last character.
        Dim sBytes(sMessage.Length) As Byte
        iMove = 0 '右移记数
        sTmp = ""
        For i = 0 To sMessage.Length - 1
            ' Characters above 255 make Convert.ToByte throw.
            sBytes(i) = Convert.ToByte(bytDat(i))
        Next
        For i = 0 To sMessage.Length - 1
            ' For "AB": 0x41 Or (0x42 << 7, truncated to 0) gives 41, then 0x42 >> 1 gives 21, so
            ' "4121".
            bytLeft = CByte((sBytes(i + 1) << (7 - iMove And 7)))
            bytRight = sBytes(i) >> (iMove And 7)
            bytTemp = bytLeft Or bytRight
            If bytTemp < &H10 Then '小于16,也就是说只有一位,前面加0
                sPDU = sPDU + "0" + Hex(bytTemp)
            Else
                sPDU = sPDU + Hex(bytTemp)
            End If
            If iMove = 6 Then 'iMove=0~6
                iMove = 0
                ' After seven characters, the next character's bits are already used, so it is
                ' skipped.
                i = i + 1
                '指针向前挪动1位，不可能会溢出，溢出即末尾非(最后一个)的7位表示要变化，肯定不可能的。同时表示已经丢弃一个字节
            Else
                iMove = iMove + 1
            End If
        Next
        Return sPDU
    End Function
End Class
