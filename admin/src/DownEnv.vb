Imports System
Imports System.Threading
Imports System.Text
Imports System.Collections

Imports System.Web
Imports System.Xml.Serialization
Imports System.IO
Imports System.Collections.Specialized
Imports System.Security
Imports System.Security.Principal
Imports System.Security.Permissions
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel
Imports System.Net

Class web

    ' sURL is the Full URL by which we access the required web service
    Friend sURL As String

    ' sData is a string of any POST Data that will be passed onto the web service
    Friend sData As String

    ' sStatus will be populated with the standard HttpWebResponseStatus returned from the web service
    ' Normally this will be "200 OK" so you can do a simple comparison to see if we have success
    Friend sStatus As String

    ' sGetPost specifies whether this is a GET or a POST request
    ' Obviously if its a GET you should make sure that you URLEncode the query string
    Friend sGetPost As String

    ' sContentType lets you specify what content type you want to pass to the web service
    ' Normally we just use the default which is application/x-www-form-urlencoded
    Friend sContentType As String

    ' sProxy is the Host Proxy in the form myproxy.net:8080
    ' Leave as Blank ie "" to not use a Proxy (usually not required)
    Friend sProxy As String

    ' sProxyUserID is the Proxy UserID required when logging into the Proxy
    ' Leave as Blank ie "" if you do NOT require to login to the Proxy
    Friend sProxyUserID As String

    ' sProxyPassword is the Proxy Password required when logging into the Proxy
    ' Leave as Blank ie "" if you do NOT require to login to the Proxy (in which case you should leave
    ' the above UserID empty as well - you don't need a UserID if you don't have a Password !)
    Friend sProxyPassword As String

    ' lTimeout is a global time limit long variable that we use to set the global Web Timeout
    ' Essentially this sets how long we will wait for the Web Service to respond
    Friend lTimeout As Long

    ' UseClientCert switches on the use of Client Certificates - these are losely equivalient
    ' to passwords for a web service and are used for authentication purposes. Often these are
    ' supplied with ID cards to give the most secure form of two factor authentication.
    ' Lastly, you will also need the sClientCertFile setting with the .cer file and path
    Friend bUseClientCert As Boolean

    ' UseBasicAuth is for Basic Web Authentication, not to be confused with Form Based Authentication
    ' If enabled you should also set sGatewayUserID and sGatewayPassword 
    Friend bUseBasicAuth As Boolean

    ' UseMD5Hash has no relavence to this SDK - please ignore it
    Friend bUseMD5Hash As Boolean

    ' GatewayUserID and GatewayPassword are for Basic Web Authentication only
    ' If you are using a Web Form to sign on then these settings have no relevance
    Friend sGatewayUserID As String
    Friend sGatewayPassword As String

    ' sClientCertFile e.g. "c:\certs\cert.cer" should be supplied along with some hard cash by your bank or credit issuer :o)
    Friend sClientCertFile As String

    ' bHttpWebRequest_bKeepAlive is to prevent Session Resets - default is set to TRUE
    Friend bHttpWebRequest_bKeepAlive As Boolean = True

    ' bHttpWebRequest_bExpect100Continue has no relevance to this SDK - please ignore it
    Friend bHttpWebRequest_bExpect100Continue As Boolean = True

    ' bHttpWebRequest_bUnsafeHeaderParsing has no relevance to this SDK - please ignore it
    Friend bHttpWebRequest_bUnsafeHeaderParsing As Boolean = False

    ' AdditionalHeaders can be populated with any additional name/value pairs that you want to
    ' include within the Web Request Header - not generally required
    Friend AdditionalHeaders As New Hashtable

    ' ResponseHeaders will be populated with a name/value pair for each http header that
    ' was returned by the Web Server - not generally required
    Friend ResponseHeaders As New Hashtable

    Private mydebug As New mydebug

    Friend Function [send](Optional ByRef AllowedResponseCodes() As String = Nothing) As String
        On Error GoTo Halt
        mydebug.message("a", "web.send called", "")

        Dim sErrDescription As String

        sStatus = "999, Unknown Error"
        sErrDescription = "" 'default error to return...

        ' Use our certificate policy for SSL
        Net.ServicePointManager.CertificatePolicy = New TrustCert
        Net.ServicePointManager.Expect100Continue = False

        mydebug.message("a", "web.send.URL=" & sURL, "")


        'First set of variables needed to set up our http connection
        Dim objHttpRequest As HttpWebRequest
        Dim objHttpResponse As HttpWebResponse

        '**** Create the Web Request ****
        objHttpRequest = Net.WebRequest.Create(sURL)

        'Check if web request was created OK
        If Err.Number Then
            sStatus = "0"
            sErrDescription = Err.Description
            mydebug.message("a", "web.send.WebRequest.Create Error " & sErrDescription, "")
            Return sErrDescription
        End If

        'Check if the object is there
        If objHttpRequest Is Nothing Then
            sStatus = "0"
            sErrDescription = "Request object null"
            mydebug.message("a", "web.send.WebRequest.Create returned Null", "")
            Return sErrDescription
        End If

        objHttpRequest.UserAgent = "LorviLin"
        '**** Set the Method to be Sent ****
        objHttpRequest.Method = sGetPost
        mydebug.message("a", "web.send.Send Method=" & sGetPost, "")

        'Load Client cert file
        If bUseClientCert Then
            mydebug.message("a", "web.send.using client cert file " & sClientCertFile, "")
            On Error Resume Next
            Dim clientcert As X509Certificate = X509Certificate.CreateFromCertFile(sClientCertFile)

            'Check if the certificate was loaded OK
            If Err.Number Then
                sStatus = "0"
                sErrDescription = Err.Description
                mydebug.message("a", "web.Certificate.Error " & sErrDescription, "")
                Return sErrDescription
            End If
            On Error GoTo Halt

            objHttpRequest.ClientCertificates.Add(clientcert)
        End If

        'Basic Web Server Authentication
        If bUseBasicAuth Then
            Dim objTmpCredCache As CredentialCache = New CredentialCache
            objTmpCredCache.Add(New Uri(sURL), "Basic", New NetworkCredential(sGatewayUserID, sGatewayPassword))
            objHttpRequest.Credentials = objTmpCredCache
        End If

        '**** Set ContentType of the Request ****
        If sContentType = "" Then
            objHttpRequest.ContentType = "application/x-www-form-urlencoded"
        Else
            objHttpRequest.ContentType = sContentType
        End If
        mydebug.message("a", "web.send.content type=" & objHttpRequest.ContentType, "")

        ' -- timeout
        If lTimeout = 0 Then
            lTimeout = 60
            mydebug.message("a", "web.send.timeout can't be 0, using 60 seconds", "")
        End If
        objHttpRequest.Timeout = (lTimeout * 1000)
        objHttpRequest.ReadWriteTimeout = (lTimeout * 1000)
        mydebug.message("a", "web.send.timeout (seconds)=" & lTimeout, "")

        '//Used when sending via a proxy server
        If Not sProxy = "" Then
            Dim enhProxy As New WebProxy("http://" & sProxy & "/", True)
            mydebug.message("a", "web.send.Using Proxy Settings " & sProxy, "")
            If Not sProxyUserID = "" Then
                Dim objTmpCredCache As CredentialCache = New CredentialCache
                objTmpCredCache.Add(New Uri("http://" & sProxy & "/"), "Basic", New NetworkCredential(sProxyUserID, sProxyPassword))
                enhProxy.Credentials = objTmpCredCache
                mydebug.message("a", "web.send.Proxy UserId=" & sProxyUserID, "")
                mydebug.message("a", "web.send.Proxy Password=********", "")
            Else
                mydebug.message("a", "web.send.No UserID setup for this proxy, assuming no authentication required", "")
            End If
            objHttpRequest.Proxy = enhProxy
        Else
            objHttpRequest.Proxy = GlobalProxySelection.GetEmptyWebProxy()
            mydebug.message("a", "web.send.No Proxy Set", "")
        End If
        objHttpRequest.KeepAlive = bHttpWebRequest_bKeepAlive
        mydebug.message("a", "web.send.Proxy KeepAlive=" & bHttpWebRequest_bKeepAlive, "")


        For Each me1 In AdditionalHeaders.Keys
            objHttpRequest.Headers.Add(me1, AdditionalHeaders(me1))
        Next
        If sGetPost = "POST" Then
            'We set the variable that will hold our data..
            Dim sPostData As String
            'Too much testing end to end!
            If sData = "" Then
                mydebug.message("a", "web.send.No POST DATA!", "")
                sStatus = "0"
                Return "No POST data"
            End If
            sPostData = sData
            mydebug.message("a", "web.send.Posting The Following ", sPostData)

            Dim objUTFEncoding As New System.Text.UTF8Encoding
            Dim RequestBytes() As Byte = objUTFEncoding.GetBytes(sPostData)

            ' Set the content length of the string being posted
            objHttpRequest.ContentLength = RequestBytes.Length

            Dim requestStream As System.IO.Stream
            ' -- protected : 25/10/2014
            On Error Resume Next
            requestStream = objHttpRequest.GetRequestStream()
            If Err.Number <> 0 Then
                sStatus = "0"
                sErrDescription = Err.Description
                mydebug.message("a", "web.send.Error " & sErrDescription, "")
                Return sErrDescription
            End If

            ' Send the data to the webserver
            requestStream.Write(RequestBytes, 0, RequestBytes.Length)
            requestStream.Close()
            On Error GoTo Halt
        End If

        ' No errors occured in submitting data so check what the server has to say...

        Dim i As Integer
        mydebug.message("a", "web.send.Request headers(" & objHttpRequest.Headers.Count.ToString() & ") :", "")
        For i = 0 To (objHttpRequest.Headers.Count - 1)
            mydebug.message("a", "web.send.    " & objHttpRequest.Headers.Keys(i).ToString() & ": " & CType(objHttpRequest.Headers, System.Collections.Specialized.NameValueCollection)(i).ToString(), "")
        Next i

        mydebug.message("a", "web.send.Sending request...", "")
        On Error Resume Next
        objHttpResponse = objHttpRequest.GetResponse
        If objHttpResponse IsNot Nothing Then
            mydebug.message("a", "web.send.Response headers (" & objHttpResponse.Headers.Count.ToString() & ") :", "")
            For i = 0 To (objHttpResponse.Headers.Count - 1)
                mydebug.message("a", "web.send.    " & objHttpResponse.Headers.Keys(i).ToString() & ": " & CType(objHttpResponse.Headers, System.Collections.Specialized.NameValueCollection)(i).ToString(), "")
                ResponseHeaders(objHttpResponse.Headers.Keys(i).ToString()) = CType(objHttpResponse.Headers, System.Collections.Specialized.NameValueCollection)(i).ToString()
            Next i
        End If
        If Err.Number Then
            sStatus = "0"
            sErrDescription = Err.Description
            mydebug.message("a", "web.send.Error " & sErrDescription, "")

            Dim we As WebException = TryCast(Err.GetException(), System.Net.WebException)
            If we IsNot Nothing Then
                mydebug.message("a", "web.send.WebException: " & we.Status.ToString(), "")
                Dim cx As Exception = we
                Do While cx.InnerException IsNot Nothing
                    mydebug.message("a", "web.send.InnerException: [" & cx.GetType().ToString() & "] " & cx.Message, "")
                    cx = cx.InnerException
                Loop
            End If

            If (AllowedResponseCodes IsNot Nothing) AndAlso (we IsNot Nothing) Then
                mydebug.message("a", "web.send.WebException: " & we.Status.ToString(), "")

                If we.Status = WebExceptionStatus.ProtocolError Then
                    mydebug.message("a", "web.send.ProtocolError ignored", "")
                    objHttpResponse = CType(we.Response, System.Net.HttpWebResponse)
                    Err.Clear()
                Else
                    mydebug.message("a", "web.send.Exiting due to error", "")
                    If Not objHttpResponse Is Nothing Then
                        objHttpResponse.Close()
                    End If
                    Return sErrDescription
                End If
            Else
                mydebug.message("a", "web.send.Exiting due to error", "")
                If Not objHttpResponse Is Nothing Then
                    objHttpResponse.Close()
                End If
                Return sErrDescription
            End If
        End If
        On Error GoTo Halt

        mydebug.message("a", "web.send.Checking response status...", "")
        mydebug.message("a", "web.send.HttpWebResponse.StatusCode:        " & objHttpResponse.StatusCode.ToString(), "")
        mydebug.message("a", "web.send.HttpWebResponse.StatusDescription: " & objHttpResponse.StatusDescription.ToString(), "")
        sStatus = CType(objHttpResponse.StatusCode, Integer) & " " & objHttpResponse.StatusDescription
        mydebug.message("a", "web.send.Response Status=" & sStatus, "")

        'Call functions based on errors from the gateway
        If AllowedResponseCodes Is Nothing Then
            mydebug.message("a", "web.send.AllowedResponseCodes nothing: accepting 200 only...", "")
            If Left(sStatus, 3) = "200" Then
                mydebug.message("a", "web.send.  OK", "")
                sStatus = "OK"
            Else
                mydebug.message("a", "web.send.failed to get web status 200: exiting", "")
                objHttpResponse.Close()
                Return sErrDescription
            End If
        Else
            mydebug.message("a", "web.send.AllowedResponseCodes not nothing:", "")
            For Each amm In AllowedResponseCodes
                mydebug.message("a", "web.send.  checking " & amm & "...", "")
                If Left(sStatus, 3) = amm Then
                    mydebug.message("a", "web.send.  OK", "")
                    sStatus = "OK"
                    Exit For
                End If
            Next
            If Not sStatus.Equals("OK") Then
                mydebug.message("a", "web.send.failed to get web acceptable response code: exiting", "")
                objHttpResponse.Close()
                Return sErrDescription
            End If
        End If

        Dim objResponseStream As Stream
        objResponseStream = objHttpResponse.GetResponseStream

        Dim objCharEncoder As Encoding
        objCharEncoder = Encoding.GetEncoding("utf-8")

        Dim objStreamReader As New StreamReader(objResponseStream, objCharEncoder)

        'Our data will be read in 256 character chunks max
        Dim ReadBuffer(256) As [Char]
        Dim CharCount As Integer

        'Will be used to build the returned result
        Dim sOutput As String

        CharCount = objStreamReader.Read(ReadBuffer, 0, 256)

        sOutput = ""
        Do While CharCount > 0
            Dim strTemp As New [String](ReadBuffer, 0, CharCount)
            sOutput = sOutput + strTemp
            CharCount = objStreamReader.Read(ReadBuffer, 0, 256)
        Loop
        mydebug.message("a", "web.send.return data=" & sOutput, "")
        objStreamReader.Close()

        'Close off all of the response objects
        objHttpResponse.Close()

        'Return the response body
        sErrDescription = sOutput
        send = sErrDescription
        Exit Function
