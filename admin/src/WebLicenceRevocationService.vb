' Asks a remote licensing service whether a licence has been revoked and folds the answer into a
' revocation record. CheckLicence hashes the licence key, posts the hash with customer ID,
' version, encoding and a tick-count timestamp, and passes any response to
' CheckRevocationResponse. A reply counts only if it equals a hash built from "ok" or "revoke",
' the licence hash, a key from license.getrevocationkey and that same timestamp, which binds each
' reply to its request. Unreachable servers, unexpected responses and unmatched replies all
' increment FailedCheckCount, while a matched reply resets it to zero.
Imports System.IO
Imports System.Web
Imports System.Net
Imports System.Text

''' <summary>
''' Carries the inputs of one licence check; CheckLicence overwrites Hash from Licence, so callers
''' need not set it.
''' </summary>
Public Class LicenceDetails
    Public Property Licence As String
    Public Property Hash As String
    Public Property DomainID As String
    Public Property Version As String
    Public Property CustomerID As String
    Public Property TextEncoding As String
End Class

Friend Class WebLicenceRevocationService
    Implements ILicenceRevocationService

    Private license As license
    Private sCrypt As scrypt
    Private mydebug As mydebug
    Private secommon As secommon

    Private RevocationURL As String

    Public Sub New(license As license, sCrypt As scrypt, mydebug As mydebug, secommon As secommon)
        Me.license = license
        Me.sCrypt = sCrypt
        Me.mydebug = mydebug
        Me.secommon = secommon

        RevocationURL = "https://api.licensing.example/licence/check"
    End Sub


    ''' <summary>
    ''' Returns the record it was given, updated: a failed post increments FailedCheckCount, and
    ''' otherwise CheckRevocationResponse decides. The timestamp is captured once, so the request
    ''' body and the expected reply hashes use the same value.
    ''' </summary>
    Function CheckLicence(details As LicenceDetails, rl As license.RevokedLicences) As license.RevokedLicences Implements ILicenceRevocationService.CheckLicence
        Dim timestamp As String
        timestamp = Now.Ticks
        details.Licence = details.Licence
        details.Hash = sCrypt.HashSha256(details.Licence)
        mydebug.message("a", "WebLicenceRevocationService.CheckLicence.hashed licence key for domain " & details.DomainID & " is " & details.Hash)

        Dim requestBody As String = CreateRevocationRequestBody(details, timestamp)
        mydebug.message("a", "WebLicenceRevocationService.CheckLicence.body to post = " & requestBody)

        Dim response As HttpWebResponse = Nothing

        ' DoPost returns Nothing on any exception, which with HttpWebRequest includes non-success
        ' HTTP statuses, so those also count as failed checks here.
        response = DoPost(requestBody)
        If response IsNot Nothing Then
            rl = CheckRevocationResponse(response, details, rl, timestamp)
        Else
            mydebug.message("a", "WebLicenceRevocationService.CheckLicence.Failed to connect to the server, incrementing failed check count")
            rl.FailedCheckCount += 1
        End If

        Return rl
    End Function


    Private Function CheckRevocationResponse(response As HttpWebResponse, details As LicenceDetails, rl As license.RevokedLicences, sTimestamp As String) As license.RevokedLicences
        Dim sReturnedData As String = ""
        mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse.Response status code was: " & response.StatusCode)
        mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse..Response URI was: " & response.ResponseUri.AbsoluteUri)
        ' A redirect changes ResponseUri, so a reply from any address other than RevocationURL, or
        ' with a status other than 200, counts as a failed check without its body being read.
        If response.ResponseUri.AbsoluteUri <> RevocationURL OrElse response.StatusCode <> HttpStatusCode.OK Then
            mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse..Error - Unexpected response from licence check server")
            rl.FailedCheckCount += 1
            Return rl
        End If

        ' Lines are joined with no separator and surrounding double quotes are trimmed, so a body
        ' of "abc" followed by a line break compares as abc.
        Using reader = New StreamReader(response.GetResponseStream())
            While Not reader.EndOfStream
                sReturnedData &= reader.ReadLine()
            End While
        End Using
        sReturnedData = sReturnedData.Trim(""""c)
        mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse.returned data = " & sReturnedData)

        ' If the licence is OK, we need to clear it from the revocation if it has been revoked in the past
        ' If the licence has been revoked, we need to add it to the revocation file
        ' If the returned string is invalid, this is an error (maybe man in the middle tried to change the response), so we need to update the failed check number
        If sReturnedData = CreateResponseHash("ok", details, sTimestamp) Then
            mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse.Licence is OK")
            If rl.Licences.Contains(details.Licence) Then
                rl.Licences.Remove(details.Licence)
            End If
            rl.FailedCheckCount = 0
        ElseIf sReturnedData = CreateResponseHash("revoke", details, sTimestamp) Then
            mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse.Licence has been revoked")
            rl.Licences.Add(details.Licence)
            rl.FailedCheckCount = 0
        Else
            rl.FailedCheckCount += 1
            mydebug.message("a", "WebLicenceRevocationService.CheckRevocationResponse.Returned string invalid")
        End If

        Return rl
    End Function

    ''' <summary>
    ''' Builds the reply the server is expected to send for a given status from the status word,
    ''' licence hash, revocation key and request timestamp, in that order; a change in any part
    ''' gives a different hash.
    ''' </summary>
    Private Function CreateResponseHash(status As String, details As LicenceDetails, sTimestamp As String) As String
        Return (sCrypt.HashSha256(status & details.Hash & license.getrevocationkey() & sTimestamp))
    End Function

    ''' <summary>
    ''' Sends the body as ASCII with ContentLength set to its byte count. Any exception from
    ''' connecting, writing or reading the response is logged and turns into Nothing.
    ''' </summary>
    Private Function DoPost(requestBody As String) As WebResponse
        Dim bytedata As Byte() = Encoding.ASCII.GetBytes(requestBody)

        Dim sURL As String = RevocationURL
        Dim request As HttpWebRequest = WebRequest.Create(sURL)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        request.ContentLength = bytedata.Length

        Dim response As WebResponse = Nothing
        Try
            Dim requestStream As IO.Stream = request.GetRequestStream()
            requestStream.Write(bytedata, 0, bytedata.Length)
            response = request.GetResponse()
        Catch ex As Exception
            mydebug.message("a", "WebLicenceRevocationService.DoPost.---------- WARNING ERROR " & ex.Message)
            Return Nothing
        End Try

        Return response
    End Function

    ''' <summary>
    ''' Only the customer ID and version pass through seURLEncode; the hash, the timestamp made of
    ''' digits and the text encoding are inserted as they are.
    ''' </summary>
    Private Function CreateRevocationRequestBody(ByRef details As LicenceDetails, sTimestamp As String) As String
        Dim sRequestBody = String.Format("hash={0}&customerid={1}&currentversion={2}&timestamp={3}&textencoding={4}",
                                         details.Hash,
                                         secommon.seURLEncode(details.CustomerID),
                                         secommon.seURLEncode(details.Version),
                                         sTimestamp,
                                         details.TextEncoding
                                         )
        Return sRequestBody
    End Function

End Class
