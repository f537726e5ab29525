''' <summary>
''' Derives key material from a caller-supplied string. getkey appends a generated sequence to that
''' string and uses it to decrypt a stored key, taken from sKeyFromLdap or, when that is empty, from
''' the file named by sconfig. getkey2 appends a different sequence and returns the SHA-256 hash of
''' the result. Both methods extend the caller's string through ByRef. Runtime errors are logged
''' through mydebug, and execution resumes at the next statement.
''' </summary>
Friend Class secure
    Public sconfig As String
    Friend sKeyFromLdap As String = ""


    Public Function getkey(ByRef sTmp As String) As String
        On Error GoTo err_
        Dim mydebug As New mydebug

        Dim aa As String
        Dim bb As String
        Dim ii As Double
        Dim nn As Double
        Dim flag As Integer = 8

        ' flag runs from 8 through 51, so there are 44 passes, and each pass appends two computed
        ' numbers with fixed separators.
        Do Until flag > 51
            nn = flag ^ 9 / 1953124999999992
            ii = flag ^ 18 / 4576794457039584
            sTmp = sTmp & nn.ToString & "dQKGDy" & ii.ToString & "anP2cp"
            flag = flag + 1
        Loop

        sTmp = sTmp & "qgcanx"

        aa = "Gqj47hg"
        aa = aa + "£q568rPs47d"
        bb = "egv6j98sxsq356hbw67jke"
        bb = bb + "3$c&)12Za|1@gs"
        aa = sTmp & bb & aa & "4%3fdgnrW!anP2cpbMKw!31SzJr3W,Gqj47hgD)+>DfREqdWaB£dsZ"

        Dim sKey As String = ""
        ' An empty sKeyFromLdap means the key is read from the file path held in sconfig.
        If sKeyFromLdap = "" Then
            sKey = getfile(sconfig)
        Else
            sKey = sKeyFromLdap
        End If

        Dim sc As New scrypt
        ' Keys carrying the 9-character "SECRYPTV1" prefix are AES-decrypted, keyed by the SHA-256
        ' hash of the extended sTmp, after Mid drops the prefix.
        If Left(sKey, 9) = "SECRYPTV1" Then
            Dim skey2 As String
            skey2 = Mid(sKey, 10)
            Dim aes As New AesCipher
            Return aes.DecryptStrStr(skey2, sc.HashSha256(sTmp), True)
        Else
            If Len(sKey) > 0 Then
                ' Otherwise the first character is dropped before scrypt.Decrypt uses sTmp.
                sKey = sKey.Substring(1, sKey.Length - 1)
                Return sc.Decrypt(sKey, sTmp)
            Else
                Return -1
            End If
        End If
        Exit Function
err_:
        If Err.Number <> 0 Then
            mydebug.message("a", "secure.getkey---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    Friend Function getkey2(ByRef sTmp As String) As String
        On Error GoTo err_
        Dim mydebug As New mydebug

        Dim bb As String
        Dim ii As Double
        Dim nn As Double
        Dim flag As String

        nn = 7969885477389242.0#
        ii = 5

        ' ii takes the odd values 5 through 83, giving 40 passes; nn decreases cumulatively.
        Do Until ii > 83
            nn = nn - ii ^ 51 / 47532137198103900
            ii = ii + 2
            sTmp = sTmp & nn.ToString & "rTyDsw3R6HsYfd68sQ17f" & (ii ^ 8 / 3475849309023.0#).ToString & "Ei85Gsuw2rimhbds@q"
        Loop

        sTmp = sTmp & "swSPa6DmEgYe&yFFw3rXrtdhsnftiruHfslpwP3Sa9Q"

        bb = "Ei85Gsuw2rimhbds@q"
        bb = bb + "rgUyodfrw3eswQeWwq"
        flag = "fjdksmf936fuds5rrWdDCklgytD"
        flag = flag + "hYdwsq4tDzQ98fd3Wk29B"
        bb = sTmp & flag & bb & "3eY5tS35fwoeojkig4hrtkserHP92QxpqFHqwe7hnfdseFP40w&cl24if7tfEwegpdsertG5Ei85Gsuw2rimhbds@qd6tudWWq7t8Fswertqe&yFFw3rXrtdhsnfti"
        Dim sc As New scrypt
        ' Commas become periods, so numbers formatted with a comma decimal separator hash the same
        ' as with a period.
        sTmp = sTmp.Replace(",", ".")
        Return sc.HashSha256(sTmp)
        Exit Function
err_:
        If Err.Number <> 0 Then
            mydebug.message("a", "secure.getkey2---------- WARNING ERROR " & Err.Description, "")
            Resume Next
        End If
    End Function

    ''' <summary>
    ''' Returns the whole file as one string.
    ''' </summary>
    Private Function getfile(ByRef sFile As String) As String

        Dim sThreadID As String
        sThreadID = "[" & Threading.Thread.CurrentThread.ManagedThreadId.ToString & "]"

        Dim reader As New IO.StreamReader(sFile)
        Dim sData As String
        sData = reader.ReadToEnd
        reader.Close()

        Return sData

    End Function

End Class
