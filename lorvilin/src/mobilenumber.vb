''' <summary>
''' Mobile number clean-up by the domain's MobileNumber* rules.
''' </summary>
Public Class mobilenumber
    Private mydebug As New mydebug

    ''' <summary>
    ''' Gives in sNumber the digits of sMobile in international form, without "+": "+", spaces,
    ''' the text between sRemoveBetween1 and sRemoveBetween2 and each character of sRemoveChar are
    ''' dropped; a leading sRemoveLeadingNumbers is replaced by sReplaceLeadingNumber (else a
    ''' leading 0 by the country code); a number shorter than iTooShortCCLength1 gets
    ''' sTooShortCountryCode1 in front, any other one the country code when it lacks it. Returns
    ''' False with the reason in sMessage when the result holds other than digits or is shorter
    ''' than iMinLength or longer than 18 digits.
    ''' </summary>
    Public Function cleanupnumber(ByVal sMobile As String, ByRef sNumber As String, ByRef sMessage As String, ByVal sCountryCode As String, ByVal iMinLength As Integer, ByVal sRemoveBetween1 As String, ByVal sRemoveBetween2 As String, ByVal sRemoveChar As String, ByVal sRemoveLeadingNumbers As String, ByVal sReplaceLeadingNumber As String, ByVal sTooShortCountryCode1 As String, ByVal iTooShortCCLength1 As Integer) As Boolean
        sNumber = Replace(Replace(sMobile, " ", ""), Chr(160), "")
        If sNumber.StartsWith("+") Then sNumber = sNumber.Substring(1)
        If sRemoveBetween1 <> "" And sRemoveBetween2 <> "" Then
            Dim iStart As Integer = InStr(sNumber, sRemoveBetween1)
            Dim iEnd As Integer = InStr(iStart + 1, sNumber, sRemoveBetween2)
            If iStart > 0 And iEnd > iStart Then sNumber = Left(sNumber, iStart - 1) & Mid(sNumber, iEnd + Len(sRemoveBetween2))
        End If
        For Each c As Char In If(sRemoveChar, "")
            sNumber = Replace(sNumber, c, "")
        Next
        For Each c As Char In sNumber
            If Not Char.IsDigit(c) Then
                sMessage = "ERROR Mobile Number Invalid, contains " & c
                mydebug.message("a", "mobilenumber.cleanupnumber." & sMessage, "")
                Return False
            End If
        Next
        If sRemoveLeadingNumbers <> "" AndAlso sNumber.StartsWith(sRemoveLeadingNumbers) Then
            sNumber = sReplaceLeadingNumber & sNumber.Substring(sRemoveLeadingNumbers.Length)
        ElseIf sNumber.StartsWith("0") Then
            sNumber = sCountryCode & sNumber.Substring(1)
        End If
        If sTooShortCountryCode1 <> "" And sNumber.Length < iTooShortCCLength1 Then
            sNumber = sTooShortCountryCode1 & sNumber
        ElseIf Not sNumber.StartsWith(sCountryCode) Then
            sNumber = sCountryCode & sNumber
        End If
        If sNumber.Length < iMinLength Then
            sMessage = "ERROR Mobile Number Must Be At Least " & iMinLength & " Digits"
            Return False
        End If
        If sNumber.Length > 18 Then
            sMessage = "ERROR Mobile Number Most Not Be Longer That 18 Digits"
            Return False
        End If
        mydebug.message("a", "mobilenumber.cleanupnumber.cleaned mobile number=" & sNumber, "")
        Return True
    End Function
End Class