Halt:
        If Err.Number Then
            mydebug.message("a", "web.send.---------- WARNING ERROR " & Err.Description & Err.Number, "")
            sStatus = "0"
            send = Err.Description
        End If
        Exit Function
    End Function

    Friend Class httpsettings
        Friend sProxy As String = ""
        Friend sProxy2 As String = ""
        Friend sProxyUserID As String = ""
        Friend sProxyPassword As String = ""
        Public bHttpWebRequest_bKeepAlive As Boolean = True
        Public bHttpWebRequest_bExpect100Continue As Boolean = True
        Public bHttpWebRequest_bUnsafeHeaderParsing As Boolean = False
    End Class
End Class


' Trust cert for ssl
Class TrustCert
    Implements System.Net.ICertificatePolicy

    ' this static variable should be set at startup of the calling program
    Friend Shared DefaultValidate As Boolean = False

    Friend Function CheckValidationResult(ByVal srvPoint As System.Net.ServicePoint, _
            ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, _
            ByVal request As System.Net.WebRequest, ByVal problem As Integer) As Boolean _
            Implements System.Net.ICertificatePolicy.CheckValidationResult

        '// cert is ok or user chooses to accept 
        If problem = 0 Then
            Return True
        End If

        Return DefaultValidate
    End Function

End Class
